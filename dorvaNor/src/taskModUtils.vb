' Shared state and helpers for importing tasks from a remote task service into Outlook.
' Module-level globals hold the Outlook application, folder lists, sync timestamps and flags.
' Helper routines log to a per-user file, show message boxes and make HTTP GET and POST calls.
' Parsing drives the import: for each JSON task it resolves the target Outlook folder, finds or
' creates the matching TaskItem, asks TasksIcsParser.chkConf how to settle a conflict, and writes
' the fields. iCalendar RRULE text is applied through getRRuleValue, which hands FREQ to
' getRecurrenceType and BYDAY to getByDay. The pattern type must therefore be set before day masks
' and positions are applied.
Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Security

Imports Jayrock.Json
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports System.Globalization

Module taskModUtils


    Public taskObjJsonArr As JsonArray

    ''' <summary>
    ''' Created when the module is first used; every MAPI lookup in Parsing goes through this one
    ''' Outlook session, for both folders and items.
    ''' </summary>
    Public golApp As New Outlook.Application
    ''' <summary>
    ''' Result bag for a sync run; Parsing stores its count of tasks written into Outlook here under
    ''' the key AZT.
    ''' </summary>
    Public taskDetJsonObj As New JsonObject

    Public gsEvdezaUserLogFile As String

    Public oXMLAddnotestozohoHttp As String
    Public HTTPGetnoteBool As Boolean
    Public HTTPAddnoteBool As Boolean
    Public NoNotetoadd As Boolean
    Public Chknote As Boolean
    Public servicechk As String

    ''' <summary>
    ''' Pairs a folder's identifier with its display name; the folder arrays below are lists of
    ''' these.
    ''' </summary>
    Public Structure FolderDetails
        Public id As String
        Public name As String

    End Structure

    Public Outlook_folders() As FolderDetails

    Public Evdeza_folders() As FolderDetails


    Public addtozoho_folders() As FolderDetails
    Public addtooutlook_folders() As FolderDetails
    Public getdeletedOl_folders() As FolderDetails

    Public chkfoldernotes As String
    Public all_folders As String

    Public defaultfolderid As String
    Public ZohonoteSyncTime As String
    Public OlnoteSyncTime As Date
    Public TmpZohonoteSyncTime As String
    Public TmpOlnoteSyncTime As Date
    Public alltask_folders As String

    Public Outlooktask_folders() As FolderDetails

    Public Zohotask_folders() As FolderDetails

    Public addtozohotask_Folders() As FolderDetails
    Public addtooutlooktask_Folders() As FolderDetails
    Public getdeletedOltask_folders() As FolderDetails
    ''' <summary>
    ''' Parsing compares each task's catId with this value. A match sends the task to Outlook's
    ''' default Tasks folder; anything else is looked up as a mapped folder.
    ''' </summary>
    Public defaultTaskfolderid As String
    Public chkfoldertasks As String
    ''' <summary>
    ''' When True, Parsing skips the lookup of an existing Outlook task and treats every incoming
    ''' task as new, creating a fresh item for each.
    ''' </summary>
    Public Chktask As Boolean
    Public ZohotaskSyncTime As String
    ''' <summary>
    ''' High-water mark of Outlook modification times seen while Parsing writes tasks. It only moves
    ''' forward, keeping the latest LastModificationTime of the items touched.
    ''' </summary>
    Public OltaskSyncTime As Date
    Public TmpZohotaskSyncTime As String
    Public TmpOltaskSyncTime As Date

    Public NoTasktoadd As Boolean
    Public HTTPGettaskBool As Boolean
    Public HTTPAddtaskBool As Boolean

    Public HTTPGetEvent As String
    Public HTTPPutEvent As String
    Public HTTPGetBool As Boolean
    Public HTTPPutBool As Boolean
    Public NoPutEvent As Boolean
    Public ChkFirst As Boolean
    ''' <summary>
    ''' Windows API pause for the calling thread, given in milliseconds.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" Alias "Sleep" (ByVal dwMilliseconds As Long)
    '=======================================================================================
    Public Declare Function sqlite_get_table Lib "SQLite3VB.dll" (ByVal DB_Handle As Long, ByVal SQLString As String, ByRef errStr As String) As Object()
    ''' <summary>
    ''' Declarations into a native SQLite wrapper library; the handle filled by sqlite3_open is
    ''' passed to the other calls as a Long.
    ''' </summary>
    Public Declare Sub sqlite3_close Lib "SQLite3VB.dll" (ByVal DB_Handle As Long)
    Public Declare Sub sqlite3_open Lib "SQLite3VB.dll" (ByVal FileName As String, ByRef handle As Long)

    Public gsLoginSuccess As Boolean
    Public gsLogoutSuccess As Boolean
    Public ZCalDel As Boolean
    Public OCalDel As Boolean
    Public OlFolderName As String
    Public OLfolderId As String
    Public zohofolder As String
    Public EvdezaFldrId As String
    Public sUserId As String
    Public EvdezaUserId As String
    Public ZUID As String
    Public Mig As String
    Public EvdezaSyncTime As String
    Public OlSyncTime As Date
    Public TmpEvdezaSyncTime As String
    Public TmpOlSyncTime As Date
    Public allDay As Boolean
    Public Declare Function number_of_rows_from_last_call Lib "SQLite3VB.dll" () As Long
    Public bGetRegUserPath As String                ' user-specific registry information

    Public gsEvdezaUserFolder As String
    Public gEvdezaTicketId As String
    Public CAL_SERVER As String
    Public BIZ_SERVERURL As String
    Public conflictfolder As String

    Public Const gsEvdezaAddinVersion As String = "1.0"
    ' folder and file locations on disk for this user
    Public Const REG_PATH As String = "Software\EvdezaCALENDAR\GE\OutlookEdition"
    Public Const R_KEY_USER_PATH As String = "userdatapath"
    ''' <summary>
    ''' File names start with a backslash because they are appended straight to the user data folder
    ''' path, as in bGetRegUserPath &amp; EVDEZA_LOG_FILE.
    ''' </summary>
    Public Const EVDEZA_LOG_FILE As String = "\zohotask.log"
    ''' <summary>
    ''' Per-user data file; Parsing reads TABLE19 from it through Tasks.ReadData.
    ''' </summary>
    Public Const EVDEZA_USER_DATA As String = "\data.zip"
    Public Const EVDEZA_USER_ICS As String = "\EvdezaTask.ics"
    Public Const OUTLOOK_USER_ICS As String = "\OutlookTask.ics"
    Public Const OUTLOOK_CONF_ICS As String = "\confcalendar.ics"
    Public Const EVDEZA_USER_XML As String = "\test.xml"

    Public Const DB_DATE_TIME_SEC_FORMAT As String = "YYYY-MM-DD HH:MM:SS"
    Public Const DB_DATE_TIME_LOG_SEC_FORMAT As String = "DDD MMM DD HH:MM:SS YYYY"

    Public Const DB_DATE_TIME_LOG_FORMAT As String = "YYYY-MM-DD HH:MM:SS"
    Dim nID As Integer

    ''' <summary>
    ''' Appends one timestamped line to the file at bGetRegUserPath plus EVDEZA_LOG_FILE, opening
    ''' and closing the file on each call. For example, "sync done" is written as "[&lt;Now&gt;] -
    ''' sync done".
    ''' </summary>
    Public Sub LogTheMessage(ByVal sLogMsg As String)

        On Error GoTo ErrHandler

        Dim nFile As Short
        Dim sFile As String
        Dim sOutput As String

        ' Empty messages are dropped without touching the file.
        If sLogMsg = "" Then Exit Sub
        ' FreeFile picks an unused VB file number, so this call does not collide with another open
        ' handle.
        nFile = FreeFile()
        sFile = bGetRegUserPath & EVDEZA_LOG_FILE
        sOutput = "[" & Now() & "]" & " - " & sLogMsg
        FileOpen(nFile, sFile, OpenMode.Append)
        PrintLine(nFile, sOutput)
        FileClose(nFile)

        Exit Sub
