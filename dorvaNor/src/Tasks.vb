' Keeps Outlook tasks and a server's task list in step, using a local SQLite file (data.zip) to
' hold state between runs. TABLE5 row AA5=3 holds the two last-sync times, TABLE17 maps each
' Outlook EntryID (AA17) to a server task ID (BB17) and a folder (CC17), TABLE14 maps folder
' EntryIDs to category IDs, and TABLE18 collects conflict rows. SetUsertaskvalue fills the globals
' OltaskSyncTime and ZohotaskSyncTime from that row, listtasksbyfolder raises OltaskSyncTime while
' it exports changed tasks to OutlookTask.ics, and setTaskSyncTime writes both values back.
' Deletions are passed both ways through TABLE17. Every database step goes through ReadData, and
' each server call that sees an ended session clears the ticket and login flag.
Imports Jayrock.Json
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports dorvaNor.TasksIcsParser
Imports dorvaNor.taskClasses

Module Tasks
    ''' <summary>
    ''' Shared helper whose gen_recur_taskOlItem and getRecurrDeleteTask supply the recurrence and
    ''' EXDATE text for recurring tasks in listtasksbyfolder.
    ''' </summary>
    Dim task As New taskClasses

    ''' <summary>
    ''' Loads the two sync times from TABLE5 row AA5=3, BB5 into OltaskSyncTime and CC5 into
    ''' ZohotaskSyncTime. A stored "0" in BB5 means no earlier Outlook sync, so the Outlook time
    ''' falls back to five years before now. When the row is missing, both values take their
    ''' defaults: the Outlook time goes five years back and the server time becomes "0".
    ''' </summary>
    Public Sub SetUsertaskvalue()
        Dim bOk As Boolean = True
        Dim tJsonListOneRow As JsonArray
        Dim tJsonUserTime As JsonArray
        Dim mrowCnt As Integer
        Dim defaultTime As DateTime = Now       ''set the default time as the current time behind 5 year
        defaultTime = defaultTime.AddYears(-5)
        Dim dbName As String = bGetRegUserPath & "\data.zip"
        Dim qryStr As String
        qryStr = "select BB5,CC5 from TABLE5 where AA5=3"
        tJsonUserTime = ReadData(dbName, qryStr, bOk)
        mrowCnt = tJsonUserTime.Count
        LogTheMessage("mrowCnt : " & CStr(mrowCnt))
        If mrowCnt > 0 Then
            tJsonListOneRow = tJsonUserTime(0)
            ' ReadData returns each row as a JsonArray in column order, so index 0 is BB5 and
            ' index 1 is CC5.
            If tJsonListOneRow(0) = "0" Then
                OltaskSyncTime = defaultTime
            Else
                ' CDate parses in the current culture, the same format CStr uses when
                ' setTaskSyncTime stores the value.
                OltaskSyncTime = CDate(tJsonListOneRow(0))
            End If
            LogTheMessage(tJsonListOneRow(0) & "----SetUsertaskvalue----" & OltaskSyncTime)
            ZohotaskSyncTime = tJsonListOneRow(1)
        Else
            OltaskSyncTime = defaultTime
            ZohotaskSyncTime = "0"
        End If
    End Sub

    ''' <summary>
    ''' Sends server-side deletions for Outlook tasks that are gone. Each mapped EntryID in TABLE17
    ''' is looked up, and if no item comes back, or the item sits in a folder named "Deleted Items"
    ''' or "Trash", its server ID is found and Callzohotaskdelete removes it on the server along
    ''' with the mapping. The whole loop shares one Try, so an exception ends the pass for the
    ''' remaining rows, and the result is True either way.
    ''' </summary>
    Public Function getDeletedOltasks() As Boolean
        Dim bOk As Boolean = True
        Dim qrystr As String
        Dim jSONArray As JsonArray
        Dim olEntryId As String
        LogTheMessage("getting deleted task from outlook")
        Dim dbName As String = bGetRegUserPath & "\data.zip"
        qrystr = "select AA17 from TABLE17"
        jSONArray = ReadData(dbName, qrystr, bOk)
        Dim nRowCnt As Integer = jSONArray.Count
        Dim olTask As Microsoft.Office.Interop.Outlook.TaskItem
        Try
            If nRowCnt > 0 Then
                Dim oFolder As Outlook.Folder
                For i = 0 To nRowCnt - 1
                    Dim jsonOneRow As JsonArray = jSONArray(i)
                    olEntryId = jsonOneRow(0)
                    ' GetItemFromID resolves the EntryID in the MAPI namespace of the running
                    ' Outlook instance.
                    olTask = golApp.Application.GetNamespace("MAPI").GetItemFromID(olEntryId)
                    If olTask IsNot Nothing Then
                        oFolder = olTask.Parent
                        ' Only the folder name is tested, so an item in a folder with any other
                        ' name counts as still present.
                        If oFolder.Name = "Deleted Items" Or oFolder.Name = "Trash" Then
                            Dim evdezaId As String
                            evdezaId = chkforfirsttaskSync(olEntryId)
                            ' A result of "0" from chkforfirsttaskSync means the task has no
                            ' mapping, so no server call is made.
                            If evdezaId <> "0" Then
                                Callzohotaskdelete(evdezaId, gEvdezaTicketId)
                            End If
                        End If
                    Else
                        Dim evdezaId As String
                        evdezaId = chkforfirsttaskSync(olEntryId)
                        If evdezaId <> "0" Then
                            Callzohotaskdelete(evdezaId, gEvdezaTicketId)
                        End If
                    End If
                    olTask = Nothing
                Next
            End If

        Catch ex As Exception
            LogTheMessage("Delete outlook " + ex.Source)
            LogTheMessage("Delete outlook " + ex.StackTrace)
            LogTheMessage("Delete outlook " + ex.Message)
        End Try
        getDeletedOltasks = True
        LogTheMessage("Exiting getDeletedOlTask Method")
    End Function
    ''' <summary>
    ''' Asks the server to delete task EvdezaId, using the global ticket. A "Session Invalid" reply
    ''' or the server's error page is treated as an expired session: the ticket is cleared, login is
    ''' marked failed, the user is told, and the TABLE17 row stays in place, so the next
    ''' getDeletedOltasks pass meets it again. Only a reply without those markers removes the
    ''' mapping row by BB17.
    ''' </summary>
    Public Sub Callzohotaskdelete(EvdezaId As String, IAM As String)
        LogTheMessage("EvdezaId------" + EvdezaId)
        Dim eventXML As String
        Dim dbName As String
        Dim qryStr As String
        eventXML = urlAccess(BIZ_SERVERURL + "/tasks/SyncOutlookTasks?", "action=deltask&taskId=" & EvdezaId & "&ticket=" + gEvdezaTicketId, True)
        ' Line breaks are stripped so the exact match against "Session Invalid" still holds when
        ' the reply ends with a newline.
        eventXML = Replace(eventXML, vbNewLine, "")
        If eventXML = "Session Invalid" Then
            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Exit Sub
        ElseIf InStr(eventXML, "Sorry we are unable to process your request. Please try again later.</td>") Then
            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Exit Sub
        Else
            dbName = bGetRegUserPath & "\data.zip"
            ' Single quotes are doubled so an ID that contains ' stays inside the SQL string
            ' literal. Every query in this module that is built from text uses the same pattern.
            qryStr = "delete from TABLE17 where BB17='" + Replace(EvdezaId, "'", "''") + "'"
            ReadData(dbName, qryStr)
        End If
    End Sub
    ''' <summary>
    ''' Works in two modes. With a real Outlook ID it returns the mapped server ID from TABLE17, or
    ''' "0" when the ID is unmapped. With "0" it instead returns the number of mapping rows as text,
    ''' so 12 rows give "12" and an empty table gives "0".
    ''' </summary>
    Public Function chkforfirsttaskSync(OlId As String) As String
        Dim bOk As Boolean = True
        Dim qrystr As String
        Dim evdezaId As String
        Dim dbName As String = bGetRegUserPath & "\data.zip"
        Dim jSONArray As JsonArray
        Dim rowCnt As Long
        If OlId <> "0" Then
            qrystr = "select BB17 from TABLE17 where AA17='" + Replace(OlId, "'", "''") + "'"
            jSONArray = ReadData(dbName, qrystr)
            rowCnt = jSONArray.Count
            If rowCnt > 0 Then

                Dim jsonOneRow As JsonArray = jSONArray(0)
                ' Concatenating with "" forces the column value to a String before it is returned.
                evdezaId = "" & jsonOneRow(0)
            Else
                evdezaId = "0"
            End If

        Else
            qrystr = "SELECT count(*) FROM TABLE17"
            jSONArray = ReadData(dbName, qrystr)
            ' count(*) always yields exactly one row, so [0][0] exists even when the table is
            ' empty.
            rowCnt = jSONArray(0)(0)
            If rowCnt > 0 Then
                evdezaId = CStr(rowCnt)
            Else
                evdezaId = "0"
            End If
        End If
        chkforfirsttaskSync = evdezaId
    End Function
    ''' <summary>
    ''' Pulls the IDs of tasks deleted on the server since the stored server time (CC5, sent as 0
    ''' when it is not positive) and deletes the matching Outlook items through DelOLTasks. The
    ''' reply is a ";"-separated list, and each entry is trimmed and looked up in TABLE17; unmapped
    ''' IDs are skipped. An expired session leaves the function returning its default False, and any
    ''' runtime error is logged and also gives False.
    ''' </summary>
    Public Function getDeletedZohotasks() As Boolean
        Dim eventXML As String
        Dim dbName As String
        Dim qryStr As String
        Dim jSONArray As JsonArray
        Dim lastTMs As Long = 0
        Dim idArray As String()
        Dim eid As Integer
        Dim taskId As String
        On Error GoTo EvdezaDelErr

        dbName = bGetRegUserPath & "\data.zip"

        LogTheMessage("getting deleted Evdeza Task")
        qryStr = "Select CC5 from TABLE5 where AA5=3"
        jSONArray = ReadData(dbName, qryStr)
        If jSONArray.Count > 0 Then
            ' CC5 holds the text setTaskSyncTime saved from getnoteServerTime("true"), and here it
            ' is read back as a Long.
            lastTMs = jSONArray(0)(0)
            If lastTMs > 0 Then
                eventXML = urlAccess(BIZ_SERVERURL + "/tasks/SyncOutlookTasks?action=getDeletedTasks&from=" & lastTMs & "&ticket=" + gEvdezaTicketId, True, False)
            Else
                eventXML = urlAccess(BIZ_SERVERURL + "/tasks/SyncOutlookTasks?action=getDeletedTasks&from=" & "0" & "&ticket=" + gEvdezaTicketId, True, False)
            End If
        End If
        eventXML = Replace(eventXML, vbNewLine, "")
        If eventXML = "Session Invalid" Then
            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Exit Function
        Else
            ' A ";" is appended, so Split always yields one extra empty entry after the last ID,
            ' and that entry goes through the same lookup. For example, "A;B" becomes "A;B;" and
            ' splits into "A", "B" and "".
            eventXML = Replace(eventXML, vbNewLine, "") & ";"
        End If
        If Not String.IsNullOrEmpty(eventXML) Then
            idArray = Split(eventXML, ";")
            For eid = 0 To UBound(idArray)
                taskId = getOltaskIdByZohotaskId(idArray(eid))

                If taskId <> "0" Then
                    DelOLTasks(taskId)
                End If
            Next
        End If
        getDeletedZohotasks = True
        GoTo EndHere
