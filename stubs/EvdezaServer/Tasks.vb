' Stand-in for the Evdeza service's tasks endpoint /tasks/SyncOutlookTasks (maps/server.md §7), written from dorvaNor's requests; not the real service.
' Data: "taskCategories" [{id, uid, name}] ("default" made on first use); "tasks" [{id, uid, catId, modified, deleted, and the VTASK
' fields by name: SUMMARY, DESCRIPTION, STATUS, PRIORITY, PERCENT-COMPLETE, DTSTART, DUE, TRIGGER (yyyyMMddTHHmmss), RRULE, ...}]; times in ms since 1970.
Public Module Tasks
    Public Sub Register()
        Routes("/tasks/SyncOutlookTasks") = AddressOf Sync
    End Sub

    Private Function Sync(ByVal req As Request) As String
        Dim u As JObject = UserOf(req, "ticket")
        If u Is Nothing Then Return "Session Invalid"
        Dim uid As String = CStr(u("uid"))
        Dim cats As List(Of JObject) = Store.Mine("taskCategories", uid)
        Dim mine As List(Of JObject) = Store.Mine("tasks", uid)
        Dim live As IEnumerable(Of JObject) = mine.Where(Function(t) t("deleted") Is Nothing)
        Dim cat As JObject = cats.FirstOrDefault(Function(c) CStr(c("id")) = req.P("catId"))
        Dim reply As String = "true"
        Select Case req.P("action")
            Case "isCategoryIdExist"
                Return If(cat Is Nothing, "false", "true")
            Case "getTaskCategories"
                If Not cats.Any(Function(c) CStr(c("name")) = "default") Then cats.Insert(0, NewCategory(uid, "default"))
                reply = String.Concat(cats.Select(Function(c) CStr(c("id")) & "#" & CStr(c("name")) & ","))
            Case "addEditTaskCategory"
                If cat Is Nothing Then cat = NewCategory(uid, "")
                cat("name") = req.P("catNewName")
                reply = CStr(cat("id"))
            Case "deleteTaskCategory"
                If cat IsNot Nothing Then cat.Remove()
                For Each t As JObject In live.Where(Function(x) CStr(x("catId")) = req.P("catId")).ToList()
                    t("deleted") = Millis()
                Next
            Case "deltask"
                For Each t As JObject In live.Where(Function(x) CStr(x("id")) = req.P("taskId")).ToList()
                    t("deleted") = Millis()
                Next
            Case "getDeletedTasks"
                Return String.Join(";", mine.Where(Function(t) t("deleted") IsNot Nothing AndAlso CLng(t("deleted")) > Val(req.P("from"))).Select(Function(t) CStr(t("id"))))
            Case "getTaskICSFile"
                Return TaskText(live.Where(Function(t) CLng(t("modified")) > Val(req.P("dateValue"))))
            Case "getTaskByCate"
                Return TaskText(live.Where(Function(t) req.P("catId").Split(","c).Contains(CStr(t("catId")))))
            Case "addEditTask"
                reply = AddEditTask(req.Body, uid, cats, mine)
            Case Else
                Return "-1"
        End Select
        Store.Save()
        Return reply
    End Function

    Private Function NewCategory(ByVal uid As String, ByVal name As String) As JObject
        Dim c As New JObject(New JProperty("id", Store.NewId()), New JProperty("uid", uid), New JProperty("name", name))
        Store.List("taskCategories").Add(c)
        Return c
    End Function

    ' Upserts each VTASK of the client's upload (TASKID 0 = new) and answers "taskId=OUTLOOKID;" per task.
    Private Function AddEditTask(ByVal body As String, ByVal uid As String, ByVal cats As List(Of JObject), ByVal mine As List(Of JObject)) As String
        Dim reply As String = "", t As JObject = Nothing
        For Each line As String In body.Replace(vbCr, "").Split(ChrW(10))
            Dim i As Integer = line.IndexOf(":"c)
            If line = "BEGIN:VTASK" Then
                t = New JObject()
            ElseIf line = "END:VTASK" AndAlso t IsNot Nothing Then
                Dim old As JObject = mine.FirstOrDefault(Function(x) CStr(x("id")) = CStr(t("TASKID")))
                t.Remove("TASKID")
                Dim cat As JObject = If(cats.FirstOrDefault(Function(c) CStr(c("id")) = CStr(t("CATEGORYID"))), cats.FirstOrDefault(Function(c) CStr(c("name")) = CStr(t("CATEGORIES"))))
                If cat Is Nothing Then cat = If(cats.FirstOrDefault(Function(c) CStr(c("name")) = "default"), NewCategory(uid, "default"))
                t.AddFirst(New JProperty("modified", Millis()))
                t.AddFirst(New JProperty("catId", CStr(cat("id"))))
                t.AddFirst(New JProperty("uid", uid))
                t.AddFirst(New JProperty("id", If(old Is Nothing, Store.NewId(), CStr(old("id")))))
                For Each k As String In {"DTSTART", "DUE", "TRIGGER"}
                    If t(k) IsNot Nothing Then t(k) = IcsDate(CStr(t(k)))
                Next
                If old Is Nothing Then Store.List("tasks").Add(t) Else old.Replace(t)
                reply &= CStr(t("id")) & "=" & CStr(t("OUTLOOKID")) & ";"
                t = Nothing
            ElseIf t IsNot Nothing AndAlso i > 0 AndAlso Not line.StartsWith("BEGIN:") AndAlso Not line.StartsWith("END:") Then
                t(line.Substring(0, i).Split(";"c)(0)) = line.Substring(i + 1)
            End If
        Next
        Return reply
    End Function

    ' A client date ("3/5/2024 10:00:00 AM", or the TRIGGER form "20240305 10:30 AM") as yyyyMMddTHHmmss;
    ' no date ("" or Outlook's 1/1/4501) as 45010101, which the client reads back as "none".
    Private Function IcsDate(ByVal v As String) As String
        Dim d As Date
        If Date.TryParseExact(v, "yyyyMMd h:mm tt", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) OrElse Date.TryParse(v, d) Then
            If d.Year < 4501 Then Return d.ToString("yyyyMMdd\THHmmss")
        End If
        Return If(v.Length = 15, v, "45010101")
    End Function

    ' Fields sent back, with the value for a task that lacks one (Nothing = left out): the client's import needs STATUS, DTSTART and DUE.
    Private ReadOnly Fields As New Dictionary(Of String, String) From {{"SUMMARY", ""}, {"DESCRIPTION", ""}, {"STATUS", "0"}, {"PRIORITY", "1"},
        {"PERCENT-COMPLETE", "0"}, {"DTSTART", "45010101"}, {"DUE", "45010101"}, {"RRULE", Nothing}, {"TRIGGER", Nothing}}

    ' Tasks in the grammar of TasksIcsParser (CATID before TASKID).
    Private Function TaskText(ByVal list As IEnumerable(Of JObject)) As String
        Dim s As New StringBuilder("BEGIN:VTODO")
        For Each t As JObject In list
            s.Append(vbCrLf & "BEGIN:VTASK" & vbCrLf & "CATID:" & CStr(t("catId")) & vbCrLf & "TASKID:" & CStr(t("id")))
            For Each f As KeyValuePair(Of String, String) In Fields
                Dim v As String = If(CStr(t(f.Key)), f.Value)
                If v IsNot Nothing Then s.Append(vbCrLf & If(f.Key = "TRIGGER", "TRIGGER;VALUE=DATE-TIME", f.Key) & ":" & v)
            Next
            s.Append(vbCrLf & "LAST-MODIFIED:" & DateTimeOffset.FromUnixTimeMilliseconds(CLng(t("modified"))).UtcDateTime.ToString("yyyyMMdd\THHmmss\Z") & vbCrLf & "END:VTASK")
        Next
        Return s.Append(vbCrLf & "END:VTODO").ToString()
    End Function
End Module
