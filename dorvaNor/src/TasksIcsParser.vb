' Moves tasks in both directions between Outlook and an Evdeza task store, using iCalendar-style
' text files in the user's data folder (bGetRegUserPath) and mapping tables in data.zip. Inbound,
' gettasksbyFolder fetches the tasks of one category from the server and writes them to
' EvdezaTask.ics through writeZohonoteinFile. It then reads that file line by line, creating
' Outlook TaskItems, setting their fields and recurrence through the gettask* helpers, and
' recording each id pair in TABLE17. Separately, outlookTasksParser reads the same file into
' Jayrock JSON objects and hands them to Parsing. Outbound, ModifytaskinEvdeza writes one Outlook
' task to OutlookTask.ics and sends that text on, while chkTasksConfictfn and chkConf compare
' modification times against TABLE18 to pick which side's change is kept.
Option Strict Off
Option Explicit On

Imports Jayrock.Json
Imports System.IO
Imports System.Text
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook

Module TasksIcsParser
    ''' <summary>
    ''' Module-level helper, used by ModifytaskinEvdeza to build the recurrence and EXDATE text for
    ''' recurring Outlook tasks.
    ''' </summary>
    Dim task As New taskClasses

    ''' <summary>
    ''' Returns True only when the whole file has been read and handed to Parsing. Any error jumps
    ''' to taskParser, which logs it; the function then returns False unless the error number
    ''' matches the resumed case.
    ''' </summary>
    Public Function outlookTasksParser() As Boolean
        Dim strVal As String
        Dim ics_date As Date
        Dim i, taskCnt, cattaskcnt As Integer
        On Error GoTo taskParser
        Dim taskconvert As New taskTimeConvertion
        Dim ZTaskJsonARr As New Jayrock.Json.JsonArray  '// EVDEZA TASK JSON ARRAY
        Dim ztaskJsonObj As New Jayrock.Json.JsonObject  '// EVDEZA TASK JSON OBJECT
        Dim enc As New UTF8Encoding(True)
        Dim objReader As StreamReader
        ' Reads the file that writeZohonoteinFile overwrites, so the tasks come from whatever
        ' server response was last saved there.
        objReader = File.OpenText(bGetRegUserPath & "\EvdezaTask.ics")

        LogTheMessage("================================ Started task  File Parsing================================")
        While Not objReader.EndOfStream
            strVal = objReader.ReadLine

            If strVal = "BEGIN:VTODO" Then

                taskCnt = taskCnt + 1

            ElseIf InStr(strVal, "BEGIN:VTASK") Then

                ' A fresh object per BEGIN:VTASK keeps the fields of one task from leaking into
                ' the next. Without it, the array would hold the same object several times.
                ztaskJsonObj = New Jayrock.Json.JsonObject

            ElseIf InStr(strVal, "CATID") = 1 Then

                ' Each CATID line is counted, and the total is stored as TZT after the loop, so
                ' TZT counts CATID lines rather than finished tasks.
                cattaskcnt = cattaskcnt + 1
                ' The property checks below match only at the start of the line (InStr = 1), and
                ' the first matching branch wins. That is why DTSTART is tested before DUE, and
                ' why ORGANIZER and ATTENDEE must carry ";CN" to be picked up.
                ztaskJsonObj.Put("catId", getICSValue(strVal))

            ElseIf InStr(strVal, "TASKID") = 1 Then

                ztaskJsonObj.Put("taskId", getICSValue(strVal))

            ElseIf InStr(strVal, "SUMMARY") = 1 Then

                ztaskJsonObj.Put("summary", getICSValue(strVal))

            ElseIf InStr(strVal, "DESCRIPTION") = 1 Then

                ztaskJsonObj.Put("desc", getICSValue(strVal))

            ElseIf InStr(strVal, "ORGANIZER;CN") = 1 Then

                ztaskJsonObj.Put("owner", getICSValue(strVal))

            ElseIf InStr(strVal, "ATTENDEE;CN") = 1 Then
                ztaskJsonObj.Put("attendee", getICSValue(strVal))

            ElseIf InStr(strVal, "STATUS") = 1 Then

                ztaskJsonObj.Put("status", getICSValue(strVal))

            ElseIf InStr(strVal, "PRIORITY") = 1 Then

                ztaskJsonObj.Put("priority", getICSValue(strVal))

            ElseIf InStr(strVal, "PERCENT-COMPLETE") = 1 Then

                ztaskJsonObj.Put("per-comp", getICSValue(strVal))

            ElseIf InStr(strVal, "DTSTART") = 1 Then


                ' Start, due and trigger values are turned into Date through getICSDate, which
                ' drops any time zone suffix.
                ztaskJsonObj.Put("dtstart", getICSDate(getICSValue(strVal), False))

            ElseIf InStr(strVal, "RRULE") = 1 Then

                ztaskJsonObj.Put("rrule", getICSValue(strVal))

            ElseIf InStr(strVal, "DUE") = 1 Then

                ztaskJsonObj.Put("due", getICSDate(getICSValue(strVal), False))
            ElseIf InStr(strVal, "TRIGGER;VALUE=DATE-TIME") = 1 Then

                ztaskJsonObj.Put("trigger", getICSDate(getICSValue(strVal), False))

            ElseIf InStr(strVal, "LAST-MODIFIED") = 1 Then

                ' Unlike the other date fields, the modification time goes through getICSDateStr,
                ' which appends "GMT" to the text before CDate parses it.
                ztaskJsonObj.Put("last-Modi", getICSDateStr(getICSValue(strVal)))

            ElseIf InStr(strVal, "END:VTASK") = 1 Then

                ' A task is added to the array only when its END:VTASK line is reached, so a block
                ' cut off before that line is lost.
                ZTaskJsonARr.Put(ztaskJsonObj)

                strVal = 1
                strVal = 1

                strVal = 1
            End If

        End While
        ' taskDetJsonObj is not declared here; this writes into that shared object before the
        ' tasks are parsed.
        taskDetJsonObj.Put("TZT", cattaskcnt)
        objReader.Close()

        LogTheMessage("================================ Ended FileParser ================================")
        LogTheMessage("No of Task Items from Evdeza : " & ZTaskJsonARr.Count)

        'Call fn to Parse Json Array

        Call Parsing(ZTaskJsonARr)

        ' Set only after Parsing returns, so an error raised inside Parsing also leaves the result
        ' False.
        outlookTasksParser = True

        Exit Function

taskParser:

        LogTheMessage("Error in the line " & getICSValue(strVal))

        LogTheMessage(" Error----------IN OutlookTasksParser - " & Err.Description)
        LogTheMessage("Error----------IN OutlookTasksParser " & Err.GetException.Message)
        LogTheMessage("Error----------IN OutlookTasksParser" & Err.Source)

        ' For this one error number, Resume Next continues with the statement after the one that
        ' failed. Every other error is logged and ends the function.
        Select Case Err.Number

            Case 36683771

                LogTheMessage("Error case 36683771")
                Resume Next
                Err.Clear()
                LogTheMessage("Error clear")

        End Select
        LogTheMessage(Err.Source)
        LogTheMessage(Err.Number)

    End Function
    ''' <summary>
    ''' Converts an alarm duration to minutes. "TRIGGER:-PT15M" gives 15, "TRIGGER:-PT2H" gives 2 *
    ''' 60 = 120, and "TRIGGER:-P1D" gives 1 * 24 * 60 = 1440.
    ''' </summary>
    Public Function getALRMValue(trigger As String) As Short

        Dim AValue As String
        Dim unit As Object

        ' unit is the last character, which is the unit letter (M, H or D).
        unit = Right(trigger, Len(trigger) - (Len(trigger) - 1))

        ' The "-PT" branch needs "-PT" after the first character. The number is taken from just
        ' after the prefix up to, but not including, the final unit letter.
        If InStr(trigger, "-PT") > 1 Then
            AValue = CStr(CShort(Mid(trigger, InStr(trigger, "-PT") + 3, Len(trigger) - (InStr(trigger, "-PT") + 3))))
        Else
            AValue = CStr(CShort(Mid(trigger, InStr(trigger, "-P") + 2, Len(trigger) - (InStr(trigger, "-P") + 2))))
        End If
        ' Any unit other than M, H or D leaves the result at 0. Results above 32767 minutes
        ' overflow CShort and raise an error.
        If unit = "M" Then

            getALRMValue = CShort(AValue)

        ElseIf unit = "H" Then
            getALRMValue = CShort(AValue * 60)

        ElseIf unit = "D" Then

            getALRMValue = CShort(AValue * 24 * 60)
        End If
        AValue = ""

    End Function
    ''' <summary>
    ''' Takes characters 1-4 as year, 5-6 as month and 7-8 as day. When a "T" is present, it also
    ''' takes 10-11, 12-13 and 14-15 as hour, minute and second, skipping the "T" at position 9.
    ''' CDate then parses the rebuilt text.
    ''' </summary>
    Public Function getICSDateStr(icsValue As String) As Date
        Dim ics_date As String
        If CShort(InStr(icsValue, "T")) > 0 Then

            ics_date = Mid(icsValue, 1, 4) & "-" & Mid(icsValue, 5, 2) & "-" & Mid(icsValue, 7, 2) & " " & Mid(icsValue, 10, 2) & ":" & Mid(icsValue, 12, 2) & ":" & Mid(icsValue, 14, 2) & "GMT"
        Else
            ics_date = Mid(icsValue, 1, 4) & "-" & Mid(icsValue, 5, 2) & "-" & Mid(icsValue, 7, 2)
        End If
        getICSDateStr = CDate(ics_date)
    End Function
    ''' <summary>
    ''' Looks up the Outlook folder id (BB14) mapped to a server category id (CC14). Returns "0"
    ''' when no row exists, and the first column of the first row otherwise.
    ''' </summary>
    Public Function GetOLtaskfldIdByzohofldId(zohotaskfid As String) As String

        Dim objResultARr As Jayrock.Json.JsonArray, objJSONValues As Jayrock.Json.JsonArray

        objResultARr = ReadData(bGetRegUserPath & "\data.zip", "select BB14 from TABLE14 where CC14='" & Replace(zohotaskfid, "'", "''") & "'", True)

        If objResultARr.Count = 0 Then

            GetOLtaskfldIdByzohofldId = "0"
        Else
            objJSONValues = objResultARr(0)
            GetOLtaskfldIdByzohofldId = "" & objJSONValues(0)
        End If

    End Function
    ''' <summary>
    ''' Returns "Nothing" when TABLE18 has no row for the id, "False" when the stored time plus the
    ''' TABLE3 offset is later than modtime, and "Check" otherwise. When TABLE3 has no AA3=1 row, no
    ''' value is assigned.
    ''' </summary>
    Public Function chkTasksConfictfn(EvdezaId As String, modtime As Date) As String
        LogTheMessage(modtime & "chkTasksConfictfn----" & EvdezaId)
        Dim selectQuery As String

        Dim localAr, results As Jayrock.Json.JsonArray, objJSONValues As Jayrock.Json.JsonArray

        selectQuery = "select CC18 from TABLE18 where BB18='" & Replace(Trim(EvdezaId), "'", "''") & "'"

        localAr = ReadData(bGetRegUserPath & "\data.zip", selectQuery, True)

        ' "Nothing" means no TABLE18 row maps this Evdeza id.
        If localAr.Count = 0 Then

            chkTasksConfictfn = "Nothing"

        Else

            objJSONValues = localAr(0)

            ' DD3 holds an offset in seconds that is added to the stored time before comparing.
            ' getReminderdate reads the same setting.
            results = ReadData(bGetRegUserPath & "\data.zip", "select DD3 from TABLE3 where AA3=1", True)

            If results.Count > 0 Then
                Dim timeval As String = results(0)(0)
                Dim zTime, cTime, rdate As Date
                zTime = modtime
                cTime = Format(zTime, "yyyy-MM-dd HH:mm:ss")
                ' Both sides are passed through "yyyy-MM-dd HH:mm:ss", so fractions of a second
                ' are dropped. For example, a stored time of 10:00:00 with DD3 = 3600 gives
                ' 11:00:00. Against a modtime of 10:30:00 the result is "False".
                rdate = Format(DateAdd(DateInterval.Second, CDbl(timeval), CDate(objJSONValues(0))), "yyyy-MM-dd HH:mm:ss")
                LogTheMessage(timeval & "---zTime--" & zTime & "--cTime---" & cTime & "--rdate--" & rdate)

                If rdate > cTime Then
                    chkTasksConfictfn = "False"
                Else
                    chkTasksConfictfn = "Check"
                End If
            End If

        End If

    End Function
    ''' <summary>
    ''' Same decision as chkTasksConfictfn, but with no offset, and the server time arrives as text.
    ''' Equal times give "Check". A parse error is logged, and the function returns no value.
    ''' </summary>
    Public Function chkConf(OutlookStr As String, EvdezaStr As String, EvdezaModTime As String) As String

        LogTheMessage("chkConf fiction called")
        Dim selectQuery As String

        Dim localAr, results As Jayrock.Json.JsonArray
        Try

            selectQuery = "select CC18 from TABLE18 where BB18='" & Replace(Trim(EvdezaStr), "'", "''") & "'"
            localAr = ReadData(bGetRegUserPath & "\data.zip", selectQuery, True)

            If CShort(localAr.Count) = 0 Then
                chkConf = "Nothing"
            Else

                Dim objJSONValues As Jayrock.Json.JsonArray = localAr(0)
                Dim zTime As Date
                zTime = Date.Parse(EvdezaModTime)
                LogTheMessage("Evdeza time : " & zTime.ToString & "Outlook Time : " & objJSONValues(0).ToString)
                ' The stored TABLE18 time is parsed with Date.Parse under the current culture, as
                ' is EvdezaModTime, so both must be in a format that culture accepts.
                If Date.Parse(objJSONValues(0).ToString) > zTime Then
                    LogTheMessage("outlook wins")
                    chkConf = "False"
                Else
                    LogTheMessage("evdeza wins")
                    chkConf = "Check"
                End If
            End If

        Catch ex As Exception

            LogTheMessage("check conf error " & ex.Source & "  " & ex.Message & "  " & ex.StackTrace)

        End Try

    End Function
    ''' <summary>
    ''' Writes one Outlook task, found by entry id, as a VTODO/VTASK block into OutlookTask.ics. It
    ''' then sends the file's text through addtaskstozoho and returns that call's result. Any error
    ''' goes to AddTasks, which only logs, so the result stays False.
    ''' </summary>
    Public Function ModifytaskinEvdeza(OlId As String, ZFldId As String, EvdezaId As String, OlFldId As String) As Boolean
        LogTheMessage("Modifytask called ")
        On Error GoTo AddTasks
        '// Local Variables Declarations
        Dim enc As New UTF8Encoding(True)
        Dim Reminderdate As Date
        Dim requiredTime As Date
        Dim dfolder As Outlook.Folder
        Dim strTmp As Object
        Dim fnum As Short
        Dim GOLitm As Outlook.TaskItem
        Dim Status As String
        Dim updscrpt As String
        Dim rStateFile As String
        Dim exdate As Object
        Dim str As Object, str1 As Object
        Dim objJsonAr As Jayrock.Json.JsonArray
        Dim Jsonobj As Object
        Dim ikey, modtime, folderid, ooldId, ozohoId, fldId As String
        Dim bRes As Boolean
        Dim itmTime As Date
        Dim resources As String
        Dim location As String
        Dim attendees As String
        Dim items As TaskItem, testItem As TaskItem
        Dim hasExceptions As Boolean = False
        Dim PerComp As String
        Dim RrStr As String, RrExDate As String
        bRes = True

        ' Both lookups throw if the ids are stale. The error handler catches this before any file
        ' is written.
        GOLitm = golApp.GetNamespace("MAPI").GetItemFromID(OlId)

        dfolder = golApp.Application.GetNamespace("MAPI").GetFolderFromID(OlFldId)
        fnum = FreeFile()

        ' FileMode.Create truncates the file, so it only ever holds the current task.
        Using fs = New FileStream(bGetRegUserPath & "\OutlookTask.ics", FileMode.Create)
            Using writer As StreamWriter = New StreamWriter(fs, System.Text.Encoding.UTF8)

                strTmp = ""
                strTmp = "BEGIN:VTODO"
                strTmp = strTmp & vbCrLf & "X-WR-TIMEZONE:IST"
                strTmp = strTmp & vbCrLf & "BEGIN:VTASK"
                strTmp = strTmp & vbCrLf & "TASKID:" & EvdezaId
                strTmp = strTmp & vbCrLf & "SUMMARY:" & GOLitm.Subject
                strTmp = strTmp & vbCrLf & "DESCRIPTION:" & RemoveCR(GOLitm.Body)
                strTmp = strTmp & vbCrLf & "OUTLOOKID:" & GOLitm.EntryID
                ' The Outlook value is written as its default Date text, not as an iCalendar
                ' stamp.
                strTmp = strTmp & vbCrLf & "LAST-MODIFIED:" & (GOLitm.LastModificationTime)

                If (GOLitm.ReminderSet = True) Then
                    strTmp = strTmp & vbCrLf & "BEGIN:VALARM"
                    strTmp = strTmp & vbCrLf & "ACTION:DISPLAY"
                    strTmp = strTmp & vbCrLf & "TRIGGER;VALUE=DATE-TIME:" & getAlarmdate(GOLitm.ReminderTime)
                    strTmp = strTmp & vbCrLf & "END:VALARM"
                End If
                If (GOLitm.Status = OlTaskStatus.olTaskNotStarted And 3) Then

                    strTmp = strTmp & vbCrLf & "STATUS:" & 0

                Else
                    ' Any status other than the one handled above is written as its numeric
                    ' OlTaskStatus value.
                    strTmp = strTmp & vbCrLf & "STATUS:" & (GOLitm.Status)
                End If
                If GOLitm.IsRecurring Then

                    ' An EXDATE line is added only when hasExceptions is True after the recurrence text
                    ' is built.
                    strTmp = strTmp & vbCrLf & task.gen_recur_taskOlItem(GOLitm, hasExceptions)
                    If (hasExceptions) Then

                        strTmp = strTmp & vbCrLf & "EXDATE:" & task.getRecurrDeleteTask(GOLitm)

                    End If
                End If
                ' An owner of "Unknown" is written as an empty ORGANIZER value.
                If Not (GOLitm.Owner = "Unknown") Then

                    strTmp = strTmp & vbCrLf & "ORGANIZER:" & GOLitm.Owner

                Else

                    strTmp = strTmp & vbCrLf & "ORGANIZER:" & ""

                End If
                ' Outlook reports an unset start or due date as 1/1/4501, and such a value is
                ' written as an empty field.
                If (GOLitm.StartDate <> "1/1/4501") Then
                    strTmp = strTmp & vbCrLf & "DTSTART:" & GOLitm.StartDate
                Else
                    strTmp = strTmp & vbCrLf & "DTSTART:" & ""
                End If
                If GOLitm.DueDate <> "1/1/4501" Then

                    strTmp = strTmp & vbCrLf & "DUE:" & GOLitm.DueDate

                Else
                    strTmp = strTmp & vbCrLf & "DUE:" & ""

                End If
                strTmp = strTmp & vbCrLf & "PRIORITY:" & GOLitm.Importance

                strTmp = strTmp & vbCrLf & "ATTENDEE:" & GOLitm.ContactNames
                strTmp = strTmp & vbCrLf & "PERCENT-COMPLETE:" & GOLitm.PercentComplete

                ' The category id comes from the caller, and the category name is the name of the
                ' folder found by OlFldId.
                strTmp = strTmp & vbCrLf & "CATEGORYID:" & ZFldId
                strTmp = strTmp & vbCrLf & "CATEGORIES:" & dfolder.Name

                strTmp = strTmp & vbCrLf & "END:VTASK"
                strTmp = strTmp & vbCrLf & "END:VTODO"
                ' A leading CRLF goes before BEGIN:VTODO, and the file is written as UTF-8.
                writer.Write(vbCrLf & strTmp)

            End Using
        End Using
        ' The text is read back from the file after both Using blocks have closed it, so
        ' everything written has been flushed.
        Dim icsStr As String = System.IO.File.ReadAllText(bGetRegUserPath & "\OutlookTask.ics")

        LogTheMessage("Readding to evdeza ")
        ModifytaskinEvdeza = addtaskstozoho(icsStr)

        Exit Function
