''' <summary>
''' Code-behind of ~/logins/securidad.aspx: signs a user in with the directory password and a
''' SecurID passcode, through the agent's next-tokencode and new-PIN steps.
''' </summary>
Public Class logins_securidad
    Inherits Page
    Implements IRequiresSessionState

    Protected Head1 As HtmlHead
    Protected litHead As Literal
    Protected RadCodeBlock1 As RadCodeBlock
    Protected form1 As HtmlForm
    Protected RadScriptManager1 As RadScriptManager
    Protected WithEvents Timer1 As System.Web.UI.Timer
    Protected RadAjaxManager1 As RadAjaxManager
    Protected DialogTitleLabel, StatusLabel, SystemGeneratedPinLabel As Label
    Protected Logo As HtmlImage
    Protected ShowDomains, HideDomains As HtmlGenericControl
    Protected UserID As RadSearchBox
    Protected UserID2, Password, Passcode, UserGeneratedPin, myHandle, processNextSD As TextBox
    Protected WithEvents LogonButton, LogonButton2 As LinkButton
    Protected PinTable As HtmlTable
    Protected WithEvents SubmitButton, GenNewPinButton, AcceptButton As RadButton

    Private Const PinPrefix As String = "PIN: "

    ''' <summary>
    ''' Mono's Control has no ValidateRequestMode, and the page sets it: it is kept here. Request
    ''' validation is set in web.config.
    ''' </summary>
    Public Shadows Property ValidateRequestMode As ValidateRequestMode

    Private Shared ReadOnly Domains As String() =
        ConfigurationManager.AppSettings("Domains").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

    ''' <summary>
    ''' Exactly one of the two domain blocks is hidden. With more than one configured domain, the
    ''' search box with its domain list is shown and each domain is added as both text and key. With
    ''' one domain, or none, the list block is hidden instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        DialogTitleLabel.Text = ConfigurationManager.AppSettings("DialogTitle")
        If Domains.Length > 1 Then
            HideDomains.Style("display") = "none"
            For Each domain As String In Domains
                UserID.SearchContext.Items.Add(New SearchContextItem(domain, domain))
            Next
        Else
            ShowDomains.Style("display") = "none"
        End If
    End Sub

    ''' <summary>
    ''' A non-empty processNextSD means the last postback got NextCodeRequired, so only the passcode
    ''' is needed. The later checks overwrite earlier ones, so with every box empty the message asks
    ''' for the username, and with only the password empty it asks for the password.
    ''' </summary>
    Protected Sub LogonButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogonButton.Click, LogonButton2.Click
        Dim nextCode As Boolean = processNextSD.Text <> ""
        Dim user As String = If(Domains.Length > 1, UserID.Text, UserID2.Text)
        Dim missing As String = Nothing
        If Passcode.Text = "" Then missing = "passcode"
        If Not nextCode AndAlso Password.Text = "" Then missing = "password"
        If Not nextCode AndAlso String.IsNullOrEmpty(user) Then missing = "username"
        If missing IsNot Nothing Then
            StatusLabel.Text = "Status: Please enter your " & missing
            Return
        End If

        Dim handle As Integer
        ' The handle comes back from the hidden box. Both boxes are cleared before the call, so
        ' the next postback starts over with the password. Agent.NextCode also allows only one try
        ' per handle. CInt throws if the box holds anything but a number.
        If nextCode Then
            handle = CInt(myHandle.Text)
            myHandle.Text = ""
            processNextSD.Text = ""
            Conclude(Agent.NextCode(handle, Passcode.Text), handle)
            Return
        End If

        ' With one domain the first configured entry is used; with none it is Nothing.
        Dim domain As String = If(Domains.Length > 1, UserID.SearchContext.SelectedKey, Domains.FirstOrDefault())
        ' BindNameFormat gets the domain as {0} and the user as {1}. The SecurID check runs only
        ' after the directory has accepted the password.
        If Not PasswordIsRight(String.Format(ConfigurationManager.AppSettings("BindNameFormat"), domain, user), Password.Text) Then
            StatusLabel.Text = "Status: Access Denied"
            Return
        End If
        ' The user is kept in session before the agent step. Conclude signs in this stored name,
        ' not whatever is later posted in the user box during the next-tokencode step.
        Session("SecurIDUser") = user
        handle = Agent.Open()
        Dim result As AgentResult = Agent.Check(handle, user, Passcode.Text)
        Select Case result
            ' The handle stays open and goes into the hidden box, so the next Logon postback
            ' resumes it through the nextCode branch above.
            Case AgentResult.NextCodeRequired
                myHandle.Text = CStr(handle)
                processNextSD.Text = "1"
                StatusLabel.Text = "Status: Wait for the next tokencode on your token, then enter it as the Passcode and Logon"
            ' The handle stays open for the PIN buttons. Whether the user may pick the PIN decides
            ' which set of controls is shown.
            Case AgentResult.NewPinRequired
                myHandle.Text = CStr(handle)
                Dim userChooses As Boolean = Agent.UserMayChoosePin(handle)
                ShowPinControls(userChooses, Not userChooses)
                If userChooses Then
                    StatusLabel.Text = "Status: New PIN required. Enter a new PIN and Submit. " & Agent.PinRule
                Else
                    ' GeneratePin stores the PIN on the handle. SetPin accepts only that value
                    ' from a user who may not choose, so the label text is what AcceptButton later
                    ' sends back.
                    SystemGeneratedPinLabel.Text = PinPrefix & Agent.GeneratePin(handle)
                    StatusLabel.Text = "Status: New PIN required. Accept the PIN shown, or ask for a New PIN"
                End If
            ' Granted or Denied both end the authentication here, and the handle is closed.
            Case Else
                Conclude(result, handle)
        End Select
    End Sub

    ''' <summary>The directory accepts the password when it binds under the name.</summary>
    Private Shared Function PasswordIsRight(ByVal bindName As String, ByVal password As String) As Boolean
        ' RefreshCache forces the bind with these credentials. Any exception, whether a wrong
        ' password or an unreachable server, counts as a refusal.
        Dim entry As New DirectoryEntry(ConfigurationManager.AppSettings("DirectoryPath"), bindName, password)
        Try
            entry.RefreshCache()
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' This runs on both outcomes, so no entry is ever disposed here.
            LeaveConnectionToServer(entry)
        End Try
    End Function

    ''' <summary>
    ''' On Mono the entry keeps its LDAP connection open with a reader thread on it, and closing or
    ''' finalizing that connection aborts the reader, which can crash the runtime. So the entry is not
    ''' disposed and its connection objects are not finalized: the directory server closes the idle
    ''' connection, and the reader then ends by itself.
    ''' </summary>
    Private Shared Sub LeaveConnectionToServer(ByVal entry As DirectoryEntry)
        ' The walk goes from the entry to its _conn field, then to that object's conn field,
        ' suppressing finalization on each object reached. It stops quietly at the first field
        ' that is absent or holds Nothing. The entry itself is left finalizable.
        Dim connection As Object = entry
        For Each fieldName As String In {"_conn", "conn"}
            Dim field As FieldInfo = connection.GetType().GetField(fieldName, BindingFlags.NonPublic Or BindingFlags.Instance)
            If field Is Nothing Then Return
            connection = field.GetValue(connection)
            If connection Is Nothing Then Return
            GC.SuppressFinalize(connection)
        Next
    End Sub

    ''' <summary>
    ''' Ends an authentication. Granted, the user is kept for Timer1's Tick, which signs him in.
    ''' </summary>
    Private Sub Conclude(ByVal result As AgentResult, ByVal handle As Integer)
        ' The handle is closed first, whatever the result, so the agent keeps no state for a
        ' finished authentication.
        Agent.Close(handle)
        If result = AgentResult.Granted Then
            ' Sign-in does not happen on this postback. The enabled timer posts back, and
            ' Timer1_Tick finds GrantedUser in the session.
            Session("GrantedUser") = Session("SecurIDUser")
            Timer1.Enabled = True
            StatusLabel.Text = "Status: Access Granted"
        Else
            StatusLabel.Text = "Status: Access Denied"
        End If
    End Sub

    Protected Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Dim user As String = CStr(Session("GrantedUser"))
        ' A tick after a denial finds no granted user and renders the page again without
        ' redirecting.
        If user Is Nothing Then Return
        ' The user is removed before redirecting, so a repeated tick cannot sign in twice.
        Session.Remove("GrantedUser")
        ' This issues a non-persistent forms cookie and redirects to ReturnUrl, for example
        ' /home.aspx.
        FormsAuthentication.RedirectFromLoginPage(user, False)
    End Sub

    ''' <summary>
    ''' Invisible controls are not rendered at all. ShowPinControls(False, False) hides both PIN
    ''' sets once a PIN is accepted.
    ''' </summary>
    Private Sub ShowPinControls(ByVal userChooses As Boolean, ByVal systemMakes As Boolean)
        UserGeneratedPin.Visible = userChooses
        SubmitButton.Visible = userChooses
        SystemGeneratedPinLabel.Visible = systemMakes
        GenNewPinButton.Visible = systemMakes
        AcceptButton.Visible = systemMakes
    End Sub

    Protected Sub SubmitButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SubmitButton.Click
        ' Only emptiness is checked here. Every other format check, four to eight digits, is left
        ' to Agent.SetPin, which answers PinRejected.
        If UserGeneratedPin.Text = "" Then
            StatusLabel.Text = "Status: Please enter a new PIN. " & Agent.PinRule
        Else
            SetPin(UserGeneratedPin.Text)
        End If
    End Sub

    Protected Sub GenNewPinButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles GenNewPinButton.Click
        ' Each click replaces the stored generated PIN, so only the last one shown can be
        ' accepted.
        SystemGeneratedPinLabel.Text = PinPrefix & Agent.GeneratePin(CInt(myHandle.Text))
    End Sub

    Protected Sub AcceptButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AcceptButton.Click
        ' The PIN is read back from the label's text as it was last rendered, after the "PIN: "
        ' prefix. The label must keep that prefix exactly.
        SetPin(SystemGeneratedPinLabel.Text.Substring(PinPrefix.Length))
    End Sub

    Private Sub SetPin(ByVal pin As String)
        Dim handle As Integer = CInt(myHandle.Text)
        ' On acceptance the handle is closed and the user must log on again with the new PIN
        ' followed by the token code. On rejection the handle and controls stay, so another PIN
        ' can be tried.
        If Agent.SetPin(handle, pin) = AgentResult.PinAccepted Then
            ShowPinControls(False, False)
            Agent.Close(handle)
            myHandle.Text = ""
            StatusLabel.Text = "Status: PIN accepted. Logon with your new PIN and the next tokencode"
        Else
            StatusLabel.Text = "Status: PIN rejected. " & Agent.PinRule
        End If
    End Sub

End Class
