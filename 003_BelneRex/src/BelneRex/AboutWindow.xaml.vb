' Backs the about window with bindable text: the constructor fills in the version, licence holder
' details and a feedback subject line, and each property setter raises PropertyChanged so that
' anything bound to it refreshes. All setters follow one pattern. An ordinal comparison returns
' early when the value is unchanged, so a repeated assignment raises no notification, and neither
' does Nothing assigned over Nothing. A hyperlink handler passes clicked links on to
' Process.Start.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports PatServices

Namespace BelneRex
    '''<summary>
    ''' Interaction logic for AboutWindow.xaml
    '''</summary>
    Partial Public Class AboutWindow
        Implements System.ComponentModel.INotifyPropertyChanged

        Private _Assembly_Version As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' CallerMemberName fills propertyName with the calling property's name, so setters call
        ''' this with no argument and their notifications stay correct if a property is renamed.
        ''' </summary>
        Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Property Assembly_Version() As String
            Get
                Return _Assembly_Version
            End Get
            Set(value As String)
                ' The ordinal comparison is case-sensitive. Assigning "1.0" over "1.0" returns
                ' with no event, but a change in letter case alone counts as a change and
                ' notifies.
                If String.Equals(_Assembly_Version, value, StringComparison.Ordinal) Then Return
                _Assembly_Version = value
                OnPropertyChanged()
            End Set
        End Property


        Private _SubjectText As String
        Public Property SubjectText() As String
            Get
                Return _SubjectText
            End Get
            Set(value As String)
                If String.Equals(_SubjectText, value, StringComparison.Ordinal) Then Return
                _SubjectText = value
                OnPropertyChanged()
            End Set
        End Property


#Region "PatSense License Fields"
        Private _User_Name As String
        Private _Company_Name As String
        Private _Email_ID As String
        Private _LicensePlan As String
        Private _LicenseEndDate As String
        Private _Location As String

        Public Property User_Name() As String
            Get
                Return _User_Name
            End Get
            Set(value As String)
                If String.Equals(_User_Name, value, StringComparison.Ordinal) Then Return
                _User_Name = value
                OnPropertyChanged()
            End Set
        End Property

        Public Property Company_Name() As String
            Get
                Return _Company_Name
            End Get
            Set(value As String)
                If String.Equals(_Company_Name, value, StringComparison.Ordinal) Then Return
                _Company_Name = value
                OnPropertyChanged()
            End Set
        End Property

        Public Property Location() As String
            Get
                Return _Location
            End Get
            Set(value As String)
                If String.Equals(_Location, value, StringComparison.Ordinal) Then Return
                _Location = value
                OnPropertyChanged()
            End Set
        End Property

        Public Property Email_ID() As String
            Get
                Return _Email_ID
            End Get
            Set(value As String)
                If String.Equals(_Email_ID, value, StringComparison.Ordinal) Then Return
                _Email_ID = value
                OnPropertyChanged()
            End Set
        End Property

        Public Property LicensePlan() As String
            Get
                Return _LicensePlan
            End Get
            Set(value As String)
                If String.Equals(_LicensePlan, value, StringComparison.Ordinal) Then Return
                _LicensePlan = value
                OnPropertyChanged()
            End Set
        End Property

        Public Property LicenseEndDate() As String
            Get
                Return _LicenseEndDate
            End Get
            Set(value As String)
                If String.Equals(_LicenseEndDate, value, StringComparison.Ordinal) Then Return
                _LicenseEndDate = value
                OnPropertyChanged()
            End Set
        End Property

#End Region


        ''' <summary>
        ''' InitializeComponent runs first so the window's components exist before any property is
        ''' assigned. Each assignment below then goes through its setter and raises PropertyChanged.
        ''' </summary>
        Public Sub New(_vers As String, _UserName As String, _CompanyName As String, _EmailID As String, _Location As String, _EndDate As String, _Plan As String)
            InitializeComponent()
            ' The version is converted once, and the same string feeds both Assembly_Version and
            ' the subject line, so the two always show identical text.
            Dim _VersionStr As String = ReleaseVersionFormat.ToDisplayVersion(_vers)
            Assembly_Version = _VersionStr
            User_Name = _UserName
            Company_Name = _CompanyName
            Email_ID = _EmailID
            Location = _Location
            LicenseEndDate = _EndDate
            LicensePlan = _Plan
            ' The subject is a fixed prefix, the display version and " Feedback" joined together.
            ' A display version of 2.1 gives the prefix followed by "2.1 Feedback".
            SubjectText = "TowerPAT - " + _VersionStr + " Feedback"
        End Sub

        ''' <summary>
        ''' Process.Start receives the link's full URI text, so the target comes from the link, not
        ''' from this code. Setting Handled marks the routed event as handled so parent elements do
        ''' not also process it.
        ''' </summary>
        Private Sub Hyperlink_RequestNavigate(sender As System.Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
            Process.Start(e.Uri.ToString())
            e.Handled = True
        End Sub

    End Class
End Namespace
