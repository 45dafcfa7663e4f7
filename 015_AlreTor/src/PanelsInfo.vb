''' <summary>
''' Holds three panel strings, pattern, shape and type, which can be set one by one or all at once
''' through the constructor.
''' </summary>
Public Class PanelsInfo
    Public Property PanelPattern As String
    Public Property PanelShape As String
    Public Property PanelType As String

    ''' <summary>
    ''' Leaves all three properties Nothing.
    ''' </summary>
    Public Sub New() : End Sub
    ''' <summary>
    ''' PName fills PanelPattern, not a name property; the arguments are stored as given, with no
    ''' check for Nothing.
    ''' </summary>
    Public Sub New(ByVal PName As String, ByVal PShape As String, ByVal PType As String)
        Me.PanelPattern = PName
        Me.PanelShape = PShape
        Me.PanelType = PType
    End Sub
End Class
