Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace BelneRex
Public Class SplashScreenWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Both display properties are set here once, so each is assigned through its setter and raises
    ''' PropertyChanged; the raw version string from the caller goes through ReleaseVersionFormat
    ''' before it is stored.
    ''' </summary>
    Sub New(vers As String)
        InitializeComponent()
        Assembly_Version = ReleaseVersionFormat.ToDisplayVersion(vers)

        CopyRight_Text = My.Application.Info.Copyright
    End Sub

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so setters call Raise_() with no
    ''' argument.
    ''' </summary>
    Private Sub Raise_(<CallerMemberName> Optional propertyName As String = Nothing)
        ' The sender is always this window, so a handler can read the new value from the property
        ' named in the event args.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Both backing fields hold Nothing until the constructor assigns them.
    ''' </summary>
    Dim _Assembly_Version As String
    Dim _CopyRight_Text As String
    Public Property Assembly_Version As String
        Get
            Return _Assembly_Version
        End Get
        Set(ByVal value As String)
            ' Ordinal equality skips PropertyChanged when the value is unchanged.
            If String.Equals(_Assembly_Version, value, StringComparison.Ordinal) Then Exit Property
            _Assembly_Version = value
            Raise_()
        End Set
    End Property
    Public Property CopyRight_Text As String
        Get
            Return _CopyRight_Text
        End Get
        Set(ByVal value As String)
            ' Same guard as Assembly_Version, so assigning Nothing while the field is still
            ' Nothing raises no event either.
            If String.Equals(_CopyRight_Text, value, StringComparison.Ordinal) Then Exit Property
            _CopyRight_Text = value
            Raise_()
        End Set
    End Property

End Class
End Namespace