' A failure opening or writing the file is reported to the user in four message boxes rather than
' logged, since the log itself is what failed.
ErrHandler:
        Call sMsgDlg("Error while writing log message")
        Call sMsgDlg("error while writing log message " & Err.GetException.Source)
        Call sMsgDlg("error while writing log message " & Err.GetException.StackTrace)
        Call sMsgDlg("error while writing log message " & Err.GetException.Message)

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a single-quoted SQL literal; for
    ''' example, it's becomes it''s.
    ''' </summary>
    Public Function escape(ByVal str As String) As String
        Return Replace(str, "'", "''")
    End Function

    ''' <summary>
    ''' Returns everything after the first colon of an iCalendar content line, so RRULE:FREQ=DAILY
    ''' gives FREQ=DAILY. With no colon, InStr returns 0, Mid starts at 1 and the whole string comes
    ''' back.
    ''' </summary>
    Public Function getICSValue(ByVal str As String) As String
        Return Mid(str, InStr(str, ":") + 1, Len(str))
    End Function

    ''' <summary>
    ''' Shows a message box with a fixed title. nDlgType 0, 1 and 2 pick the information, critical
    ''' and exclamation icons; any other value shows nothing.
    ''' </summary>
    Public Sub sMsgDlg(ByVal SMsg As String, Optional ByVal nDlgType As Integer = 0)
        If nDlgType = 0 Then
            MsgBox(SMsg, MsgBoxStyle.Information, "Evdeza CALENDAR Outlook Edition")
        ElseIf nDlgType = 1 Then
            MsgBox(SMsg, MsgBoxStyle.Critical, "Evdeza CALENDAR Outlook Edition")
        ElseIf nDlgType = 2 Then
            MsgBox(SMsg, MsgBoxStyle.Exclamation, "Evdeza CALENDAR Outlook Edition")
        End If
    End Sub

    ''' <summary>
    ''' Assigns value to target and returns it, letting an assignment be used inside an expression.
    ''' </summary>
    Public Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Sends one HTTP request and returns the body as text. Non-empty content is posted as a
    ''' form-encoded body; empty content triggers a GET. On any exception the error is logged and an
    ''' empty string is returned, so callers cannot tell a failure from an empty response.
    ''' </summary>
    Public Function urlAccess(ByVal url As String, ByVal content As String, Optional ByVal gets As Boolean = False) As String
        ' The URL and body are logged together before sending, and the response is logged after it
        ' is read.
        LogTheMessage(url + content)

        Dim oXMLResult As String = ""
        Dim whHeader As System.Net.WebHeaderCollection = New WebHeaderCollection()


        whHeader.Add("From", "Outlook")

        Try
            Dim requestHTTP As System.Net.HttpWebRequest = WebRequest.Create(url)
            ' With KeepAlive off, the connection is closed after each call instead of being
            ' reused.
            requestHTTP.KeepAlive = False
            Dim responseHTTP As System.Net.HttpWebResponse
            Dim postBuf As Byte()
            Dim os As IO.Stream
            ' StrComp returns 1 when content is non-empty, so only then is a POST made; an empty
            ' string or Nothing compares equal to "" and falls to the GET branch.
            If StrComp(content, "") > 0 Then
                requestHTTP.Headers = whHeader
                requestHTTP.Method = "POST"
                requestHTTP.ContentType = "application/x-www-form-urlencoded"
                postBuf = System.Text.Encoding.UTF8.GetBytes(content)
                ' ContentLength is the UTF-8 byte count rather than the character count, so text
                ' with non-ASCII characters is sized correctly.
                requestHTTP.ContentLength = postBuf.Length
                os = requestHTTP.GetRequestStream()
                os.Write(postBuf, 0, postBuf.Length)
                os.Close()
            Else
                requestHTTP.Headers = whHeader
                requestHTTP.Method = "GET"
                requestHTTP.ContentType = "text/plain"
            End If
            ' This is set after the POST body has already been written, so the 300000 ms (five
            ' minute) limit governs the wait in GetResponse.
            requestHTTP.Timeout = 300000
            requestHTTP.UserAgent = "PelviVo"
            responsehttp = requestHTTP.GetResponse()

            ' The response body is decoded as UTF-8, whatever charset the server declares.
            Dim responseStream As StreamReader = New StreamReader(responsehttp.GetResponseStream(), System.Text.Encoding.UTF8)


            oXMLResult = responseStream.ReadToEnd()
            LogTheMessage("Responce " + oXMLResult)
            responsehttp.Close()
            responseStream.Close()
            responsehttp = Nothing
            requestHTTP = Nothing

        Catch ex As Exception
            LogTheMessage(ex.ToString)
        End Try
        Return oXMLResult
    End Function

    ''' <summary>
    ''' Posts olxml as the UTF-8 request body to url with content appended to the address. Returns
    ''' the response text, read with StreamReader's default encoding; no content type is set. On an
    ''' exception the source, stack trace and message are logged and Nothing is returned.
    ''' </summary>
    Public Function uploadFileURL(ByVal url As String, ByVal content As String, ByVal olxml As String) As String
        Dim UploadResponse As String
        Try

            Dim oXMLResult As String = ""
            Dim whHeader As System.Net.WebHeaderCollection = New WebHeaderCollection()


            whHeader.Add("From", "Outlook")

            ' url and content are joined without a separator, so content must carry its own ? or &
            ' prefix if it is a query string.
            Dim requestHTTP As System.Net.HttpWebRequest = WebRequest.Create(url & content)
            requestHTTP.Method = "POST"
            requestHTTP.Headers = whHeader
            requestHTTP.KeepAlive = False
            Dim byteData As Byte() = System.Text.UTF8Encoding.UTF8.GetBytes(olxml)
            Dim stream As Stream = requestHTTP.GetRequestStream()
            stream.Write(byteData, 0, byteData.Length)
            stream.Close()

            Dim response As WebResponse = requestHTTP.GetResponse()
            stream = response.GetResponseStream()
            Dim responsereader As StreamReader = New StreamReader(stream)
            UploadResponse = responsereader.ReadToEnd()
            responsereader.Close()
            response.Close()

        Catch ex As Exception
            LogTheMessage("upload file url :: " + ex.Source)
            LogTheMessage("upload file url :: " + ex.StackTrace)
            LogTheMessage("upload file url :: " + ex.Message)
        End Try
        Return UploadResponse

    End Function

    ''' <summary>
    ''' Imports each task object from taskarr into Outlook and records the mapping, then passes the
    ''' ids read from the local data file to TasksIcsParser.gettasksbyFolder. The count of tasks
    ''' written is stored in taskDetJsonObj under AZT; the function returns no value of its own. An
    ''' exception inside a field-writing block is logged, and the loop moves on to the next task.
    ''' </summary>
    Public Function Parsing(ByVal taskarr As JsonArray)
        Dim idxjv As Integer
        Dim olFolderobj As Outlook.MAPIFolder
        Dim defaultfolder As Outlook.MAPIFolder
        Dim taskObj As New JsonObject
        Dim cnt As Integer
        Dim addedCnt As Integer

        cnt = taskarr.Count
        LogTheMessage("Parsing called ")
        LogTheMessage("cnt as count " + CStr(taskarr.Count))
        For idxjv = 0 To cnt - 1
            LogTheMessage("Entering parsing ")
            taskObj = taskarr(idxjv)
            ' Each object must carry last-Modi, catId and taskId: last-Modi goes to chkConf, catId
            ' picks the folder and taskId keys the mapping. A failure here, outside the Try
            ' blocks, ends the whole call.
            Dim zoModi As Date = CDate(taskObj.Item("last-Modi"))
            Dim zoFolderId As String = taskObj.Item("catId")
            Dim zoId As String = taskObj.Item("taskId")

            Dim olFolderId As String
            If (zoFolderId <> defaultTaskfolderid) Then
                LogTheMessage("EvdezaFldId=----------" + zoFolderId)
                ' Non-default categories are translated to an Outlook folder EntryID, and that
                ' folder is opened directly. olFolderId keeps that EntryID so the move check below
                ' can compare it with an item's parent.
                olFolderId = TasksIcsParser.GetOLtaskfldIdByzohofldId(zoFolderId)
                olFolderobj = golApp.Application.GetNamespace("MAPI").GetFolderFromID(olFolderId)

            Else
                ' Default is a marker value, not an EntryID. The move check below skips it, so a
                ' task already sitting in another folder stays there when its category is the
                ' default.
                olFolderId = "Default"
                olFolderobj = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)

            End If
            Dim oolAppt As TaskItem
            Dim olTaskId As String
            Dim confstate As String

            ' An id of "0" means no Outlook item is known, and the task is created fresh; with
            ' Chktask set, every task goes that way.
            If Not (Chktask) Then
                olTaskId = Tasks.getOltaskIdByZohotaskId(Trim(zoId))
            Else
                olTaskId = "0"
            End If


            If (olTaskId <> "0") Then
                oolAppt = golApp.Application.GetNamespace("MAPI").GetItemFromID(olTaskId)
                ' A task whose category now maps to a different folder is moved by deleting the
                ' old item and adding a new one in the target folder. Tasks.updateOLTaskIdindb
                ' receives the old parent folder's EntryID before Delete removes the item.
                If (olFolderId <> "Default" And olFolderId <> oolAppt.Parent.EntryID) Then
                    Tasks.updateOLTaskIdindb(oolAppt.Parent.EntryID)
                    oolAppt.Delete()
                    oolAppt = olFolderobj.Items.Add(olItemType.olTaskItem)
                End If
            Else
                oolAppt = olFolderobj.Items.Add(olItemType.olTaskItem)
            End If


            LogTheMessage("zoappt" + olTaskId)

            ' Only tasks that already had an Outlook item go through chkConf; new ones take the
            ' conflict-free state "Nothing".
            If (olTaskId <> "0") Then
                confstate = TasksIcsParser.chkConf(oolAppt.EntryID, zoId, zoModi)
            Else
                confstate = "Nothing"
            End If
            ' Zohotask-Outlook conflict state handling
            If confstate = "Nothing" Then
                ' Conflict-free case: the task's fields are written onto the Outlook item, which
                ' is then saved. The item is recorded with TasksIcsParser.addzohotasksinoutlook
                ' under its EntryID, the remote id and the folder's EntryID.
                Try

                    Dim trigger As Date
                    trigger = CDate(taskObj.Item("trigger"))
                    Dim rruleval As String = taskObj.Item("rrule")

                    ' Moves OltaskSyncTime forward to this item's modification time when that is
                    ' newer; the value is read before this run's Save. Outlook reports 1/1/4501 as
                    ' its no-date value, and that value is replaced by Now so the mark never jumps
                    ' to that far-future date.
                    If (oolAppt.LastModificationTime > OltaskSyncTime) Then
                        If (oolAppt.LastModificationTime = CDate("1/1/4501")) Then
                            OltaskSyncTime = Now()
                        Else
                            OltaskSyncTime = oolAppt.LastModificationTime
                        End If
                    End If


                    ' Priority 4 maps to High and 3 to Low. Other values are cast straight to
                    ' OlImportance, whose Low, Normal and High are 0, 1 and 2, so priority 1 gives
                    ' Normal.
                    If taskObj.Item("priority") = 4 Then
                        oolAppt.Importance = OlImportance.olImportanceHigh
                    ElseIf taskObj.Item("priority") = 3 Then
                        oolAppt.Importance = OlImportance.olImportanceLow
                    Else
                        oolAppt.Importance = CInt(taskObj.Item("priority"))
                    End If
                    oolAppt.StartDate = CDate((taskObj.Item("dtstart")))
                    Dim nullstartDate As Nullable(Of DateTime)
                    nullstartDate = CDate(Format(Now(), "MM/dd/yyyy"))

                    ' A blank status leaves the item's status as it is; getStatus also ignores
                    ' codes outside 0 to 4.
                    If (taskObj.Item("status").ToString <> "") Then
                        getStatus(taskObj.Item("status").ToString, oolAppt)
                    End If
                    ' With a recurrence rule, DueDate is not set here and getRRuleValue applies
                    ' the rule instead; only non-recurring tasks take DueDate straight from due.
                    If Not (String.IsNullOrEmpty(rruleval)) Then
                        getRRuleValue(CStr(taskObj.Item("rrule")), oolAppt, (taskObj.Item("dtstart")).ToString, CStr(taskObj.Item("due")))
                    Else
                        oolAppt.DueDate = CDate(taskObj.Item("due"))
                    End If

                    LogTheMessage("Trigger " + CStr(trigger))
                    ' A reminder is switched on only when the object has a trigger entry, and
                    ' ReminderTime is then taken from that entry.
                    If taskObj.Item("trigger") IsNot Nothing Then
                        LogTheMessage("Trigger true")
                        oolAppt.ReminderSet = True
                        oolAppt.ReminderTime = CDate(taskObj.Item("trigger"))
                    End If
                    oolAppt.Body = CStr(taskObj.Item("desc"))
                    oolAppt.Subject = CStr(taskObj.Item("summary"))
                    oolAppt.ContactNames = CStr(taskObj.Item("attendee"))
                    oolAppt.Owner = CStr(taskObj.Item("owner"))
                    oolAppt.PercentComplete = CInt(taskObj.Item("per-comp"))
                    addedCnt = addedCnt + 1
                    oolAppt.Save()
                    ' The mapping is stored only after Save, because a new Outlook item has no
                    ' EntryID until it is saved.
                    TasksIcsParser.addzohotasksinoutlook(oolAppt.EntryID, zoId, olFolderobj.EntryID)
                    oolAppt = Nothing
                    LogTheMessage("Succesfully saved is conf nothing")
                Catch e As Exception

                    LogTheMessage("Excetption while adding to outlook " & e.StackTrace)
                    LogTheMessage("Excetption while adding to outlook " & e.Source)
                    LogTheMessage("Excetption while adding to outlook " & e.Message)

                End Try
            ElseIf (confstate = "Check") Then
                ' The Check state writes the same fields as the conflict-free branch, with two
                ' differences. OltaskSyncTime takes the modification time as it is, without the
                ' 1/1/4501 replacement. Status is set before the start date.
                Try

                    Dim trigger As Date
                    trigger = CDate(taskObj.Item("trigger"))
                    Dim rruleval As String = taskObj.Item("rrule")

                    If (oolAppt.LastModificationTime > OltaskSyncTime) Then
                        OltaskSyncTime = oolAppt.LastModificationTime
                    End If

                    If taskObj.Item("priority") = 4 Then
                        oolAppt.Importance = OlImportance.olImportanceHigh
                    ElseIf taskObj.Item("priority") = 3 Then
                        oolAppt.Importance = OlImportance.olImportanceLow
                    Else
                        oolAppt.Importance = CInt(taskObj.Item("priority"))
                    End If
                    If (taskObj.Item("status").ToString <> "") Then
                        getStatus(taskObj.Item("status").ToString, oolAppt)
                    End If
                    oolAppt.StartDate = CDate((taskObj.Item("dtstart")))
                    If Not (String.IsNullOrEmpty(rruleval)) Then
                        getRRuleValue(CStr(taskObj.Item("rrule")), oolAppt, CStr(taskObj.Item("dtstart")), CStr(taskObj.Item("due")))
                    Else
                        oolAppt.DueDate = CDate(taskObj.Item("due"))
                    End If

                    If taskObj.Item("trigger") IsNot Nothing Then
                        oolAppt.ReminderSet = True
                        oolAppt.ReminderTime = CDate(taskObj.Item("trigger"))
                    End If
                    Dim nullstartDate As Nullable(Of DateTime)
                    nullstartDate = CDate(Format(Now(), "MM/dd/yyyy"))
                    oolAppt.Body = CStr(taskObj.Item("desc"))
                    oolAppt.Subject = CStr(taskObj.Item("summary"))
                    oolAppt.ContactNames = CStr(taskObj.Item("attendee"))
                    oolAppt.Owner = CStr(taskObj.Item("owner"))
                    oolAppt.PercentComplete = CInt(taskObj.Item("per-comp"))
                    addedCnt = addedCnt + 1
                    oolAppt.Save()
                    TasksIcsParser.addzohotasksinoutlook(oolAppt.EntryID, zoId, olFolderobj.EntryID)
                    oolAppt = Nothing
                    LogTheMessage("succesfully saved isconf check ")
                Catch e As Exception

                    LogTheMessage("Excetption while adding to outlook " & e.StackTrace)
                    LogTheMessage("Excetption while adding to outlook " & e.Source)
                    LogTheMessage("Excetption while adding to outlook " & e.Message)
                End Try
            ElseIf (confstate = "False") Then
                LogTheMessage("ooltask outlok wins ")
                TasksIcsParser.ModifytaskinEvdeza(oolAppt.EntryID, zoFolderId, zoId, olFolderobj.EntryID)
            End If
            oolAppt = Nothing

        Next

        ' After the loop, the first column of each TABLE19 row from the user's data file is joined
        ' into one comma list with a trailing comma; ids a and b give "a,b,". That list and the
        ' added count go to gettasksbyFolder, and the call is skipped when there are no rows.
        Dim aid As String
        aid = ""
        Dim sql1 As String = "select AA19 from TABLE19"
        Dim taskIdarr As JsonArray
        Dim utCnt As Integer

        taskIdarr = Tasks.ReadData(bGetRegUserPath & EVDEZA_USER_DATA, sql1, True)
        utCnt = taskIdarr.Count


        If utCnt > 0 Then

            For idxjv = 0 To utCnt - 1
                Dim taskIdarrobj As JsonArray
                taskIdarrobj = taskIdarr(idxjv)
                aid = aid & taskIdarrobj(0) & ","
            Next
            TasksIcsParser.gettasksbyFolder(aid, addedCnt)
        End If
        taskDetJsonObj.Put("AZT", addedCnt)
        LogTheMessage("PARsing ended")
    End Function


    ''' <summary>
    ''' Maps the remote status code to Outlook: 0 not started, 1 in progress, 2 complete, 3 waiting,
    ''' 4 deferred. Any other string leaves Status unchanged. The item is not saved here; callers
    ''' save it.
    ''' </summary>
    Public Function getStatus(ByVal stat As String, ByVal obj As Outlook.TaskItem)
        If (stat = "1") Then
            obj.Status = Outlook.OlTaskStatus.olTaskInProgress
        ElseIf (stat = "2") Then
            obj.Status = Outlook.OlTaskStatus.olTaskComplete
        ElseIf (stat = "3") Then
            obj.Status = Outlook.OlTaskStatus.olTaskWaiting
        ElseIf (stat = "4") Then
            obj.Status = Outlook.OlTaskStatus.olTaskDeferred
        ElseIf (stat = "0") Then
            obj.Status = Outlook.OlTaskStatus.olTaskNotStarted
        End If
    End Function

    ''' <summary>
    ''' Applies an RRULE line to the task's recurrence pattern part by part, saving after each
    ''' change, and returns True only if no part threw. FREQ must come first, because only its
    ''' branch sets recurPattern; without it, INTERVAL, BYDAY, BYSETPOS, BYMONTHDAY and BYMONTH
    ''' throw and False is returned. For FREQ=MONTHLY;BYDAY=TU;BYSETPOS=2 the steps run: monthly is
    ''' set, BYDAY makes it month-nth on Tuesday, and instance 2 gives the second Tuesday.
    ''' </summary>
    Public Function getRRuleValue(ByVal rrule As String, ByVal oolAppt As TaskItem, ByVal dtstart As String, ByVal due As String) As Boolean

        Dim retval As Boolean
        Try
            Dim recurArr As String()
            Dim recurVals As Object
            Dim recurValItem As String
            Dim recurPattern As Outlook.RecurrencePattern
            ' getICSValue drops the RRULE: prefix, so FREQ=WEEKLY;INTERVAL=2 splits into two
            ' parts.
            recurArr = Split(getICSValue(rrule), ";")
            Dim j As Short
            For j = 0 To UBound(recurArr)
                recurVals = recurArr(j)

                If InStr(recurVals, "FREQ") >= 1 Then
                    LogTheMessage("FREQ " & Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)))
                    getRecurrenceType(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)), oolAppt)
                    ' The pattern is fetched after the type is set and kept in recurPattern for
                    ' the later branches.
                    recurPattern = oolAppt.GetRecurrencePattern()
                    oolAppt.Save()
                ElseIf InStr(recurVals, "INTERVAL") >= 1 Then
                    LogTheMessage("Interval ")
                    ' Yearly patterns skip INTERVAL, leaving Outlook's interval as it is.
                    If (recurPattern.RecurrenceType <> olRecurrenceType.olRecursYearly) Then
                        oolAppt.GetRecurrencePattern.Interval = CInt(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)))
                        oolAppt.Save()
                    End If
                ElseIf InStr(recurVals, "COUNT") >= 1 Then
                    LogTheMessage("COUNT " & Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)))
                    oolAppt.GetRecurrencePattern.Occurrences = CInt(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)))
                    oolAppt.Save()
                ElseIf InStr(recurVals, "UNTIL") >= 1 Then
                    LogTheMessage("UNTIL " & TasksIcsParser.getICSDate(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)), False))
                    ' UNTIL bounds the pattern: PatternStartDate comes from dtstart, and
                    ' PatternEndDate comes from the UNTIL value parsed by
                    ' TasksIcsParser.getICSDate.
                    oolAppt.GetRecurrencePattern().NoEndDate = False
                    oolAppt.GetRecurrencePattern().PatternStartDate = CDate(dtstart)
                    oolAppt.GetRecurrencePattern().PatternEndDate = TasksIcsParser.getICSDate(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)), False)

                    oolAppt.Save()
                ElseIf InStr(recurVals, "BYDAY") >= 1 Then
                    LogTheMessage("BYDAY " + Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)))
                    ' A daily rule with BYDAY is switched to weekly and saved before the day mask
                    ' is applied. FREQ=DAILY;BYDAY=MO,FR therefore recurs on Mondays and Fridays
                    ' each week.
                    If (recurPattern.RecurrenceType <> Outlook.OlRecurrenceType.olRecursDaily) Then
                        LogTheMessage("not daily")
                        getByDay(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)), oolAppt)
                        oolAppt.Save()
                    Else
                        LogTheMessage("byday values")
                        recurPattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly
                        oolAppt.Save()
                        getByDay(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)), oolAppt)
                    End If
                    oolAppt.Save()
                ElseIf InStr(recurVals, "BYSETPOS") >= 1 Then
                    LogTheMessage("BYSETPOS " + Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)))
                    recurValItem = Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals))
                    ' BYSETPOS becomes the Nth instance, which is used by the month-nth and
                    ' year-nth types that getByDay sets.
                    recurPattern.Instance = CShort(recurValItem)
                    oolAppt.Save()
                ElseIf InStr(recurVals, "BYMONTHDAY") >= 1 Then
                    LogTheMessage("bymonth day " & CShort(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals))))
                    recurPattern.DayOfMonth = CShort(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)))
                    oolAppt.Save()
                ElseIf InStr(recurVals, "BYMONTH") >= 1 Then
                    LogTheMessage("bymonth " & CShort(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals))))
                    recurPattern.MonthOfYear = CInt(Mid(recurVals, InStr(recurVals, "=") + 1, Len(recurVals)))
                    oolAppt.Save()
                End If
                oolAppt.Save()
                recurVals = ""
            Next j
            retval = True
        Catch ex As Exception
            LogTheMessage("message : " & ex.Message)
            LogTheMessage("source : " & ex.Source)
            LogTheMessage("stacktrace : " & ex.StackTrace)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Turns a comma list of iCalendar day codes into Outlook's DayOfWeekMask by summing
    ''' OlDaysOfWeek flags; MO,WE,FR gives 2+8+32 = 42. Monthly and yearly types are first switched
    ''' to their nth variants so the mask picks a weekday. Unknown codes add nothing. Codes are
    ''' added, not OR-ed, so each should appear once. Returns "True" on success and Nothing after a
    ''' caught exception.
    ''' </summary>
    Public Function getByDay(ByVal bDay As String, ByVal oolAppt As TaskItem) As String
        Dim retval As String
        Dim byDayArray As String()
        Dim byDayValues As Object
        Dim daysTemp As Short
        Dim recurTimePat As Outlook.RecurrencePattern
        recurTimePat = oolAppt.GetRecurrencePattern()
        If oolAppt.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthly Then
            recurTimePat.RecurrenceType = olRecurrenceType.olRecursMonthNth
            oolAppt.Save()
        ElseIf oolAppt.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearly Then
            recurTimePat.RecurrenceType = olRecurrenceType.olRecursYearNth
            oolAppt.Save()
        End If

        byDayArray = Split(bDay, ",")

        Try
            daysTemp = 0
            LogTheMessage("byday " + CStr(byDayArray.Length))
            Dim j As Integer
            For j = 0 To UBound(byDayArray)
                LogTheMessage("Format " + byDayArray(j))
                If byDayArray(j) = "SU" Then
                    daysTemp = daysTemp + Outlook.OlDaysOfWeek.olSunday
                ElseIf byDayArray(j) = "MO" Then
                    daysTemp = daysTemp + Outlook.OlDaysOfWeek.olMonday
                ElseIf byDayArray(j) = "TU" Then
                    daysTemp = daysTemp + Outlook.OlDaysOfWeek.olTuesday
                ElseIf byDayArray(j) = "WE" Then
                    daysTemp = daysTemp + Outlook.OlDaysOfWeek.olWednesday
                ElseIf byDayArray(j) = "TH" Then
                    daysTemp = daysTemp + Outlook.OlDaysOfWeek.olThursday
                ElseIf byDayArray(j) = "FR" Then
                    daysTemp = daysTemp + Outlook.OlDaysOfWeek.olFriday
                ElseIf byDayArray(j) = "SA" Then
                    daysTemp = daysTemp + Outlook.OlDaysOfWeek.olSaturday
                End If
                LogTheMessage("vvv" + CStr(daysTemp))
                ' The mask is written on every pass, so after the loop it holds the full sum.
                recurTimePat.DayOfWeekMask = daysTemp
            Next j
            oolAppt.Save()
            retval = CStr(True)
        Catch e As Exception
            LogTheMessage(e.Message)
            LogTheMessage(e.StackTrace)
            LogTheMessage(e.Source)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Sets the pattern type from the FREQ value WEEKLY, DAILY, MONTHLY or YEARLY and saves the
    ''' item. Other values, such as HOURLY, leave the type as it is but still return True. False is
    ''' returned only if fetching the pattern or saving throws.
    ''' </summary>
    Public Function getRecurrenceType(ByVal Rtype As String, ByVal oolAppt As TaskItem) As Boolean
        Dim retval As Boolean
        Try
            Dim recurTimePat As Outlook.RecurrencePattern
            recurTimePat = oolAppt.GetRecurrencePattern()

            If Rtype = "WEEKLY" Then
                recurTimePat.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly
                oolAppt.Save()
            ElseIf Rtype = "DAILY" Then
                recurTimePat.RecurrenceType = Outlook.OlRecurrenceType.olRecursDaily
                oolAppt.Save()
            ElseIf Rtype = "MONTHLY" Then
                recurTimePat.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthly
                oolAppt.Save()
            ElseIf Rtype = "YEARLY" Then
                recurTimePat.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearly
                oolAppt.Save()
            End If
            retval = True
        Catch e As Exception
            LogTheMessage("getRecurrence Type Error " & e.Message)
            LogTheMessage("getRecurrence Type Error " & e.Source)
            LogTheMessage("getRecurrence Type Error " & e.StackTrace)
        End Try
        Return retval
    End Function
End Module
