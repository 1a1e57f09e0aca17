''' <summary>
''' The sign-in jobs, through the site that ./site test starts, with the trial users of
''' stubs/ldap/data.ldif and stubs/SecurID/securid-users.txt.
''' </summary>
Public Class SignInTests

    <Fact>
    Public Sub OpenShowsTheDialogAndItsResourcesLoad()
        Dim browser As New Browser()
        browser.Open()
        Assert.Equal("Status: Awaiting Login", browser.Status)
        Assert.Contains("<span id=""DialogTitleLabel"">Security Sign In</span>", browser.Html)
        ' The expected text includes a CRLF and the page's exact indentation.
        Assert.Contains("var AuthUserID = '';" & vbCrLf & "        var AuthDisableADUserID = '';", browser.Html)
        Assert.False(browser.Shows("UserGeneratedPin") OrElse browser.Shows("SubmitButton") OrElse browser.Shows("SystemGeneratedPinLabel"))
        Assert.Equal(1, Regex.Matches(browser.Html, "id=""(ShowDomains|HideDomains)"" style=""display:none;""").Count)
        ' Every linked stylesheet, script and image must load with 200.
        For Each link As Match In Regex.Matches(browser.Html, "<(?:link|script|img) [^>]*(?:href|src)=""([^""]+)""")
            Dim address As New Uri(browser.Url, WebUtility.HtmlDecode(link.Groups(1).Value))
            Assert.True(browser.Fetch(address).StatusCode = HttpStatusCode.OK, address.ToString())
        Next
    End Sub

    <Fact>
    Public Sub GrantedUserIsSignedInByTheTick()
        Dim browser As New Browser()
        browser.Open("?ReturnUrl=%2fhome.aspx")
        Assert.Equal("Status: Access Granted", browser.Logon("alice", "CORP", "alice-pw", "1234111111"))
        ' The tick posts Timer1 as event target and gets the sign-in redirect with a forms cookie.
        Dim tick As HttpResponseMessage = browser.Post("__EVENTTARGET", "Timer1")
        Assert.Equal(HttpStatusCode.Found, tick.StatusCode)
        Assert.Equal("/home.aspx", tick.Headers.Location.OriginalString)
        Assert.Contains(tick.Headers.GetValues("Set-Cookie"), Function(cookie) cookie.StartsWith(".MONOAUTH="))
    End Sub

    <Fact>
    Public Sub WrongOrMissingCredentialsAreRefused()
        Dim browser As New Browser()
        browser.Open()
        ' Each logon posts the page returned by the previous one. Once the passcode is present the
        ' password check comes next, then the directory, then the agent.
        Assert.Equal("Status: Please enter your passcode", browser.Logon("alice", "CORP", "alice-pw", ""))
        Assert.Equal("Status: Please enter your password", browser.Logon("alice", "CORP", "", "1234111111"))
        Assert.Equal("Status: Access Denied", browser.Logon("alice", "CORP", "wrong", "1234111111"))
        Assert.Equal("Status: Access Denied", browser.Logon("alice", "CORP", "alice-pw", "1234999999"))
        ' After a denial there is no granted user, so the tick returns the page rather than a
        ' redirect.
        Assert.Equal(HttpStatusCode.OK, browser.Post("__EVENTTARGET", "Timer1").StatusCode)
        Assert.Equal("Status: Access Denied", browser.Status)
    End Sub

    <Fact>
    Public Sub NextTokencodeIsAskedForAndChecked()
        Dim browser As New Browser()
        browser.Open()
        Assert.Contains("next tokencode", browser.Logon("bob", "CORP", "bob-pw", "2345222222"))
        ' LogonButton2 posts from the page whose hidden boxes hold the handle. The password is not
        ' needed, and a wrong code ends the handle.
        Assert.Equal("Status: Access Denied", browser.Logon("bob", "CORP", "", "999999", "LogonButton2"))
        ' Because the handle was consumed, the user must start again from the password.
        Assert.Contains("next tokencode", browser.Logon("bob", "CORP", "bob-pw", "2345222222"))
        Assert.Equal("Status: Access Granted", browser.Logon("bob", "CORP", "", "333333", "LogonButton2"))
    End Sub

    <Fact>
    Public Sub UserChoosesNewPinThenLogsOnWithIt()
        Dim browser As New Browser()
        browser.Open()
        ' In new-PIN mode the passcode is the token code alone, here 444444.
        Assert.StartsWith("Status: New PIN required", browser.Logon("carol", "CORP", "carol-pw", "444444"))
        ' Posting a field named by the button's UniqueID makes the page raise that button's Click.
        browser.Post("SubmitButton", "Submit", "UserGeneratedPin", "")
        Assert.StartsWith("Status: Please enter a new PIN", browser.Status)
        browser.Post("SubmitButton", "Submit", "UserGeneratedPin", "12ab")
        Assert.StartsWith("Status: PIN rejected", browser.Status)
        Assert.True(browser.Shows("SubmitButton"))
        browser.Post("SubmitButton", "Submit", "UserGeneratedPin", "5678")
        Assert.StartsWith("Status: PIN accepted", browser.Status)
        Assert.False(browser.Shows("UserGeneratedPin"))
        ' The new PIN 5678 followed by the token code 444444 gives the passcode 5678444444.
        Assert.Equal("Status: Access Granted", browser.Logon("carol", "CORP", "carol-pw", "5678444444"))
    End Sub

    <Fact>
    Public Sub SystemMakesNewPinThenUserLogsOnWithIt()
        Dim browser As New Browser()
        browser.Open()
        Assert.StartsWith("Status: New PIN required", browser.Logon("dave", "LAB", "dave-pw", "555555"))
        browser.Post("GenNewPinButton", "New PIN")
        ' The six-digit PIN is read from the label as the page rendered it.
        Dim pin As String = Regex.Match(browser.Html, "id=""SystemGeneratedPinLabel""[^>]*>PIN: ([0-9]{6})<").Groups(1).Value
        Assert.NotEqual("", pin)
        ' No PIN is posted: the accept step takes it from the label's kept text.
        browser.Post("AcceptButton", "Accept PIN")
        Assert.StartsWith("Status: PIN accepted", browser.Status)
        Assert.False(browser.Shows("AcceptButton"))
        Assert.Equal("Status: Access Granted", browser.Logon("dave", "LAB", "dave-pw", pin & "555555"))
    End Sub

End Class
