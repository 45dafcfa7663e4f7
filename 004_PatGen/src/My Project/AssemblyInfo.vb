Imports System.Runtime.CompilerServices

' The tests reach the Friend classes of Grouping and App.UndoBinding.
<Assembly: InternalsVisibleTo("PatGen.Tests")>
