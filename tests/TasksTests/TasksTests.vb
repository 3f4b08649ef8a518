' Task sync (dorvaNor) as Util.Task_Sync_Function runs it, against the service stand-in, and the RRULE rules it rests on.
Imports System.Data.SQLite
Imports Srv = EvdezaServer.Store

''' <summary>
''' The tests drive the task-sync module's shared globals (bGetRegUserPath, golApp, gEvdezaTicketId,
''' BIZ_SERVERURL and the sync-time fields) directly. They also share one service Store for the
''' whole run, so each test that needs a clean server view uses its own uid. Only the first sync
''' test works as "10001", the default of ServerTasks and CatId.
''' </summary>
Public Class TasksTests
    ''' <summary>
    ''' One GUID-named folder per run, made when the class is first used and shared by every test in
    ''' it. Store files and user folders made here must therefore have names that differ between
    ''' tests; UserDb in particular cannot be given the same name twice.
    ''' </summary>
    Shared ReadOnly Tmp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "taskstests-" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every test.
    ''' DefaultThreadCurrentCulture only covers threads started later, which is why the thread that
    ''' already exists is set on the next line as well.
    ''' </summary>
    Public Sub New()
        ' The task export writes reminder times in the US form the client was made for (Tasks.getAlarmdate).
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("en-US")
        ' This also undoes the de-DE culture that AlarmDateHasEightDigitsInAnyCulture leaves on
        ' the thread, so later tests start in en-US again.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.DefaultThreadCurrentCulture
    End Sub

    ' A fresh Outlook store; returns its Tasks folder.
    Shared Function NewStore(name As String) As MAPIFolder
        ' A profile name with an empty folder list. Writing to a name used before starts that
        ' store over with no items.
        File.WriteAllText(Path.Combine(Tmp, name), "{""Profile"":""Outlook"",""Folders"":[]}")
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", Path.Combine(Tmp, name))
        ' OUTLOOK_STORE is set before this Application is made. Items and subfolders added to the
        ' returned folder land in the store file written above.
        Return New Application().GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderTasks)
    End Function

    ''' <summary>
    ''' Only one user's tasks, without the "deleted" key the service sets on a removed task. After
    ''' milk is marked deleted it therefore drops out of this list.
    ''' </summary>
    Shared Function ServerTasks(Optional uid As String = "10001") As List(Of JObject)
        Return Srv.List("tasks").OfType(Of JObject).Where(Function(t) CStr(t("uid")) = uid AndAlso t("deleted") Is Nothing).ToList()
    End Function

    ''' <summary>
    ''' First throws when the user has no category of that name, so asking before a sync or a test
    ''' has made it fails at once rather than comparing against Nothing.
    ''' </summary>
    Shared Function CatId(name As String, Optional uid As String = "10001") As String
        Return CStr(Srv.List("taskCategories").OfType(Of JObject).First(Function(c) CStr(c("uid")) = uid AndAlso CStr(c("name")) = name)("id"))
    End Function

    ''' <summary>
    ''' Callers hold Srv.Lock. "modified" is now in Unix milliseconds, so the task is newer than any
    ''' earlier sync point. The returned JObject is the one in the service's list, so later edits to
    ''' it (mom, milk) are edits on the server.
    ''' </summary>
    Shared Function ServerTask(summary As String, cat As String, Optional uid As String = "10001") As JObject
        Dim t As New JObject From {{"id", Srv.NewId()}, {"uid", uid}, {"catId", cat}, {"modified", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()},
            {"SUMMARY", summary}, {"STATUS", "1"}, {"PRIORITY", "2"}, {"DTSTART", "20250310T000000"}, {"DUE", "20250311T000000"}}
        Srv.List("tasks").Add(t)
        Return t
    End Function

    ''' <summary>
    ''' Outlook's Items holds only this folder's own tasks, not those of subfolders. That is why the
    ''' root folder can read just "Pay all bills" while Home holds the rest.
    ''' </summary>
    Shared Function Subjects(f As MAPIFolder) As String
        Return String.Join(",", f.Items.Cast(Of TaskItem).Select(Function(i) i.Subject).OrderBy(Function(s) s))
    End Function

    ' A user folder whose database is made as PelviVo's database.createTable makes it (the task tables and the TABLE5 seed),
    ' with any further statements.
    Shared Function UserDb(name As String, ParamArray more As String()) As String
        ' CreateDirectory returns the existing folder if there is one, but the create-table
        ' statements below would then fail on tables that already exist.
        Dim user As String = Directory.CreateDirectory(Path.Combine(Tmp, name)).FullName
        ' The database is named data.zip, yet it is opened as an SQLite file, which Open creates
        ' when it is missing.
        Using c As New SQLiteConnection("Data Source=" & user & "/data.zip")
            c.Open()
            ' The TABLE5 seed rows 1 to 3 go in before the caller's statements, so an extra such
            ' as "update TABLE5 … where AA5=3" finds its row.
            For Each q In {"create table TABLE5(AA5 INTEGER PRIMARY KEY AUTOINCREMENT ,BB5 VARCHAR(30), CC5 VARCHAR(30))",
                           "create table TABLE14(AA14 VARCHAR(70),BB14 VARCHAR(70),CC14 VARCHAR(70),DD14 VARCHAR(10),EE14 VARCHAR(50))",
                           "create table TABLE15(AA15 VARCHAR(70),BB15 VARCHAR(70))",
                           "create table TABLE17(AA17 VARCHAR(70),BB17 VARCHAR(70),CC17 VARCHAR(70),DD17 VARCHAR(70),EE17 VARCHAR(70))",
                           "create table TABLE18(AA18 VARCHAR(70) , BB18 VARCHAR(70) ,CC18 VARCHAR(70),PRIMARY KEY (AA18 , BB18))",
                           "create table TABLE19(AA19 VARCHAR(70) , BB19 VARCHAR(70),CC19 VARCHAR(70))",
                           "insert into TABLE5 values(1,0,0)", "insert into TABLE5 values(2,0,0)", "insert into TABLE5 values(3,0,0)"}.Concat(more)
                Call New SQLiteCommand(q, c).ExecuteNonQuery()
            Next
        End Using
        ' The sync and the module globals take the user's folder, not the database path; code that
        ' needs the database appends data.zip itself.
        Return user
    End Function

    ' A service user of its own (uid) with a session; returns its ticket.
    Shared Function NewTicket(uid As String) As String
        ' A test calling this may be the first in the process to need the service.
        TestServer.Ensure()
        Dim token As String = Guid.NewGuid().ToString("N")
        SyncLock Srv.Lock
            Srv.List("users").Add(New JObject From {{"email", uid & "@example.test"}, {"uid", uid}})
            ' "sessions" maps each token to its uid. This is how the service finds whose data a
            ' ticket reaches.
            Srv.Obj("sessions")(token) = uid
        End SyncLock
        Return token
    End Function

    ' What an earlier sync that did not finish leaves in an exchange file: a longer text whose tail holds a task.
    Shared Sub Leftover(user As String, file As String, task As String)
        ' 80 padding lines of 78 characters each (CRLF, "X-PAD:", 70 x's) put 6,240 characters
        ' before the VTASK. The file is thus longer than what a sync writes, and its stale tail
        ' would outlive any write that did not replace the whole file. The tests check that the
        ' stale task reaches neither side.
        IO.File.WriteAllText(Path.Combine(user, file), "BEGIN:VTODO" & String.Concat(Enumerable.Repeat(vbCrLf & "X-PAD:" & New String("x"c, 70), 80)) &
            vbCrLf & "BEGIN:VTASK" & vbCrLf & task & vbCrLf & "END:VTASK" & vbCrLf & "END:VTODO")
    End Sub

    <Fact>
    Public Sub TaskSyncCarriesTasksBothWaysAndRepeatsCleanly()
        TestServer.Ensure()
        ' A fresh user folder, so the first sync runs with empty mapping tables.
        Dim user As String = UserDb("user")
        Dim token As String = Guid.NewGuid().ToString("N"), mom, milk As JObject
        SyncLock Srv.Lock
            ' Alice's uid "10001" gets a session by hand; no user record is added for it.
            Srv.Obj("sessions")(token) = "10001"
            Srv.List("taskCategories").Add(New JObject From {{"id", Srv.NewId()}, {"uid", "10001"}, {"name", "Home"}})
            mom = ServerTask("Call mom", CatId("Home"))
            milk = ServerTask("Buy milk", CatId("Home"))
            ' All three server tasks carry STATUS "1". Only this one has a completion percentage,
            ' which has to come through as 30.
            ServerTask("Water plants", CatId("Home"))("PERCENT-COMPLETE") = "30"
        End SyncLock
        Dim tasks As MAPIFolder = NewStore("job.json")
        ' A task in the root Tasks folder, which the first sync files under the service's
        ' "default" category.
        Dim bills As TaskItem = tasks.Items.Add(OlItemType.olTaskItem)
        bills.Subject = "Pay bills" : bills.StartDate = #3/3/2025# : bills.DueDate = #3/5/2025#
        ' The DUE date goes up with no time (20250305T000000), while the 9:30 reminder becomes
        ' TRIGGER 20250305T093000.
        bills.ReminderSet = True : bills.ReminderTime = #3/5/2025 9:30:00 AM# : bills.Save()
        ' A task in a subfolder named "Work"; the sync files it under a category of the same name.
        Dim standup As TaskItem = tasks.Folders.Add("Work").Items.Add(OlItemType.olTaskItem)
        standup.Subject = "Standup" : standup.StartDate = #3/3/2025# : standup.DueDate = #3/3/2025#
        ' Only the weekday mask is set. It comes out on the server as
        ' FREQ=WEEKLY;INTERVAL=1;BYDAY=MO.
        standup.GetRecurrencePattern().DayOfWeekMask = OlDaysOfWeek.olMonday : standup.Save()
        ' Each run makes a new taskTimeConvertion and Application, so nothing carries over in
        ' those objects between syncs. Port 8443 is TestServer.Port.
        Dim sync = Sub() Call New taskTimeConvertion().tasktriggerfn(New Application(), token, user, "https://localhost:8443")

        sync()
        ' Single fails if the task was uploaded twice.
        Dim srvBills = ServerTasks().Single(Function(t) CStr(t("SUMMARY")) = "Pay bills")
        Assert.Equal(CatId("default"), CStr(srvBills("catId")))
        Assert.Equal("20250305T000000", CStr(srvBills("DUE")))
        Assert.Equal("20250305T093000", CStr(srvBills("TRIGGER")))
        Dim srvStandup = ServerTasks().Single(Function(t) CStr(t("SUMMARY")) = "Standup")
        Assert.Equal(CatId("Work"), CStr(srvStandup("catId")))
        Assert.Equal("FREQ=WEEKLY;INTERVAL=1;BYDAY=MO", CStr(srvStandup("RRULE")))
        ' The service's Home category becomes a subfolder of Tasks holding the three server tasks.
        Dim home As MAPIFolder = tasks.Folders.Cast(Of MAPIFolder).Single(Function(f) f.Name = "Home")
        Assert.Equal("Buy milk,Call mom,Water plants", Subjects(home))
        ' Since every server task had STATUS "1", whichever task is Items(1) (Outlook collections
        ' start at 1) must be olTaskInProgress.
        Assert.Equal(OlTaskStatus.olTaskInProgress, CType(home.Items(1), TaskItem).Status)
        Assert.Equal(30, home.Items.Cast(Of TaskItem).Single(Function(i) i.Subject = "Water plants").PercentComplete)

        ' Both the whole service data and the Outlook store file are snapshotted. A repeated sync
        ' with nothing changed must leave both unchanged: no duplicates and no rewritten fields.
        Dim before As String = Srv.Data.ToString() & File.ReadAllText(Path.Combine(Tmp, "job.json"))
        sync()
        Assert.Equal(before, Srv.Data.ToString() & File.ReadAllText(Path.Combine(Tmp, "job.json")))

        ' Edits must be later than the sync point, which the client keeps 2 s past the newest change and pushes 2 s further on each sync.
        Threading.Thread.Sleep(5000)
        ' Looked up again by subject, then renamed, so the third sync has to update the existing
        ' server task.
        bills = tasks.Items.Cast(Of TaskItem).Single(Function(i) i.Subject = "Pay bills")
        bills.Subject = "Pay all bills" : bills.Save()
        Dim plants As TaskItem = home.Items.Cast(Of TaskItem).Single(Function(i) i.Subject = "Water plants")
        plants.Subject = "Water all plants" : plants.Save()
        ' Standup is removed in Outlook; the next sync has to remove it from the service.
        tasks.Folders.Cast(Of MAPIFolder).Single(Function(f) f.Name = "Work").Items.Cast(Of TaskItem).Single().Delete()
        SyncLock Srv.Lock
            ' "modified" is moved to now, which puts the server rename past the sync point.
            mom("SUMMARY") = "Call dad" : mom("modified") = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
            ' Milk is deleted on the server by setting "deleted"; the next sync has to remove it
            ' from Outlook's Home folder.
            milk("deleted") = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        End SyncLock
        sync()
        ' Three tasks remain: both renames went through, Standup is gone from the server, and the
        ' deleted Buy milk stays gone.
        Assert.Equal("Call dad,Pay all bills,Water all plants", String.Join(",", ServerTasks().Select(Function(t) CStr(t("SUMMARY"))).OrderBy(Function(s) s)))
        ' The same id shows that the rename updated the server task rather than adding a new one.
        Assert.Equal(CStr(srvBills("id")), CStr(ServerTasks().Single(Function(t) CStr(t("SUMMARY")) = "Pay all bills")("id")))
        Assert.Equal("Call dad,Water all plants", Subjects(home))
        Assert.Equal("Pay all bills", Subjects(tasks))
    End Sub

    ' The RRULE made for a task, and the same pattern again after the importer (taskModUtils.getRRuleValue) has read it back.
    <Theory>
    <InlineData(OlRecurrenceType.olRecursDaily, 2, 5, "", "RRULE:FREQ=DAILY;COUNT=5;INTERVAL=2")>
    <InlineData(OlRecurrenceType.olRecursWeekly, 1, 0, "", "RRULE:FREQ=WEEKLY;INTERVAL=1;BYDAY=MO,WE,FR")>
    <InlineData(OlRecurrenceType.olRecursMonthly, 3, 0, "12/31/2025", "RRULE:FREQ=MONTHLY;UNTIL=20251231;INTERVAL=3;BYMONTHDAY=3")>
    <InlineData(OlRecurrenceType.olRecursYearly, 1, 0, "", "RRULE:FREQ=YEARLY;BYMONTHDAY=3;BYMONTH=3")>
    <InlineData(OlRecurrenceType.olRecursMonthNth, 1, 0, "", "RRULE:FREQ=MONTHLY;INTERVAL=1;BYDAY=MO,WE,FR;BYSETPOS=5")>
    Public Sub RRuleIsMadeAndReadBack(type As OlRecurrenceType, interval As Integer, count As Integer, until As String, rrule As String)
        ' Each case rewrites rules.json, so it starts from an empty store.
        Dim tasks As MAPIFolder = NewStore("rules.json")
        bGetRegUserPath = Tmp
        ' "made" gets its pattern by hand; "read" gets its pattern only from the importer reading
        ' the expected RRULE.
        Dim made As TaskItem = tasks.Items.Add(OlItemType.olTaskItem), read As TaskItem = tasks.Items.Add(OlItemType.olTaskItem)
        ' Monday 3 March 2025 is where the yearly case's BYMONTHDAY=3;BYMONTH=3 and the monthly
        ' case's BYMONTHDAY=3 come from.
        made.StartDate = #3/3/2025# : read.StartDate = #3/3/2025#
        With made.GetRecurrencePattern()
            ' The weekday mask and Instance are set in every case. Only the weekly and month-nth
            ' expectations show them, as BYDAY=MO,WE,FR and, for month-nth, BYSETPOS=5.
            .RecurrenceType = type : .Interval = interval : .DayOfWeekMask = 42 : .Instance = 5
            ' Only the daily case sets a count, which shows up as COUNT=5. Only the monthly case
            ' sets an end date, which shows up as UNTIL=20251231.
            If count > 0 Then .Occurrences = count
            If until <> "" Then .PatternEndDate = CDate(until)
        End With
        Dim recurr As Boolean
        ' recurr is passed by reference and comes back False in all five cases.
        Assert.Equal(rrule, New taskClasses().gen_recur_taskOlItem(made, recurr))
        Assert.False(recurr)
        ' The start date is passed as US-form text, matching the en-US culture the constructor
        ' sets.
        Assert.True(getRRuleValue(rrule, read, "3/3/2025", ""))
        ' Generating again from the imported item must give the same text. This shows that the
        ' importer restores every part the generator writes.
        Assert.Equal(rrule, New taskClasses().gen_recur_taskOlItem(read, recurr))
    End Sub

    ' A sync after an unfinished one (longer exchange files left behind), with a folder name holding "&", for a user
    ' whose default category differs from the one of the user synced before.
    <Fact>
    Public Sub TaskSyncWritesItsFilesAfreshAndKeepsFolderNamesAndUsersApart()
        ' A first user syncs first in a folder of their own. Their state must not leak into the
        ' second user's sync, whose default category has a different id.
        NewStore("other.json")
        Call New taskTimeConvertion().tasktriggerfn(New Application(), NewTicket("10101"), UserDb("other"), "https://localhost:8443")
        Dim token As String = NewTicket("10102"), user As String = UserDb("fresh"), def As String = Srv.NewId()
        SyncLock Srv.Lock
            Srv.List("taskCategories").Add(New JObject From {{"id", def}, {"uid", "10102"}, {"name", "default"}})
            ' A server task in 10102's own default category, which has to come down into the root
            ' Tasks folder.
            ServerTask("Server task", def, "10102")
        End SyncLock
        Dim tasks As MAPIFolder = NewStore("fresh.json")
        Dim rent As TaskItem = tasks.Items.Add(OlItemType.olTaskItem)
        rent.Subject = "Pay rent" : rent.Save()
        ' The "&" has to survive both as the Outlook folder name and as the category name on the
        ' service.
        Dim taxes As TaskItem = tasks.Folders.Add("Bills & Taxes").Items.Add(OlItemType.olTaskItem)
        taxes.Subject = "File taxes" : taxes.Save()
        ' A stale upload naming rent's EntryID with TASKID 0. If it were read, a second task would
        ' be added on the server.
        Leftover(user, "OutlookTask.ics", "TASKID:0" & vbCrLf & "SUMMARY:Stale upload" & vbCrLf & "OUTLOOKID:" & rent.EntryID)
        ' A stale download with an unknown TASKID in the default category. If it were read, "Stale
        ' download" would appear in Outlook.
        Leftover(user, "EvdezaTask.ics", "CATID:" & def & vbCrLf & "TASKID:" & Srv.NewId() & vbCrLf & "SUMMARY:Stale download" & vbCrLf & "STATUS:0" & vbCrLf &
            "PRIORITY:1" & vbCrLf & "DTSTART:45010101" & vbCrLf & "DUE:45010101" & vbCrLf & "LAST-MODIFIED:20250101T000000Z")

        Call New taskTimeConvertion().tasktriggerfn(New Application(), token, user, "https://localhost:8443")
        ' Exactly three tasks: rent is uploaded once and the stale upload never arrives.
        Assert.Equal("File taxes,Pay rent,Server task", String.Join(",", ServerTasks("10102").Select(Function(t) CStr(t("SUMMARY"))).OrderBy(Function(x) x)))
        Assert.Equal(CatId("Bills & Taxes", "10102"), CStr(ServerTasks("10102").Single(Function(t) CStr(t("SUMMARY")) = "File taxes")("catId")))
        ' File taxes sits in its subfolder, so the root holds only rent and the task from the
        ' server; the stale download is absent.
        Assert.Equal("Pay rent,Server task", Subjects(tasks))
    End Sub

    ' Outlook wins a conflict: the task goes back to the service as ModifytaskinEvdeza writes it, over a longer file left behind.
    <Fact>
    Public Sub ModifytaskinEvdezaSendsTheTaskItWrote()
        ' The globals are set as tasktriggerfn would set them, because ModifytaskinEvdeza is
        ' called on its own here.
        gEvdezaTicketId = NewTicket("10103") : bGetRegUserPath = UserDb("modify") : BIZ_SERVERURL = "https://localhost:8443"
        Dim srvTask As JObject
        SyncLock Srv.Lock
            Srv.List("taskCategories").Add(New JObject From {{"id", Srv.NewId()}, {"uid", "10103"}, {"name", "default"}})
            srvTask = ServerTask("Old text", CatId("default", "10103"), "10103")
        End SyncLock
        Dim tasks As MAPIFolder = NewStore("modify.json")
        golApp = New Application()
        Dim item As TaskItem = tasks.Items.Add(OlItemType.olTaskItem)
        ' The two-line body shows how line breaks are sent to the service.
        item.Subject = "New text" : item.Body = "line one" & vbCrLf & "line two" : item.Save()
        Leftover(bGetRegUserPath, "OutlookTask.ics", "TASKID:0" & vbCrLf & "SUMMARY:Stale upload" & vbCrLf & "OUTLOOKID:" & item.EntryID)

        ' The arguments are the Outlook item's EntryID, the category id, the server task id and
        ' the folder's EntryID.
        Assert.True(ModifytaskinEvdeza(item.EntryID, CatId("default", "10103"), CStr(srvTask("id")), tasks.EntryID))
        ' Only one task for 10103, with the new text: the server task was updated, and the stale
        ' upload was not sent.
        Assert.Equal("New text", String.Join(",", ServerTasks("10103").Select(Function(t) CStr(t("SUMMARY")))))
        ' The VB literal holds a backslash and an "n", so the CRLF has to reach the service as
        ' that two-character escape.
        Assert.Equal("line one\nline two", CStr(ServerTasks("10103").Single()("DESCRIPTION")))
    End Sub

    ' Items left in Deleted Items are all removed for good.
    <Fact>
    Public Sub OutlookdeletedItemsEmptiesDeletedItems()
        bGetRegUserPath = Tmp
        Dim tasks As MAPIFolder = NewStore("bin.json")
        golApp = New Application()
        For Each s In {"a", "b", "c"}
            Dim t As TaskItem = tasks.Items.Add(OlItemType.olTaskItem)
            t.Subject = s : t.Save() : t.Delete()
        Next
        OutlookdeletedItems()
        ' Deleted Items is read through a new Application on the same store file.
        Assert.Equal(0, New Application().GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems).Items.Count)
    End Sub

    ' The mapping count tells a first sync; an SQL error reaches the caller as itself.
    <Fact>
    Public Sub MappingCountAndSqlErrors()
        bGetRegUserPath = UserDb("count")
        ' The count comes back as text. "0" on an empty TABLE17 marks a first sync.
        Assert.Equal("0", chkforfirsttaskSync("0"))
        ReadData(bGetRegUserPath & "\data.zip", "insert into TABLE17 values('OL1','T1','F1','OL1','OUTLOOK')")
        ' One mapping row makes the count "1".
        Assert.Equal("1", chkforfirsttaskSync("0"))
        ' UserDb makes no TABLE16, so the query fails, and ReadData lets the SQLiteException reach
        ' the caller instead of returning an empty result.
        Assert.Throws(Of SQLiteException)(Function() ReadData(bGetRegUserPath & "\data.zip", "select AA16 from TABLE16"))
    End Sub

    ' A reminder date is the given date moved by the offset in seconds kept in TABLE3 (DD3).
    <Fact>
    Public Sub ReminderDateAddsTheOffset()
        ' 3,600 seconds is stored in DD3 of the only TABLE3 row.
        bGetRegUserPath = UserDb("offset", "create table TABLE3(AA3 VARCHAR(70),BB3 VARCHAR(70),CC3 VARCHAR(70),DD3 VARCHAR(70))", "insert into TABLE3 values('1','','','3600')")
        ' 9:30 plus 3,600 s gives 10:30 the same day.
        Assert.Equal(#3/5/2025 10:30:00 AM#, getReminderdate(#3/5/2025 9:30:00 AM#))
    End Sub

    ' The reminder in the export: an eight-digit date, also from a day-first 24-hour culture.
    <Fact>
    Public Sub AlarmDateHasEightDigitsInAnyCulture()
        ' In en-US, CStr gives "3/5/2025 9:30:00 AM".
        Assert.Equal("20250305 9:30 AM", getAlarmdate(CStr(#3/5/2025 9:30:00 AM#)))
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        ' In de-DE, CStr gives day-first 24-hour text, yet the result keeps the same yyyyMMdd and
        ' 12-hour form.
        Assert.Equal("20250305 2:30 PM", getAlarmdate(CStr(#3/5/2025 2:30:00 PM#)))
    End Sub

    ' A session that ends when the service time is fetched keeps the service time the sync started from.
    <Fact>
    Public Sub ExpiredSessionKeepsTheServiceTime()
        TestServer.Ensure()
        ' Row 3 of TABLE5 holds a known service time in CC5, which the sync must not overwrite.
        bGetRegUserPath = UserDb("expired", "update TABLE5 set CC5='12345' where AA5=3")
        ' "expired" is a ticket the service has no session for, so its first request ends the
        ' session.
        BIZ_SERVERURL = "https://localhost:8443" : gEvdezaTicketId = "expired" : golApp = New Application()
        IO.File.WriteAllText(Path.Combine(bGetRegUserPath, "EvdezaTask.ics"), "BEGIN:VTODO" & vbCrLf & "END:VTODO")
        ' Loads the user's stored values, including the sync times copied on the next line, as a
        ' sync does before it completes.
        SetUsertaskvalue()
        TmpZohotaskSyncTime = ZohotaskSyncTime : TmpOltaskSyncTime = OltaskSyncTime
        NoTasktoadd = True : oXMLAddnotestozohoHttp = ""
        Using New DialogAnswer(Windows.Forms.DialogResult.OK)  ' the Session Expired notice
            CompleteTasksSync()
        End Using
        ' CC5 still holds 12345 after the session ended partway.
        Assert.Equal("12345", CStr(ReadData(bGetRegUserPath & "\data.zip", "select CC5 from TABLE5 where AA5=3")(0)(0)))
    End Sub
End Class
