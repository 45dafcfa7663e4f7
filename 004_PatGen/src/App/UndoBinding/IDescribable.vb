Namespace App.UndoBinding
''' <summary>
''' One step of the undo history: its label, Run (undo) and Reset (redo), as UndoStack calls them.
''' </summary>
Friend Interface IDescribable
    ReadOnly Property Description As String
    Sub Run()
    Sub Reset()
End Interface
End Namespace
