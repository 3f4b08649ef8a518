' Reads an iCalendar file line by line and turns each VEVENT into an Outlook appointment, either
' adding a new item or reusing one already linked to the event id and moving it to the right
' folder. FileICSParser dispatches on each line's property name and passes values to the helpers:
' getICSValue strips the name, getICSDate and getICSDateStr turn compact stamps into DateTime
' values, getTZObj looks up an Outlook time zone key, and getRRuleValue with getRecurrenceType,
' getByDay and getBySetPos builds the recurrence pattern. Lines must arrive in order: CALID picks
' the folder, EVENTID creates or fetches the item, and END:VEVENT decides whether to save, re-add,
' drop or defer it. Events carrying RECURRENCE-ID are collected in a JSON array and handed to
' OutlookCalendarLib.addBreakEvent once the whole file is read.
Imports System.IO
Module ICSParser
    ''' <summary>
    ''' Shared instance whose only use here is CreateCR on DESCRIPTION values.
    ''' </summary>
    Dim cal As New CalFun
    ''' <summary>
    ''' Walks the file once, keeping the current event's item, folder, ids and flags in locals that
    ''' persist across iterations, so every property line acts on whatever item the last EVENTID
    ''' line set up. Errors are caught per line, collected in olEveExp and reported in one sendError
    ''' call after the loop.
    ''' </summary>
    Function FileICSParser() As Boolean   ''''''''''''''''''''''' Function used to parse the evdeza calendar.ics file
        Dim Objstream As StreamReader
        Dim StrFromFile As String
        Dim RecurrenceStartDate As DateTime
        Dim calFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim evtIdToAdd As Object, ObjMAPIItem As Microsoft.Office.Interop.Outlook.AppointmentItem, evtintOlId As Object, zohFldrId As Object, recurOlRemind As Object, CalOlId As Object, modChk As Object
        ' ics_eventeditdel counts every BEGIN:VEVENT, ics_eventadd only events saved as new; both
        ' are written to syncDetJsonObj at the end.
        Dim ics_eventadd As Integer = 0, ics_eventeditdel As Integer = 0, recurrId As String = "", recUID As Object, recurrSetFirst As Boolean = False
        ' Holds one JSON object per RECURRENCE-ID event; these are applied only after every series
        ' item has been saved.
        Dim recUIDArr As New Jayrock.Json.JsonArray
        ' File.OpenText reads the file as UTF-8; the stream stays open until the loop ends.
        Objstream = File.OpenText(gsEvdezaUserFolder & "\Zohocalendar.ics")
        ' Outlook's time zone collection, indexed by the key getTZObj returns for a TZID.
        Dim objOlTimeZone As Microsoft.Office.Interop.Outlook.TimeZones = golApp.TimeZones
        ' inEvent gates all property handling, so header and VTIMEZONE lines outside a VEVENT are
        ' ignored.
        Dim atdVevent As Short = 0, inEvent As Boolean = False '''''' Reading all the record and store it to the variable StrFromFile
        LogTheMessage("EvdezaCalendar.calParser : ================================ Started File Parsing================================", 0)
        ' Each physical line is handled alone; a folded continuation line that begins with a space
        ' matches no property name and is skipped.
        While Objstream.EndOfStream = False
            ' A failure logs the error and sets the item to Nothing, so the event's later property
            ' lines fail too until the next EVENTID line supplies a new item.
            Try
                StrFromFile = Objstream.ReadLine
                '''''''''''''''startting Of an Event or item In the EvdeZa calendar.ics file
                If StrFromFile = "BEGIN:VEVENT" = True Then
                    ' Resets the alarm flag so a reminder from the previous event cannot carry
                    ' over.
                    recurOlRemind = False
                    atdVevent = atdVevent + 1
                    inEvent = True
                    ics_eventeditdel = ics_eventeditdel + 1
                End If
                ''''''''''''''''''''''''''''Assining Calendar FolderId and EventId and Used Pre-defined Properties With there values in Calendar.ics file    
                If inEvent = True Then ''' The AppointmentItem instance(object) is Deleted Only Time Out of Loop
                    ' Names match only at the start of a line and the tests run in order, so the
                    ' first match wins; for example a line beginning with STATUS never reaches the
                    ' UID test.
                    If InStr(StrFromFile, "CALID") = 1 Then
                        zohFldrId = getICSValue(StrFromFile)
                        ' An event in Evdeza's default calendar goes to the default Outlook calendar
                        ' folder; any other calendar is resolved through its mapped Outlook
                        ' folder.
                        If zohFldrId <> EvdezaFldrId Then '' Is it Default Calendar Folder of Evdeza or secondary calendar Folder of Evdeza 
                            CalOlId = OutlookCalendarLib.GetCalOLId(zohFldrId) '' Returns MS Outlook Calendar Folder Id
                            calFolder = ModUtil.getMapiFolder(CalOlId, calFolder) '' Is it First Time indexing folder in ming variable if yes indexing else use the index( dictcalenderfolder )
                        Else
                            ' "Default" is a marker, not a folder id; the move check after EVENTID
                            ' skips items bound for the default folder.
                            CalOlId = "Default"
                            calFolder = ModUtil.getMapiFolder(calFolder) '' When Default calendar Folder of Evdeza
                        End If
                    ElseIf InStr(StrFromFile, "EVENTID") = 1 Then
                        ''''''''''' If Default Calendar then Default Calendar olFolder only Else  
                        evtIdToAdd = getICSValue(StrFromFile)
                        ' When ChkFirst is True every event is handled as new, without consulting
                        ' the link table.
                        If ChkFirst = False Then
                            evtintOlId = Events.getOutlookId(evtIdToAdd)
                        Else
                            evtintOlId = "0" '''' Get the Outlook Eventid From linking Table Else set the evtintOlId="0"
                        End If
                        ' "0" means no linked Outlook item, so a fresh appointment is added to
                        ' calFolder; any other value fetches the existing item.
                        If evtintOlId <> "0" Then '''' when Event created from Evdeza(Create)
                            ObjMAPIItem = getMapiItem(evtintOlId)
                            ' The item is moved only when its target is a secondary folder and its
                            ' current parent differs; the EntryID taken before Move lets
                            ' updateOLEventId relink the event to the moved item's id.
                            If CalOlId <> "Default" And CalOlId <> ObjMAPIItem.Parent.EntryID Then  '' Is Evens Destination Folder is Evdeza Calendar Folder(Default/Other)
                                Dim mEntryID As String = ObjMAPIItem.EntryID
                                ObjMAPIItem = ObjMAPIItem.Move(calFolder)
                                ObjMAPIItem.Save()
                                OlSyncTime = ObjMAPIItem.LastModificationTime.ToUniversalTime
                                Events.updateOLEventId(mEntryID, ObjMAPIItem.EntryID)
                            End If
                        Else ' ''''''''''''''''''''' Else Part is for Already mapped Events (Create/Update) from  Evdeza
                            Try
                                ' If Add fails, the item stays Nothing from the previous event's
                                ' cleanup, so clearing the recurrence below throws and the outer
                                ' handler records the error as well.
                                ObjMAPIItem = calFolder.Items.Add("IPM.Appointment") '' Update/Create Appointment in Outlook
                            Catch ex As System.Runtime.InteropServices.COMException
                                LogTheMessage("EvdezaCalendar.calParser : RUNTIME Exception while create appointment", 0)
                                LogTheMessage(ex.StackTrace, 0)
                                LogTheMessage(ex.Source, 0)
                                LogTheMessage(ex.ToString, 0)
                                olEveExp += vbNewLine + vbNewLine + ex.ToString
                            End Try
                        End If
                        ' An existing linked item loses its old pattern here, so only an RRULE in
                        ' this event recreates it.
                        ObjMAPIItem.ClearRecurrencePattern()
                    ElseIf InStr(StrFromFile, "DTSTART") = 1 Then
                        ' Three DTSTART forms are handled: with TZID as wall time in that zone,
                        ' ending in Z as UTC, or an 8-character date; a date-time without Z or
                        ' TZID sets nothing.
                        If StrFromFile.Contains("TZID") Then '' Reading Date Time part in TimeZone
                            Dim tmpTimObj As Object = getTZObj(StrFromFile)
                            ' When getTZObj finds no row it returns Nothing and this start value
                            ' is ignored.
                            If Not tmpTimObj Is Nothing Then
                                Dim objOlTimeZonePtr As Microsoft.Office.Interop.Outlook.TimeZone = objOlTimeZone.Item(tmpTimObj)
                                ObjMAPIItem.StartTimeZone = objOlTimeZonePtr
                                ' getICSValue returns the text after the first colon, so the TZID
                                ' parameter in front of it is dropped.
                                ObjMAPIItem.StartInStartTimeZone = getICSDate(getICSValue(StrFromFile))
                                LogTheMessage("EvdezaCalendar.calParser : end date " + ObjMAPIItem.Start.ToString, 0)
                            End If
                        ElseIf StrFromFile.EndsWith("Z") Then
                            ObjMAPIItem.StartUTC = getICSDate(getICSValue(StrFromFile))
                        Else
                            If getICSValue(StrFromFile).Length = 8 Then
                                ObjMAPIItem.Start = getICSDate(getICSValue(StrFromFile))
                            End If
                        End If
                    ElseIf InStr(StrFromFile, "DTEND") = 1 Then
                        If StrFromFile.Contains("TZID") Then
                            Dim tmpTimObj As Object = getTZObj(StrFromFile)
                            If Not tmpTimObj Is Nothing Then
                                Dim objOlTimeZonePtr As Microsoft.Office.Interop.Outlook.TimeZone = objOlTimeZone.Item(tmpTimObj)
                                ObjMAPIItem.EndTimeZone = objOlTimeZonePtr
                                ObjMAPIItem.EndInEndTimeZone = getICSDate(getICSValue(StrFromFile))
                            End If
                        ElseIf StrFromFile.EndsWith("Z") Then
                            ObjMAPIItem.EndUTC = getICSDate(getICSValue(StrFromFile))
                        Else
                            If getICSValue(StrFromFile).Length = 8 Then
                                ' A date-only DTEND is exclusive, as is Outlook's End of an all-day
                                ' item, so the date is kept: an end on the 11th stays the 11th.
                                Dim icsEnd As DateTime = getICSDate(getICSValue(StrFromFile), True)
                                ' AllDayEvent is set before End so the end is taken as a whole
                                ' date.
                                ObjMAPIItem.AllDayEvent = True
                                ObjMAPIItem.End = icsEnd
                                allDay = False
                            End If
                        End If
                    ElseIf InStr(StrFromFile, "DESCRIPTION") = 1 Then
                        ' The value is everything after the first colon, so colons inside the
                        ' description are kept.
                        ObjMAPIItem.Body = cal.CreateCR(getICSValue(StrFromFile))
                    ElseIf InStr(StrFromFile, "LOCATION") = 1 Then
                        ObjMAPIItem.Location = getICSValue(StrFromFile)
                    ElseIf InStr(StrFromFile, "ATTENDEE") = 1 Then
                    ElseIf InStr(StrFromFile, "SUMMARY") = 1 Then
                        ObjMAPIItem.Subject = getICSValue(StrFromFile)
                    ElseIf InStr(StrFromFile, "CLASS") = 1 Then
                        ' Only the exact value PRIVATE is private; PUBLIC, CONFIDENTIAL and
                        ' anything else map to normal.
                        If getICSValue(StrFromFile) = "PRIVATE" Then
                            ObjMAPIItem.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olPrivate
                        Else
                            ObjMAPIItem.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olNormal
                        End If
                    ElseIf InStr(StrFromFile, "LAST-MODIFIED") = 1 Then
                        ' For a linked item chkConf compares it with the LAST-MODIFIED stamp and
                        ' returns a marker that END:VEVENT acts on; modChk is not reset at
                        ' BEGIN:VEVENT, so an event without LAST-MODIFIED reuses the previous
                        ' event's result.
                        If evtintOlId <> "0" Then
                            modChk = Events.chkConf(ObjMAPIItem.EntryID, evtIdToAdd, getICSDateStr(getICSValue(StrFromFile)))
                        Else
                            modChk = "Nothing"
                        End If
                    ElseIf InStr(StrFromFile, "IMPORTANT") = 1 Then
                        ' A non-numeric value makes CShort throw, which the per-line handler
                        ' catches.
                        ObjMAPIItem.Importance = CShort(getICSValue(StrFromFile))
                    ElseIf InStr(StrFromFile, "TRANSP") = 1 Then
                        ' Only TRANSPARENT frees the time; OPAQUE or any other value marks it
                        ' busy.
                        If getICSValue(StrFromFile) = "TRANSPARENT" Then
                            ObjMAPIItem.BusyStatus = Microsoft.Office.Interop.Outlook.OlBusyStatus.olFree
                        Else
                            ObjMAPIItem.BusyStatus = Microsoft.Office.Interop.Outlook.OlBusyStatus.olBusy
                        End If
                    ElseIf InStr(StrFromFile, "STATUS") = 1 Then
                        ' Only a numeric STATUS is an importance; a word such as CONFIRMED is left alone.
                        If IsNumeric(getICSValue(StrFromFile)) Then ObjMAPIItem.Importance = CShort(getICSValue(StrFromFile))
                    ElseIf InStr(StrFromFile, "UID") = 1 Then
                        ' The UID ties the Outlook item to the source event and groups
                        ' RECURRENCE-ID exceptions with their series.
                        recUID = getICSValue(StrFromFile)
                    ElseIf InStr(StrFromFile, "RRULE") = 1 Then
                        ' Cleared again so the pattern comes only from this rule; getRRuleValue
                        ' logs its own errors and its result is not checked.
                        ObjMAPIItem.ClearRecurrencePattern()
                        Dim rruleCheck As Object = getRRuleValue(StrFromFile, ObjMAPIItem)
                    ElseIf InStr(StrFromFile, "EXDATE") = 1 Then
                        ' The EXDATE value may list several stamps separated by commas;
                        ' DeleteRecur removes each matching occurrence.
                        DeleteRecur(ObjMAPIItem, getICSValue(StrFromFile))
                    ElseIf InStr(StrFromFile, "RECURRENCE-ID") = 1 Then
                        ' Marks the event as one changed occurrence of a series, so END:VEVENT
                        ' defers it instead of saving it.
                        recurrSetFirst = True
                        recurrId = getICSValue(StrFromFile)
                        ' A Z stamp is parsed as given; any other stamp is read as local time and
                        ' converted to UTC.
                        If StrFromFile.EndsWith("Z") Then
                            RecurrenceStartDate = getICSDate(getICSValue(StrFromFile))
                        Else
                            RecurrenceStartDate = getICSDate(getICSValue(StrFromFile)).ToUniversalTime
                        End If
                    ElseIf InStr(StrFromFile, "BEGIN:VALARM") <> 1 Then '' Else Part for Execute at Else Body 
                        If InStr(StrFromFile, "ACTION:DISPLAY") = 1 Then
                            ObjMAPIItem.ReminderSet = True
                            recurOlRemind = True
                        ElseIf InStr(StrFromFile, "TRIGGER") = 1 Then
                            ' A TRIGGER counts only after ACTION:DISPLAY in the same event; audio
                            ' or email alarms never set a reminder.
                            If recurOlRemind = True Then
                                ObjMAPIItem.ReminderMinutesBeforeStart = getALRMValue(StrFromFile)
                            End If
                        ElseIf InStr(StrFromFile, "END:VEVENT") = 1 Then
                            recurOlRemind = False
                            inEvent = False
                            ' A RECURRENCE-ID item is not saved here; the JSON object keeps a
                            ' reference to it with its UID, date and raw recurrence id for
                            ' addBreakEvent.
                            If recurrSetFirst = True Then
                                Dim RecuObj As New Jayrock.Json.JsonObject
                                RecuObj.Put("UID", recUID)
                                RecuObj.Put("RECURROBJ", ObjMAPIItem)
                                RecuObj.Put("RECURRDATE", RecurrenceStartDate)
                                RecuObj.Put("AND", recurrId)
                                recUIDArr.Put(RecuObj)
                                recurrSetFirst = False
                            ElseIf modChk = "Nothing" Then
                                ' A new event is saved first so it has an EntryID, then Mapping2OL
                                ' links that id to the event id, folder and UID, and Close with
                                ' olSave saves the reminder override.
                                ics_eventadd = ics_eventadd + 1
                                ObjMAPIItem.Save()
                                ObjMAPIItem.ReminderOverrideDefault = True
                                ' OlSyncTime keeps the latest modification time seen across all
                                ' saved items.
                                If ObjMAPIItem.LastModificationTime.ToUniversalTime > OlSyncTime Then OlSyncTime = ObjMAPIItem.LastModificationTime.ToUniversalTime
                                Events.Mapping2OL(ObjMAPIItem.EntryID, evtIdToAdd, calFolder.EntryID, recUID)
                                ObjMAPIItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olSave)
                            ElseIf modChk = "Check" Then
                                ' "Check" saves the item and passes it, with the source folder and
                                ' event ids, to Events.reAdd.
                                ObjMAPIItem.Save()
                                ObjMAPIItem.ReminderOverrideDefault = True

                                If ObjMAPIItem.LastModificationTime.ToUniversalTime > OlSyncTime Then OlSyncTime = ObjMAPIItem.LastModificationTime.ToUniversalTime
                                LogTheMessage("EvdezaCalendar.calParser : readd to evdeza", 0)
                                Events.reAdd(ObjMAPIItem.EntryID, zohFldrId, evtIdToAdd, calFolder.EntryID)
                            ElseIf modChk = "False" Then
                                ' "False" drops the item and leaves the edits made to it unsaved.
                                ObjMAPIItem = Nothing
                            End If
                            ' The folder is cleared too, so each event needs its own CALID line
                            ' before EVENTID; without it the Add call has no folder and fails.
                            ObjMAPIItem = Nothing : calFolder = Nothing
                        End If
                    End If
                End If
            Catch ex As Exception
                LogTheMessage("EvdezaCalendar.calParser : Exception in fileparse " + ex.ToString, 0)
                olEveExp += vbNewLine + vbNewLine + ex.ToString
                ObjMAPIItem = Nothing
            End Try
        End While
        ' Errors are sent in one message after the loop, not as they occur.
        If String.IsNullOrEmpty(olEveExp) = False Then sendError(olEveExp, "Error in Evdeza Events adding in MS Outlook")
        Objstream.Close() ''''''''''''''''''''
        LogTheMessage("EvdezaCalendar.calParser : completed adding or editing ", 0)
        ' Exceptions are applied only after the loop so every series item they refer to has
        ' already been saved.
        If recUIDArr.Length > 0 Then
            OutlookCalendarLib.addBreakEvent(recUIDArr)
        End If
        ' ZOSI carries the count of events saved as new, ZOTI the count of every VEVENT read.
        syncDetJsonObj.Put("ZOSI", ics_eventadd)
        syncDetJsonObj.Put("ZOTI", ics_eventeditdel)
    End Function
    ''' <summary>
    ''' Rebuilds the stamp by position: for a value laid out as YYYYMMDDTHHMMSS, characters 1-4, 5-6
    ''' and 7-8 give the date, position 9 holds the T, and 10-11, 12-13 and 14-15 give the time,
    ''' joined as "YYYY-MM-DD HH:MM:SS" for CDate; a trailing Z is ignored. An 8-character date
    ''' yields midnight. Both date-only branches parse the same way; add only sets allDay.
    ''' </summary>
    Function getICSDate(ByVal icsValue As String, Optional ByRef add As Boolean = False) As DateTime
        Dim iCsdat As DateTime
        ' Any T in the value selects the date-time layout.
        If InStr(icsValue, "T", vbBinaryCompare) > 0 Then
            iCsdat = CDate(Mid(icsValue, 1, 4) _
                              & "-" & Mid(icsValue, 5, 2) _
                              & "-" & Mid(icsValue, 7, 2) _
                              & " " & Mid(icsValue, 10, 2) _
                              & ":" & Mid(icsValue, 12, 2) _
                              & ":" & Mid(icsValue, 14, 2))
        Else
            If add Then
                allDay = True
                iCsdat = CDate(Mid(icsValue, 1, 4) _
                                  & "-" & Mid(icsValue, 5, 2) _
                                  & "-" & Mid(icsValue, 7, 2))
            Else
                iCsdat = CDate(Mid(icsValue, 1, 4) _
                                 & "-" & Mid(icsValue, 5, 2) _
                                 & "-" & Mid(icsValue, 7, 2))
            End If
        End If
        getICSDate = iCsdat
    End Function
    ''' <summary>
    ''' Returns everything after the first colon: "SUMMARY:Team sync: notes" gives "Team sync:
    ''' notes". With no colon, InStr is 0 and the whole line comes back.
    ''' </summary>
    Function getICSValue(ByVal icsLine As String) As String
        getICSValue = Mid(icsLine, InStr(icsLine, ":", vbBinaryCompare) + 1, Len(icsLine))
    End Function
    ''' <summary>
    ''' Converts a negative alarm duration to minutes: the unit is the last character and the number
    ''' sits between "-PT" or "-P" and that unit. "TRIGGER:-PT15M" has "-PT" at 9, so Mid starts at
    ''' 12 for 14 - 12 = 2 characters, giving 15; "TRIGGER:-PT1H" gives 1 * 60 = 60; "TRIGGER:-P1D"
    ''' gives 1 * 24 * 60 = 1440.
    ''' </summary>
    Function getALRMValue(ByVal icsLine As String) As Short
        ' Len - (Len - 1) is 1, so this is the line's last character, read even after parameters
        ' such as RELATED.
        Dim val = Right(icsLine, Len(icsLine) - (Len(icsLine) - 1))
        Dim calval As String

        ' "-PT" is tried first because "-P" also matches inside it; only a single number with one
        ' unit is expected.
        If InStr(icsLine, "-PT", vbBinaryCompare) > 1 Then
            calval = CShort(Mid(icsLine, InStr(icsLine, "-PT", vbBinaryCompare) + 3, Len(icsLine) - (InStr(icsLine, "-PT", vbBinaryCompare) + 3)))
        Else
            calval = CShort(Mid(icsLine, InStr(icsLine, "-P", vbBinaryCompare) + 2, Len(icsLine) - (InStr(icsLine, "-P", vbBinaryCompare) + 2)))
        End If
        ' Any unit other than M, H or D leaves the Short result at 0.
        If val = "M" Then
            getALRMValue = calval
        ElseIf val = "H" Then
            getALRMValue = CDbl(calval) * 60
        ElseIf val = "D" Then
            getALRMValue = CDbl(calval) * 24 * 60
        End If
        calval = ""
    End Function

    ''' <summary>
    ''' Splits the rule after the colon on ";" and applies each NAME=VALUE part in order.
    ''' "RRULE:FREQ=WEEKLY;INTERVAL=2;BYDAY=MO,WE" gives a weekly pattern every 2 weeks on Monday
    ''' and Wednesday. FREQ must come first because rPat is assigned only there. UNTIL is applied
    ''' after the loop so the end date lands on the finished pattern. Returns True, or False after
    ''' logging any exception.
    ''' </summary>
    Function getRRuleValue(ByVal icsLine As String, ByVal oolAppt As Microsoft.Office.Interop.Outlook.AppointmentItem) As Boolean

        Dim ruleParts() As String
        Dim rulePart As Object, i As Short
        Dim rPat As Microsoft.Office.Interop.Outlook.RecurrencePattern
        Dim dateStr As DateTime
        Try
            ruleParts = Split(Mid(icsLine, InStr(icsLine, ":", vbBinaryCompare) + 1, Len(icsLine)), ";")
            For i = 0 To UBound(ruleParts) Step 1

                rulePart = ruleParts(i) ''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' InStr >= 1 matches the name anywhere in the part, not only at its start.
                If (InStr(rulePart, "FREQ", CompareMethod.Binary) >= 1) Then
                    getRecurrenceType(CStr(Mid(rulePart, InStr(rulePart, "=") + 1, Len(rulePart))), oolAppt)
                    rPat = oolAppt.GetRecurrencePattern()
                ElseIf (InStr(rulePart, "INTERVAL", CompareMethod.Binary) >= 1) Then
                    ' A yearly pattern keeps its default interval; INTERVAL is applied to the
                    ' other types only.
                    If rPat.RecurrenceType <> Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursYearly Then
                        oolAppt.GetRecurrencePattern.Interval = CInt(Mid(rulePart, InStr(rulePart, "=", vbBinaryCompare) + 1, Len(rulePart)))
                        LogTheMessage("EvdezaCalendar.calParser : interval setting " & rulePart, 0)
                    End If
                    oolAppt.Save()
                ElseIf (InStr(rulePart, "COUNT", CompareMethod.Binary) >= 1) Then
                    oolAppt.GetRecurrencePattern.Occurrences = CInt(Mid(rulePart, InStr(rulePart, "=") + 1, Len(rulePart)))
                ElseIf (InStr(rulePart, "UNTIL", CompareMethod.Binary) >= 1) Then
                    Dim dat As String
                    dat = Mid(rulePart, InStr(rulePart, "=") + 1, Len(rulePart))
                    ' The UNTIL date is only parsed here; it is applied once every part has been
                    ' read.
                    dateStr = getICSDate(dat)
                ElseIf (InStr(rulePart, "BYDAY", CompareMethod.Binary) >= 1) Then
                    ' Outlook day masks need a weekly pattern, so a daily rule with BYDAY becomes
                    ' weekly first: "FREQ=DAILY;BYDAY=MO,TU,WE,TH,FR" turns into weekly on
                    ' weekdays.
                    If rPat.RecurrenceType <> Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursDaily Then
                        getByDay(Mid(rulePart, InStr(rulePart, "=") + 1, Len(rulePart)), oolAppt)
                    Else
                        rPat.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursWeekly ''''''''
                        oolAppt.Save()
                        getByDay(Mid(rulePart, InStr(rulePart, "=") + 1, Len(rulePart)), oolAppt)
                    End If
                ElseIf (InStr(rulePart, "BYSETPOS", CompareMethod.Binary) >= 1) Then
                    ' Runs after any BYDAY part in the rule, which may already have switched the
                    ' pattern to an Nth type.
                    getBySetPos(Mid(rulePart, InStr(rulePart, "=") + 1, Len(rulePart)), oolAppt)
                End If
                rulePart = ""

            Next
            ' Checks the whole line, so the end date is set only when an UNTIL part was present.
            If icsLine.Contains("UNTIL") Then
                LogTheMessage("EvdezaCalendar.calParser : until last ", 0)
                oolAppt.GetRecurrencePattern.PatternEndDate = dateStr
                oolAppt.Save()
            End If
            Return True
        Catch ex As Exception

            LogTheMessage("EvdezaCalendar.calParser : message : " + ex.Message, 0)
            LogTheMessage("EvdezaCalendar.calParser : source : " + ex.Source, 0)
            LogTheMessage("EvdezaCalendar.calParser : stacktrace : " + ex.StackTrace, 0)
        End Try
    End Function
    ''' <summary>
    ''' Maps the four FREQ words to Outlook types and saves after each; any other value leaves the
    ''' pattern as it is. Returns True in every case.
    ''' </summary>
    Function getRecurrenceType(ByVal Rtype As String, ByVal oolAppt As Microsoft.Office.Interop.Outlook.AppointmentItem) As Boolean
        Dim rPat As Microsoft.Office.Interop.Outlook.RecurrencePattern
        rPat = oolAppt.GetRecurrencePattern()
        If (Rtype = "WEEKLY") Then
            rPat.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursWeekly
            oolAppt.Save()
        ElseIf (Rtype = "DAILY") Then
            rPat.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursDaily
            oolAppt.Save()
        ElseIf (Rtype = "MONTHLY") Then
            rPat.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursMonthly
            oolAppt.Save()
        ElseIf (Rtype = "YEARLY") Then
            rPat.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursYearly
            oolAppt.Save()
        End If
        Return True

    End Function
    ''' <summary>
    ''' Switches monthly and yearly patterns to their Nth types so the mask means a weekday in a
    ''' given week, then sums the Outlook day flags. "MO,WE,FR" gives 2 + 8 + 32 = 42. A token with
    ''' an ordinal prefix, such as 2MO, matches no name and adds nothing. Returns the string "True".
    ''' </summary>
    Function getByDay(ByVal bDay As String, ByVal oolAppt As Microsoft.Office.Interop.Outlook.AppointmentItem) As String
        Dim tmpString() As String
        Dim dayMask As Short
        Dim stTemp As Object
        Dim onrPatm As Microsoft.Office.Interop.Outlook.RecurrencePattern
        onrPatm = oolAppt.GetRecurrencePattern()

        If oolAppt.GetRecurrencePattern.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursMonthly Then
            onrPatm.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursMonthNth
        ElseIf oolAppt.GetRecurrencePattern.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursYearly Then
            onrPatm.RecurrenceType = Microsoft.Office.Interop.Outlook.OlRecurrenceType.olRecursYearNth
        End If
        tmpString = Split(bDay, ",")
        dayMask = 0
        For stTemp = 0 To UBound(tmpString) Step 1
            If tmpString(stTemp) = "SU" Then
                dayMask = dayMask + Microsoft.Office.Interop.Outlook.OlDaysOfWeek.olSunday
            ElseIf tmpString(stTemp) = "MO" Then
                dayMask = dayMask + Microsoft.Office.Interop.Outlook.OlDaysOfWeek.olMonday
            ElseIf tmpString(stTemp) = "TU" Then
                dayMask = dayMask + Microsoft.Office.Interop.Outlook.OlDaysOfWeek.olTuesday
            ElseIf tmpString(stTemp) = "WE" Then
                dayMask = dayMask + Microsoft.Office.Interop.Outlook.OlDaysOfWeek.olWednesday
            ElseIf tmpString(stTemp) = "TH" Then
                dayMask = dayMask + Microsoft.Office.Interop.Outlook.OlDaysOfWeek.olThursday
            ElseIf tmpString(stTemp) = "FR" Then
                dayMask = dayMask + Microsoft.Office.Interop.Outlook.OlDaysOfWeek.olFriday
            ElseIf tmpString(stTemp) = "SA" Then
                dayMask = dayMask + Microsoft.Office.Interop.Outlook.OlDaysOfWeek.olSaturday
            End If
        Next
        LogTheMessage("EvdezaCalendar.calParser : calues ", 0)
        onrPatm.DayOfWeekMask = dayMask
        oolAppt.Save()
        getByDay = CStr(True)
    End Function
    ''' <summary>
    ''' A non-numeric value makes CShort throw, which getRRuleValue's handler logs; the returned
    ''' string is always "True".
    ''' </summary>
    Function getBySetPos(ByVal BySetPos As String, ByVal oolAppt As Microsoft.Office.Interop.Outlook.AppointmentItem) As String
        ' BYSETPOS becomes the pattern's Instance and must fit in a Short; -1 (the last) is Outlook's 5.
        oolAppt.GetRecurrencePattern.Instance = If(CShort(BySetPos) = -1, 5, CShort(BySetPos))
        getBySetPos = CStr(True)
    End Function
    ''' <summary>
    ''' Removes one occurrence per comma-separated EXDATE stamp. The item is saved first so the
    ''' pattern set earlier exists on the stored item before GetOccurrence looks up the exact start.
    ''' A stamp that fails is logged and the rest are still tried; the result is always True.
    ''' </summary>
    Function DeleteRecur(ByVal oolAppt As Microsoft.Office.Interop.Outlook.AppointmentItem, ByVal dat As String) As Boolean
        Dim str() As String = Split(dat, ","), i As Short, newDate As Date
        For i = 0 To UBound(str) Step 1
            Try
                newDate = DateTime.Parse(CStr(getICSDateStr(str(i))))
                oolAppt.Save()
                oolAppt.GetRecurrencePattern.GetOccurrence(newDate).Delete()
                oolAppt.Save()
            Catch ex As Exception
                LogTheMessage("EvdezaCalendar.calParser : Error while delete break event : " + str(i), 0)
                LogTheMessage("EvdezaCalendar.calParser : Message : " + ex.Message, 0)
                LogTheMessage("EvdezaCalendar.calParser : trace : " + ex.StackTrace, 0)
            End Try
        Next
        Return True
    End Function
    ''' <summary>
    ''' Uses the same positional layout as getICSDate, but appends GMT to a date-time so parsing
    ''' treats it as UTC and returns it in local time; an 8-character date gives midnight.
    ''' </summary>
    Function getICSDateStr(ByVal icsValue As String) As DateTime
        Dim icsStr As String
        If InStr(icsValue, "T", vbBinaryCompare) > 0 Then
            icsStr = Mid(icsValue, 1, 4) _
                              & "-" & Mid(icsValue, 5, 2) _
                              & "-" & Mid(icsValue, 7, 2) _
                              & " " & Mid(icsValue, 10, 2) _
                              & ":" & Mid(icsValue, 12, 2) _
                              & ":" & Mid(icsValue, 14, 2) & "GMT"
        Else
            icsStr = Mid(icsValue, 1, 4) _
                              & "-" & Mid(icsValue, 5, 2) _
                              & "-" & Mid(icsValue, 7, 2)
        End If
        getICSDateStr = CDate(icsStr)
    End Function

    ''' <summary>
    ''' Builds the same text as getICSDateStr, GMT suffix included, but returns the string without
    ''' parsing it.
    ''' </summary>
    Function getGMTDateStr(ByVal icsValue As String) As String
        If InStr(icsValue, "T", vbBinaryCompare) > 0 Then
            getGMTDateStr = Mid(icsValue, 1, 4) _
                                  & "-" & Mid(icsValue, 5, 2) _
                                  & "-" & Mid(icsValue, 7, 2) _
                                          & " " & Mid(icsValue, 10, 2) _
                                          & ":" & Mid(icsValue, 12, 2) _
                                          & ":" & Mid(icsValue, 14, 2) & "GMT"
        Else
            getGMTDateStr = Mid(icsValue, 1, 4) _
                                   & "-" & Mid(icsValue, 5, 2) _
                                   & "-" & Mid(icsValue, 7, 2)
        End If
    End Function
    ''' <summary>
    ''' Takes the zone id between "TZID=" and the next colon, so "DTSTART;TZID=X:value" yields X,
    ''' and looks up its Outlook key in the profile data file with single quotes doubled for the SQL
    ''' literal. Returns the key, Nothing when no row matches, or "" when no colon follows the id.
    ''' </summary>
    Function getTZObj(ByVal obj As String) As Object
        Dim objList() As String = Text.RegularExpressions.Regex.Split(obj, "TZID=")
        Dim tz() As String
        If objList.Length > 1 Then
            tz = Text.RegularExpressions.Regex.Split(objList(1), ":")
        End If
        ' Without "TZID=" in the line, tz stays Nothing and the Length check throws; the handler
        ' logs it and rethrows to the caller's per-line handler.
        Try
            If tz.Length > 1 Then
                Dim tmpArr As Jayrock.Json.JsonArray = Database.ReadData(Application.StartupPath & "\data\" & "PrfDetails.zip", "select AA4 from TABLE4 " & " where BB4='" & tz(0).ToString.Replace("'", "''") & "'", True)
                If tmpArr.Length >= 1 Then
                    ' Each row is itself a JsonArray, and its first element is the AA4 value
                    ' returned as a string.
                    Return CType(tmpArr(0), Jayrock.Json.JsonArray)(0).ToString
                Else
                    Return Nothing
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            ex.GetBaseException()
            LogTheMessage("EvdezaCalendar.calParser : Getting Exception " + ex.Message, 0)
            LogTheMessage("EvdezaCalendar.calParser : Getting Exception " + ex.Source, 0)
            LogTheMessage("EvdezaCalendar.calParser : Getting Exception " + ex.StackTrace, 0)
            Throw ex
        End Try
    End Function
End Module