EvdezaDelErr:
        LogTheMessage("Error in EvdezaDelSync - " & Err.Description)
        LogTheMessage("Error in EvdezaDelSync - " & Err.Source)
        LogTheMessage("Error in EvdezaDelSync - " & Err.ToString)
        getDeletedZohotasks = False
EndHere:
        LogTheMessage("Exiting EvdezaDelSync Method")
    End Function

    ''' <summary>
    ''' Deletes the Outlook item with this EntryID, then its TABLE17 mapping by AA17. When no item
    ''' comes back, the mapping is left as it is.
    ''' </summary>
    Public Sub DelOLTasks(OlId As String)
        Dim olApt As Microsoft.Office.Interop.Outlook.TaskItem
        Dim qryStr As String
        Dim dbName As String
        Dim jSONArray As JsonArray
        olApt = golApp.Application.GetNamespace("MAPI").GetItemFromID(OlId)
        If Not olApt Is Nothing Then
            olApt.Delete()
            dbName = bGetRegUserPath & "\data.zip"
            qryStr = "delete from TABLE17 where AA17='" + Replace(OlId, "'", "''") + "'"
            jSONArray = ReadData(dbName, qryStr)
        End If
    End Sub
    ''' <summary>
    ''' Reverse of getZohotaskIdfromdb: finds the Outlook EntryID mapped to a server task ID
    ''' (trimmed first) and returns the first match, or "0" when there is none.
    ''' </summary>
    Public Function getOltaskIdByZohotaskId(zohotaskid As String) As String
        Dim zohotaskIdInOutlookDB As String
        Dim dbName As String
        Dim qryStr As String
        Dim jSONArray1 As JsonArray
        Dim jsonOneRow As JsonArray
        dbName = bGetRegUserPath & "\data.zip"
        qryStr = "select AA17 from TABLE17 where BB17='" & Replace(Trim(zohotaskid), "'", "''") & "'"
        jSONArray1 = ReadData(dbName, qryStr)


        If jSONArray1.Count > 0 Then
            jsonOneRow = jSONArray1(0)
            zohotaskIdInOutlookDB = "" & jsonOneRow(0)
        Else
            zohotaskIdInOutlookDB = "0"
        End If
        getOltaskIdByZohotaskId = zohotaskIdInOutlookDB
    End Function

    ''' <summary>
    ''' Writes every task modified after TmpOltaskSyncTime to OutlookTask.ics, first from the
    ''' default Tasks folder and then from the folders listed in alltask_folders. Each task becomes
    ''' a BEGIN:VTASK to END:VTASK block inside one VTODO wrapper. Along the way OltaskSyncTime is
    ''' raised to the newest modification time seen, and each task that is already mapped gets a
    ''' TABLE18 row with its modification time. The number of exported tasks is stored under "TOT"
    ''' in taskDetJsonObj. FileMode.Create replaces the file on each run, and text is written as
    ''' UTF-8.
    ''' </summary>
    Public Function listtasksbyfolder() As String
        LogTheMessage("Write all outlook task in file")
        Dim fileWriter As TextWriter
        Dim evdezaTaskId As String
        Dim vtaskText As String
        Dim otherFolderFileArray As String()
        Dim notstartedFolderFileArray As String()
        Dim outFile As Integer = FreeFile()
        Dim allObj As String()
        Dim olApt As Microsoft.Office.Interop.Outlook.TaskItem
        Dim folderItems As Outlook.Items
        Dim outlookId As String
        Dim categoryId As String
        Dim hasExceptions As Boolean
        Dim totNumTasks As Integer
        Dim qStr As String
        Dim whereStr As String
        Dim olFoldersall As Microsoft.Office.Interop.Outlook.Folders
        Dim recurrCount As Integer
        Dim defFolder As Outlook.MAPIFolder, oFolder As Outlook.MAPIFolder
        Using fileStream As FileStream = New FileStream(bGetRegUserPath & "\OutlookTask.ics", FileMode.Create)
            Using writer As StreamWriter = New StreamWriter(fileStream, System.Text.Encoding.UTF8)
                writer.Write("BEGIN:VTODO")
                ' The timezone line is a fixed value, not read from the machine.
                writer.Write(vbNewLine + "X-WR-TIMEZONE:IST")
                Dim otherFolderArray() As String
                allObj = Split(alltask_folders, ",")
                Dim oOlefaultAppt As Outlook.TaskItem
                Dim oChildFolder As Outlook.MAPIFolder
                Dim oItems As Outlook.Items
                defFolder = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
                oItems = defFolder.Items
                For Each oOlefaultAppt In oItems
                    LogTheMessage("oOldefaultAppt.LastModificationTime : " & CStr(oOlefaultAppt.LastModificationTime) & " TmpOltaskSyncTime " & TmpOltaskSyncTime)
                    Try
                        ' The comparison is strict, so a task whose modification time equals
                        ' TmpOltaskSyncTime is not exported.
                        If oOlefaultAppt.LastModificationTime > TmpOltaskSyncTime Then
                            If oOlefaultAppt.LastModificationTime > OltaskSyncTime Then
                                OltaskSyncTime = oOlefaultAppt.LastModificationTime
                            End If
                            totNumTasks = totNumTasks + 1
                            ' A result of "0" means the task has no server ID yet, and the block
                            ' is written with TASKID:0.
                            evdezaTaskId = getZohotaskIdfromdb(oOlefaultAppt.EntryID)
                            If evdezaTaskId <> "0" Then
                                ' Mapped tasks are recorded in TABLE18 with their Outlook
                                ' modification time. cleanUp empties that table.
                                taskConflictEntry(oOlefaultAppt.EntryID, evdezaTaskId, CStr(oOlefaultAppt.LastModificationTime))
                            End If
                            categoryId = getzohotaskfIdfromdb(defFolder.EntryID)
                            vtaskText = "BEGIN:VTASK"
                            vtaskText = vtaskText & vbNewLine + "TASKID:" & evdezaTaskId
                            vtaskText = vtaskText & vbNewLine + "SUMMARY:" & oOlefaultAppt.Subject
                            ' RemoveCR keeps the body on one line and escapes commas, so
                            ' multi-line text cannot break the line-based block.
                            vtaskText = vtaskText & vbNewLine + "DESCRIPTION:" & RemoveCR(oOlefaultAppt.Body)
                            vtaskText = vtaskText & vbNewLine + "PERCENT-COMPLETE:" & oOlefaultAppt.PercentComplete
                            vtaskText = vtaskText & vbNewLine + "PRIORITY:" & oOlefaultAppt.Importance
                            LogTheMessage(oOlefaultAppt.ReminderSet)
                            If oOlefaultAppt.ReminderSet = True Then
                                vtaskText = vtaskText & vbNewLine + "BEGIN:VALARM"
                                vtaskText = vtaskText & vbNewLine + "ACTION:POP"
                                ' getAlarmdate turns the reminder into "yyyyMMdd h:mm AM" form.
                                vtaskText = vtaskText & vbNewLine + "TRIGGER;VALUE=DATE-TIME:" & getAlarmdate(oOlefaultAppt.ReminderTime)
                                LogTheMessage("ALARAM:")
                                vtaskText = vtaskText & vbNewLine + "END:VALARM"
                            End If
                            If oOlefaultAppt.Status = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskNotStarted And 3 Then
                                vtaskText = vtaskText & vbNewLine + "STATUS:" & 0
                            Else
                                vtaskText = vtaskText & vbNewLine + "STATUS:" & oOlefaultAppt.Status
                            End If

                            ' Outlook reports 1/1/4501 for a task without a date. Such tasks get
                            ' an empty DTSTART here, and DUE below is handled the same way.
                            If oOlefaultAppt.StartDate <> "1/1/4501" Then
                                vtaskText = vtaskText & vbNewLine + "DTSTART:" & oOlefaultAppt.StartDate
                            Else
                                vtaskText = vtaskText & vbNewLine + "DTSTART:"
                            End If
                            If oOlefaultAppt.DueDate <> "1/1/4501" Then
                                LogTheMessage("hellooooo-----" & oOlefaultAppt.DueDate)
                                vtaskText = vtaskText & vbNewLine + "DUE:" & oOlefaultAppt.DueDate
                            Else
                                vtaskText = vtaskText & vbNewLine + "DUE:"
                            End If
                            If oOlefaultAppt.IsRecurring = True Then
                                ' The value of hasExceptions after gen_recur_taskOlItem decides
                                ' whether an EXDATE line follows.
                                vtaskText = vtaskText & vbNewLine & task.gen_recur_taskOlItem(oOlefaultAppt, hasExceptions)
                                If (hasExceptions = True) Then
                                    vtaskText = vtaskText & vbNewLine + "EXDATE:" & task.getRecurrDeleteTask(oOlefaultAppt)
                                End If
                            End If
                            ' An owner of "Unknown" is written as an empty ORGANIZER.
                            If oOlefaultAppt.Owner <> "Unknown" Then
                                vtaskText = vtaskText & vbNewLine + "ORGANIZER:" & oOlefaultAppt.Owner
                            Else
                                vtaskText = vtaskText & vbNewLine + "ORGANIZER:"
                            End If
                            vtaskText = vtaskText & vbNewLine + "ATTENDEE:" & oOlefaultAppt.ContactNames
                            vtaskText = vtaskText & vbNewLine + "OUTLOOKID:" & oOlefaultAppt.EntryID
                            ' Default-folder blocks carry the folder name in CATEGORIES but no
                            ' CATEGORYID line, unlike the blocks for the other folders below.
                            vtaskText = vtaskText & vbNewLine + "CATEGORIES" & ":" & defFolder.Name
                            vtaskText = vtaskText & vbNewLine + "LAST-MODIFIED:" & oOlefaultAppt.LastModificationTime
                            vtaskText = vtaskText & vbNewLine + "END:VTASK"
                            writer.Write(vbNewLine + vtaskText)

                        End If
                    Catch ex As Exception
                        LogTheMessage("Error in listtaskbyfolder " + ex.Source)
                        LogTheMessage("Error in listtaskbyfolder " + ex.StackTrace)
                        LogTheMessage("Error in listtaskbyfolder " + ex.Message)
                    End Try


                Next
                LogTheMessage("allObj : " & CStr(allObj.Length))
                ' alltask_folders is split on "," and each entry on "#", and both loops stop one
                ' short of UBound. For an entry "id#name", only z=0, the folder ID, is visited; an
                ' entry with no "#" is not visited at all; and a trailing comma leaves an empty
                ' last entry that the outer bound skips.
                For ii = 0 To UBound(allObj) - 1
                    otherFolderArray = Split(allObj(ii), "#")
                    For z = 0 To UBound(otherFolderArray) - 1
                        ' This lookup sits outside the per-item Try, so an exception here leaves
                        ' the function, and the Using blocks close the file.
                        oFolder = golApp.Application.GetNamespace("MAPI").GetFolderFromID(otherFolderArray(z))
                        folderItems = oFolder.Items
                        For Each olApt In folderItems
                            Try
                                If olApt.LastModificationTime > TmpOltaskSyncTime Then
                                    If olApt.LastModificationTime > OltaskSyncTime Then
                                        OltaskSyncTime = olApt.LastModificationTime
                                    End If
                                    totNumTasks = totNumTasks + 1
                                    evdezaTaskId = getZohotaskIdfromdb(olApt.EntryID)
                                    categoryId = getzohotaskfIdfromdb(oFolder.EntryID)
                                    If evdezaTaskId <> "0" Then
                                        LogTheMessage("last modification time in outlook " & CStr(olApt.LastModificationTime) & " subject " & olApt.Subject)
                                        taskConflictEntry(olApt.EntryID, evdezaTaskId, CStr(olApt.LastModificationTime))
                                    End If
                                    vtaskText = "BEGIN:VTASK"
                                    vtaskText = vtaskText & vbNewLine + "TASKID:" & evdezaTaskId
                                    vtaskText = vtaskText & vbNewLine + "SUMMARY:" & olApt.Subject
                                    vtaskText = vtaskText & vbNewLine + "DESCRIPTION:" & RemoveCR(olApt.Body)
                                    vtaskText = vtaskText & vbNewLine + "OUTLOOKID:" & olApt.EntryID
                                    vtaskText = vtaskText & vbNewLine + "LAST-MODIFIED:" & olApt.LastModificationTime
                                    If olApt.ReminderSet = True Then
                                        vtaskText = vtaskText & vbNewLine + "BEGIN:VALARM"
                                        vtaskText = vtaskText & vbNewLine + "ACTION:DISPLAY"
                                        vtaskText = vtaskText & vbNewLine + "TRIGGER;VALUE=DATE-TIME:" & getAlarmdate(olApt.ReminderTime)
                                        vtaskText = vtaskText & vbNewLine + "END:VALARM"
                                    End If
                                    If olApt.Status = Microsoft.Office.Interop.Outlook.OlTaskStatus.olTaskNotStarted And 3 Then
                                        vtaskText = vtaskText & vbNewLine + "STATUS:" & 0
                                    Else
                                        vtaskText = vtaskText & vbNewLine + "STATUS:" & olApt.Status
                                    End If


                                    If olApt.IsRecurring = True Then
                                        vtaskText = vtaskText & vbNewLine & task.gen_recur_taskOlItem(olApt, hasExceptions)
                                        If (hasExceptions = True) Then
                                            vtaskText = vtaskText & vbNewLine + "EXDATE:" & task.getRecurrDeleteTask(olApt)
                                        End If
                                    End If

                                    If olApt.Owner <> "Unknown" Then
                                        vtaskText = vtaskText & vbNewLine + "ORGANIZER:" & olApt.Owner
                                    Else
                                        vtaskText = vtaskText & vbNewLine + "ORGANIZER:"
                                    End If

                                    If olApt.StartDate <> "1/1/4501" Then
                                        vtaskText = vtaskText & vbNewLine + "DTSTART:" & olApt.StartDate
                                    Else
                                        vtaskText = vtaskText & vbNewLine + "DTSTART:"
                                    End If
                                    If olApt.DueDate <> "1/1/4501" Then
                                        vtaskText = vtaskText & vbNewLine + "DUE:" & olApt.DueDate
                                    Else
                                        vtaskText = vtaskText & vbNewLine + "DUE:"
                                    End If


                                    vtaskText = vtaskText & vbNewLine + "PRIORITY:" & olApt.Importance
                                    vtaskText = vtaskText & vbNewLine + "ATTENDEE:" & olApt.ContactNames
                                    vtaskText = vtaskText & vbNewLine + "PERCENT-COMPLETE:" & olApt.PercentComplete
                                    ' categoryId comes from TABLE14 for this folder and is "0"
                                    ' when the folder has no mapping.
                                    vtaskText = vtaskText & vbNewLine + "CATEGORYID:" & categoryId
                                    vtaskText = vtaskText & vbNewLine + "CATEGORIES:" & oFolder.Name
                                    vtaskText = vtaskText & vbNewLine + "END:VTASK"
                                    LogTheMessage("outfile otherr folder-----" & vtaskText)
                                    writer.Write(vbNewLine + vtaskText)

                                End If
                            Catch ex As Exception
                                LogTheMessage("Error in listtaskbyfolder " + ex.Source)
                                LogTheMessage("Error in listtaskbyfolder " + ex.Message)
                                LogTheMessage("Error in listtaskbyfolder " + ex.StackTrace)
                            End Try
                        Next
                    Next
                Next
                writer.Write(vbNewLine + "END:VTODO")
                LogTheMessage("File Closed ")
            End Using
        End Using
        ' TOT counts the tasks that passed the time filter, including any whose block failed after
        ' the count had been raised.
        taskDetJsonObj.Put("TOT", totNumTasks)
        LogTheMessage("Total Notes in Outlook  " + CStr(totNumTasks))
        LogTheMessage("AFTER FILE FileClose")

        ' The result is the text "True", not a Boolean.
        listtasksbyfolder = "True"
    End Function
    ''' <summary>
    ''' Flattens text for a single ICS line; because the argument is ByRef, a variable passed in
    ''' receives the result too. Example: "a", CR, LF, "b,c" becomes "a\nb\,c", since CR and LF each
    ''' turn into \n and the resulting pair folds into one. A blank line (two CRLFs) gives four \n,
    ''' which fold to two, so the blank line survives as \n\n.
    ''' </summary>
    Public Function RemoveCR(ByRef thestr As String) As String
        thestr = Replace(thestr, vbLf, "\n")
        thestr = Replace(thestr, vbCr, "\n")
        thestr = Replace(thestr, "\n\n", "\n")
        thestr = Replace(thestr, ",", "\,")
        RemoveCR = thestr
    End Function
    ''' <summary>
    ''' Returns the server task ID mapped to an Outlook EntryID in TABLE17, or "0" when the EntryID
    ''' is unmapped. SQLite accepts "==" as equality.
    ''' </summary>
    Public Function getZohotaskIdfromdb(outlookid As String) As String
        Dim bok As Boolean = True
        Dim jSONArray As JsonArray
        Dim evdezaTaskId As String
        jSONArray = ReadData(bGetRegUserPath & "\data.zip", "select BB17 from TABLE17 where AA17== '" & Replace(outlookid, "'", "''") & "' ", bok)
        If jSONArray.Count = 0 Then
            evdezaTaskId = "0"
        Else
            Dim jsonOneRow As JsonArray = jSONArray(0)
            evdezaTaskId = jsonOneRow(0)
        End If
        getZohotaskIdfromdb = evdezaTaskId
    End Function
    ''' <summary>
    ''' Returns the category ID (CC14) that TABLE14 holds for a folder EntryID (BB14), or "0" when
    ''' the folder has no row.
    ''' </summary>
    Public Function getzohotaskfIdfromdb(oolid As String) As String
        Dim bok As Boolean = True
        Dim jSONArray As JsonArray
        Dim categoryId As String
        jSONArray = ReadData(bGetRegUserPath & "\data.zip", "select CC14 from TABLE14 where BB14== '" & Replace(oolid, "'", "''") & "' ", bok)
        If jSONArray.Count = 0 Then
            categoryId = "0"
        Else
            Dim jsonOneRow As JsonArray = jSONArray(0)
            categoryId = jsonOneRow(0)
        End If
        getzohotaskfIdfromdb = categoryId
    End Function

    ''' <summary>
    ''' Adds one row of Outlook ID, server ID and modification time to TABLE18. With no column list
    ''' given, the insert relies on the table having exactly these three columns in this order.
    ''' Errors from ReadData propagate; otherwise the result is True.
    ''' </summary>
    Public Function taskConflictEntry(OutlookStr As String, EvdezaStr As String, OlModTime As String) As Boolean
        Dim qryStr As String
        Dim dbName As String
        Dim jSONArray As JsonArray
        LogTheMessage("Conflict entry")
        dbName = bGetRegUserPath & "\data.zip"
        qryStr = "insert into TABLE18 values('" + Replace(OutlookStr, "'", "''") + "','" + Replace(EvdezaStr, "'", "''") + "','" + Replace(OlModTime, "'", "''") + "')"
        jSONArray = ReadData(dbName, qryStr)
        taskConflictEntry = True
    End Function

    ''' <summary>
    ''' Uploads an Outlook task payload and keeps the server's reply in oXMLAddnotestozohoHttp,
    ''' which CompleteTasksSync later splits into ID pairs. The result is True whatever the reply
    ''' says.
    ''' </summary>
    Public Function addtaskstozoho(Olxml As String) As Boolean
        LogTheMessage("add tasks to evdeza " + Olxml)
        oXMLAddnotestozohoHttp = uploadFileURL(BIZ_SERVERURL + "/tasks/SyncOutlookTasks?", "action=addEditTask&ticket=" + gEvdezaTicketId, Olxml)
        LogTheMessage("response from evdeza " + oXMLAddnotestozohoHttp)
        addtaskstozoho = True
    End Function
    ''' <summary>
    ''' Requests the server's task ICS for changes since TmpZohotaskSyncTime and hands the reply
    ''' straight to writeZohonoteinFile.
    ''' </summary>
    Public Sub GetTasksfromzoho()
        LogTheMessage("write Task from evdeza to a file ")
        Call writeZohonoteinFile(uploadFileURL(BIZ_SERVERURL + "/tasks/SyncOutlookTasks?", "action=getTaskICSFile&dateValue=" + TmpZohotaskSyncTime + "&ticket=" + gEvdezaTicketId + "&service=outlook", True))
    End Sub
    ''' <summary>
    ''' Returns the current contents of OutlookTask.ics. On a read error, the error is logged and
    ''' the result is Nothing.
    ''' </summary>
    Public Function gettasksICS(str As String) As String
        On Error GoTo ReadingErr
        LogTheMessage("Reading data from file")
        gettasksICS = System.IO.File.ReadAllText(bGetRegUserPath & "\OutlookTask.ics")
        Return gettasksICS
ReadingErr:
        LogTheMessage("Err.descrioption : " + Err.Description)
        LogTheMessage("err.number : " & CStr(Err.Number))
    End Function

    ''' <summary>
    ''' Finishes a sync pass, but only when NoTasktoadd is True. It parses the upload reply,
    ''' registers each pair through addzohotasksinoutlook, stores the number of successes as "AOT",
    ''' runs outlookTasksParser, fetches the server time and saves both times with setTaskSyncTime.
    ''' The three flags at the end are reset whenever the Try body completes, whatever NoTasktoadd
    ''' was.
    ''' </summary>
    Public Function CompleteTasksSync()
        Dim olEntryId As String
        Dim eventSets As String
        Dim eventArray As String()
        Dim oneeventSet As String()
        Dim outlookId As String
        Dim evdezaId As String, recCount As Integer
        Dim eventIdx As Integer
        Dim sTimer As Integer
        LogTheMessage("Time updation")
        gsLoginSuccess = True
        Try
            If NoTasktoadd = True Then
                eventSets = Replace(oXMLAddnotestozohoHttp, vbNewLine, "")
                If eventSets <> "" And eventSets <> "null" Then
                    eventArray = Split(eventSets, ";")
                    ' The loop stops one short of UBound, so a reply ending in ";" loses only its
                    ' empty tail. For example, "S1=O1;S2=O2;" yields two pairs, with the server ID
                    ' before "=" and the Outlook EntryID after it. An entry without "=" raises on
                    ' index 1, and the Catch ends the loop.
                    For eventIdx = 0 To UBound(eventArray) - 1
                        oneeventSet = Split(eventArray(eventIdx), "=")
                        olEntryId = oneeventSet(1)
                        evdezaId = oneeventSet(0)
                        Dim mappedTask As Microsoft.Office.Interop.Outlook.TaskItem
                        mappedTask = golApp.Application.GetNamespace("MAPI").GetItemFromID(olEntryId)
                        ' mappedTask.Parent is the folder holding the task, and its EntryID goes
                        ' to addzohotasksinoutlook with the trimmed pair.
                        If addzohotasksinoutlook(Trim(olEntryId), Trim(evdezaId), mappedTask.Parent.EntryID) Then

                            recCount = recCount + 1
                        End If
                    Next
                End If
                taskDetJsonObj.Put("AOT", recCount)

                outlookTasksParser()
                ' The "true" flag is sent as isMillis, and the returned text is what
                ' getDeletedZohotasks later reads back from CC5 as a Long.
                ZohotaskSyncTime = getnoteServerTime("true")
                ' Without a service time (session expired) the one this sync started from is kept.
                If ZohotaskSyncTime = "" Then ZohotaskSyncTime = TmpZohotaskSyncTime
                setTaskSyncTime()
            End If
            HTTPAddtaskBool = False
            HTTPGettaskBool = False
            NoTasktoadd = False

        Catch ex As Exception
            LogTheMessage("Error in CompleteTaskSync : " + ex.Source)
            LogTheMessage("Error in CompleteTaskSync : " + ex.StackTrace)
            LogTheMessage("Error in CompleteTaskSync : " + ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Saves OltaskSyncTime plus two seconds to BB5 and ZohotaskSyncTime to CC5 in TABLE5 row
    ''' AA5=3, then empties both ICS files. The global itself is advanced, so a newest export time
    ''' of 10:15:30 is stored, and kept, as 10:15:32. If the row is missing, the UPDATE changes
    ''' nothing, because no row is inserted.
    ''' </summary>
    Public Sub setTaskSyncTime()
        OltaskSyncTime = OltaskSyncTime.AddSeconds(2)
        Dim dbName As String
        Dim qrystr As String
        Dim jSONArray As JsonArray
        dbName = bGetRegUserPath & "\data.zip"
        ' CStr writes the date in the current culture, the form SetUsertaskvalue reads back with
        ' CDate.
        LogTheMessage(CStr(OltaskSyncTime) + " outlook updation time evdeza " + ZohotaskSyncTime)
        qrystr = "update TABLE5 set BB5= '" + Replace(CStr(OltaskSyncTime), "'", "''") + "',CC5= '" + Replace(ZohotaskSyncTime, "'", "''") + "' where AA5= 3"
        jSONArray = ReadData(dbName, qrystr)
        Try
            ' Both .ics files are emptied after the times are saved.
            System.IO.File.WriteAllText(bGetRegUserPath & "\OutlookTask.ics", "")
            System.IO.File.WriteAllText(bGetRegUserPath & "\EvdezaTask.ics", "")
        Catch ex As Exception
            LogTheMessage("set error " + ex.Message)
            LogTheMessage("set error " + ex.StackTrace)
            LogTheMessage("set error " + ex.Source)
        End Try
    End Sub
    ''' <summary>
    ''' Removes every TABLE17 mapping whose folder column CC17 matches the given folder EntryID.
    ''' </summary>
    Public Sub updateOLTaskIdindb(OLfolderId As String)
        Dim bOk As Boolean = True
        Dim qryStr As String
        Dim jSONArray As JsonArray
        Dim dbname As String
        dbname = bGetRegUserPath & "\data.zip"
        qryStr = "delete from TABLE17 WHERE CC17='" & Replace(OLfolderId, "'", "''") & "'"
        jSONArray = ReadData(dbname, qryStr)
    End Sub
    ''' <summary>
    ''' The reminder text (in the current culture's format) is read as a date and split in the form
    ''' "M/d/yyyy h:mm:ss AM". Example: "3/5/2024 10:30:00 AM" gives "20240305 10:30 AM". Seconds
    ''' are dropped and the month and day are padded.
    ''' </summary>
    Public Function getAlarmdate(remtime As String) As String
        Dim outdate As String
        Dim outtime As String
        Dim addridx As Integer
        Dim remtimeArray() As String
        Dim datearray() As String
        Dim timearray() As String
        remtimeArray = Split(CDate(remtime).ToString("M/d/yyyy h:mm:ss tt", Globalization.CultureInfo.InvariantCulture), " ")
        datearray = Split(remtimeArray(0), "/")
        timearray = Split(remtimeArray(1), ":")
        If Len(datearray(0)) = 1 Then
            datearray(0) = "0" + datearray(0)
        End If
        If Len(datearray(1)) = 1 Then
            datearray(1) = "0" + datearray(1)
        End If
        outdate = datearray(2) + datearray(0) + datearray(1)
        ' The hour is not padded, so a time of 9:05:00 PM gives "9:05 PM".
        outtime = timearray(0) & ":" & timearray(1) & " " & remtimeArray(2)
        getAlarmdate = outdate & " " & outtime
    End Function
    ''' <summary>
    ''' The file is opened as a SQLite database even though its name ends in .zip. The result has
    ''' one JsonArray per row with the column values in order. Statements that return no rows give
    ''' an empty array. A SQLiteException is logged and raised again to the caller.
    ''' </summary>
    Public Function ReadData(upath As String, qry As String, Optional rtn As Boolean = True)
        Dim FNameDialog As New OpenFileDialog
        Dim UserConn As New System.Data.SQLite.SQLiteConnection
        Dim cmd As New System.Data.SQLite.SQLiteCommand
        Dim errorStr As String
        Dim rowJSON As New Jayrock.Json.JsonObject
        Dim resultJSON As New Jayrock.Json.JsonArray
        Dim oneRowJson As New Jayrock.Json.JsonArray
        Dim reader As System.Data.SQLite.SQLiteDataReader
        Try
            FNameDialog.FileName = upath
            ' A new connection is opened on every call, so each query reads the file as it is at
            ' that moment.
            UserConn.ConnectionString = "Data Source=" & FNameDialog.FileName + ";"
            UserConn.Open()
            cmd = UserConn.CreateCommand

            cmd.CommandText = qry
            ' ExecuteReader also runs INSERT, UPDATE and DELETE. Those return FieldCount 0 and no
            ' rows, which is why they yield an empty array.
            reader = cmd.ExecuteReader()
            Dim i As Integer
            Dim cols As Integer = reader.FieldCount
            While reader.Read
                For i = 0 To cols - 1
                    oneRowJson.Put(reader(i))
                Next
                ' Each row becomes a new JsonArray built from the row buffer, and the buffer is
                ' then cleared for the next row.
                resultJSON.Put(New JsonArray(oneRowJson))
                oneRowJson.Clear()
            End While
            ReadData = resultJSON
        Catch ex As System.Data.SQLite.SQLiteException
            errorStr = "Error while updating table desc " + Err.Description
            LogTheMessage(errorStr)
            LogTheMessage("Error while updating table source " + Err.Source)
            LogTheMessage("Error while updating table ERL " + CStr(Err.Erl))
            LogTheMessage("Error while updating table ERL " + ex.Message)
            ' Throw rethrows the same exception, so callers such as the per-item Try in
            ' listtasksbyfolder see the SQLite error. Other exception types are not caught here
            ' but still run the Finally block.
            Throw
        Finally
            If reader IsNot Nothing Then
                reader.Close()
            End If
            FNameDialog.Dispose()
        End Try
        FNameDialog.Dispose()
    End Function
    ''' <summary>
    ''' Gets the server's current time as text, with line breaks stripped. On "Session Invalid" or
    ''' the server error page, it clears the ticket, marks login failed, warns the user and returns
    ''' Nothing, which CompleteTasksSync treats as "".
    ''' </summary>
    Public Function getnoteServerTime(Optional isMillis As String = "") As String
        Dim eventXML As String
        eventXML = urlAccess(BIZ_SERVERURL + "/notes/SyncoutlookNotes?", "action=ctime&isMillis=" + isMillis + "&ticket=" + gEvdezaTicketId, True)
        eventXML = Replace(eventXML, vbNewLine, "")
        If eventXML = "Session Invalid" Then
            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Exit Function
        ElseIf InStr(eventXML, "Sorry we are unable to process your request. Please try again later.</td>") Then
            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Exit Function
        Else
            getnoteServerTime = eventXML
        End If
    End Function
    ''' <summary>
    ''' Resets ZCalDel and OCalDel and empties TABLE18, the conflict rows that taskConflictEntry
    ''' adds.
    ''' </summary>
    Public Sub cleanUp()
        Dim bok As Boolean = True
        Dim jSONArray As JsonArray
        LogTheMessage("clean up called")
        ZCalDel = False
        OCalDel = False
        jSONArray = ReadData(bGetRegUserPath & "\data.zip", "delete FROM TABLE18", bok)
    End Sub
    ''' <summary>
    ''' Permanently deletes the contents of Outlook's Deleted Items folder. Items is 1-based and
    ''' each Delete shifts later items down, so walking from Count to 1 reaches every item, while
    ''' counting up would skip every other one. Each item is assigned to a TaskItem, so an item of
    ''' any other kind raises an error and the Catch ends the loop.
    ''' </summary>
    Public Sub OutlookdeletedItems()
        LogTheMessage("OutlookdeletedItems called")
        Try
            Dim items As Interop.Outlook.Items = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems).Items
            For i = items.Count To 1 Step -1
                Dim deleteditem As Interop.Outlook.TaskItem = items.Item(i)
                deleteditem.Delete()
            Next
        Catch ex As Exception
            LogTheMessage(ex.Source)
            LogTheMessage(ex.StackTrace)
            LogTheMessage(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Lists Outlook folders recursively as "EntryID#Name,", each folder followed at once by its
    ''' subfolders, and sets EE14=1 on the TABLE14 row of each folder that is already mapped. A
    ''' folder A with child B gives "idA#A,idB#B,". The trailing comma and the "#" split match the
    ''' loops that listtasksbyfolder runs over alltask_folders.
    ''' </summary>
    Public Function FindCal(ByVal Fldr As Outlook.Folders) As String
        Dim calLst As String
        Dim ct As Integer
        FindCal = ""
        Dim dbname As String = bGetRegUserPath & "\data.zip"
        For ct = 1 To Fldr.Count
            calLst = calLst + Fldr(ct).EntryID + "#" & Fldr(ct).Name & ","
            ' Each folder costs one lookup, plus an update when a TABLE14 row exists.
            Dim dbRows = ReadData(dbname, "select * from TABLE14 where BB14='" & Replace(Fldr(ct).EntryID, "'", "''") & "'")
            Dim dbRowCount As Integer = dbRows.Count
            If dbRowCount > 0 Then
                dbRows = ReadData(dbname, "update TABLE14 set EE14=1 WHERE BB14='" & Replace(Fldr(ct).EntryID, "'", "''") & "'")
            End If

            If Fldr(ct).Folders.Count > 0 Then
                calLst = calLst + FindCal(Fldr(ct).Folders)
            End If
        Next
        FindCal = calLst
    End Function
    ''' <summary>
    ''' Reads a task body through a Redemption SafeTaskItem wrapper created by ProgID. Errors are
    ''' shown in three message boxes, and the result is then Nothing.
    ''' </summary>
    Public Function GetRedempdesc(olApt As Microsoft.Office.Interop.Outlook.TaskItem) As String
        LogTheMessage("redemption called")
        Try
            Dim safeTask As Object
            safeTask = CreateObject("Redemption.SafeTaskItem")
            safeTask.Item = olApt
            MsgBox("Check Remdption")
            GetRedempdesc = safeTask.Body
        Catch ex As Exception
            MsgBox("redemption error " + ex.Source)
            MsgBox("redemption error " + ex.Message)
            MsgBox("redemption error " + ex.StackTrace)
        End Try

    End Function
End Module
