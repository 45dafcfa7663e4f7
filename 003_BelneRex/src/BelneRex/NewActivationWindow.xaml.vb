' Activation dialog that collects company, user, location and email, checks them, builds a license
' request and sends it through the KeyCabinet client. It then closes with a DialogResult chosen
' from the service reply. The five bindable properties share one change-notification path, and the
' constructor seeds them from values the caller passes in. RequestButton_Click drives the whole
' flow: it trims and checks the inputs, writes the trimmed values back, tests the email against a
' pattern, takes a company id from the email domain through GetCompanyIDfromEmail, and awaits
' ActivateLicense. One generated request id ties together every log line and user-facing message
' of a single click.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports MemberTopology


Namespace BelneRex
''' <summary>
''' Implements INotifyPropertyChanged itself, so the five properties below can act as binding
''' sources that refresh when the request handler rewrites them.
''' </summary>
Public Class NewActivationWindow
    Implements INotifyPropertyChanged

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills propertyName with the calling property's name, so each setter can
    ''' call OnPropertyChanged() with no argument and still raise the event for itself.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _CompanyName As String
    Public Property CompanyName As String
        Get
            Return _CompanyName
        End Get
        Set(value As String)
            ' Ordinal comparison means a change only in letter case still counts and raises the
            ' event, while setting the same text, including Nothing onto Nothing, returns early
            ' without notifying.
            If String.Equals(_CompanyName, value, StringComparison.Ordinal) Then Return
            _CompanyName = value
            OnPropertyChanged()
        End Set
    End Property

    Private _CountriesList As ObservableCollection(Of String)
    Public Property CountriesList As ObservableCollection(Of String)
        Get
            Return _CountriesList
        End Get
        Set(value As ObservableCollection(Of String))
            ' Object.Equals on two collections compares references here, so a new collection with
            ' the same items still raises the event, while assigning the same instance does not.
            If Object.Equals(_CountriesList, value) Then Return
            _CountriesList = value
            OnPropertyChanged()
        End Set
    End Property

    Private _Location As String
    Public Property Location As String
        Get
            Return _Location
        End Get
        Set(value As String)
            If String.Equals(_Location, value, StringComparison.Ordinal) Then Return
            _Location = value
            OnPropertyChanged()
        End Set
    End Property

    Private _UserName As String
    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            If String.Equals(_UserName, value, StringComparison.Ordinal) Then Return
            _UserName = value
            OnPropertyChanged()
        End Set
    End Property

    Private _EmailID As String
    Public Property EmailID As String
        Get
            Return _EmailID
        End Get
        Set(value As String)
            If String.Equals(_EmailID, value, StringComparison.Ordinal) Then Return
            _EmailID = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Held for the window's lifetime; the request handler is the only code here that uses it,
    ''' passing this window and the request id along with the license data.
    ''' </summary>
    ReadOnly KeyCabinetClientConnection As KeyCabinet.KeyCabinetClient
    ReadOnly AppVersion As String
    ''' <summary>
    ''' InitializeComponent has to run first so the named controls exist; the four text values then
    ''' go through their property setters, so each raises PropertyChanged with the caller's initial
    ''' value.
    ''' </summary>
    Public Sub New(client As KeyCabinet.KeyCabinetClient, vers As String,
                   _UserName As String, _CompanyName As String,
                   _EmailID As String, _Location As String)
        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.KeyCabinetClientConnection = client
        ' Version string from the caller, sent unchanged in the request and written to the
        ' request-details log.
        Me.AppVersion = vers
        Me.UserName = _UserName
        Me.CompanyName = _CompanyName
        Me.EmailID = _EmailID
        Me.Location = _Location

        ' The first entry is a prompt line rather than a country, so a list bound to this
        ' collection starts on that item; the whole collection is assigned at once, which raises
        ' PropertyChanged a single time.
        Me.CountriesList = New ObservableCollection(Of String) From {"-- Select Country --", "Afghanistan", "Albania", "Algeria", "Andorra", "Angola", "Antigua and Barbuda", "Argentina", "Armenia", "Australia", "Austria", "Azerbaijan", "Bahamas", "Bahrain", "Bangladesh", "Barbados", "Belarus", "Belgium", "Belize", "Benin", "Bhutan", "Bolivia", "Bosnia and Herzegovina", "Botswana", "Brazil", "Brunei", "Bulgaria", "Burkina Faso", "Burundi", "Cabo Verde", "Cambodia", "Cameroon", "Canada", "Central African Republic", "Chad", "Chile", "China", "Colombia", "Comoros", "Congo, Democratic Republic of the", "Congo, Republic of the", "Costa Rica", "Cote d'Ivoire", "Croatia", "Cuba", "Cyprus", "Czech Republic", "Denmark", "Djibouti", "Dominica", "Dominican Republic", "East Timor", "Ecuador", "Egypt", "El Salvador", "Equatorial Guinea", "Eritrea", "Estonia", "Eswatini", "Ethiopia", "Fiji", "Finland", "France", "Gabon", "Gambia", "Georgia", "Germany", "Ghana", "Greece", "Grenada", "Guatemala", "Guinea", "Guinea-Bissau", "Guyana", "Haiti", "Honduras", "Hungary", "Iceland", "India", "Indonesia", "Iran", "Iraq", "Ireland", "Israel", "Italy", "Jamaica", "Japan", "Jordan", "Kazakhstan", "Kenya", "Kiribati", "Korea, North", "Korea, South", "Kosovo", "Kuwait", "Kyrgyzstan", "Laos", "Latvia", "Lebanon", "Lesotho", "Liberia", "Libya", "Liechtenstein", "Lithuania", "Luxembourg", "Madagascar", "Malawi", "Malaysia", "Maldives", "Mali", "Malta", "Marshall Islands", "Mauritania", "Mauritius", "Mexico", "Micronesia", "Moldova", "Monaco", "Mongolia", "Montenegro", "Morocco", "Mozambique", "Myanmar", "Namibia", "Nauru", "Nepal", "Netherlands", "New Zealand", "Nicaragua", "Niger", "Nigeria", "North Macedonia", "Norway", "Oman", "Pakistan", "Palau", "Panama", "Papua New Guinea", "Paraguay", "Peru", "Philippines", "Poland", "Portugal", "Qatar", "Romania", "Russia", "Rwanda", "Saint Kitts and Nevis", "Saint Lucia", "Saint Vincent and the Grenadines", "Samoa", "San Marino", "Sao Tome and Principe", "Saudi Arabia", "Senegal", "Serbia", "Seychelles", "Sierra Leone", "Singapore", "Slovakia", "Slovenia", "Solomon Islands", "Somalia", "South Africa", "South Sudan", "Spain", "Sri Lanka", "Sudan", "Suriname", "Sweden", "Switzerland", "Syria", "Taiwan", "Tajikistan", "Tanzania", "Thailand", "Togo", "Tonga", "Trinidad and Tobago", "Tunisia", "Turkey", "Turkmenistan", "Tuvalu", "Uganda", "Ukraine", "United Arab Emirates", "United Kingdom", "United States", "Uruguay", "Uzbekistan", "Vanuatu", "Vatican City", "Venezuela", "Vietnam", "Yemen", "Zambia", "Zimbabwe"}
    End Sub


    ' Request License
    Private Async Sub RequestButton_Click(sender As Object, e As RoutedEventArgs)

        ' TryCast gives Nothing when the handler is raised by something other than a Button, and
        ' both the disable and the re-enable steps are then skipped instead of throwing.
        Dim CallerButton As Button = TryCast(sender, Button)

        ' Formatted with "N", the id is 32 hex digits without hyphens; this one string appears in
        ' every log entry and is shown to the user as the Request Code.
        Dim CallerID = Guid.NewGuid
        Dim requestId As String = CallerID.ToString("N")

        ' Everything from here runs between disabling and re-enabling the button, so the Finally
        ' block restores it on every exit path, including the early Return for expired accounts
        ' and any exception from the service call.
        Try  ' Catch any unhandled errors

            ' Disable the button to avoid a duplicate request / multiple clicks
            If CallerButton IsNot Nothing Then CallerButton.IsEnabled = False

            ' Validation Step 1 = No empty fields or whitespace
            AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0}, Step 1 = No empty fields or whitespace", requestId)

            ' If() turns a Nothing property into an empty string before Trim, so an unset field
            ' and a field of only spaces both reach the emptiness test as empty.
            Dim _company As String = If(CompanyName, "").Trim
            Dim _trimmedUserName As String = If(UserName, "").Trim
            Dim _trimmedLocation As String = If(Location, "").Trim
            Dim _email As String = If(EmailID, "").Trim
            ' Check for any empty fields
            If String.IsNullOrWhiteSpace(_company) OrElse
                   String.IsNullOrWhiteSpace(_trimmedUserName) OrElse
                   String.IsNullOrWhiteSpace(_trimmedLocation) OrElse
                   String.IsNullOrWhiteSpace(_email) Then
                AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0} Empty Field Detected", requestId)
                ' The window stays open after this message and no DialogResult is set, so the user
                ' can correct the fields and click again once Finally re-enables the button.
                MessageBox.Show("This Activation form has one or more empty fields." & vbCrLf &
                                "Please fill it out completely." & vbCrLf & vbCrLf &
                                "Alt+F4 to cancel.",
                                "Trial Activation Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else

                ' Validation Step 2 = Client Info is confirmed to be without whitespace, therefore it is safe to write it back to the UI
                Me.CompanyName = _company
                ' The write-back goes through the setters, so only fields that had surrounding
                ' spaces raise PropertyChanged and lose those spaces on screen.
                Me.UserName = _trimmedUserName
                Me.Location = _trimmedLocation
                Me.EmailID = _email

                ' Validation Step 3 - If any of the email address rules are broken... 

                If Not Regex.IsMatch(_email,
                                     "^(?("")(""[^""]+?""@)|(([0-9a-zA-Z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-zA-Z])@))" +
                                     "(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-zA-Z][-\w]*[0-9a-zA-Z]*\.)+[a-zA-Z0-9]{2,17}))$", RegexOptions.IgnoreCase) Then
                    AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0} Email address failed validation - Length {1}", requestId, _email.Length)
                    MessageBox.Show("Your email address does not appear to be in a valid format." & vbCrLf &
                                    "Please fill it out with your company email address." & vbCrLf & vbCrLf &
                                    "Alt+F4 to cancel.",
                                    "Trial Activation Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else


                    ' Validation Step 4 = Valid email and all fields are present, the request is safe to send

                    Dim CreateRequest As KeyCabinet.LicenseType
                    ' IsChecked is a nullable Boolean; comparing it with True treats both False
                    ' and an unset state as not checked, so anything other than an explicitly
                    ' checked trial button yields an Annual request.
                    CreateRequest = If(TrialLicenseRadioButton.IsChecked = True, KeyCabinet.LicenseType.Trial, KeyCabinet.LicenseType.Annual)

                    ' Trial requests run 15 days and all others 365; the same number sets
                    ' LicensePeriod and the EndTime offset from now.
                    Dim valid_days As Integer = If(CreateRequest = KeyCabinet.LicenseType.Trial, 15, 365)
                    Dim ClientCompanyId As String = GetCompanyIDfromEmail(_email)

                    ' Normalize and handle junk, free email services and testing values
                    ' Sets the value before sending it off to KeyCabinet's DB.
                    Dim junkCompanyNames = New String() {"gmail", "protonmail", "yahoo", "outlook", "hotmail", "test_company", "test"}
                    If Array.Exists(junkCompanyNames, Function(s) s.Equals(ClientCompanyId, StringComparison.OrdinalIgnoreCase)) Then
                        ' Only the length of the discarded id is logged, not its text; the request
                        ' then goes out with an empty CompanyId.
                        AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0}, Junk Company Id detected of length {1}, cleared for submission", requestId, ClientCompanyId.Length)
                        ClientCompanyId = ""
                    End If

                    ' Create the request object for sending to the service using structured properties and type checking
                    Dim RequestData = New KeyCabinet.BelneRexLicense With {
                        .Version = Me.AppVersion,
                        .CompanyName = _company,
                        .CompanyId = ClientCompanyId,
                        .Location = _trimmedLocation,
                        .UserName = _trimmedUserName,
                        .Email = _email,
                        .RequestCode = "",
                        .ActivationCode = "",
                        .StartTime = Date.Now,
                        .EndTime = Date.Now.AddDays(valid_days),
                        .LicensePeriod = valid_days,
                        .Type = CreateRequest,
                        .LicensePlan = "Classic",
                        .DecryptedSystemCode = "",
                        .Reason = "",
                        .Notes = "",
                        .ActiveDaysLastMonth = 0,
                        .ActiveDaysLastYear = 0,
                        .LastActive = Date.Now,
                        .Status = If(CreateRequest = KeyCabinet.LicenseType.Trial, KeyCabinet.LicenseState.Active, KeyCabinet.LicenseState.Free)
                    }


                    ' Record the request details to the diagnostic log
                    AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0}, Request Details: " & vbCrLf &
                                         "Type: {1}, " & vbCrLf &
                                         "Valid Days: {2}, " & vbCrLf &
                                         "Company ID Detected Flag: {3}, " & vbCrLf &
                                         "Email Length: {4}, " & vbCrLf &
                                         "App Version: {5}",
                                         requestId, CreateRequest.ToString, valid_days, Not String.IsNullOrWhiteSpace(ClientCompanyId), _email.Length, Me.AppVersion)

                    ' Valid Data, create the request, send it off, and wait for the server to respond
                    Dim reply As KeyCabinet.LicenseResult = Await KeyCabinetClientConnection.ActivateLicense(RequestData, Me, requestId)

                    ' CONFIRMED     - Created object and sent successfully and account is valid
                    ' NOT CONFIRMED - Created object but was unable to send it (service timeout?)
                    If reply Is Nothing Then
                        ' Failed, service failed to respond to the request or sent back no response at all
                        AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0}, Result is EMPTY", requestId)
                        ' A Nothing reply is treated as the request never reaching the service,
                        ' and the window closes with DialogResult False after the user sees the
                        ' request id.
                        MessageBox.Show($"The license activation request could not be sent.{vbCrLf}{vbCrLf}Either there was a network error, or the licensing service did not respond. Please try again, but if the failure persists, make sure that both your time and date and your DNS settings are correct and that the company firewall is not blocking Tower Geometry. If the failure continues to persist, please include this Request Code in your correspondence with our support team. Request Code: {requestId}",
                          "Trial Activation Error",
                          MessageBoxButton.OK, MessageBoxImage.Exclamation
                          )
                        ' Assigning DialogResult requires the window to have been opened with
                        ' ShowDialog; WPF throws InvalidOperationException otherwise, and the
                        ' Catch block below would report it.
                        Me.DialogResult = False
                        Me.Close()
                    Else
                        ' reply.Status is copied as-is; the branches below treat False as the
                        ' failure path and reach the success and already-licensed cases only when
                        ' it is True.
                        Dim request_failed_status As Boolean = reply.Status
                        ' Message may be Nothing; the empty fallback lets its Length be logged and
                        ' lets the failure branch substitute a status-code text.
                        Dim request_failed_reason As String = If(reply.Message, "")
                        AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0} Result Analysis - Message Status: {1}, Failure Reason: {2}, Failure Reason Valid: {3}",
                                             requestId, request_failed_status, reply.DetailedStatus.ToString, request_failed_reason.Length)


                        ' This test comes before the Status = False branch, so an
                        ' already-has-trial reply is handled here only when Status is True; with
                        ' Status False it falls into the generic failure branch instead.
                        If (request_failed_status = True) AndAlso (reply.DetailedStatus = KeyCabinet.LicenseStatus.AccountInProcessAlreadyHas30DayTrial) Then
                            ' The account already has a trial on file, no new license is issued
                            AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0}, Reply has KeyCab Status 30, user already has a trial on file", requestId)
                            ' Status True still closes with False here because no new license was
                            ' issued; the service's own message leads the text.
                            MessageBox.Show(
                                             String.Format("{0}{1}{2}Please contact our support team for assistance by submitting a helpdesk request and we will address this issue immediately.{1}{2}Request Code: {3}", request_failed_reason, vbCrLf, vbCrLf, requestId),
                                             "Trial Activation Error", MessageBoxButton.OK, MessageBoxImage.Asterisk
                                          )
                            Me.DialogResult = False
                        ElseIf (request_failed_status = False) Then
                            ' When the service gives no message, the text falls back to "Failed
                            ' with Status Code " followed by DetailedStatus formatted as text.
                            If String.IsNullOrWhiteSpace(request_failed_reason) Then
                                request_failed_reason = String.Format("Failed with Status Code {0}.", reply.DetailedStatus)
                            End If
                            MessageBox.Show(
                                            String.Format("{0}{1}{2}Please contact our support team for assistance by submitting a helpdesk request and we will address this issue immediately.{1}{2}Request Code: {3}", request_failed_reason, vbCrLf, vbCrLf, requestId),
                                            "Trial Activation Error", MessageBoxButton.OK, MessageBoxImage.Exclamation
                                         )
                            ' For the two expired-account statuses the handler returns without
                            ' setting DialogResult or closing, so the window stays open for
                            ' another attempt and Finally re-enables the button.
                            If (reply.DetailedStatus = KeyCabinet.LicenseStatus.AccountExpiredCannotConfirm30DayTrial) OrElse (reply.DetailedStatus = KeyCabinet.LicenseStatus.AccountExpiredNeedsRenewal) Then
                                ' KEYCAB 17 or 18, they need a renewal, we should not close the window
                                AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0} Status: {1}, License must be renewed before a license can be activated", requestId, reply.DetailedStatus.ToString)
                                Return
                            Else
                                Me.DialogResult = False
                            End If
                        ElseIf reply.DetailedStatus = KeyCabinet.LicenseStatus.NewLicenseIssued Then
                            ' KEYCAB 20, all good, confirmed!
                            AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0}, Reply was submitted successfully, account ready for use, closing activation window.", requestId)
                            MessageBox.Show(
                                            (If(CreateRequest = KeyCabinet.LicenseType.Trial, "A 30-day free trial ", "") &
                                             "for Tower Geometry has been registered successfully. To begin using it, close this window and Tower Geometry will check for a valid license. This should be the only time you ever see this window.  Have a nice day :-)"),
                                            "Trial Activation Error", MessageBoxButton.OK, MessageBoxImage.Information
                                        )
                            ' True tells the caller a license is in place; the
                            ' already-has-a-valid-key branch is the only other path that closes
                            ' with True.
                            Me.DialogResult = True
                        ElseIf reply.DetailedStatus = KeyCabinet.LicenseStatus.AccountInProcessAlreadyHasValidKey Then
                            ' KEYCAB 19, already has a valid account, but needs to reinstall (local install lost?)
                            AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0}, Reply has KeyCab Status 19, user already has a valid key on file", requestId)
                            ' Placeholder {0} takes the trial prefix and {1} the word Trial, and
                            ' both are empty for Annual requests.
                            MessageBox.Show(
                                            String.Format("Since you have previously submitted a request and already have a valid {1} license on file, a new one has not been issued. {0}key remains registered to you and Tower Geometry should continue to function, with no alerts or notices about a license. If it stops working in the future, remove Tower Geometry using the add-in manager and then reinstall it.", (If(CreateRequest = KeyCabinet.LicenseType.Trial, "A 30-day free trial ", "")), (If(CreateRequest = KeyCabinet.LicenseType.Trial, "Trial", ""))),
                                            "Trial Activation Error", MessageBoxButton.OK, MessageBoxImage.Information
                                         )
                            ' An existing valid key counts as success for the caller, so the
                            ' dialog closes with True even though nothing new was issued.
                            Me.DialogResult = True
                        Else
                            ' Other Errors
                            AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Error - Guid: {0} Reply has unhandled KeyCabinet failure code {1}", requestId, reply.DetailedStatus.ToString)
                            ' Any other DetailedStatus that arrives with Status True lands here
                            ' and closes with False, showing the raw status and the request id.
                            MessageBox.Show(
                                            String.Format("The license request failed with status {0}.{1}{2}Please contact our support team for assistance by submitting a helpdesk request and we will address this issue immediately.{1}{2}Request Code: {3}", reply.DetailedStatus, vbCrLf, vbCrLf, requestId),
                                            "Trial Activation Error", MessageBoxButton.OK, MessageBoxImage.Exclamation
                                         )
                            Me.DialogResult = False
                        End If
                        ' Every branch that assigned DialogResult reaches this shared log and
                        ' Close; the no-reply branch closed earlier, and the expired-account
                        ' branch returned before this point.
                        AppGlobals.LoggerFor("NewActivationWindow").Debug("Request License - Debug - Guid: {0}, Closing Activation Window - DialogResult = {1}", requestId, Me.DialogResult)
                        Me.Close()
                    End If
                End If

            End If

        Catch ex As Exception
            ' Log the error and notify the user that the request could not be submitted
            AppGlobals.LoggerFor("NewActivationWindow").Error(ex, "Request License - Error - Guid: {0}, Exception Occurred", requestId)

            ' Exceptions from validation, the service call or the DialogResult assignments all end
            ' here; the window is not closed, and the exception message is shown with the request
            ' id.
            MessageBox.Show($"Tower Geometry experienced a fatal error trying to log your license request safely, and was unable to submit it.{vbCrLf}{vbCrLf}Message: {ex.Message}{vbCrLf}{vbCrLf}If this error persists, please submit a help desk ticket to our support team, and make sure to include the error message above and this Request Code: {requestId}",
                          "Trial Activation Error",
                          MessageBoxButton.OK, MessageBoxImage.Error
                          )
        Finally
            ' Reenable the button, just in case they want to try again
            If CallerButton IsNot Nothing Then CallerButton.IsEnabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Reports to the caller that the user cancelled; no request is sent and nothing is logged.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub


    '
    ' Helper function to extract company ID / domain name from the user's e-mail
    '
    Private Shared Function GetCompanyIDfromEmail(ByVal Email As String) As String
        ' Guards the Split below, because without an @ there is no domain part to read.
        If String.IsNullOrWhiteSpace(Email) OrElse Not Email.Contains("@") Then
            ' If there is no email or it is empty or it doesn't have an '@', return an empty value
            Return ""
        End If
        Dim tokens = Email.Split("@"c)
        If tokens.Length < 2 OrElse String.IsNullOrWhiteSpace(tokens(1)) Then
            Return ""
        Else
            ' Takes the text before the first dot of the domain, so "acme.co.uk" gives "acme"; a
            ' domain without dots is returned whole, and one starting with a dot gives an empty
            ' string.
            Return tokens(1).Split("."c)(0)
        End If
    End Function


End Class
End Namespace
