' Stand-in for the Evdeza service's calendar endpoints (maps/server.md §3.1 P3, §4); not the real service.
' Data: "calendars" {id,uid,name[,emptied]}, "groups"/"apps" {id,key,name,members[uid]}, "events" {id,calId (own id or group/app key),uid,rid,modified,deleted,ics}.
' Times are server milliseconds (systemTime isMillis=true); each change gets a fresh, strictly later stamp.
Public Module Calendar
    Private Const Api As String = "/outlook/api/private/"
    Private LastStamp As Long

    Public Sub Register()
        Routes(Api & "json/allCalendar") = AddressOf AllCalendar
        Routes(Api & "json/systemTime") = Function(r) If(UserOf(r) Is Nothing, "Session Invalid", CStr(Stamp()))
        Routes(Api & "json/editCalendar") = AddressOf EditCalendar
        Routes(Api & "json/checkCalAvailability") = AddressOf CheckCal
        Routes(Api & "json/deleteCalendar") = AddressOf DeleteCal
        Routes(Api & "getAllCalendarEmptyTime") = AddressOf EmptyTime
        Routes(Api & "getGroupList") = Function(r) Joined(r, "groups", "GROUP_NOT_AVAILABLE")
        Routes(Api & "getAppList") = Function(r) Joined(r, "apps", "{}")
        Routes(Api & "getAppCalendarDetails") = Function(r) Details(r, "apps", r.P("appId"))
        Routes(Api & "getAppEvents") = AddressOf SharedEvents
        For Each g As JObject In Store.List("groups")  ' the group id is part of the path
            Routes(Api & "group/" & CStr(g("id"))) = Function(r) Details(r, "groups", r.Path.Split("/"c)(5))
            Routes(Api & "group/" & CStr(g("id")) & "/events") = AddressOf SharedEvents
        Next
        Routes(Api & "json/icsCalEvents") = AddressOf IcsCalEvents
        Routes(Api & "addCalEvent") = AddressOf AddCalEvent
        Routes(Api & "json/icsAdd") = AddressOf AddCalEvent
        Routes(Api & "json/deleteMultiEvents") = AddressOf DeleteEvents
        Routes(Api & "json/deletedEvents") = AddressOf DeletedEvents
    End Sub

    ' getFldr=myFldr: the user's one default calendar {calId:{CALNAME,ZUID}}; its name from "calendars" if listed there, else the user's name.
    ' getFldr=allFldr: all the user's own calendars {calId:name}.
    Private Function AllCalendar(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        If req.P("getFldr") = "allFldr" Then
            Dim all As New JObject
            For Each c As JObject In Store.List("calendars").OfType(Of JObject).Where(Function(x) Own(u, CStr(x("id"))))
                all(CStr(c("id"))) = CStr(c("name"))
            Next
            Return all.ToString(Newtonsoft.Json.Formatting.None)
        End If
        Dim c0 As JObject = Store.Find("calendars", "id", CStr(u("calId")))
        Dim o As New JObject(New JProperty(CStr(u("calId")), New JObject(New JProperty("CALNAME", CStr(If(c0, u)("name"))), New JProperty("ZUID", CStr(u("uid"))))))
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' A strictly increasing "now" in milliseconds, so a change is always later than the last systemTime answered.
    Private Function Stamp() As Long
        LastStamp = Math.Max(DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), LastStamp + 1)
        Return LastStamp
    End Function

    Private Function Num(ByVal s As String) As Long
        Dim n As Long
        Long.TryParse(s, n)
        Return n
    End Function

    ' The client sends "<key>_GRP" / "<key>_APP" in some calls and the bare key in others.
    Private Function KeyOf(ByVal s As String) As String
        Return s.Split("_"c)(0)
    End Function

    Private Function Own(ByVal u As JObject, ByVal calId As String) As Boolean
        Dim c As JObject = Store.Find("calendars", "id", calId)
        Return c IsNot Nothing AndAlso CStr(c("uid")) = CStr(u("uid"))
    End Function

    ' The group or app whose calendar key is key and that the user belongs to, or Nothing.
    Private Function GroupCal(ByVal u As JObject, ByVal key As String) As JObject
        Return Store.List("groups").Concat(Store.List("apps")).OfType(Of JObject).FirstOrDefault(
            Function(g) CStr(g("key")) = key AndAlso CType(g("members"), JArray).Values(Of String).Contains(CStr(u("uid"))))
    End Function

    Private Function Evs() As List(Of JObject)
        Return Store.List("events").OfType(Of JObject).ToList()
    End Function

    Private Function EditCalendar(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim c As JObject = Store.Find("calendars", "id", req.P("calId"))
        If Not Own(u, req.P("calId")) Then
            c = New JObject(New JProperty("id", Store.NewId()), New JProperty("uid", CStr(u("uid"))))
            Store.List("calendars").Add(c)
        End If
        c("name") = req.P("calName")
        Store.Save()
        Return CStr(c("id"))
    End Function

    Private Function CheckCal(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Return If(If(req.P("calkey") <> "", GroupCal(u, KeyOf(req.P("calkey"))) IsNot Nothing, Own(u, req.P("calid"))), "true", "false")
    End Function

    ' calId: the calendar goes and its events are marked deleted; calkey: the user leaves that group or app calendar.
    Private Function DeleteCal(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        If req.P("calkey") <> "" Then
            Dim g As JObject = GroupCal(u, KeyOf(req.P("calkey")))
            If g Is Nothing Then Return "false"
            CType(g("members"), JArray).Where(Function(m) CStr(m) = CStr(u("uid"))).ToList().ForEach(Sub(m) m.Remove())
        Else
            If Not Own(u, req.P("calId")) Then Return "false"
            Store.Find("calendars", "id", req.P("calId")).Remove()
            For Each e As JObject In Evs().Where(Function(x) CStr(x("calId")) = req.P("calId") AndAlso Not x.Value(Of Boolean)("deleted"))
                e("deleted") = True : e("modified") = Stamp()
            Next
        End If
        Store.Save()
        Return "true"
    End Function

    ' Own calendars whose "emptied" time is after lastSyncTime: {calId:{EMPTY_TIME}}.
    Private Function EmptyTime(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim o As New JObject
        For Each c As JObject In Store.List("calendars").OfType(Of JObject).Where(Function(x) Own(u, CStr(x("id"))) AndAlso Num(CStr(x("emptied"))) > Num(req.P("lastSyncTime")))
            o(CStr(c("id"))) = New JObject(New JProperty("EMPTY_TIME", CStr(c("emptied"))))
        Next
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' The user's groups or apps {id:name}; none gives the given answer.
    Private Function Joined(ByVal req As Request, ByVal kind As String, ByVal none As String) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim o As New JObject
        For Each g As JObject In Store.List(kind).OfType(Of JObject).Where(Function(x) GroupCal(u, CStr(x("key"))) IsNot Nothing)
            o(CStr(g("id"))) = CStr(g("name"))
        Next
        Return If(o.Count = 0, none, o.ToString(Newtonsoft.Json.Formatting.None))
    End Function

    Private Function Details(ByVal req As Request, ByVal kind As String, ByVal id As String) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim g As JObject = Store.Find(kind, "id", id)
        If g Is Nothing OrElse GroupCal(u, CStr(g("key"))) Is Nothing Then Return "{""MSG"":""" & If(kind = "apps", "APP", "GROUP") & "_NOT_AVAILABLE""}"
        Return New JObject(New JProperty("CKEY", CStr(g("key"))), New JProperty("CALNAME", CStr(g("name"))), New JProperty("MSG", "")).ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' Lines of an ICS text, unfolded (a line starting with a space or tab continues the one before).
    Private Function Lines(ByVal text As String) As List(Of String)
        Dim r As New List(Of String)
        For Each l As String In Regex.Split(If(text, ""), "\r\n|\n|\r")
            If (l.StartsWith(" ") OrElse l.StartsWith(vbTab)) AndAlso r.Count > 0 Then r(r.Count - 1) &= l.Substring(1) Else r.Add(l)
        Next
        Return r
    End Function

    ' Value of property name: the text after the colon that ends its name and any parameters (such as TZID); "" when absent.
    Private Function Prop(ByVal ev As List(Of String), ByVal name As String) As String
        Dim l As String = ev.FirstOrDefault(Function(x) x.StartsWith(name & ":") OrElse x.StartsWith(name & ";"))
        Return If(l Is Nothing, "", l.Substring(l.IndexOf(":"c) + 1))
    End Function

    ' The events as ICS for the client's parsers (§4.6): CALID, EVENTID, the stored lines, the server's LAST-MODIFIED; no folding.
    Private Function Ics(ByVal evs As IEnumerable(Of JObject)) As String
        Dim sb As New StringBuilder("BEGIN:VCALENDAR" & vbCrLf & "VERSION:2.0" & vbCrLf & "PRODID:-//Evdeza stand-in//EN")
        For Each e As JObject In evs
            sb.Append(vbCrLf & "BEGIN:VEVENT" & vbCrLf & "CALID:" & CStr(e("calId")) & vbCrLf & "EVENTID:" & CStr(e("id")))
            sb.Append(vbCrLf & "LAST-MODIFIED:" & DateTimeOffset.FromUnixTimeMilliseconds(e.Value(Of Long)("modified")).UtcDateTime.ToString("yyyyMMdd'T'HHmmss'Z'"))
            For Each l As String In Lines(CStr(e("ics")))
                If l <> "" AndAlso Not Regex.IsMatch(l, "^(BEGIN:VEVENT|END:VEVENT|CALID|EVENTID|LAST-MODIFIED)([:;]|$)") Then sb.Append(vbCrLf & l)
            Next
            sb.Append(vbCrLf & "END:VEVENT")
        Next
        Return sb.Append(vbCrLf & "END:VCALENDAR").ToString()
    End Function

    ' Own calendars in calid (and dcalid) changed after modtime.
    Private Function IcsCalEvents(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim ids As List(Of String) = (req.P("calid") & "," & req.P("dcalid")).Split(","c).Where(Function(i) Own(u, i)).ToList()
        Return Ics(Evs().Where(Function(e) Not e.Value(Of Boolean)("deleted") AndAlso ids.Contains(CStr(e("calId"))) AndAlso e.Value(Of Long)("modified") > Num(req.P("modtime"))))
    End Function

    ' Group (group/<id>/events) or app (getAppEvents) calendar calkey, changed after modtime.
    Private Function SharedEvents(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim key As String = KeyOf(req.P("calkey"))
        Return Ics(Evs().Where(Function(e) Not e.Value(Of Boolean)("deleted") AndAlso CStr(e("calId")) = key AndAlso e.Value(Of Long)("modified") > Num(req.P("modtime")) AndAlso GroupCal(u, key) IsNot Nothing))
    End Function

    ' addCalEvent (calid= or calkey=) and icsAdd (the CALID line): upsert each VEVENT, by EVENTID, else by UID and RECURRENCE-ID
    ' in that calendar; an unknown numeric EVENTID is re-created under that id. Answers UID#eventId;...
    Private Function AddCalEvent(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim pairs As New List(Of String)
        Dim ev As List(Of String) = Nothing
        For Each l As String In Lines(req.Body)
            If l = "BEGIN:VEVENT" Then ev = New List(Of String)
            If ev Is Nothing Then Continue For
            ev.Add(l)
            If l <> "END:VEVENT" Then Continue For
            Dim calId As String = If(req.P("calkey") <> "", KeyOf(req.P("calkey")), If(req.P("calid") <> "", req.P("calid"), Prop(ev, "CALID")))
            If Own(u, calId) OrElse GroupCal(u, calId) IsNot Nothing Then
                Dim eid As String = Prop(ev, "EVENTID"), uid As String = Prop(ev, "UID"), rid As String = Prop(ev, "RECURRENCE-ID")
                ' A changed occurrence carries its series' EVENTID: an id match counts only where RECURRENCE-ID agrees.
                Dim byId As JObject = Store.Find("events", "id", eid)
                Dim e As JObject = If(byId IsNot Nothing AndAlso byId.Value(Of String)("rid") = rid, byId, Nothing)
                If e Is Nothing AndAlso uid <> "" Then e = Evs().FirstOrDefault(Function(x) CStr(x("calId")) = calId AndAlso CStr(x("uid")) = uid AndAlso x.Value(Of String)("rid") = rid)
                If e Is Nothing Then
                    e = New JObject(New JProperty("id", If(byId Is Nothing AndAlso eid <> "0" AndAlso Regex.IsMatch(eid, "^\d+$"), eid, Store.NewId())))
                    Store.List("events").Add(e)
                End If
                e("calId") = calId : e("uid") = If(uid = "", CStr(e("id")), uid) : e("rid") = rid
                e("modified") = Stamp() : e("deleted") = False : e("ics") = String.Join(vbCrLf, ev)
                pairs.Add(CStr(e("uid")) & "#" & CStr(e("id")))
            End If
            ev = Nothing
        Next
        Store.Save()
        Return String.Join(";", pairs)
    End Function

    ' eId: event ids or UIDs (a master takes its changed occurrences along); idempotent. Answers the ids deleted,
    ' or with calkey the UIDs (the client removes those mappings by UID).
    Private Function DeleteEvents(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim key As String = KeyOf(req.P("calkey"))
        Dim done As New List(Of String)
        For Each x As String In req.P("eId").Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "")
            For Each e As JObject In Evs().Where(Function(o) (CStr(o("id")) = x OrElse CStr(o("uid")) = x) AndAlso
                                                    If(key = "", Own(u, CStr(o("calId"))) OrElse GroupCal(u, CStr(o("calId"))) IsNot Nothing, CStr(o("calId")) = key))
                For Each d As JObject In Evs().Where(Function(o) o Is e OrElse (e.Value(Of String)("rid") = "" AndAlso CStr(o("calId")) = CStr(e("calId")) AndAlso CStr(o("uid")) = CStr(e("uid"))))
                    If Not d.Value(Of Boolean)("deleted") Then d("deleted") = True : d("modified") = Stamp()
                Next
                Dim r As String = CStr(e(If(key = "", "id", "uid")))
                If Not done.Contains(r) Then done.Add(r)
            Next
        Next
        Store.Save()
        Return String.Join(",", done)
    End Function

    ' Deleted after modTime: own calendars as "id;id", or calendar calkey as {UID:id}.
    Private Function DeletedEvents(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim key As String = KeyOf(req.P("calkey"))
        Dim dels As List(Of JObject) = Evs().Where(Function(e) e.Value(Of Boolean)("deleted") AndAlso e.Value(Of Long)("modified") > Num(req.P("modTime")) AndAlso
                                                       If(key = "", Own(u, CStr(e("calId"))), CStr(e("calId")) = key AndAlso GroupCal(u, key) IsNot Nothing)).ToList()
        If key = "" Then Return String.Join(";", dels.Select(Function(e) CStr(e("id"))))
        Dim o As New JObject
        For Each e As JObject In dels
            o(CStr(e("uid"))) = CStr(e("id"))
        Next
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Module
