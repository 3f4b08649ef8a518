' Stand-in for the Evdeza service's calendar endpoints (maps/server.md §3.1 P3, §4); not the real service.
Public Module Calendar
    Public Sub Register()
        Routes("/outlook/api/private/json/allCalendar") = AddressOf AllCalendar
    End Sub

    ' getFldr=myFldr: the user's one default calendar {calId:{CALNAME,ZUID}}; its name from "calendars" if listed there, else the user's name.
    Private Function AllCalendar(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim c As JObject = Store.Find("calendars", "id", CStr(u("calId")))
        Dim o As New JObject(New JProperty(CStr(u("calId")), New JObject(New JProperty("CALNAME", CStr(If(c, u)("name"))), New JProperty("ZUID", CStr(u("uid"))))))
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Module
