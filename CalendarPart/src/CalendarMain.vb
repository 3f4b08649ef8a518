' The calendar library's entry point for PelviVo: takes over the session, keeps the calendar selection
' (TABLE21) and runs the default and the group/app calendar syncs through the modules beside it.
Public Class CalendarMain
    Public OlExp As Boolean
    Public urlexp As Boolean

    Public Sub New(ByVal arr As JsonObject)
        ' Registers this instance as calObjt; getAppCalList assigns it again when the session
        ' starts.
        calObjt = Me
    End Sub

    ' First call after sign-in: hands the library its Outlook, token, user folder and server, then lists the app calendars.
    Public Function getAppCalList(ByVal app As Microsoft.Office.Interop.Outlook.Application, ByVal token As String, ByVal userFolder As String, ByVal calUrl As String, ByVal zuid As String) As Object
        golApp = app
        gEvdezaTicketId = token
        CAL_SERVER = calUrl
        ' bGetRegUserPath must hold the user folder before readSyncTimes below and any sqlRun
        ' call, since both build the database path from it.
        bGetRegUserPath = userFolder
        calObjt = Me
        gsEvdezaUserFolder = userFolder
        gsEvdezaUserLogFile = sGetCalLogFile()
        sGetICSFile()
        ' gsLoginSuccess gates the later import: CompleteGroupTask parses downloaded group events
        ' only while it is set.
        gsLoginSuccess = HttpReq.getFldr(token)
        readSyncTimes()
        Return getAllAppCaleandarList()
    End Function

    Public Function getGroupCalList() As Object
        Dim grp As Object = getAllGroupsList()
        ' The count is read from the global evdezaGrpCalendarsList after getAllGroupsList runs, so
        ' with no groups the caller gets the string GROUP_NOT_AVAILABLE instead of the list.
        If evdezaGrpCalendarsList.Count = 0 Then Return "GROUP_NOT_AVAILABLE"
        Return grp
    End Function

    ' The ticked calendars: "<id>_GRP"/"<id>_APP" to name, or STATUS on error.
    Public Function getGroupsInDB() As JsonObject
        Dim res As New JsonObject
        Try
            ' Only ticked rows (CC21 = '1') are returned; for example a row ("42_GRP", "Team",
            ' "1") gives the pair 42_GRP to Team. A read error adds STATUS after any pairs already
            ' copied.
            For Each row As JsonArray In sqlRun("select AA21,BB21 from TABLE21 where CC21='1'")
                res.Put(CStr(row(0)), CStr(row(1)))
            Next
        Catch ex As Exception
            res.Put("STATUS", ex.Message)
        End Try
        Return res
    End Function

    Public Sub updateGrpDB(ByVal key As String, ByVal flag As String)
        ' Parameters bind by position as @p0, @p1, so key fills AA21 and flag fills CC21 even
        ' though @p1 appears first in the text.
        sqlRun("update TABLE21 set CC21=@p1 where AA21=@p0", key, flag)
    End Sub

    ' "1"/"0" as stored; a calendar not seen before is stored unticked and gives "NEW".
    Public Function ischeckedInGroupMapping(ByVal id As String, ByVal name As String, ByVal isApp As Boolean) As String
        ' For example id 7 with isApp True gives the key 7_APP, the same form getGroupsInDB
        ' returns.
        Dim key As String = id & If(isApp, "_APP", "_GRP")
        Dim rows As JsonArray = sqlRun("select CC21 from TABLE21 where AA21=@p0", key)
        If rows.Count > 0 Then Return CStr(CType(rows(0), JsonArray)(0))
        ' The insert runs only when no row has this key, so later calls for the same calendar
        ' return its stored flag.
        sqlRun("insert into TABLE21(AA21,BB21,CC21) values(@p0,@p1,'0')", key, name)
        Return "NEW"
    End Function

    ' One two-way sync of the default calendar and its mapped sub-calendars.
    Public Function mainfun() As JsonObject
        ' GroupFileICSParser also writes its ZOSI and ZOTI counts into this shared object.
        syncDetJsonObj = New JsonObject
        Try
            Try
                ' The MAPI call only probes Outlook; a failure goes to checkErrorMsg and the sync
                ' carries on.
                golApp.GetNamespace("MAPI")
            Catch ex As Exception
                checkErrorMsg(ex)
            End Try
            ' Times are reloaded from TABLE5 so each run starts from the stored values, not ones
            ' left in the globals by an earlier run.
            readSyncTimes()
            Dim olFldrs As JsonObject = OutlookCalendarLib.getOutlookFldr()
            OutlookCalendarLib.DelCalOlCheck()
            Dim evdezaFldrs As String = HttpReq.getallFldr()
            EvdezaCalendarLib.AddCalToEvdeza(olFldrs, evdezaFldrs)
            EvdezaCalendarLib.DelCalEvdezaCheck()
            OutlookCalendarLib.AddCalToOutlook(evdezaFldrs)
            ' In LIKE, _ matches any single character, so these patterns drop every CC7 ending in
            ' GRP or APP with at least one character before it.
            Dim subFldrs As JsonArray = Database.ReadData(bGetRegUserPath & EVDEZA_USER_DATA, "select BB7 from TABLE7 where CC7 not LIKE '%_GRP' and CC7 not LIKE '%_APP'", True)
            Events.GetOlICSClndr(subFldrs, EvdezaUserId, subFldrs.Count)
            Events.DelSyncOl(subFldrs)
            HttpReq.EvdezaDelSync()
            Events.emptiedEvdezaCal()
            HttpReq.getEvents(EvdezaUserId, "", gEvdezaTicketId)
            ' The text held in oXMLGetEventHttp is saved to the user ICS file before
            ' CompleteOtherTask runs.
            IO.File.WriteAllText(gsEvdezaUserFolder & EVDEZA_USER_ICS, oXMLGetEventHttp)
            Events.CompleteOtherTask()
            OutlookCalendarLib.cleanUp()
            syncDetJsonObj.Put("RESULT", "SUCCESS")
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calMain : default calendar sync failed " & ex.ToString, 0)
            syncDetJsonObj.Put("RESULT", "FAILURE")
        End Try
        Return syncDetJsonObj
    End Function

    ' Whether a ticked group/app calendar still exists on the server and in Outlook; makes its folder when newly ticked.
    Public Function GroupCalendarAvailability(ByVal key As String) As JsonObject
        Dim res As New JsonObject
        ' Both flags start False, so when the server check fails the Outlook check is skipped and
        ' GrpEventSync is False.
        Dim inEvdeza, inOutlook As Boolean
        Try
            inEvdeza = EvdezaCalendarLib.evdezaGroupCalDeleteCheck(key)
            If inEvdeza Then
                OutlookCalendarLib.FindGroupCal(key)
                inOutlook = OutlookCalendarLib.OulookGroupCalDeleteCheck(key)
                If inOutlook Then addzohoGroupCalendars(key)
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calMain : group calendar check failed " & ex.ToString, 0)
        End Try
        ' After an exception the flags keep the values already reached, and all three keys are
        ' still returned.
        res.Put("GrpEventSync", inEvdeza And inOutlook)
        res.Put("GrpInOutlook", inOutlook)
        res.Put("GrpInEvdeza", inEvdeza)
        Return res
    End Function

    ' One two-way sync of a group/app calendar, from the times setFolderSyncTime stored in TABLE7.
    Public Function GroupEventSync(ByVal key As String) As JsonObject
        Dim res As New JsonObject
        Try
            Dim isApp As Boolean = EvdezaCalendarLib.isAppCal(key)
            ' Row 0 is taken directly, so a key with no TABLE7 row throws and the run ends with
            ' FAILURE.
            Dim row As JsonArray = CType(sqlRun("select BB7,FF7,GG7 from TABLE7 where CC7=@p0", key)(0), JsonArray)
            ' A non-date FF7 becomes Date.MinValue, so the incremental export treats every item as
            ' changed.
            TmpGroupOlSyncTime = If(IsDate(row(1)), CDate(row(1)), Date.MinValue)
            OlGroupSyncTime = TmpGroupOlSyncTime
            TmpGroupEvdezaSyncTime = CStr(row(2))
            ' Outlook changes and deletions go up first, then server deletions and the download;
            ' CompleteGroupTask then parses the download and stores the new times.
            GroupUtils.GetGroupEventsFromOutlook(CStr(row(0)), key, isApp)
            GroupUtils.DelGroupEventsFromOl(CStr(row(0)), key)
            GroupUtils.DelGroupEventsFromEvdeza(key, TmpGroupEvdezaSyncTime)
            HttpReq.GetGroupEvents(key, TmpGroupEvdezaSyncTime, isApp)
            HttpReq.writeGroupEvdezaStr(isApp)
            GroupUtils.CompleteGroupTask(key, isApp)
            res.Put("RESULT", "SUCCESS")
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calMain : group calendar sync failed " & ex.ToString, 0)
            res.Put("RESULT", "FAILURE")
        End Try
        Return res
    End Function

    ' The stored calendar sync times (TABLE5 row 1, written by Events.setSyncTime).
    Private Sub readSyncTimes()
        ' Expects a TABLE5 row with AA5 = 1. Column 0 is parsed as a date or becomes
        ' Date.MinValue, while column 1 is kept as text.
        Dim row As JsonArray = CType(Database.ReadData(bGetRegUserPath & EVDEZA_USER_DATA, "select BB5,CC5 from TABLE5 where AA5=1", True), JsonArray)(0)
        TmpOlSyncTime = If(IsDate(row(0)), CDate(row(0)), Date.MinValue)
        OlSyncTime = TmpOlSyncTime
        TmpEvdezaSyncTime = CStr(row(1))
        EvdezaSyncTime = TmpEvdezaSyncTime
    End Sub

    Private Function sqlRun(ByVal qry As String, ByVal ParamArray values() As Object) As JsonArray
        Dim rows As New JsonArray
        ' Each call opens and disposes its own connection, so separate calls share no transaction.
        Using conn As New SQLiteConnection("Data Source=" & bGetRegUserPath & EVDEZA_USER_DATA & ";")
            conn.Open()
            Dim cmd As SQLiteCommand = conn.CreateCommand()
            cmd.CommandText = qry
            For i As Integer = 0 To values.Length - 1
                ' For example sqlRun(q, "7_APP", "Team") binds @p0 to 7_APP and @p1 to Team.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using rd As SQLiteDataReader = cmd.ExecuteReader()
                ' Every column of every row is copied into a JsonArray; an update or insert reads
                ' no rows and yields an empty array.
                While rd.Read()
                    Dim row As New JsonArray
                    For c As Integer = 0 To rd.FieldCount - 1
                        row.Put(rd(c))
                    Next
                    rows.Put(row)
                End While
            End Using
        End Using
        Return rows
    End Function
End Class
