' Shared helpers and module-wide state for an Outlook calendar add-in that exchanges calendars
' with a remote calendar server. bIntializeLogFile must run first. It sets the per-account folder
' in gsEvdezaUserFolder, empties the log file and creates the sync files. Until then LogTheMessage
' has no path to write to. The group and app list functions call the server with the
' gEvdezaTicketId token, fill the module-level JsonObjects with calendar keys and names, and
' return them. Errors go through checkErrorMsg, which logs them and rethrows only when Outlook is
' gone or urlException has flagged a network error; sendError posts a JSON report back to the
' server.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Text.RegularExpressions
Imports MSXML2
Imports Jayrock.Json
Imports Microsoft.Office.Tools.Ribbon
Imports Jayrock.Json.Conversion
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Globalization
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports RDO

Module ModUtil
    Public Const REG_PATH As String = "Software\PelviVo"
    Public Const R_KEY_USER_PATH As String = "UserPath"
    ''' <summary>
    ''' File names below start with a backslash because they are appended straight onto
    ''' gsEvdezaUserFolder. For example, a folder ending in \data\42 becomes \data\42\ followed by
    ''' the name.
    ''' </summary>
    Public Const EVDEZA_CAL_FILE As String = "\zohocalendar.log"
    Public Const EVDEZA_USER_DATA As String = "\data.zip"
    Public Const EVDEZA_USER_ICS As String = "\Zohocalendar.ics"
    Public Const OUTLOOK_USER_ICS As String = "\Outlookcalendar.ics"
    Public Const OUTLOOK_CONF_ICS As String = "\confcalendar.ics"
    Public Const EVDEZA_USER_XML As String = "\test.xml"
    Public Const gsEvdezaAddinVersion As String = "1.1"
    ''' <summary>
    ''' Pattern strings for the VB Format function; DB_DATE_TIME_LOG_SEC_FORMAT stamps the header
    ''' that bIntializeLogFile writes.
    ''' </summary>
    Public Const DB_DATE_TIME_SEC_FORMAT As String = "YYYY-MM-DD HH:MM:SS"
    Public Const DB_DATE_TIME_LOG_SEC_FORMAT As String = "DDD MMM DD HH:MM:SS YYYY"
    Public Const DB_DATE_TIME_LOG_FORMAT As String = "YYYY-MM-DD HH:MM:SS"
    ''' <summary>
    ''' The Outlook application object that every MAPI helper here goes through. It must be assigned
    ''' before bIntializeLogFile, getMapiFolder or getMapiItem run, since they dereference it
    ''' without a check.
    ''' </summary>
    Public golApp As Outlook.Application
    Public gstrProgID As String
    Public gsSyncModule As String
    Public gblnNewExpl As Boolean

    Public oXMLGetEventHttp As String
    Public oXMLPutEventHttp As String
    Public HTTPGetEvent As String
    Public HTTPPutEvent As String
    Public HTTPGetBool As Boolean
    Public HTTPPutBool As Boolean
    Public NoPutEvent As Boolean
    Public ChkFirst As Boolean
    Public gsLoginSuccess As Boolean
    Public gsLogoutSuccess As Boolean
    Public ZCalDel As Boolean
    Public OCalDel As Boolean
    Public OlFolderName As String
    Public OlFolderid As String
    Public OutlookFolderName As String
    Public EvdezaFolder As String
    Public EvdezaFldrId As String
    Public sUserId As String
    Public EvdezaUserId As String
    Public evdezaUserName As String
    Public zPassword As String
    Public EvdezaUID As String
    Public Mig As String
    Public EvdezaSyncTime As String
    Public OlSyncTime As Date
    Public TmpEvdezaSyncTime As String
    Public TmpOlSyncTime As Date
    Public IAM_SERVER_URL As String
    Public allDay As Boolean
    Public gcolExplWrap As New Collection
    ''' <summary>
    ''' Holds the result of sGetEvdezaUserFldr for the signed-in account.
    ''' </summary>
    Public gsEvdezaUserFolder As String
    ''' <summary>
    ''' Token sent as authtoken= on every server request in this module, error reports included.
    ''' </summary>
    Public gEvdezaTicketId As String
    Public CAL_SERVER As String
    ''' <summary>
    ''' Sync status object shared with other code; checkErrorMsg writes MSG = OUTLOOK_CLOSED into it
    ''' when Outlook stops answering.
    ''' </summary>
    Public syncDetJsonObj As New JsonObject
    ''' <summary>
    ''' Carries the OlExp and urlexp flags that checkErrorMsg and urlException read and set, so it
    ''' must be assigned before either runs.
    ''' </summary>
    Public calObjt As CalendarMain
    Public expObj As New JsonObject()
    Public expBool As Boolean = False
    ''' <summary>
    ''' Process bitness, "64" or "32", sent as OutlookBitVersion in error reports.
    ''' </summary>
    Public bitVersion As String = If(Environment.Is64BitProcess, "64", "32")
    Public StPath As String = Application.StartupPath
    ''' <summary>
    ''' Image folder under the install path, e.g. StPath plus \images\Images\ with a trailing
    ''' backslash so file names can be appended directly.
    ''' </summary>
    Public img_loc As String = StPath & "\images\Images\"
    Public outlookGrpCalendarsList As String
    Public OutlookAppCalList As String
    Public personalSelected As Boolean = True
    Public evdezaGroupNameList As String
    ''' <summary>
    ''' Maps each group calendar key (CKEY) to its name (CALNAME) and is filled by
    ''' getGroupCalendarDetails. Because it lives at module level, entries from earlier calls remain
    ''' unless other code clears it.
    ''' </summary>
    Public evdezaGrpCalendarsList As New JsonObject
    ''' <summary>
    ''' Maps the same CKEY to the group id it was fetched under, so a calendar can be traced back to
    ''' its group.
    ''' </summary>
    Public evdezaGroupKeyList As New JsonObject
    Public GrpJsonArray As JsonArray
    Public oXMLGetGroupEventHttp As String
    Public oXMLPutGroupEventHttp As String
    Public Const EVDEZA_USER_GROUP_ICS As String = "\EvdezaGroupCalendar.ics"
    Public Const OUTLOOK_USER_GROUP_ICS As String = "\OutlookGroupCalendar.ics"
    Public Const OUTLOOK_GROUP_CONF_ICS As String = "\OutlookGroupUser.ics"
    Public Const EVDEZA_USER_APP_ICS As String = "\EvdezaAppcalendar.ics"
    Public Const OUTLOOK_USER_APP_ICS As String = "\OutlookAppCalendar.ics"
    Public EvdezaGroupSyncTime As String
    Public OlGroupSyncTime As Date
    Public TmpGroupEvdezaSyncTime As String
    Public TmpGroupOlSyncTime As Date
    Public groupSelected As Boolean
    Public getGrpCalDetCount As Integer
    Public getGrpCalEveCount As Integer
    Private nID As Short
    Public bGetRegUserPath As String
    ''' <summary>
    ''' Full path of the log file. LogTheMessage opens it on each call; while it is unset the open
    ''' fails and the message is dropped without notice.
    ''' </summary>
    Public gsEvdezaUserLogFile As String
    ''' <summary>
    ''' CKEY to CALNAME for app calendars, filled by getAppCalendarDetails.
    ''' </summary>
    Public evdezaAppCalendarsList As New JsonObject
    Public outlookAppCalendarsList As String
    Public oXMLGetAppEventHttp As String
    Public oXMLPutAppEventHttp As String
    ''' <summary>
    ''' Set to True by getAllAppCaleandarList when the server answers TEMPORARILY_UNAVAILABLE;
    ''' nothing in this module sets it back.
    ''' </summary>
    Public ServiceTempNotavailable As Boolean = False

    Public olCalDelExp, evdezaCalDelExp, evdezaCalAddToOlExp As String
    Public olEveExp, evdezaEveExp As String
    Public olEveDelExp, evdezaEveDelExp As String
    Public olGroupEveExp, evdezaGroupEveExp As String
    Public olGroupEveDelExp, EvdezaGroupEveDelExp As String

    ''' <summary>
    ''' Returns &lt;install dir&gt;\data\&lt;szohoid&gt;, creating the data folder and the account
    ''' folder when absent; id 42 gives ...\data\42. An existing folder is returned as is, so files
    ''' already stored there remain.
    ''' </summary>
    Public Function sGetEvdezaUserFldr(ByVal szohoid As String) As String
        Dim userFolder As String
        If Directory.Exists(My.Application.Info.DirectoryPath & "\data\" & szohoid) Then
            userFolder = My.Application.Info.DirectoryPath & "\data\" & szohoid
        Else
            If Not Directory.Exists(My.Application.Info.DirectoryPath & "\data") Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\data")
            End If
            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\data\" & szohoid)
            userFolder = My.Application.Info.DirectoryPath & "\data\" & szohoid
        End If

        Return userFolder
    End Function

    Public Enum LogType
        GENERAL
        ZOHOCALENDAR
    End Enum

    ''' <summary>
    ''' Appends one UTF-8 line of the form CALENDAR : [local time] - message. It opens and closes
    ''' the file on each call, so no handle stays open between calls. An empty message writes
    ''' nothing, any I/O failure is swallowed so logging cannot break the caller, and the return
    ''' value is never set.
    ''' </summary>
    Public Function LogTheMessage(ByVal sLogMsg As String, Optional ByVal logInt As Integer = 0) As Object
        Dim sFile As String
        Dim s As String
        Try
            If logInt <> 0 Then
                If logInt = 105 Then
                    Call sMsgDlg("Error while writting Log file for the message" & sLogMsg)
                    logInt = 100
                End If
                logInt += 1
            End If

            If sLogMsg = "" Then Exit Function
            sFile = gsEvdezaUserLogFile
            s = "CALENDAR : " & "[" & Now.ToLocalTime() & "] - " & sLogMsg & vbNewLine
            ' FileMode.Append creates the file when missing and positions the stream at its end.
            Dim fs As FileStream = File.Open(gsEvdezaUserLogFile, FileMode.Append)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(s)
            fs.Write(bytes, 0, bytes.Length)
            fs.Close()
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Variant using VB file numbers. Unlike LogTheMessage it adds no CALENDAR prefix, and it shows
    ''' a dialog when the write fails instead of staying silent.
    ''' </summary>
    Public Sub LogTheMessage_OLDCODE(ByVal sLogMsg As String)
        On Error GoTo bye
        Dim nFN As Short
        Dim sFile As String
        Dim s As String
        If sLogMsg = "" Then Exit Sub
        nFN = FreeFile
        sFile = gsEvdezaUserLogFile
        s = "[" & Now & "] - " & sLogMsg
        FileOpen(nFN, sFile, OpenMode.Append)
        PrintLine(nFN, s)
        FileClose(nFN)
        Exit Sub
bye:
        Call sMsgDlg("Error while writing log message" & sLogMsg)

    End Sub

    ''' <summary>
    ''' Shows a message box titled for the add-in and returns nRet. nRet stays 0 for types 0, 1 and
    ''' 2; only type 4 asks Yes/No and returns the MsgBox result, 6 for Yes and 7 for No. Any other
    ''' type shows nothing and returns 0.
    ''' </summary>
    Public Function sMsgDlg(ByVal SMsg As String, Optional ByVal nDlgType As Short = 0)
        'nDlgType 0 = MsgBoxStyle.Information
        '        1 = MsgBoxStyle.Critical
        '        2 = MsgBoxStyle.Exclamation
        '        4 = MsgBoxStyle.YesNo
        Dim nRet As Short
        Dim nStyle As Short
        ' msgbox style property

        If (nDlgType = 0) Then
            MsgBox(SMsg, MsgBoxStyle.Information, "Evdeza Calendar Outlook Edition")
        ElseIf (nDlgType = 1) Then
            MsgBox(SMsg, MsgBoxStyle.Critical, "Evdeza Calendar Outlook Edition")
        ElseIf (nDlgType = 2) Then
            MsgBox(SMsg, MsgBoxStyle.Exclamation, "Evdeza Calendar Outlook Edition")
        ElseIf (nDlgType = 4) Then
            nStyle = MsgBoxStyle.YesNo
            nRet = MsgBox(SMsg, MsgBoxStyle.YesNo, "Evdeza Calendar Outlook Edition")
        End If

        sMsgDlg = nRet
    End Function
    ''' <summary>
    ''' Prepares per-account logging and sync files and writes a header block. An empty szohoid
    ''' falls through to error_bye, logs a failure and returns False. A runtime error anywhere
    ''' inside does the same, with Err.Description appended.
    ''' </summary>
    Public Function bIntializeLogFile(ByVal szohoid As String) As Boolean
        On Error GoTo error_bye
        If szohoid <> "" Then
            ' Order matters: sGetCalLogFile and sGetICSFile build their paths from
            ' gsEvdezaUserFolder, so it has to be set first. golApp must also be assigned before
            ' the version line is written.
            gsEvdezaUserFolder = sGetEvdezaUserFldr(szohoid)
            gsEvdezaUserLogFile = sGetCalLogFile()
            Call sGetICSFile()
            Dim nFN As Short
            ' The header goes into a file that sGetCalLogFile has just emptied, so each
            ' initialisation starts a fresh log.
            If gsEvdezaUserLogFile <> "" Then
                nFN = FreeFile
                Dim sFile As String = gsEvdezaUserLogFile
                FileOpen(nFN, sFile, OpenMode.Append)
                PrintLine(nFN, "------------------------------------------------------------------------------------------")
                PrintLine(nFN, " Evdeza Calendar Outlook Edition (" & gsEvdezaAddinVersion & ") Log - " & szohoid & " - " & Format(Now, DB_DATE_TIME_LOG_SEC_FORMAT))
                PrintLine(nFN, " MS Outlook Version - " & golApp.Version)
                PrintLine(nFN, "------------------------------------------------------------------------------------------")
                PrintLine(nFN, "")
                FileClose(nFN)
            End If
            Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Intializing log file successfull")
            Return True
        End If
error_bye:
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Intializing log file Failed" & " " & Err.Description)
        Return False
    End Function
    ''' <summary>
    ''' Both branches call File.Create, which cuts an existing log to zero length, so the file is
    ''' empty afterwards. The returned path is gsEvdezaUserFolder plus EVDEZA_CAL_FILE.
    ''' </summary>
    Public Function sGetCalLogFile() As String
        If file.Exists(gsEvdezaUserFolder & EVDEZA_CAL_FILE) Then
            file.Create(gsEvdezaUserFolder & EVDEZA_CAL_FILE, 1024).Close()
            sGetCalLogFile = gsEvdezaUserFolder & EVDEZA_CAL_FILE
        Else
            file.Create(gsEvdezaUserFolder & EVDEZA_CAL_FILE, 1024).Close()
            sGetCalLogFile = gsEvdezaUserFolder & EVDEZA_CAL_FILE
        End If
    End Function
    ''' <summary>
    ''' Makes sure each of the seven sync files exists, creating empty ones and leaving existing
    ''' files and their contents untouched. Returns an empty string on success; on failure it logs
    ''' the source and stack and returns Nothing, and bIntializeLogFile ignores the result either
    ''' way.
    ''' </summary>
    Public Function sGetICSFile() As String
        Try
            If Not file.Exists(gsEvdezaUserFolder & EVDEZA_USER_ICS) Then
                ' Close releases the handle that File.Create returns, so later readers and writers
                ' can open the file.
                file.Create(gsEvdezaUserFolder & EVDEZA_USER_ICS, 1024).Close()
            End If

            If Not file.Exists(gsEvdezaUserFolder & EVDEZA_USER_GROUP_ICS) Then
                file.Create(gsEvdezaUserFolder & EVDEZA_USER_GROUP_ICS, 1024).Close()
            End If

            If Not file.Exists(gsEvdezaUserFolder & OUTLOOK_USER_ICS) Then
                file.Create(gsEvdezaUserFolder & OUTLOOK_USER_ICS, 1024).Close()
            End If

            If Not file.Exists(gsEvdezaUserFolder & OUTLOOK_USER_GROUP_ICS) Then
                file.Create(gsEvdezaUserFolder & OUTLOOK_USER_GROUP_ICS, 1024).Close()
            End If

            If Not file.Exists(gsEvdezaUserFolder & OUTLOOK_CONF_ICS) Then
                file.Create(gsEvdezaUserFolder & OUTLOOK_CONF_ICS, 1024).Close()
            End If


            If Not file.Exists(gsEvdezaUserFolder & EVDEZA_USER_APP_ICS) Then
                file.Create(gsEvdezaUserFolder & EVDEZA_USER_APP_ICS, 1024).Close()
            End If


            If Not file.Exists(gsEvdezaUserFolder & OUTLOOK_USER_APP_ICS) Then
                file.Create(gsEvdezaUserFolder & OUTLOOK_USER_APP_ICS, 1024).Close()
            End If

            sGetICSFile = ""
        Catch ex As Exception
            Call LogTheMessage("EvdezaCalendar.calModuleAction : " & ex.Source)
            Call LogTheMessage("EvdezaCalendar.calModuleAction : " & ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal; it's
    ''' becomes it''s.
    ''' </summary>
    Public Function escape(ByVal str As String) As String
        escape = Replace(str, "'", "''")
    End Function
    ''' <summary>
    ''' Fetches the ids of the user's groups, then calls getGroupCalendarDetails to load each
    ''' group's calendar into evdezaGrpCalendarsList. Returns the string "0" when that list ends up
    ''' empty and the JsonObject otherwise. On GROUP_NOT_AVAILABLE the list is returned as it
    ''' stands, and exceptions reach the caller.
    ''' </summary>
    Public Function getAllGroupsList()
        Try
            Dim responseGroup As String = HttpReq.urlAccess(CAL_SERVER + "/outlook/api/private/getGroupList?", "authtoken=" & gEvdezaTicketId, True)
            ' Newlines are removed and trailing whitespace trimmed so the GROUP_NOT_AVAILABLE
            ' comparison is exact; a body ending in a line break still matches.
            responseGroup = Regex.Replace(responseGroup, "\n", "")
            responseGroup = responseGroup.TrimEnd()
            If Not String.Equals("GROUP_NOT_AVAILABLE", responseGroup) Then
                Dim jsonGroup As IDictionary = JsonConvert.Import(responseGroup)
                Dim GroupNameArray As New JsonArray
                If jsonGroup.Count > 0 Then
                    Dim enumerator As System.Collections.IEnumerator
                    ' Only the keys of the response object are used; each key is a group id passed
                    ' on to getGroupCalendarDetails.
                    enumerator = jsonGroup.Keys.GetEnumerator()
                    While (enumerator.MoveNext())
                        Dim currentKey = enumerator.Current
                        GroupNameArray.Put(currentKey.ToString)
                    End While
                    getGroupCalendarDetails(GroupNameArray)
                End If
                If evdezaGrpCalendarsList.Count() = 0 Then
                    Return "0"
                Else
                    Return evdezaGrpCalendarsList
                End If
            End If
            Return evdezaGrpCalendarsList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Requests the details of each group id in turn and records a calendar only when the
    ''' response's MSG is empty. An exception ends the loop and keeps entries already added;
    ''' checkErrorMsg decides whether it reaches the caller.
    ''' </summary>
    Public Function getGroupCalendarDetails(ByVal Array As JsonArray)
        LogTheMessage("EvdezaCalendar.calModuleAction : ------------ Getting subscribed Group list from evdeza ----------")
        Dim evdezaGrpId, responseGroup As String

        Dim map As Outlook.MAPIFolder
        Try
            map = getMapiFolder(map)
            For i = 0 To Array.Length - 1
                evdezaGrpId = Array(i).ToString
                responseGroup = HttpReq.urlAccess(CAL_SERVER + "/outlook/api/private/group/" & evdezaGrpId & "?", "authtoken=" & gEvdezaTicketId, True)
                If Not String.IsNullOrEmpty(responseGroup) Then
                    Dim json As IDictionary = JsonConvert.Import(responseGroup)
                    If json.Count > 0 Then
                        ' In VB a Nothing string compares equal to "", so a response whose MSG is
                        ' Nothing is treated as a success.
                        If CStr(json.Item("MSG")) = "" Then
                            evdezaGrpCalendarsList.Put(json.Item("CKEY").ToString, json.Item("CALNAME"))
                            evdezaGroupKeyList.Put(json.Item("CKEY").ToString, evdezaGrpId)
                        End If
                    End If
                End If
            Next i
        Catch ex As Exception
            Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error while getting subscribed groups from evdeza")
            Call checkErrorMsg(ex)
        End Try
    End Function
    ''' <summary>
    ''' Cuts the id at the first underscore when it carries a _GRP or _APP tag: 123_GRP gives 123
    ''' and a_b_APP gives a. The test is case-sensitive, so 123_grp comes back unchanged.
    ''' </summary>
    Public Function RemoveGroupString(ByVal zohoid As String) As String
        If zohoid.Contains("_GRP") Or zohoid.Contains("_APP") Then
            Dim tempvar As String() = zohoid.Split(CType("_", Char))
            Return tempvar(0)
        Else
            Return zohoid
        End If
    End Function

    ''' <summary>
    ''' Collects every folder name under the default calendar at any depth, then asks isInArray
    ''' whether OutlookFolderName, which callers set beforehand, is free. Returns "" when there are
    ''' no subfolders.
    ''' </summary>
    Public Function CheckFolderNameinOutlook(ByVal newName As String) As String
        Dim f As Outlook.MAPIFolder
        Dim myArray() As String
        Dim oList = New JsonObject()
        Dim olFolders As Outlook.Folders
        f = getMapiFolder(f)
        olFolders = f.Folders
        Dim folname As String = getAllFldNames(olFolders)
        If Not String.IsNullOrEmpty(folname) Then
            ' getAllFldNames ends each name with a comma, so the last character is removed before
            ' splitting: "Work,Sub," becomes "Work,Sub" and splits into two names.
            folname = folname.Remove(folname.Length - 1, 1)
            myArray = folname.Split(",")
            For i As Integer = 0 To myArray.Length - 1
                ' Names become keys of a JsonObject so isInArray can test membership with
                ' Contains; equal names in different branches collapse into one key.
                oList.Put(myArray.GetValue(i).ToString(), myArray.GetValue(i).ToString())
            Next
            Return isInArray(oList, OutlookFolderName, 0)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Builds the candidate from OutlookFolderName, adding "(counter)" when counter is above 0.
    ''' With OutlookFolderName Team, counter 0 tests Team and counter 2 tests Team(2). A taken
    ''' candidate shows a rename message and returns ""; a free one is returned.
    ''' </summary>
    Public Function isInArray(ByVal arr As JsonObject, ByVal name As String, ByVal counter As Integer) As String
        Dim newName As String = OutlookFolderName
        If counter = 0 Then
            newName = newName

        Else
            newName = newName & "(" & counter.ToString & ")"
        End If
        If arr.Contains(newName) Then
            sMsgDlg("Calendar already exist in evdeza. Please rename" & " '" & newName & "'")
            Return ""
        Else
            If counter = 1 Then
                isInArray = isInArray(arr, newName & "(" & counter.ToString & ")", counter + 1)
            ElseIf (counter < 50) Then
                counter = counter + 1
                isInArray = isInArray(arr, newName & "(" & counter.ToString & ")", counter)
            End If
            Return newName

        End If
    End Function

    ''' <summary>
    ''' Walks the folder tree depth-first, listing each folder's name with a trailing comma and then
    ''' its subfolders' names. Outlook collections are 1-based, hence the loop from 1. Work with
    ''' child Sub, followed by Home, yields "Work,Sub,Home,".
    ''' </summary>
    Public Function getAllFldNames(ByVal flds As Outlook.Folders) As String
        Dim f, f1 As Outlook.MAPIFolder
        Dim i As Short
        Dim allFldrs As Outlook.Folders
        f = getMapiFolder(f)
        allFldrs = flds
        Dim flgname As String = ""
        For i = 1 To allFldrs.Count
            flgname = flgname & allFldrs.Item(i).Name & ","
            If allFldrs.Item(i).Folders.Count > 0 Then
                flgname = flgname & getAllFldNames(allFldrs.Item(i).Folders)
            End If
        Next
        Return flgname
    End Function
    ''' <summary>
    ''' Creates an Outlook folder for one group calendar under the default calendar and records the
    ''' folder-to-group mapping. It reads the group name from TABLE21 rows with CC21 = '1' and acts
    ''' only when TABLE7 has no row for grpid, so a group already mapped is not added twice. Returns
    ''' True only when a folder was created.
    ''' </summary>
    Public Function addzohoGroupCalendars(ByVal grpid As String) As Boolean
        Dim dbPath As String = bGetRegUserPath + EVDEZA_USER_DATA
        Dim folname As String
        Dim groupArray, getGroupArray, getGroupNameArr As JsonArray
        Dim addgroup As Boolean = False
        Dim map As Outlook.MAPIFolder
        map = getMapiFolder(map)
        Dim sql As String = "select BB21 from TABLE21 where CC21='1' and AA21='" & escape(grpid) & "'"
        groupArray = CType(Database.ReadData(dbPath, sql, True), JsonArray)
        If groupArray.Count > 0 Then
            getGroupArray = CType(groupArray(0), JsonArray)
            If CType(Database.ReadData(dbPath, "select * from TABLE7 where CC7='" & escape(grpid) & "'", True), JsonArray).Count = 0 Then
                Try
                    OutlookFolderName = getGroupArray(0).ToString

                    folname = getGroupArray(0).ToString
                    ' With no subfolders there is nothing to clash with, so the group name is used
                    ' as is. Otherwise CheckFolderNameinOutlook may return "", and then no folder
                    ' is made.
                    If map.Folders.Count > 0 Then
                        folname = CheckFolderNameinOutlook(OutlookFolderName)
                    End If
                    If folname <> "" Then
                        Dim f As Outlook.MAPIFolder = map.Folders.Add(folname)
                        addgroup = True
                        ' The new folder's EntryID is what links it to grpid, so the mapping is
                        ' stored only after Add succeeds.
                        EvdezaCalendarLib.AddGrpCalmapping(f.EntryID, folname, grpid)
                    End If

                Catch ex As Exception
                    checkErrorMsg(ex)

                End Try
            End If
        End If
        Return addgroup
    End Function

    ''' <summary>
    ''' Same flow as getAllGroupsList for app calendars: app ids come from the keys of the list
    ''' response and getAppCalendarDetails fills evdezaAppCalendarsList. Returns one of these:
    ''' TEMPORARILY_UNAVAILABLE (also setting ServiceTempNotavailable),
    ''' ERROR_OCCURED_OR_APP_NOT_AVAILABLE, "0" for an empty list, or the JsonObject. An empty
    ''' response or an absorbed exception yields Nothing.
    ''' </summary>
    Public Function getAllAppCaleandarList()
        Try
            Dim responseGroup As String = HttpReq.urlAccess(CAL_SERVER + "/outlook/api/private/getAppList?", "authtoken=" & gEvdezaTicketId, True)
            Dim responseErr As String
            If String.Equals("TEMPORARILY_UNAVAILABLE", responseGroup) Then
                ServiceTempNotavailable = True
                Return responseGroup
            ElseIf Not String.IsNullOrEmpty(responseGroup) Then
                If Not responseGroup.Contains("ERROR_OCCURED_OR_APP_NOT_AVAILABLE") Then
                    Dim jsonGroup As IDictionary = JsonConvert.Import(responseGroup)
                    Dim GroupNameArray As New JsonArray
                    If jsonGroup.Count > 0 Then
                        Dim enumerator As System.Collections.IEnumerator
                        enumerator = jsonGroup.Keys.GetEnumerator()
                        While (enumerator.MoveNext())
                            Dim currentKey = enumerator.Current
                            GroupNameArray.Put(currentKey.ToString)
                        End While
                        getAppCalendarDetails(GroupNameArray)
                    End If
                    If evdezaAppCalendarsList.Count() = 0 Then
                        Return "0"
                    Else
                        Return evdezaAppCalendarsList
                    End If
                Else
                    Return "ERROR_OCCURED_OR_APP_NOT_AVAILABLE"
                End If
            End If
        Catch ex As Exception
            checkErrorMsg(ex)
        End Try
    End Function

    ''' <summary>
    ''' Differs from getGroupCalendarDetails in sending the id as the appId query parameter and in
    ''' storing only CKEY to CALNAME, with no key-to-id map.
    ''' </summary>
    Public Function getAppCalendarDetails(ByVal array As JsonArray)
        LogTheMessage("EvdezaCalendar.calModuleAction : ------------ Getting subscribed app list from evdeza ----------")
        Dim evdezaGrpId, responseGroup As String
        Dim map As Outlook.MAPIFolder
        Try
            map = getMapiFolder(map)
            For i = 0 To array.Length - 1
                evdezaGrpId = array(i).ToString
                responseGroup = HttpReq.urlAccess(CAL_SERVER + "/outlook/api/private/getAppCalendarDetails?", "appId=" & evdezaGrpId & "&authtoken=" & gEvdezaTicketId, True)
                If Not String.IsNullOrEmpty(responseGroup) Then
                    Dim json As IDictionary = JsonConvert.Import(responseGroup)
                    If json.Count > 0 Then
                        If CStr(json.Item("MSG")) = "" Then
                            evdezaAppCalendarsList.Put(json.Item("CKEY").ToString, json.Item("CALNAME"))
                        End If
                    End If
                End If
            Next i
        Catch ex As Exception
            Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error while getting subscribed apps from evdeza")
            Call checkErrorMsg(ex)
        End Try
    End Function

    ''' <summary>
    ''' Logs the message, source, stack and full text of the exception, then decides whether it
    ''' travels on. An exact "The RPC server is unavailable." message means Outlook has gone: it
    ''' sets calObjt.OlExp, records OUTLOOK_CLOSED in syncDetJsonObj and rethrows. If urlException
    ''' has set calObjt.urlexp it also rethrows; otherwise the exception is absorbed and the caller
    ''' carries on.
    ''' </summary>
    Public Function checkErrorMsg(ByVal err As Exception)
        Dim errmsg As String = err.Message
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error in checkErrorMsg " & err.Message)
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error in checkErrorMsg " & err.Source)
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error in checkErrorMsg " & err.StackTrace)
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error in checkErrorMsg " & err.ToString)
        If String.Compare(err.Message, "The RPC server is unavailable.") = 0 Then
            calObjt.OlExp = True
            syncDetJsonObj.Put("MSG", "OUTLOOK_CLOSED")
            Throw err
        End If
        If calObjt.urlexp Then
            Throw err
        End If
    End Function

    ''' <summary>
    ''' Same rules as the one-argument overload, but it closes the given reader before rethrowing in
    ''' the Outlook-closed case. In the urlexp case the reader is left open.
    ''' </summary>
    Public Function checkErrorMsg(ByVal err As Exception, ByVal file As StreamReader)
        Dim errmsg As String = err.Message
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error in checkErrorMsg " & err.Message)
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error in checkErrorMsg " & err.Source)
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error in checkErrorMsg " & err.StackTrace)
        Call LogTheMessage("EvdezaCalendar.calModuleAction : " & "Error in checkErrorMsg " & err.ToString)

        If String.Compare(err.Message, "The RPC server is unavailable.") = 0 Then
            file.Close()
            calObjt.OlExp = True
            syncDetJsonObj.Put("MSG", "OUTLOOK_CLOSED")
            Throw err
        End If
        If calObjt.urlexp Then
            Throw err
        End If
    End Function


    ''' <summary>
    ''' The argument's incoming value is ignored and overwritten; the result is the default Calendar
    ''' folder of the MAPI namespace. On failure it sends an error report and returns Nothing.
    ''' </summary>
    Public Function getMapiFolder(ByVal mapi As Outlook.MAPIFolder) As Outlook.MAPIFolder
        Try
            mapi = golApp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
            getMapiFolder = mapi
        Catch ex As Exception
            sendError(ex.ToString, "Outlook Exception")
        End Try
    End Function
    ''' <summary>
    ''' Looks a folder up by its EntryID string. On failure it returns Nothing after checkErrorMsg,
    ''' unless that rethrows.
    ''' </summary>
    Public Function getMapiFolder(ByVal defaultFolder As String, ByVal mapi As Outlook.MAPIFolder) As Outlook.MAPIFolder
        Try
            mapi = golApp.GetNamespace("MAPI").GetFolderFromID(defaultFolder)
            getMapiFolder = mapi
        Catch ex As Exception
            checkErrorMsg(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the appointment with the given EntryID, or Nothing when itemId is empty. COM
    ''' failures are reported and yield Nothing; other exceptions go through checkErrorMsg. An item
    ''' that is not an appointment makes CType throw InvalidCastException, which takes that second
    ''' path.
    ''' </summary>
    Public Function getMapiItem(ByVal itemId As String) As Outlook.AppointmentItem
        Try
            If itemId <> "" Then
                Return CType(golApp.GetNamespace("MAPI").GetItemFromID(itemId), Outlook.AppointmentItem)
            End If
        Catch exc As COMException
            LogTheMessage("EvdezaCalendar.calModuleAction : " & "Exception handled ")
            sendError(exc.ToString(), "Outlook Exception in Calendar Module")
            Return Nothing
        Catch ex As Exception
            checkErrorMsg(ex)
        End Try
    End Function

    ''' <summary>
    ''' Warns the user and sets calObjt.urlexp; from then on every checkErrorMsg call rethrows
    ''' instead of absorbing the error.
    ''' </summary>
    Public Function urlException(ByVal e As Net.WebException) As String
        MsgBox("Some Url Error has been occured. This may due to the following problem:" & vbNewLine & vbNewLine + "1.Network down. " & vbNewLine + "2.Access Error. ", MsgBoxStyle.Critical)
        calObjt.urlexp = True
        urlException = "throw error"
    End Function
    ''' <summary>
    ''' Reads DD1 for the current user from TABLE1 of PrfDetails.zip; a value of "0" means first
    ''' sync. No matching row also gives False.
    ''' </summary>
    Public Function isFirstSync() As Boolean
        Dim sql As String = "select DD1 from TABLE1 where AA1='" & escape(EvdezaUserId) & "'"
        Dim syncArray As JsonArray = CType(Database.ReadData(Application.StartupPath + "\data\PrfDetails.zip", sql, True), JsonArray)
        If syncArray.Count > 0 Then
            If String.Equals(CType(syncArray(0), JsonArray)(0).ToString, "0") Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Builds a JSON report and posts it to the SendErrorReport endpoint with the current token.
    ''' The report holds the OS, Outlook version, product code, plugin version, process bitness,
    ''' sync type and the exception text.
    ''' </summary>
    Public Sub sendError(ByVal ex As String, ByVal exceptionType As String)

        Dim Os As String = My.Computer.Info.OSFullName
        Dim sync = If(isFirstSync(), "First Sync", "Second Sync")
        Dim getversion As JsonArray = CType(Database.ReadData(StPath + "\data\PrfDetails.zip", "select bb2 from table2 where aa2='evdeza mail suite plugin'", True), JsonArray)
        Dim Version As String
        If getversion.Count > 0 Then
            Version = CStr(CType(getversion(0), JsonArray)(0))
        Else
            Version = ""
        End If

        ' EE2 holds two values joined by a comma; X,Y gives outlookVersion X and prodcode Y.
        Dim Productversion_productcode As JsonArray = CType(Database.ReadData(Application.StartupPath + "\data\PrfDetails.zip", "select EE2 from table2", True), JsonArray)

        Dim outlookVersion As String
        Dim prodcode As String
        If Productversion_productcode.Count > 0 Then
            Dim combineCode As String = CStr(CType(Productversion_productcode(0), JsonArray)(0))
            Dim ValArray As String() = Regex.Split(combineCode, ",")
            If ValArray.Count > 0 Then
                outlookVersion = ValArray(0)
                prodcode = ValArray(1)
            Else
                outlookVersion = ""
                prodcode = ""
            End If
        Else
            outlookVersion = ""
            prodcode = ""
        End If

        Dim issue As String = "Exception in Calendar : " + vbNewLine + vbNewLine _
                + "Install path  : " & Application.StartupPath & vbNewLine & vbNewLine + ex.ToString

        Dim errorObj As New JsonObject
        errorObj.Put("OS_version", Os)
        errorObj.Put("Outlook_version", outlookVersion)
        errorObj.Put("Product_code", prodcode)
        errorObj.Put("Version_no", Version)
        errorObj.Put("OutlookBitVersion", bitVersion)
        errorObj.Put("Sync_type", sync)
        errorObj.Put("Issues", issue)

        ' The tag OL is sent as Outlook Exception and also alerts the user; any other tag is sent
        ' unchanged as the issue type.
        If exceptionType.Equals("OL") Then
            errorObj.Put("Issue_type", "Outlook Exception")
            sMsgDlg("Ërror while accessing Outlook data")
        Else
            errorObj.Put("Issue_type", exceptionType)
        End If

        HttpReq.urlAccess(CAL_SERVER + "/outlook/api/private/SendErrorReport?", "errorObj=" & errorObj.ToString & "&authtoken=" & gEvdezaTicketId, True)
    End Sub

End Module
