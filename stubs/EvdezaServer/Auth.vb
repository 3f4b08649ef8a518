' Stand-in for the Evdeza service's sign-in, session, update and report endpoints (maps/server.md §3.1-3.3); not the real service.
Public Module Auth
    Private Const UpdatePath As String = "/download/EvdezaMailSuiteSetup.exe"

    Public Sub Register()
        Routes("/olAuth.do") = AddressOf OlAuth
        Routes("/api/auth/private/json/getAuthToken") = AddressOf GetAuthToken
        Routes("/outlook/api/private/json/logout") = AddressOf Logout
        Routes("/outlook/api/private/json/checkVersion") = AddressOf CheckVersion
        Routes(UpdatePath) = AddressOf Download
        Routes("/outlook/api/private/SendErrorReport") = Function(r) Report(r, "errorObj", False)
        Routes("/outlook/api/private/SendMail") = Function(r) Report(r, "mailObj", True)
        Routes("/outlook/api/private/SendMailError") = Function(r) Report(r, "bcont", True)
    End Sub

    Private Function Result(ByVal o As JObject) As String
        Return New JObject(New JProperty("response", New JObject(New JProperty("result", o)))).ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' The user named by uName, or Nothing; err says why not (unknown user / wrong password).
    Private Function Check(ByVal req As Request, ByRef err As String) As JObject
        Dim u As JObject = Store.List("users").OfType(Of JObject).FirstOrDefault(Function(o) String.Equals(CStr(o("email")), req.P("uName"), StringComparison.OrdinalIgnoreCase))
        If u Is Nothing Then err = "INVALID_CREDENTIALS" : Return Nothing
        If CStr(u("password")) <> req.P("pWord") Then err = "INVALID_PASSWORD" : Return Nothing
        Return u
    End Function

    Private Function OlAuth(ByVal req As Request) As String
        Dim err As String = ""
        Dim u As JObject = Check(req, err)
        If u Is Nothing Then Return Result(New JObject(New JProperty("error", err)))
        Return Result(New JObject(New JProperty("UID", CStr(u("uid"))), New JProperty("Version", "11")))
    End Function

    Private Function GetAuthToken(ByVal req As Request) As String
        Dim err As String = ""
        Dim u As JObject = Check(req, err)
        If u Is Nothing Then Return Result(New JObject(New JProperty("ERROR", err)))
        Dim token As String = Guid.NewGuid().ToString("N")
        Store.Obj("sessions")(token) = CStr(u("uid"))
        Store.Save()
        Return Result(New JObject(New JProperty("AUTHTOKEN", token), New JProperty("UID", CStr(u("uid")))))
    End Function

    Private Function Logout(ByVal req As Request) As String
        If UserOf(req) Is Nothing Then Return "Session Invalid"
        Store.Obj("sessions").Remove(req.P("authtoken"))
        Store.Save()
        Return "Success"
    End Function

    ' Data "version": {"version":"4","type":"...","file":"<file beside the data file>"}; {} = no update.
    Private Function CheckVersion(ByVal req As Request) As String
        If UserOf(req) Is Nothing Then Return "Session Invalid"
        Dim v As JObject = Store.Obj("version")
        Dim mine As String = If(req.P("oldVersion") = "", "3", req.P("oldVersion"))
        Dim r As New JObject(New JProperty("isUpdAvailable", False), New JProperty("Version", mine))
        If v("version") IsNot Nothing AndAlso Val(CStr(v("version"))) > Val(mine) Then
            r = New JObject(New JProperty("isUpdAvailable", True), New JProperty("Version", CStr(v("version"))),
                            New JProperty("Type", CStr(If(v("type"), "Update"))), New JProperty("URL", "https://" & req.Host & UpdatePath))
        End If
        Return r.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Function Download(ByVal req As Request) As String
        req.Bytes = File.ReadAllBytes(Path.Combine(Store.Folder(), CStr(Store.Obj("version")("file"))))
        Return Nothing
    End Function

    ' Records the raw report text; SendErrorReport also comes without a session (001 sends an empty token).
    Private Function Report(ByVal req As Request, ByVal name As String, ByVal needSession As Boolean) As String
        Dim u As JObject = UserOf(req)
        If needSession AndAlso u Is Nothing Then Return "Session Invalid"
        Store.List("reports").Add(New JObject(New JProperty("kind", req.Path.Substring(req.Path.LastIndexOf("/"c) + 1)),
            New JProperty("uid", If(u Is Nothing, "", CStr(u("uid")))), New JProperty("time", DateTime.UtcNow.ToString("o")), New JProperty("text", req.Raw(name))))
        Store.Save()
        Return "Success"
    End Function
End Module