AddTasks:
        LogTheMessage("error in reAdd :" & Err.Description)


    End Function
    ''' <summary>
    ''' Records an Outlook-to-Evdeza id pair in TABLE17 only when AA17 has no row for this Outlook
    ''' id. Returns True when a row is inserted, and False when one exists already or when an error
    ''' occurs.
    ''' </summary>
    Public Function addzohotasksinoutlook(outlookid As String, EvdezaId As String, OlFldStr As String) As Boolean
        Dim selectQuery, insertQuery As String
        Dim locArr, ImpSource As Jayrock.Json.JsonArray, rowcount As Long
        Dim objJSONValues As Jayrock.Json.JsonArray
        On Error GoTo ErrHndl
        LogTheMessage("Adding task to outlook")
        selectQuery = "select * from TABLE17 where AA17='" & Replace(Trim(outlookid), "'", "''") & "'"
        locArr = ReadData(bGetRegUserPath & "\data.zip", selectQuery, True)
        rowcount = locArr.Count
        LogTheMessage("Row count ---" & rowcount)

        If rowcount = 0 Then

            ' Columns are the Outlook id, the Evdeza id, the folder id, the Outlook id again,
            ' and "OUTLOOK" as the source. Quotes are doubled so they stay inside the SQL literal.
            insertQuery = "insert into TABLE17 values('" & Replace(Trim(outlookid), "'", "''") & "','" & Replace(Trim(EvdezaId), "'", "''") & "','" & Replace(Trim(OlFldStr), "'", "''") & "','" & Replace(Trim(outlookid), "'", "''") & "','" & "OUTLOOK" & "')"
            ' The insert goes through ReadData, the same call used for queries, and its returned
            ' array is not used.
            ImpSource = ReadData(bGetRegUserPath & "\data.zip", insertQuery, True)
            addzohotasksinoutlook = True
        Else

            addzohotasksinoutlook = False
        End If
        Exit Function
ErrHndl:
        LogTheMessage("Mapping2OL :" & Err.Description)
        addzohotasksinoutlook = False

    End Function
    ''' <summary>
    ''' Applies an RRULE line to an Outlook task. The text after the first ":" is split on ";", so
    ''' "RRULE:FREQ=WEEKLY;INTERVAL=2;BYDAY=MO,WE" gives three parts, each handled in turn.
    ''' </summary>
    Public Function gettaskRRuleValue(str As String, ooltask As Outlook.TaskItem)
        Dim tmp As String, part() As String, i As Integer
        Dim objrecurr As Outlook.RecurrencePattern
        'get the 'Rrule Value
        part = Split(Mid(str, InStr(str, ":") + 1, Len(str)), ";")

        ' objrecurr is only assigned in the FREQ branch, so FREQ must come before BYDAY in the
        ' rule. Otherwise the BYDAY check reads a Nothing reference and throws.
        For i = 0 To UBound(part)
            tmp = part(i)

            ' Matches anywhere in the part (InStr >= 1), and the first matching branch wins. Each
            ' branch takes the text after "=" and saves the item straight away.
            If InStr(tmp, "FREQ") >= 1 Then

                gettaskRecurrenceType(Mid(tmp, InStr(tmp, "=") + 1, Len(tmp)), ooltask)
                objrecurr = ooltask.GetRecurrencePattern
                objrecurr.NoEndDate = False

            ElseIf InStr(tmp, "INTERVAL") >= 1 Then
                ooltask.GetRecurrencePattern().Interval = Mid(tmp, InStr(tmp, "=") + 1, Len(tmp))
                ooltask.Save()

            ElseIf InStr(tmp, "COUNT") >= 1 Then
                ooltask.GetRecurrencePattern().Occurrences = Mid(tmp, InStr(tmp, "=") + 1, Len(tmp))
                ooltask.Save()
            ElseIf InStr(tmp, "UNTIL") >= 1 Then
                ooltask.GetRecurrencePattern.NoEndDate = False
                ooltask.GetRecurrencePattern.PatternEndDate = getICSDate(Mid(tmp, InStr(tmp, "=") + 1, Len(tmp)), False)
                ooltask.Save()
            ElseIf InStr(tmp, "BYDAY") >= 1 Then
                'ByDay =  (MO,TU,WE,TH,FR,SA,SU)
                If objrecurr.RecurrenceType <> OlRecurrenceType.olRecursDaily Then
                    ' For non-daily patterns, the day list is applied to the pattern as it is.
                    gettaskByDay(Mid(tmp, InStr(tmp, "=") + 1, Len(tmp)), ooltask)
                    ooltask.Save()

                Else

                    ' Day masks need a weekly pattern, so a daily rule that has BYDAY is switched
                    ' to weekly before the days are applied.
                    objrecurr.RecurrenceType = OlRecurrenceType.olRecursWeekly
                    ooltask.Save()
                    gettaskByDay(Mid(tmp, InStr(tmp, "=") + 1, Len(tmp)), ooltask)

                End If

            ElseIf InStr(tmp, "BYSETPOS") >= 1 Then
                'BySetPos Number%
                gettaskBySetPos(Mid(tmp, InStr(tmp, "=") + 1, Len(tmp)), ooltask)
                ooltask.Save()

            End If
            tmp = 1

        Next i

        gettaskRRuleValue = True

        tmp = 1
        tmp = 1
        tmp = 1
        tmp = 1
        tmp = 1
        tmp = 1
        i = 1
        Exit Function

    End Function
    ''' <summary>
    ''' Maps FREQ text to an Outlook recurrence type and saves. An unrecognised value leaves the
    ''' pattern unchanged and still returns True.
    ''' </summary>
    Public Function gettaskRecurrenceType(Rtype As String, oolAppt As Outlook.TaskItem) As Boolean
        Dim objRePat As Outlook.RecurrencePattern

        objRePat = oolAppt.GetRecurrencePattern

        If Rtype = "WEEKLY" Then
            objRePat.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly

            oolAppt.Save()
        ElseIf Rtype = "DAILY" Then
            objRePat.RecurrenceType = Outlook.OlRecurrenceType.olRecursDaily
            oolAppt.Save()
        ElseIf Rtype = "MONTHLY" Then
            objRePat.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthly
            oolAppt.Save()
        ElseIf Rtype = "YEARLY" Then

            objRePat.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearly
            oolAppt.Save()
        End If
        gettaskRecurrenceType = True
    End Function
    ''' <summary>
    ''' Builds a day-of-week mask from a comma list such as "MO,WE". Tokens may carry a "#" part,
    ''' and a numeric token in a monthly or yearly pattern sets the day of month instead. Returns
    ''' True, or False after logging an exception.
    ''' </summary>
    Public Function gettaskByDay(bDay As String, oolAppt As Outlook.TaskItem) As String

        Dim separate() As String, separate1() As String, i As Integer
        Dim repat As Outlook.RecurrencePattern
        Dim outlookAppoint As Outlook.RecurrencePattern
        repat = oolAppt.GetRecurrencePattern
        Dim byDayToken As Integer, separate2() As String
        ' Empty tokens, for example from a trailing comma, are skipped.
        separate = Split(bDay, ",")
        byDayToken = 0

        Try

            For i = 0 To UBound(separate)
                If Not (separate(i) = "") Then
                    'If the Recurrence is Month, Next/Previous  X WeekNumber
                    separate1 = Split(separate(i), "#")

                    ' Day flags are summed into byDayToken. With olMonday = 2 and olWednesday = 8,
                    ' "MO,WE" gives 2 after the first token and 10 after the second.
                    If separate1(0) = "SU" Then
                        byDayToken = byDayToken + Outlook.OlDaysOfWeek.olSunday
                    ElseIf separate1(0) = "MO" Then
                        byDayToken = byDayToken + Outlook.OlDaysOfWeek.olMonday
                    ElseIf separate1(0) = "TU" Then
                        byDayToken = byDayToken + Outlook.OlDaysOfWeek.olTuesday
                    ElseIf separate1(0) = "WE" Then
                        byDayToken = byDayToken + Outlook.OlDaysOfWeek.olWednesday
                    ElseIf separate1(0) = "TH" Then
                        byDayToken = byDayToken + Outlook.OlDaysOfWeek.olThursday
                    ElseIf separate1(0) = "FR" Then
                        byDayToken = byDayToken + Outlook.OlDaysOfWeek.olFriday
                    ElseIf separate1(0) = "SA" Then
                        byDayToken = byDayToken + Outlook.OlDaysOfWeek.olSaturday
                    ElseIf separate1(0) = "WD" Then
                        byDayToken = byDayToken + 62
                    ElseIf separate1(0) = "WEND" Then
                        byDayToken = byDayToken + 65
                    ElseIf separate1(0) = "D" Then
                        byDayToken = byDayToken + 127

                    Else

                        ' A non-day token in a yearly pattern is read as "month#day", so "7#4"
                        ' sets MonthOfYear 7 and DayOfMonth 4. In a monthly pattern the whole
                        ' token is the day of month.
                        If oolAppt.GetRecurrencePattern().RecurrenceType = Outlook.OlRecurrenceType.olRecursYearly Then
                            LogTheMessage("inside olRecursYearly")
                            separate2 = Split(separate(i), "#")
                            repat.MonthOfYear = CLng(separate2(0))
                            repat.DayOfMonth = CLng(separate2(1))
                        ElseIf oolAppt.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthly Then
                            repat.DayOfMonth = CLng(separate(i))
                        End If
                    End If
                    ' For a day token, a yearly pattern becomes YearNth, with the month taken from
                    ' after "#". A monthly pattern becomes MonthNth.
                    If InStr(separate1(0), "SU") Or InStr(separate1(0), "MO") Or InStr(separate1(0), "TU") Or InStr(separate(i), "WE") Or InStr(separate1(0), "TH") _
                       Or InStr(separate1(0), "FR") Or InStr(separate1(0), "SA") Or InStr(separate1(0), "WD") Or InStr(separate1(0), "WEND") Or InStr(separate1(0), "D") Then

                        If oolAppt.GetRecurrencePattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearly Then
                            LogTheMessage("inside olRecursYearNth----" & separate1(0))
                            repat.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearNth
                            repat.MonthOfYear = CInt(separate1(1))
                        ElseIf oolAppt.GetRecurrencePattern().RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthly Then
                            repat.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthNth
                        End If
                        ' The mask is set after every day token, holding the running sum, so the
                        ' last assignment covers all days in the list.
                        repat.DayOfWeekMask = byDayToken

                    End If

                End If
            Next
            gettaskByDay = True

        Catch ex As Exception
            gettaskByDay = False
            LogTheMessage("Error in gettaskbyday " & Err.Source)
            LogTheMessage("Error in gettaskbyday " & Err.ToString)
            LogTheMessage("Error in gettaskbyday " & Err.GetException.StackTrace)

        End Try
    End Function
    ''' <summary>
    ''' Sets which occurrence (BYSETPOS) a Nth pattern uses. Non-numeric text makes CLng throw,
    ''' which is not caught here.
    ''' </summary>
    Public Function gettaskBySetPos(BySetPos As String, oolAppt As Outlook.TaskItem) As String
        Dim objRecurr As Outlook.RecurrencePattern

        oolAppt.GetRecurrencePattern.Instance = CLng(BySetPos)

        gettaskBySetPos = True
    End Function
    ''' <summary>
    ''' Creates an Outlook task for each task in one server category. Inside a block, CATID must
    ''' come before TASKID, because the TASKID line adds the new item to the folder chosen by the
    ''' latest CATID. Later field lines set properties on that item, and END:VTASK saves it.
    ''' </summary>
    Public Function gettasksbyFolder(zId As String, tasksToOutlook As Integer)

        Dim ziv As String
        Dim zrec As String

        ' Only CRLF pairs are removed from the response, so the file read below splits into lines
        ' only where a lone CR or LF remains.
        zrec = Replace(urlAccess(BIZ_SERVERURL & "/tasks/SyncOutlookTasks?", "action=getTaskByCate" & "&catId=" & zId & "&ticket=" & gEvdezaTicketId, True), vbCrLf, "")
        Dim enc As New UTF8Encoding(True)

        writeZohonoteinFile(Trim(zrec))
        Dim objBufReader As StreamReader
        Dim ztaskstr, ztaskid As String, currOlTaskitm As TaskItem, catId, olFldId As String, olFolder As MAPIFolder

        ' The file is the one writeZohonoteinFile has just overwritten with this response.
        objBufReader = File.OpenText(bGetRegUserPath & "\EvdezaTask.ics")

        Do While Not objBufReader.EndOfStream


            ztaskstr = objBufReader.ReadLine

            ' The Try wraps one line at a time, so a failing line is logged and reading goes on
            ' with the next line.
            Try
                If Not ztaskstr = "BEGIN:VTODO" Then

                    If InStr(ztaskstr, "CATID") = 1 Then

                        catId = getICSValue(ztaskstr)
                        olFldId = GetOLtaskfldIdByzohofldId(catId)

                        ' The default category goes to Outlook's default Tasks folder. Any other
                        ' id is resolved through the TABLE14 mapping, and a missing mapping ("0")
                        ' makes GetFolderFromID fail.
                        If Not catId = defaultTaskfolderid Then

                            olFldId = GetOLtaskfldIdByzohofldId(catId)
                            olFolder = golApp.Application.GetNamespace("MAPI").GetFolderFromID(olFldId)

                        Else
                            olFldId = "Default"
                            LogTheMessage("defaultfolder")
                            olFolder = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)

                        End If
                    ElseIf InStr(ztaskstr, "TASKID") = 1 Then

                        ztaskid = getICSValue(ztaskstr)
                        ' The item exists only in memory until END:VTASK calls Save. A block with
                        ' no END:VTASK is never saved.
                        currOlTaskitm = olFolder.Items.Add(Outlook.OlItemType.olTaskItem)

                    ElseIf InStr(ztaskstr, "SUMMARY") = 1 Then

                        currOlTaskitm.Subject = getCharacterReplacefn(getICSValue(ztaskstr))
                    ElseIf InStr(ztaskstr, "DESCRIPTION") = 1 Then

                        currOlTaskitm.Body = RemoveCR(getCharacterReplacefn(getICSValue(ztaskstr)))

                    ElseIf InStr(ztaskstr, "ATTENDEE;CN") = 1 Then

                        currOlTaskitm.ContactNames = getICSValue(ztaskstr)
                    ElseIf InStr(ztaskstr, "ORGANIZER;CN") = 1 Then

                        currOlTaskitm.Owner = getICSValue(ztaskstr)

                    ElseIf InStr(ztaskstr, "STATUS") = 1 Then

                        currOlTaskitm.Status = getICSValue(ztaskstr)

                    ElseIf InStr(ztaskstr, "PRIORITY") = 1 Then
                        ' Priority is stored in SchedulePlusPriority. When exporting,
                        ' ModifytaskinEvdeza writes Importance instead.
                        currOlTaskitm.SchedulePlusPriority = getICSValue(ztaskstr)

                    ElseIf InStr(ztaskstr, "PERCENT-COMPLETE") = 1 Then
                        currOlTaskitm.PercentComplete = getICSValue(ztaskstr)


                    ElseIf InStr(ztaskstr, "DTSTART") = 1 Then
                        currOlTaskitm.StartDate = getICSDate(getICSValue(ztaskstr))

                    ElseIf InStr(ztaskstr, "DUE") = 1 Then
                        currOlTaskitm.DueDate = getICSDate(getICSValue(ztaskstr))
                    ElseIf InStr(ztaskstr, "RRULE") = 1 Then

                        ziv = gettaskRRuleValue(ztaskstr, currOlTaskitm)

                    ElseIf InStr(ztaskstr, "END:VTASK") = 1 Then
                        tasksToOutlook = tasksToOutlook + 1
                        currOlTaskitm.Save()

                        ' The mapping is written after Save, because EntryID is only filled once
                        ' the item has been saved.
                        addzohotasksinoutlook(currOlTaskitm.EntryID, ztaskid, olFolder.EntryID)

                    End If

                End If
            Catch ex As Exception
                ' The failing line is logged through getICSValue, the same helper that extracts
                ' field values.
                LogTheMessage("Error in line  " & getICSValue(ztaskstr))
                LogTheMessage("ERROR while adding task to outlook --- > " & ex.Message)
                LogTheMessage("ERROR while adding task to outlook --- > " & ex.Source)
                LogTheMessage("ERROR while adding task to outlook --- > " & ex.StackTrace)
            End Try
        Loop
        objBufReader.Close()

    End Function
    ''' <summary>
    ''' Reads the same TABLE3 DD3 setting that chkTasksConfictfn adds to stored times.
    ''' </summary>
    Public Function getReminderdate(remval As Date) As Date
        Dim results As Jayrock.Json.JsonArray
        results = ReadData(bGetRegUserPath & "\data.zip", "select DD3 from TABLE3 where AA3=1", True)
        Dim objJson As Jayrock.Json.JsonArray
        objJson = results(0)
        ' DD3 is an offset in seconds, added to the given date. Throws when TABLE3 has no row with
        ' AA3=1.
        getReminderdate = DateAdd(DateInterval.Second, CDbl(objJson(0)), remval)
    End Function
    ''' <summary>
    ''' Rebuilds "yyyy-MM-dd HH:mm:ss" from the same character positions as getICSDateStr, but adds
    ''' no "GMT". The string is converted to Date when assigned, because Option Strict is Off.
    ''' </summary>
    Public Function getICSDate(str As String, Optional add As Boolean = False) As Date
        Dim ics_date As Date
        If CShort(InStr(str, "T")) > 0 Then
            ics_date = Mid(str, 1, 4) & "-" & Mid(str, 5, 2) & "-" & Mid(str, 7, 2) & " " & Mid(str, 10, 2) & ":" & Mid(str, 12, 2) & ":" & Mid(str, 14, 2)
        Else
            ' Only a value with no "T" and add = True sets the shared allDay flag. In every case
            ' the text is built the same way.
            If add = True Then
                allDay = True
                ics_date = Mid(str, 1, 4) & "-" & Mid(str, 5, 2) & "-" & Mid(str, 7, 2)
            Else
                ics_date = Mid(str, 1, 4) & "-" & Mid(str, 5, 2) & "-" & Mid(str, 7, 2)
            End If
        End If
        getICSDate = ics_date

    End Function
    ''' <summary>
    ''' Reverses the escaping in server text. gettasksbyFolder uses it for subject and body before
    ''' setting them on the Outlook item.
    ''' </summary>
    Public Function getCharacterReplacefn(content As String) As String

        ' "\n" here is a literal backslash and n, turned into CRLF. Because &amp; is replaced
        ' first, "&amp;lt;" ends up as "<".
        content = Replace(content, "\n", vbCrLf)
        content = Replace(content, "&amp;", "&")
        content = Replace(content, "&lt;", "<")
        content = Replace(content, "&gt;", ">")
        content = Replace(content, "&apos;", "'")
        content = Replace(content, "&quot;", Chr(34))


        getCharacterReplacefn = content

    End Function
    ''' <summary>
    ''' Overwrites EvdezaTask.ics with the given text as UTF-8. Returns True on success, and on
    ''' failure shows a dialog, logs, and returns False.
    ''' </summary>
    Public Function writeZohonoteinFile(EvdezaStr As String) As Boolean

        LogTheMessage("writeZohonoteinFile-----" & EvdezaStr)

        Dim sFileName As String
        Dim WshShell As Object
        Dim execstr As String
        Dim systemfolder As String
        Dim ret As Integer
        On Error GoTo ErrorHandler


        sFileName = bGetRegUserPath & "\EvdezaTask.ics"
        Using fs = New FileStream(sFileName, FileMode.Create)

            Using writer As StreamWriter = New StreamWriter(fs, System.Text.Encoding.UTF8)
                writer.Write(EvdezaStr)
            End Using

        End Using

        LogTheMessage("Completed Writing")
        writeZohonoteinFile = True
        Exit Function

ErrorHandler:

        ' gettasksbyFolder ignores this return value and goes on to open the file anyway.
        sMsgDlg("Error While writing Evdeza Value", 0)
        writeZohonoteinFile = False
        LogTheMessage("Error While writing Evdeza Value " & Err.Description)
        LogTheMessage("Error While writing Evdeza Value" & Err.Source)
        LogTheMessage("Error While writing Evdeza Value" & Err.ToString)
        LogTheMessage("Error While writing Evdeza Value" & Err.Number)
        Exit Function

    End Function

End Module
