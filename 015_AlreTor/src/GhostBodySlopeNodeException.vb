' Reports a ghost body attribute problem at a named node of a labelled panel. It keeps both
' identifiers as read-only properties and builds the message from them.
Imports System.IO

Public NotInheritable Class GhostBodySlopeNodeException
    Inherits IOException

    Private mPanelLabel As String
    Private mNodeName As String

    Public ReadOnly Property PanelLabel As String
        Get
            Return mPanelLabel
        End Get
    End Property

    Public ReadOnly Property NodeName As String
        Get
            Return mNodeName
        End Get
    End Property

    Public Sub New(_PanelLabel As String, _NodeName As String)
        MyBase.New($"Check Ghost Body Attribute of panel '{_PanelLabel}' node {_NodeName}")

        mPanelLabel = _PanelLabel
        mNodeName = _NodeName
    End Sub
End Class
