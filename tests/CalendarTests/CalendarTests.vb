' Calendar jobs through CalendarPart.CalendarMain as PelviVo calls it (Util.ShowCalendarList, SyncForm, trayIcon),
' against the Outlook stand-in (one store file per user) and the Evdeza service stand-in (one new user per test).
Public Class CalendarTests
    ''' <summary>
    ''' Shared Outlook application used by every test; NewUser re-points OUTLOOK_STORE at the new
    ''' user's store file before the tests reach Outlook through this object.
    ''' </summary>
    Shared ReadOnly Ol As New Outlook.Application
    ''' <summary>
    ''' Counter shared by NewUser and NewApp. Each NewUser adds one, so the third user gets uid
    ''' "77003" and calendar id "78003", and ids never repeat within one run.
    ''' </summary>
    Shared N As Integer
    ''' <summary>
    ''' Set once in the type initializer from the first group listing of the process, and read by
    ''' the first test.
    ''' </summary>
    Shared ReadOnly NoGroups As String

    ''' <summary>
    ''' One signed-in user: its server ids and session token, its data folder, its own CalendarMain,
    ''' and the app list returned when it was created.
    ''' </summary>
    Class User
        Public Uid, CalId, Token, Folder As String
        Public Cm As New CalendarPart.CalendarMain(New JsonObject)
        Public Apps As Object
    End Class

    ''' <summary>
    ''' Runs once, before the class is first used, so the server and the shared settings database
    ''' exist before any test.
    ''' </summary>
    Shared Sub New()
        TestServer.Ensure()
        ' Creates the three settings tables if absent and resets TABLE4 to a single row with the
        ' local time zone id in AA4 and BB4, so repeated runs never pile up rows.
        Sql(Path.Combine(Application.StartupPath, "data", "PrfDetails.zip"), "create table if not exists TABLE1(AA1 VARCHAR(70),BB1 VARCHAR(70),CC1 VARCHAR(70),DD1 VARCHAR(70),EE1 VARCHAR(70))",
            "create table if not exists TABLE2(AA2 VARCHAR(70),BB2 VARCHAR(70),CC2 VARCHAR(70),DD2 VARCHAR(70),EE2 VARCHAR(70))",
            "create table if not exists TABLE4(AA4 VARCHAR(70),BB4 VARCHAR(70),CC4 VARCHAR(70),DD4 VARCHAR(70))",
            "delete from TABLE4", "insert into TABLE4(AA4,BB4) values('" & TimeZoneInfo.Local.Id & "','" & TimeZoneInfo.Local.Id & "')")
        ' The first listing in the process, by a user in no group (the group list is kept for the process).
        NoGroups = NewUser(False).Cm.getGroupCalList().ToString()
    End Sub

    ''' <summary>
    ''' Runs the statements in order on one SQLite connection to the given file. The folder is
    ''' created first because SQLite creates a missing file but not its directory. There is no
    ''' transaction, so a failing statement throws and leaves the earlier ones applied.
    ''' </summary>
    Shared Sub Sql(file As String, ParamArray qs() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using c As New SQLiteConnection("Data Source=" & file & ";")
            c.Open()
            For Each q In qs
                Dim cmd = c.CreateCommand() : cmd.CommandText = q : cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ' A signed-in user as PelviVo leaves it: server account, session, user database (PelviVo's tables), own Outlook store; then getAppCalList.
    Shared Function NewUser(member As Boolean) As User
        ' Bumped before building ids, so this user's ids use the new value.
        N += 1
        ' Token is 32 hex digits with no dashes (Guid format "N").
        Dim u As New User With {.Uid = "7700" & N, .CalId = "7800" & N, .Token = Guid.NewGuid().ToString("N")}
        ' Every store edit takes the same lock that the other helpers take before reading or
        ' writing the server store.
        SyncLock EvdezaServer.Store.Lock
            EvdezaServer.Store.List("users").Add(New JObject(New JProperty("email", u.Uid & "@example.test"), New JProperty("password", "p"), New JProperty("uid", u.Uid), New JProperty("name", "U" & N), New JProperty("calId", u.CalId)))
            EvdezaServer.Store.List("calendars").Add(New JObject(New JProperty("id", u.CalId), New JProperty("uid", u.Uid), New JProperty("name", "U" & N)))
            ' Maps the session token to this uid.
            EvdezaServer.Store.Obj("sessions")(u.Token) = u.Uid
            ' With member True, the uid joins every group and every app now in the store,
            ' including apps that NewApp added earlier. Otherwise the loop runs over an empty
            ' array.
            For Each g As JObject In If(member, EvdezaServer.Store.List("groups").Concat(EvdezaServer.Store.List("apps")), {})
                CType(g("members"), JArray).Add(u.Uid)
            Next
            ' Persists the store after the user, calendar, session and memberships are added.
            EvdezaServer.Store.Save()
        End SyncLock
        Dim dir = Path.Combine(Path.GetTempPath(), "caltest", u.Uid)
        ' Removes a folder left by an earlier run with the same uid. The CREATE TABLE statements
        ' below have no IF NOT EXISTS and would fail on an old file.
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        ' Builds the user database from scratch. TABLE5 starts with the single row (1, 0, 0).
        Sql(Path.Combine(dir, "data.zip"), "create table TABLE1(AA1 VARCHAR(70), BB1 VARCHAR(70), CC1 VARCHAR(70))",
            "create table TABLE2(AA2 VARCHAR(70),BB2 VARCHAR(70),CC2 VARCHAR(70),DD2 VARCHAR(70),EE2 VARCHAR(70))",
            "create table TABLE4(AA4 VARCHAR(70) , BB4 VARCHAR(70) ,CC4 VARCHAR(70),PRIMARY KEY (AA4 , BB4))",
            "create table TABLE5(AA5 INTEGER PRIMARY KEY AUTOINCREMENT ,BB5 VARCHAR(30), CC5 VARCHAR(30))", "insert into TABLE5 values(1,0,0)",
            "create table TABLE7(AA7 VARCHAR(70),BB7 VARCHAR(70),CC7 VARCHAR(70),DD7 VARCHAR(10),EE7 VARCHAR(50),FF7 VARCHAR(50),GG7 VARCHAR(50))",
            "create table TABLE8(AA8 VARCHAR(70) ,BB8 VARCHAR(70),CC8 VARCHAR(70),DD8 VARCHAR(70),EE8 VARCHAR(50))",
            "create table TABLE21(AA21 VARCHAR(70) , BB21 VARCHAR(70),CC21 VARCHAR(70),DD21 VARCHAR(70))")
        Dim store = Path.Combine(Path.GetTempPath(), "olstore-" & u.Uid & ".json")
        ' Empty store with no folders, so each user starts with a bare default calendar.
        File.WriteAllText(store, "{""Profile"":""Outlook"",""Version"":""16.0"",""ProductCode"":""P"",""Folders"":[]}")
        ' RDOSession.Profiles reads its profile through this variable. The closed-Outlook test
        ' points the same variable at a missing file, which shows it is read again on every sync.
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", store)
        u.Folder = dir
        ' Lists app calendars as the user is created. The result is kept in Apps, from which the
        ' first test reads the name under "41001".
        u.Apps = u.Cm.getAppCalList(Ol, u.Token, u.Folder, "https://localhost:" & TestServer.Port, u.Uid)
        Return u
    End Function

    ''' <summary>
    ''' With no name, returns the default calendar. Otherwise returns its direct subfolder of that
    ''' name, or Nothing when there is none; the removal test relies on that Nothing.
    ''' </summary>
    Shared Function Cal(Optional name As String = Nothing) As Outlook.MAPIFolder
        Dim c = Ol.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        Return If(name Is Nothing, c, c.Folders.Cast(Of Outlook.MAPIFolder).FirstOrDefault(Function(f) f.Name = name))
    End Function

    ''' <summary>
    ''' Treats every item in the folder as an appointment and copies them into a list, so callers
    ''' can delete or edit while iterating.
    ''' </summary>
    Shared Function Appts(f As Outlook.MAPIFolder) As List(Of Outlook.AppointmentItem)
        Return f.Items.Cast(Of Outlook.AppointmentItem).ToList()
    End Function

    ''' <summary>
    ''' Sorted subjects joined by "|", for example "AllDay|Daily|FromServer|Plain", so asserts do
    ''' not depend on item order. An empty folder gives "".
    ''' </summary>
    Shared Function Subjects(f As Outlook.MAPIFolder) As String
        Return String.Join("|", Appts(f).Select(Function(a) a.Subject).OrderBy(Function(s) s))
    End Function

    ' The sync stores the latest Outlook change plus one second; the stand-in moves an item's time on by a second
    ' for each save within one second, so a sync can leave that mark some seconds ahead of the clock.
    Shared Sub WaitPastLastChange(f As Outlook.MAPIFolder)
        ' Max throws on an empty folder, so call this only where items exist. If the last change
        ' was 10:00:05, the loop sleeps in 200 ms steps until 10:00:07.1.
        Dim last As Date = Appts(f).Max(Function(a) a.LastModificationTime)
        Do While Date.Now < last.AddSeconds(2.1)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>
    ''' End is one hour after Start, or one day later for all-day items. The item is saved once
    ''' here, and callers that add a recurrence pattern save it again.
    ''' </summary>
    Shared Function NewAppt(f As Outlook.MAPIFolder, subject As String, start As Date, Optional allDay As Boolean = False) As Outlook.AppointmentItem
        Dim a As Outlook.AppointmentItem = f.Items.Add("IPM.Appointment")
        a.Subject = subject : a.Start = start : a.End = If(allDay, start.AddDays(1), start.AddHours(1)) : a.AllDayEvent = allDay
        a.Save()
        Return a
    End Function

    ' Live server events of a calendar (own calendar id or group/app key), as "SUMMARY" texts joined in order.
    Shared Function ServerSubjects(calId As String) As String
        ' An empty "rid" keeps only master events, not exceptions, and deleted ones are skipped.
        ' An event with no SUMMARY line counts as "".
        SyncLock EvdezaServer.Store.Lock
            Return String.Join("|", EvdezaServer.Store.List("events").OfType(Of JObject).Where(Function(e) CStr(e("calId")) = calId AndAlso Not e.Value(Of Boolean)("deleted") AndAlso e.Value(Of String)("rid") = "") _
                .Select(Function(e) Text.RegularExpressions.Regex.Match(CStr(e("ics")), "SUMMARY:([^\r\n]*)").Groups(1).Value).OrderBy(Function(s) s))
        End SyncLock
    End Function

    ' Adds or changes (same uid) an event on the server as its web side would, stamped now.
    Shared Sub ServerEvent(calId As String, uid As String, lines As String, Optional deleted As Boolean = False)
        ' The 20 ms pause makes each "modified" stamp later than one written by a call just
        ' before.
        Threading.Thread.Sleep(20)
        SyncLock EvdezaServer.Store.Lock
            ' An event is found by uid and calendar together, so the same uid in another calendar
            ' is a separate event.
            Dim e = EvdezaServer.Store.List("events").OfType(Of JObject).FirstOrDefault(Function(x) CStr(x("uid")) = uid AndAlso CStr(x("calId")) = calId)
            If e Is Nothing Then
                ' A new event gets a fresh store id and an empty rid, so ServerSubjects counts it
                ' as a master event.
                e = New JObject(New JProperty("id", EvdezaServer.Store.NewId()), New JProperty("calId", calId), New JProperty("uid", uid), New JProperty("rid", ""))
                EvdezaServer.Store.List("events").Add(e)
            End If
            ' Empty lines leave the stored ics untouched, which is how the tests mark an existing
            ' event deleted without rewriting it.
            If lines <> "" Then e("ics") = "BEGIN:VEVENT" & vbCrLf & lines & vbCrLf & "UID:" & uid & vbCrLf & "END:VEVENT"
            ' Every call sets the deleted flag and stamps the current UTC time in milliseconds.
            e("deleted") = deleted : e("modified") = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
            EvdezaServer.Store.Save()
        End SyncLock
    End Sub

    <Fact>
    Public Sub CalendarListAndTickingAreStored()
        ' A user in no group gets the literal "GROUP_NOT_AVAILABLE" text rather than a JSON map.
        Assert.Equal("GROUP_NOT_AVAILABLE", NoGroups)
        Dim u = NewUser(True)
        ' Jayrock parses the returned JSON text into a dictionary keyed by calendar key.
        Assert.Equal("Support Desk", CType(Jayrock.Json.Conversion.JsonConvert.Import(u.Apps.ToString()), IDictionary)("41001"))
        Assert.Equal("Project Team", CType(Jayrock.Json.Conversion.JsonConvert.Import(u.Cm.getGroupCalList().ToString()), IDictionary)("40001"))
        ' The first check of a calendar answers "NEW" and records it. The next check answers its
        ' stored tick, "0".
        Assert.Equal("NEW", u.Cm.ischeckedInGroupMapping("41001", "Support Desk", True))
        Assert.Equal("0", u.Cm.ischeckedInGroupMapping("41001", "Support Desk", True))
        Assert.Equal("NEW", u.Cm.ischeckedInGroupMapping("40001", "Project Team", False))
        ' App calendars are stored under key plus "_APP" and group calendars under key plus
        ' "_GRP"; "1" ticks the calendar.
        u.Cm.updateGrpDB("41001_APP", "1")
        Assert.Equal("1", u.Cm.ischeckedInGroupMapping("41001", "Support Desk", True))
        Dim sel = u.Cm.getGroupsInDB()
        ' getGroupsInDB returns only ticked calendars, as key to name, so unticking empties it
        ' again.
        Assert.Equal(1, sel.Count)
        Assert.Equal("Support Desk", sel("41001_APP"))
        u.Cm.updateGrpDB("41001_APP", "0")
        Assert.Equal(0, u.Cm.getGroupsInDB().Count)
    End Sub

    <Fact>
    Public Sub DefaultCalendarSyncsBothWays()
        Dim u = NewUser(False)
        Dim d As Date = Date.Today.AddDays(3)
        NewAppt(Cal(), "Plain", d.AddHours(10))
        NewAppt(Cal(), "AllDay", d, True)
        Dim w = NewAppt(Cal(), "Daily", d.AddDays(1).AddHours(9))
        ' Four daily occurrences from d+1 at 09:00. Deleting the one on d+2, the second, must
        ' produce exactly one EXDATE.
        Dim p = w.GetRecurrencePattern() : p.RecurrenceType = Outlook.OlRecurrenceType.olRecursDaily : p.Occurrences = 4
        w.Save()
        w.GetRecurrencePattern().GetOccurrence(d.AddDays(2).AddHours(9)).Delete()
        ' A server-only event on d+5 from 08:00 to 09:00 UTC, to check the download direction.
        ServerEvent(u.CalId, "srv-a-" & u.Uid, "DTSTART:" & d.AddDays(5).ToString("yyyyMMdd") & "T080000Z" & vbCrLf & "DTEND:" & d.AddDays(5).ToString("yyyyMMdd") & "T090000Z" & vbCrLf & "SUMMARY:FromServer")
        ' The first sync must both upload the three Outlook items and bring down the server event.
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.Equal("AllDay|Daily|FromServer|Plain", ServerSubjects(u.CalId))
        Assert.Equal("AllDay|Daily|FromServer|Plain", Subjects(Cal()))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(ServerIcs(u.CalId, "Daily"), "EXDATE").Count)
        ' A second sync with no changes must leave both sides exactly as they are, so nothing is
        ' duplicated.
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.Equal("AllDay|Daily|FromServer|Plain", ServerSubjects(u.CalId))
        Assert.Equal("AllDay|Daily|FromServer|Plain", Subjects(Cal()))
        ' Edits and deletes on both sides.
        WaitPastLastChange(Cal())
        ' Local edit and delete, made after the wait so their times fall past the mark stored by
        ' the last sync.
        Dim plain = Appts(Cal()).First(Function(a) a.Subject = "Plain") : plain.Subject = "Plain edited" : plain.Save()
        Appts(Cal()).First(Function(a) a.Subject = "AllDay").Delete()
        ' The same uid, so this changes the existing server event instead of adding one.
        ServerEvent(u.CalId, "srv-a-" & u.Uid, "DTSTART:" & d.AddDays(5).ToString("yyyyMMdd") & "T080000Z" & vbCrLf & "DTEND:" & d.AddDays(5).ToString("yyyyMMdd") & "T090000Z" & vbCrLf & "SUMMARY:FromServer edited")
        ' The lookup and ServerEvent both take the store lock. This works because a thread may
        ' re-enter a SyncLock it already holds.
        SyncLock EvdezaServer.Store.Lock
            ' Finds the uid the client gave the uploaded Daily series, then marks that event
            ' deleted without new text.
            ServerEvent(u.CalId, CStr(EvdezaServer.Store.List("events").OfType(Of JObject).First(Function(e) CStr(e("calId")) = u.CalId AndAlso CStr(e("ics")).Contains("SUMMARY:Daily"))("uid")), "", True)
        End SyncLock
        ' One sync must carry all four changes: an Outlook edit and delete, and a server edit and
        ' delete.
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.Equal("FromServer edited|Plain edited", ServerSubjects(u.CalId))
        Assert.Equal("FromServer edited|Plain edited", Subjects(Cal()))
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.Equal("FromServer edited|Plain edited", ServerSubjects(u.CalId))
        Assert.Equal("FromServer edited|Plain edited", Subjects(Cal()))
    End Sub

    ''' <summary>
    ''' Raw ics of the first event in the calendar whose text contains the summary. First throws
    ''' when none matches.
    ''' </summary>
    Shared Function ServerIcs(calId As String, summary As String) As String
        SyncLock EvdezaServer.Store.Lock
            Return CStr(EvdezaServer.Store.List("events").OfType(Of JObject).First(Function(e) CStr(e("calId")) = calId AndAlso CStr(e("ics")).Contains("SUMMARY:" & summary))("ics"))
        End SyncLock
    End Function

    <Fact>
    Public Sub OutlookClosedEndsOnOutlookClosedPath()
        Dim u = NewUser(False)
        ' Set after NewUser, so the user's data is in place and only the store file is gone. The
        ' sync must report OUTLOOK_CLOSED instead of throwing.
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", Path.Combine(Path.GetTempPath(), "no-such-store.json"))
        Dim r = u.Cm.mainfun()
        Assert.Equal("FAILURE", r("RESULT"))
        Assert.Equal("OUTLOOK_CLOSED", r("MSG"))
    End Sub

    ' ICS import rules: a date-only DTEND makes an all-day item; RRULE with EXDATE makes a series without that day.
    <Fact>
    Public Sub ServerAllDayAndRecurringEventsImport()
        Dim u = NewUser(False)
        ' A date-only DTSTART and DTEND one day apart.
        ServerEvent(u.CalId, "srv-d-" & u.Uid, "DTSTART;VALUE=DATE:20270210" & vbCrLf & "DTEND;VALUE=DATE:20270211" & vbCrLf & "SUMMARY:Holiday")
        ' Five daily occurrences from 1 Mar 2027 09:00 UTC, with 3 Mar excluded.
        ServerEvent(u.CalId, "srv-r-" & u.Uid, "DTSTART:20270301T090000Z" & vbCrLf & "DTEND:20270301T093000Z" & vbCrLf & "SUMMARY:Standup" & vbCrLf & "RRULE:FREQ=DAILY;COUNT=5" & vbCrLf & "EXDATE:20270303")
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Dim hol = Appts(Cal()).Single(Function(a) a.Subject = "Holiday")
        Assert.True(hol.AllDayEvent)
        Assert.Equal(#2/10/2027#, hol.Start.Date)
        ' The all-day End is midnight at the start of the next day, matching the date-only DTEND.
        Assert.Equal(#2/11/2027#, hol.End)
        Dim st = Appts(Cal()).Single(Function(a) a.Subject = "Standup")
        Assert.True(st.IsRecurring)
        Assert.Equal(Outlook.OlRecurrenceType.olRecursDaily, st.GetRecurrencePattern().RecurrenceType)
        ' The count stays 5 even though one day is excluded.
        Assert.Equal(5, st.GetRecurrencePattern().Occurrences)
        Dim start As Date = st.Start
        ' The occurrence on 2 Mar must exist; GetOccurrence throws if it does not.
        st.GetRecurrencePattern().GetOccurrence(start.AddDays(1))
        ' 3 Mar is the excluded day, so asking for it must throw.
        Assert.ThrowsAny(Of Exception)(Sub() st.GetRecurrencePattern().GetOccurrence(start.AddDays(2)))
        Assert.Equal("Holiday|Standup", Subjects(Cal()))
    End Sub

    ' A moved occurrence goes up with its series' EVENTID and a RECURRENCE-ID; the series stays a series.
    <Fact>
    Public Sub SeriesWithMovedOccurrenceKeepsItsRuleOnServer()
        Dim u = NewUser(False)
        Dim d As Date = Date.Today.AddDays(7).AddHours(9)
        Dim w = NewAppt(Cal(), "Weekly standup", d)
        Dim p = w.GetRecurrencePattern() : p.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly : p.Occurrences = 5
        w.Save()
        ' The second weekly occurrence is moved one day later, which makes it an exception of the
        ' series.
        Dim o = w.GetRecurrencePattern().GetOccurrence(d.AddDays(7)) : o.Start = d.AddDays(8) : o.End = d.AddDays(8).AddHours(1) : o.Save()
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        ' A second sync must not split the series or upload the moved day as a separate master
        ' event.
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.Equal("Weekly standup", ServerSubjects(u.CalId))
        Assert.Contains("RRULE:", ServerIcs(u.CalId, "Weekly standup"))
    End Sub

    <Fact>
    Public Sub TimedSeriesEditedInOutlookKeepsItsTimeOnServer()
        Dim u = NewUser(False)
        ' 19.5 hours after midnight is 19:30 local time.
        Dim w = NewAppt(Cal(), "Book club", Date.Today.AddDays(7).AddHours(19.5))
        Dim p = w.GetRecurrencePattern() : p.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly : p.Occurrences = 2
        w.Save()
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        ' The wait makes the location edit count as a change after the first sync.
        WaitPastLastChange(Cal())
        w = Appts(Cal()).Single() : w.Location = "Library" : w.Save()
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.Contains("LOCATION:Library", ServerIcs(u.CalId, "Book club"))
        ' The pattern allows parameters such as TZID before the colon, but requires a 19:30:00
        ' start, so the edit must not shift the series' time.
        Assert.Matches("DTSTART[^:\r\n]*:\d{8}T193000", ServerIcs(u.CalId, "Book club"))
    End Sub

    ' Per-row Sync / Sync All / auto-sync for each ticked calendar: GroupCalendarAvailability, then GroupEventSync.
    Shared Function SyncTicked(u As User) As String
        ' For each ticked key, builds text such as "40001_GRP:TrueTrueTrue:SUCCESS". The event
        ' sync runs only when availability allows it, and the results are joined with spaces.
        Dim r As String = ""
        For Each key As String In u.Cm.getGroupsInDB().Keys
            Dim av = u.Cm.GroupCalendarAvailability(key)
            r &= key & ":" & av("GrpInEvdeza") & av("GrpInOutlook") & av("GrpEventSync")
            ' Availability values arrive as text such as "True", which CBool converts.
            If CBool(av("GrpEventSync")) Then r &= ":" & u.Cm.GroupEventSync(key)("RESULT")
            r &= " "
        Next
        Return r.Trim()
    End Function

    <Fact>
    Public Sub GroupAndAppCalendarsSyncBothWays()
        Dim u = NewUser(True)
        u.Cm.getGroupCalList()
        ' Each calendar is first registered by ischeckedInGroupMapping, then ticked.
        u.Cm.ischeckedInGroupMapping("40001", "Project Team", False) : u.Cm.updateGrpDB("40001_GRP", "1")
        u.Cm.ischeckedInGroupMapping("41001", "Support Desk", True) : u.Cm.updateGrpDB("41001_APP", "1")
        ' The pieces are sorted so the assert does not depend on the order getGroupsInDB returns
        ' keys.
        Assert.Equal("40001_GRP:TrueTrueTrue:SUCCESS 41001_APP:TrueTrueTrue:SUCCESS", String.Join(" ", SyncTicked(u).Split(" "c).OrderBy(Function(s) s)))
        Assert.Equal("Team planning", Subjects(Cal("Project Team")))
        Assert.Equal("Support rota", Subjects(Cal("Support Desk")))
        Assert.Equal(#1/8/2027#, Appts(Cal("Support Desk")).Single().End)
        ' Waiting on one folder is enough here because both folders were filled by the same sync.
        WaitPastLastChange(Cal("Project Team"))
        NewAppt(Cal("Project Team"), "Grp from Outlook", Date.Today.AddDays(4).AddHours(14))
        NewAppt(Cal("Support Desk"), "App from Outlook", Date.Today.AddDays(4).AddHours(15))
        ' Return value ignored; the asserts below check both servers and folders.
        SyncTicked(u)
        Assert.Equal("Grp from Outlook|Team planning", ServerSubjects("40001"))
        Assert.Equal("App from Outlook|Support rota", ServerSubjects("41001"))
        Assert.Equal("Grp from Outlook|Team planning", Subjects(Cal("Project Team")))
        ' Deletes both ways, then nothing doubles on a further sync.
        Appts(Cal("Project Team")).First(Function(a) a.Subject = "Team planning").Delete()
        ' Marks the server event with uid "evd-50002" in calendar "41001" as deleted.
        ServerEvent("41001", "evd-50002", "", True)
        SyncTicked(u)
        ' A second run must neither bring back the deleted events nor double the others.
        SyncTicked(u)
        Assert.Equal("Grp from Outlook", ServerSubjects("40001"))
        Assert.Equal("Grp from Outlook", Subjects(Cal("Project Team")))
        Assert.Equal("App from Outlook", ServerSubjects("41001"))
        Assert.Equal("App from Outlook", Subjects(Cal("Support Desk")))
    End Sub

    <Fact>
    Public Sub CalendarRemovedOnServerIsReportedAndItsFolderRemoved()
        Dim u = NewUser(True)
        u.Cm.getGroupCalList()
        u.Cm.ischeckedInGroupMapping("41001", "Support Desk", True) : u.Cm.updateGrpDB("41001_APP", "1")
        Assert.Equal("41001_APP:TrueTrueTrue:SUCCESS", SyncTicked(u))
        SyncLock EvdezaServer.Store.Lock
            ' Removes the user from the app entry with id "31001", whose calendar the client knows
            ' as "41001".
            Dim members As JArray = EvdezaServer.Store.List("apps").OfType(Of JObject).First(Function(a) CStr(a("id")) = "31001")("members")
            members.Remove(members.FirstOrDefault(Function(m) CStr(m) = u.Uid))
        End SyncLock
        ' Availability alone, with no event sync, must see the loss, remove the Outlook folder and
        ' untick the calendar.
        Dim av = u.Cm.GroupCalendarAvailability("41001_APP")
        Assert.False(CBool(av("GrpEventSync")))
        Assert.False(CBool(av("GrpInEvdeza")))
        Assert.Null(Cal("Support Desk"))
        Assert.Equal(0, u.Cm.getGroupsInDB().Count)
    End Sub
    ' The bodies the client sends to a service path (after /outlook/api/private/) while run runs.
    Shared Function Sent(path As String, run As Action) As List(Of String)
        Dim bodies As New List(Of String)
        Dim key = "/outlook/api/private/" & path
        ' Wraps the registered handler so each request body is recorded before the original
        ' handler answers.
        Dim orig = EvdezaServer.Server.Routes(key)
        EvdezaServer.Server.Routes(key) = Function(r)
                                              ' The list is filled under its own lock.
                                              SyncLock bodies
                                                  bodies.Add(r.Body)
                                              End SyncLock
                                              Return orig(r)
                                          End Function
        Try
            run()
        Finally
            ' The original route is restored even when run throws, so later tests see the normal
            ' handler.
            EvdezaServer.Server.Routes(key) = orig
        End Try
        Return bodies
    End Function

    Shared Function Count(s As String, part As String) As Integer
        ' Escape makes the part match literally, so "END:VCALENDAR" counts as text and counts do
        ' not overlap.
        Return Text.RegularExpressions.Regex.Matches(s, Text.RegularExpressions.Regex.Escape(part)).Count
    End Function

    ' Edited group events are re-added one after another; each upload holds its own calendar text only.
    <Fact>
    Public Sub GroupReAddSendsOnlyItsOwnEvent()
        Dim u = NewUser(True)
        u.Cm.getGroupCalList()
        u.Cm.ischeckedInGroupMapping("40001", "Project Team", False) : u.Cm.updateGrpDB("40001_GRP", "1")
        SyncTicked(u)
        WaitPastLastChange(Cal("Project Team"))
        Dim a = NewAppt(Cal("Project Team"), "Long notes", Date.Today.AddDays(4).AddHours(9))
        ' The long body makes the "Long notes" upload clearly larger than the "Short" one.
        a.Body = New String("n"c, 500) : a.Save()
        NewAppt(Cal("Project Team"), "Short", Date.Today.AddDays(4).AddHours(11))
        SyncTicked(u)
        WaitPastLastChange(Cal("Project Team"))
        ' Both new items are edited again, so the next sync re-adds them one after the other.
        For Each x In Appts(Cal("Project Team")).Where(Function(i) i.Subject <> "Team planning")
            x.Location = "Hall" : x.Save()
        Next
        WaitPastLastChange(Cal("Project Team"))
        ' Records every addCalEvent body sent during this sync only.
        Dim uploads = Sent("addCalEvent", Sub() SyncTicked(u))
        Assert.Contains(uploads, Function(b) b.Contains("SUMMARY:Short") AndAlso Not b.Contains("SUMMARY:Long notes"))
        ' Each upload must be a single calendar with no tail of an earlier, longer upload.
        Assert.All(uploads, Sub(b) Assert.Equal(1, Count(b, "END:VCALENDAR")))
    End Sub

    ' A timed series in a daylight-saving zone goes up with a full VTIMEZONE, whether or not daylight time
    ' is in effect today: TZID, DAYLIGHT and STANDARD parts each ended on its own line, signed four-digit offsets.
    <Fact>
    Public Sub SeriesInDaylightSavingZoneSendsItsZone()
        Dim u = NewUser(False)
        ' Berlin and Sydney have opposite seasons, so one of them is in daylight time on any day
        ' the test runs.
        For Each z In {"Europe/Berlin", "Australia/Sydney"}
            Dim w = NewAppt(Cal(), "In " & z, Date.Today.AddDays(6).AddHours(8))
            w.StartTimeZone = Ol.TimeZones(z) : w.EndTimeZone = Ol.TimeZones(z)
            Dim p = w.GetRecurrencePattern() : p.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly : p.Occurrences = 3
            w.Save()
        Next
        Dim body = String.Join("", Sent("addCalEvent", Sub() Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))))
        For Each z In {"Europe/Berlin +0100 +0200", "Australia/Sydney +1000 +1100"}
            Dim f = z.Split(" "c)
            ' Takes the text from this zone's TZID line to the first END:VTIMEZONE after it.
            Dim block = Text.RegularExpressions.Regex.Match(body, "TZID:" & f(0) & "\r\n[\s\S]*?END:VTIMEZONE").Value
            ' Berlin's daylight part goes from +0100 to +0200, and its standard part reverses
            ' that.
            Assert.Contains("BEGIN:DAYLIGHT" & vbCrLf & "TZOFFSETFROM:" & f(1) & vbCrLf & "TZOFFSETTO:" & f(2) & vbCrLf, block)
            Assert.Contains("BEGIN:STANDARD" & vbCrLf & "TZOFFSETFROM:" & f(2) & vbCrLf & "TZOFFSETTO:" & f(1) & vbCrLf, block)
            Assert.Contains(vbCrLf & "END:DAYLIGHT" & vbCrLf, block)
            Assert.Contains(vbCrLf & "END:STANDARD" & vbCrLf, block)
        Next
    End Sub

    ' Open handles of this process on a file (ReadData's connections are closed as each query ends).
    Shared Function OpenHandles(file As String) As Integer
        ' Linux only: lists this process's descriptors, where ls -l shows each as a link pointing
        ' to the opened path.
        Dim p = Process.Start(New ProcessStartInfo("ls", "-l /proc/" & Process.GetCurrentProcess().Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim lines = p.StandardOutput.ReadToEnd().Split(ChrW(10))
        p.WaitForExit()
        ' Counts the descriptors whose target is exactly the given path.
        Return lines.Count(Function(l) l.EndsWith("-> " & file))
    End Function

    ' Server fields as imported: TRANSP gives free or busy, a word STATUS leaves the event whole, DESCRIPTION's
    ' escapes come back as typed, and BYSETPOS=-1 is the month's last weekday.
    <Fact>
    Public Sub ServerEventFieldsImportAsMeant()
        Dim u = NewUser(False)
        ' Shared start and end: 5 Apr 2027, 09:00 to 10:00 UTC.
        Dim t = "DTSTART:20270405T090000Z" & vbCrLf & "DTEND:20270405T100000Z" & vbCrLf
        ' VB strings have no escapes, so these backslashes are the ICS escapes themselves: "\\",
        ' "\," and "\n".
        ServerEvent(u.CalId, "srv-f-" & u.Uid, t & "SUMMARY:Free" & vbCrLf & "TRANSP:TRANSPARENT" & vbCrLf & "STATUS:CONFIRMED" & vbCrLf & "DESCRIPTION:C:\\new\, old\nnext")
        ServerEvent(u.CalId, "srv-b-" & u.Uid, t & "SUMMARY:Busy" & vbCrLf & "TRANSP:OPAQUE")
        ' 30 Apr 2027 is a Friday, the last one in April.
        ServerEvent(u.CalId, "srv-l-" & u.Uid, "DTSTART:20270430T120000Z" & vbCrLf & "DTEND:20270430T130000Z" & vbCrLf & "SUMMARY:Month end" & vbCrLf & "RRULE:FREQ=MONTHLY;COUNT=3;INTERVAL=1;BYDAY=FR;BYSETPOS=-1")
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        ' After the sync, no handle of this process may remain on the user database.
        Assert.Equal(0, OpenHandles(Path.Combine(u.Folder, "data.zip")))
        Dim f = Appts(Cal()).Single(Function(a) a.Subject = "Free")
        Assert.Equal(Outlook.OlBusyStatus.olFree, f.BusyStatus)
        ' The escapes decode to one backslash, a plain comma and a line break.
        Assert.Equal("C:\new, old" & vbNewLine & "next", f.Body)
        Assert.Equal(Outlook.OlBusyStatus.olBusy, Appts(Cal()).Single(Function(a) a.Subject = "Busy").BusyStatus)
        Dim m = Appts(Cal()).Single(Function(a) a.Subject = "Month end")
        ' Instance 5 is the pattern's value for the last weekday of the month.
        Assert.Equal(5, m.GetRecurrencePattern().Instance)
        ' 28 May 2027 is May's last Friday; GetOccurrence throws if the series misses it.
        m.GetRecurrencePattern().GetOccurrence(#5/28/2027#)
    End Sub

    ' Outlook text goes up escaped (backslash, comma, line break), a long body goes up at all, and the
    ' last-weekday series takes BYSETPOS=-1 alone.
    <Fact>
    Public Sub OutlookTextAndLastWeekdaySeriesGoUpAsRules()
        Dim u = NewUser(False)
        Dim a = NewAppt(Cal(), "Paths", Date.Today.AddDays(3).AddHours(10))
        a.Body = "C:\new, old" & vbNewLine & "next" : a.Save()
        a = NewAppt(Cal(), "Long notes", Date.Today.AddDays(3).AddHours(12))
        a.Body = New String("n"c, 33000) : a.Save()
        ' The last day of next month, stepped back to a Friday. For a date in January this starts
        ' at the end of February.
        Dim d As Date = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(2).AddDays(-1)
        Do While d.DayOfWeek <> DayOfWeek.Friday
            d = d.AddDays(-1)
        Loop
        Dim w = NewAppt(Cal(), "Month end", d.AddHours(9))
        Dim p = w.GetRecurrencePattern() : p.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthNth
        ' Instance 5 with a Friday mask means the last Friday of each month, three times.
        p.Instance = 5 : p.DayOfWeekMask = Outlook.OlDaysOfWeek.olFriday : p.Occurrences = 3
        w.Save()
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.Equal("Long notes|Month end|Paths", ServerSubjects(u.CalId))
        Assert.Contains("DESCRIPTION:C:\\new\, old\nnext", ServerIcs(u.CalId, "Paths"))
        ' The rule must use BYSETPOS=-1 alone, with no week number.
        Assert.DoesNotContain("BYWEEK", ServerIcs(u.CalId, "Month end"))
        Assert.Contains("BYDAY=FR;BYSETPOS=-1", ServerIcs(u.CalId, "Month end"))
    End Sub

    ' An app calendar of its own, so the shared group and app calendars keep their events.
    Shared Function NewApp(name As String) As String
        ' Uses the counter value the next NewUser will take. With N at 5 the key is "41906" and
        ' the id is "31906".
        Dim key = "4190" & (N + 1)
        SyncLock EvdezaServer.Store.Lock
            ' The app starts with no members; a following NewUser(True) adds that user.
            EvdezaServer.Store.List("apps").Add(New JObject(New JProperty("id", "3190" & (N + 1)), New JProperty("key", key), New JProperty("name", name), New JProperty("members", New JArray())))
            EvdezaServer.Store.Save()
        End SyncLock
        Return key
    End Function

    ' The group/app parser reads TRANSP, STATUS and DESCRIPTION as the default calendar's does; an upload that
    ' failed earlier leaves its longer file, and the next upload sends none of its tail.
    <Fact>
    Public Sub AppCalendarImportAndUploadAfterFailedUpload()
        ' Created before the user, so NewUser(True) makes the user a member of this app.
        Dim key = NewApp("Calb desk")
        Dim u = NewUser(True)
        u.Cm.ischeckedInGroupMapping(key, "Calb desk", True) : u.Cm.updateGrpDB(key & "_APP", "1")
        Dim t = "DTSTART:20270405T090000Z" & vbCrLf & "DTEND:20270405T100000Z" & vbCrLf
        ServerEvent(key, "app-f-" & u.Uid, t & "SUMMARY:Free" & vbCrLf & "TRANSP:TRANSPARENT" & vbCrLf & "STATUS:CONFIRMED" & vbCrLf & "DESCRIPTION:a\, b")
        ServerEvent(key, "app-b-" & u.Uid, t & "SUMMARY:Busy" & vbCrLf & "TRANSP:OPAQUE")
        Assert.Equal(key & "_APP:TrueTrueTrue:SUCCESS", SyncTicked(u))
        Dim f = Appts(Cal("Calb desk")).Single(Function(a) a.Subject = "Free")
        Assert.Equal(Outlook.OlBusyStatus.olFree, f.BusyStatus)
        Assert.Equal("a, b", f.Body)
        Assert.Equal(Outlook.OlBusyStatus.olBusy, Appts(Cal("Calb desk")).Single(Function(a) a.Subject = "Busy").BusyStatus)
        WaitPastLastChange(Cal("Calb desk"))
        Dim m = NewAppt(Cal("Calb desk"), "Mine", Date.Today.AddDays(4).AddHours(15))
        m.Body = "C:\new" : m.Save()
        ' Leaves an earlier upload file in the user folder with two events, one with a
        ' 1500-character description. The server must then end with Busy, Free and Mine only.
        File.WriteAllText(Path.Combine(u.Folder, "OutlookAppCalendar.ics"), "BEGIN:VCALENDAR" & vbCrLf & "BEGIN:VEVENT" & vbCrLf & "EVENTID:0" & vbCrLf & t &
            "SUMMARY:Old" & vbCrLf & "DESCRIPTION:" & New String("o"c, 1500) & vbCrLf & "UID:old-" & u.Uid & vbCrLf & "END:VEVENT" & vbCrLf & "BEGIN:VEVENT" & vbCrLf &
            "EVENTID:0" & vbCrLf & t & "SUMMARY:Stale" & vbCrLf & "UID:stale-" & u.Uid & vbCrLf & "END:VEVENT" & vbCrLf & "END:VCALENDAR" & vbCrLf)
        Assert.Equal(key & "_APP:TrueTrueTrue:SUCCESS", SyncTicked(u))
        Assert.Equal("Busy|Free|Mine", ServerSubjects(key))
        ' The backslash typed in Outlook goes up escaped.
        Assert.Contains("DESCRIPTION:C:\\new", ServerIcs(key, "Mine"))
    End Sub

    ' A folder listed in TABLE1 (CC1 'EVDEZA') is exported whole; a series' deleted day goes up inside its event.
    <Fact>
    Public Sub WholeFolderExportKeepsDeletedDaysInTheirSeries()
        Dim key = NewApp("Calb whole")
        Dim u = NewUser(True)
        u.Cm.ischeckedInGroupMapping(key, "Calb whole", True) : u.Cm.updateGrpDB(key & "_APP", "1")
        Assert.Equal(key & "_APP:TrueTrueTrue:SUCCESS", SyncTicked(u))
        Dim d As Date = Date.Today.AddDays(3).AddHours(9)
        Dim w = NewAppt(Cal("Calb whole"), "Daily", d)
        Dim p = w.GetRecurrencePattern() : p.RecurrenceType = Outlook.OlRecurrenceType.olRecursDaily : p.Occurrences = 4
        w.Save()
        w.GetRecurrencePattern().GetOccurrence(d.AddDays(1)).Delete()
        ' Lists the folder by its EntryID with the app key and 'EVDEZA', so the next sync exports
        ' it whole.
        Sql(Path.Combine(u.Folder, "data.zip"), "insert into TABLE1 values('" & Cal("Calb whole").EntryID & "','" & key & "','EVDEZA')")
        Assert.Equal(key & "_APP:TrueTrueTrue:SUCCESS", SyncTicked(u))
        ' The deleted day d+1 must appear as an EXDATE inside the Daily event.
        Assert.Contains("EXDATE:" & d.AddDays(1).ToString("yyyyMMdd"), ServerIcs(key, "Daily"))
    End Sub

    ' A calendar whose delete the user refused stays listed in TABLE1 (CC1 'OUTLOOK') and goes as dcalid; a
    ' calendar whose id is part of that id still comes down.
    <Fact>
    Public Sub CalendarWhoseIdIsPartOfAnotherStillDownloads()
        Dim u = NewUser(False)
        ' b is a followed by "0"; with N at 12 these are "6612" and "66120".
        Dim a = "66" & N, b = "66" & N & "0"
        SyncLock EvdezaServer.Store.Lock
            EvdezaServer.Store.List("calendars").Add(New JObject(New JProperty("id", a), New JProperty("uid", u.Uid), New JProperty("name", "Calb A")))
            EvdezaServer.Store.List("calendars").Add(New JObject(New JProperty("id", b), New JProperty("uid", u.Uid), New JProperty("name", "Calb B")))
            EvdezaServer.Store.Save()
        End SyncLock
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.NotNull(Cal("Calb A"))
        ServerEvent(a, "srv-s-" & u.Uid, "DTSTART:20270405T090000Z" & vbCrLf & "DTEND:20270405T100000Z" & vbCrLf & "SUMMARY:In A")
        ' Lists b as refused with 'OUTLOOK', so its id goes up as dcalid while a must still
        ' download.
        Sql(Path.Combine(u.Folder, "data.zip"), "insert into TABLE1 values('x','" & b & "','OUTLOOK')")
        Assert.Equal("SUCCESS", u.Cm.mainfun()("RESULT"))
        Assert.Equal("In A", Subjects(Cal("Calb A")))
    End Sub
End Class
