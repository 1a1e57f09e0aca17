''' <summary>
''' Uses the running site as a browser does: keeps its cookies, and posts the form back to its
''' action with every input the page rendered (hidden fields, view state, the handle boxes), as
''' changed by the fields given.
''' </summary>
Public Class Browser
    Public Const PageUrl As String = "http://127.0.0.1:8080/logins/securidad.aspx"

    ''' <summary>
    ''' Redirects are not followed, so a test sees the 302 and its Location. The cookie container
    ''' carries the session cookie between requests, so server session values survive from one post
    ''' to the next.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()})
    Public Url As Uri
    Public Html As String

    Public Function Fetch(ByVal address As Uri) As HttpResponseMessage
        Return Client.GetAsync(address).Result
    End Function

    Public Sub Open(Optional ByVal query As String = "")
        Url = New Uri(PageUrl & query)
        Html = Fetch(Url).EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>
    ''' The fields come in name, value pairs. An odd count throws on fields(i + 1).
    ''' </summary>
    Public Function Post(ParamArray ByVal fields As String()) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)()
        For Each input As Match In Regex.Matches(Html, "<input [^>]*>")
            ' Submit inputs are left out, as a browser posts only the button that was clicked.
            ' That button is named in the fields. Attribute gives "" for a missing attribute.
            If Attribute(input.Value, "type") <> "submit" Then form(Attribute(input.Value, "name")) = Attribute(input.Value, "value")
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        ' The form's action is resolved against the current address, so a relative action works.
        Url = New Uri(Url, Attribute(Regex.Match(Html, "<form [^>]*>").Value, "action"))
        Dim response As HttpResponseMessage = Client.PostAsync(Url, New FormUrlEncodedContent(form)).Result
        Html = response.Content.ReadAsStringAsync().Result
        Return response
    End Function

    Public Function Logon(ByVal user As String, ByVal domain As String, ByVal password As String, ByVal passcode As String,
                          Optional ByVal button As String = "LogonButton") As String
        ' __EVENTTARGET names the link button, as its script postback would.
        Post("__EVENTTARGET", button, "UserID", user, "UserID$context", domain, "Password", password, "Passcode", passcode)
        Return Status
    End Function

    Public ReadOnly Property Status As String
        Get
            Return Regex.Match(Html, "id=""StatusLabel""[^>]*>([^<]*)<").Groups(1).Value
        End Get
    End Property

    Public Function Shows(ByVal id As String) As Boolean
        Return Html.Contains("id=""" & id & """")
    End Function

    Public Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        ' The leading space keeps a name from matching the tail of a longer attribute name.
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function
End Class
