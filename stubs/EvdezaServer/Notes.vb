' Stand-in for the Evdeza service's notes endpoints (maps/server.md §6), not the real service. Data file keys: "noteCategories"
' [{id, uid, name, parent}] (each user gets the category "default"), "notes" [{id, uid, cateId, description as uploaded, modified ms}],
' "deletedNotes" [{id, uid}].
Public Module Notes
    Public Sub Register()
        Routes("/notes/SyncoutlookNotes") = AddressOf SyncNotes
    End Sub

    Private Function AddCategory(ByVal uid As String, ByVal name As String, ByVal parent As String) As JObject
        Dim c As New JObject(New JProperty("id", Store.NewId()), New JProperty("uid", uid), New JProperty("name", name), New JProperty("parent", parent))
        Store.List("noteCategories").Add(c)
        Return c
    End Function

    Private Function SyncNotes(ByVal req As Request) As String
        Dim u As JObject = UserOf(req, "ticket")
        If u Is Nothing Then Return "Session Invalid"
        Dim uid As String = CStr(u("uid")), reply As String = ""
        Dim cats As List(Of JObject) = Mine("noteCategories", uid)
        If cats.Count = 0 Then cats.Add(AddCategory(uid, "default", "0"))
        Dim notes As List(Of JObject) = Mine("notes", uid)
        Select Case req.P("action")
            Case "getCategories"  ' id#name, with a trailing comma
                reply = String.Concat(cats.Select(Function(c) CStr(c("id")) & "#" & CStr(c("name")) & ","))
            Case "checkdeleteCategory"
                reply = If(cats.Any(Function(c) CStr(c("id")) = req.P("catzid")), "true", "false")
            Case "addCate"
                reply = CStr(AddCategory(uid, req.P("catname"), req.P("catzid"))("id"))
            Case "delCate"  ' the category and its notes
                cats.Concat(notes).Where(Function(o) CStr(If(o("cateId"), o("id"))) = req.P("catzid")).ToList().ForEach(Sub(o) o.Remove())
                reply = "true"
            Case "getAllNotes"  ' the notes changed after modtime (0: all), as VNOTE text
                reply = "BEGIN:VJOURNAL" & vbCrLf & String.Concat(notes.Where(Function(n) CLng(n("modified")) > Val(req.P("modtime"))).Select(Function(n) "BEGIN:VNOTE" & vbCrLf & "NOTEID:" & CStr(n("id")) & vbCrLf &
                    "CATEGORYID:" & CStr(n("cateId")) & vbCrLf & "DESCRIPTION:" & CStr(n("description")) & vbCrLf & "LAST-MODIFIED:" &
                    DateTimeOffset.FromUnixTimeMilliseconds(CLng(n("modified"))).LocalDateTime.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf & "END:VNOTE" & vbCrLf)) & "END:VJOURNAL"
            Case "addnote"  ' upserts each VNOTE of the body (NOTEID 0 or unknown: new; no CATEGORYID or 0: default); reply noteId=OUTLOOKID;
                For Each block As String In req.Body.Split({"BEGIN:VNOTE"}, StringSplitOptions.None).Skip(1)
                    Dim f As New Dictionary(Of String, String) From {{"NOTEID", ""}, {"CATEGORYID", "0"}, {"OUTLOOKID", ""}, {"DESCRIPTION", ""}}
                    For Each line As String In block.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(l) l.Contains(":"))
                        f(line.Substring(0, line.IndexOf(":"c))) = line.Substring(line.IndexOf(":"c) + 1)
                    Next
                    Dim n As JObject = notes.FirstOrDefault(Function(o) CStr(o("id")) = f("NOTEID"))
                    If n Is Nothing Then n = New JObject(New JProperty("id", Store.NewId()), New JProperty("uid", uid)) : Store.List("notes").Add(n) : notes.Add(n)
                    n("cateId") = If(f("CATEGORYID") = "0", cats.First(Function(c) CStr(c("name")) = "default")("id"), f("CATEGORYID"))
                    n("description") = f("DESCRIPTION")
                    n("modified") = Millis()
                    reply &= CStr(n("id")) & "=" & f("OUTLOOKID") & ";"
                Next
            Case "delnote"
                notes.Where(Function(n) CStr(n("id")) = req.P("noteId")).ToList().ForEach(Sub(n) n.Remove())
                Store.List("deletedNotes").Add(New JObject(New JProperty("id", req.P("noteId")), New JProperty("uid", uid)))
                reply = "true"
            Case "getDeletedNotes"  ' id;id
                reply = String.Join(";", Mine("deletedNotes", uid).Select(Function(d) CStr(d("id"))))
            Case "ctime"
                reply = CStr(Millis())
        End Select
        Store.Save()
        Return reply
    End Function
End Module
