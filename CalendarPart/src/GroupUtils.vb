' Moves group and app calendar events between Outlook folders and the remote calendar in both
' directions, using iCalendar text files in the user folder to carry them. GroupFileICSParser
' reads a downloaded file line by line into Outlook appointments. It holds one-occurrence
' overrides back for addBreakEventInGroupCal, and CompleteGroupTask wraps it with the folder's
' sync-time update. GetGroupEventsFromOutlook writes a folder's appointments to a file, uploads it
' and records the returned ID mapping, while the two Del functions carry deletions each way. The
' high-water mark OlGroupSyncTime is raised by saves during import and by the changed-items
' export, which compares against TmpGroupOlSyncTime.
Imports System.IO
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop
Imports redemption
Imports Jayrock.Json
Imports Jayrock.Json.Conversion

Module GroupUtils
    ''' <summary>
    ''' Shared CalFun instance whose text and date helpers are used by both the parser and the
    ''' exporter.
    ''' </summary>
    Dim cal As New CalFun

    ''' <summary>
    ''' Reads the group calendar file, or the app calendar file when isApp is True, as a line state
    ''' machine. BEGIN:VEVENT opens an event, each property line is matched by its leading key, and
    ''' END:VEVENT decides whether the built appointment is saved as new, saved and remapped,
    ''' reloaded without saving, or held back as an occurrence override. zUID picks the target
    ''' folder; with an empty zUID no folder is looked up. Errors are collected in olGroupEveExp and
    ''' sent once at the end.
    ''' </summary>
    Public Function GroupFileICSParser(ByVal isApp As Boolean, ByVal zUID As String) As Boolean

        Dim oRead As StreamReader
        Dim tmptxt As String
        Dim veventCount As Short
        Dim oIndEventId, oIndOutlookId As Object
        Dim oAppt As Outlook.AppointmentItem
        Dim oFolder As Outlook.MAPIFolder
        Dim exists As Object : Dim tzidname As Object
        ' numInsert counts only appointments created through the 'Nothing' branch, while
        ' eveInOutlook counts every BEGIN:VEVENT line read, so the two differ by the updated,
        ' reloaded, override and failed events.
        Dim numInsert As Integer = 0 : Dim eveInOutlook As Integer = 0 : Dim _alarmSet As Object
        Dim strCurrTZ As Outlook.TimeZone
        Dim tZons As Outlook.TimeZones = golApp.TimeZones
        ' Collects occurrence overrides, meaning events that carry RECURRENCE-ID, as JSON objects;
        ' they are applied only after the whole file has been read.
        Dim recurrBreakArr As New JsonArray()
        Dim recurOcc As Boolean = False
        Dim recurrId As String = ""
        Dim recurrOccDt As Date
        Dim inEvent As Boolean = False
        Dim folderOlId As Object
        Dim cId As Object

        If isApp = False Then
            oRead = File.OpenText(gsEvdezaUserFolder & "\EvdezaGroupCalendar.ics")
        Else
            oRead = File.OpenText(gsEvdezaUserFolder & "\EvdezaAppcalendar.ics")
        End If

        veventCount = 0

        LogTheMessage("EvdezaCalendar.calGrpUtil : ================================ Started File Parsing ================================", 0)

        ' Each line is handled on its own; an exception on one line is logged and reading goes on
        ' with the next line.
        While oRead.EndOfStream <> True
            Try
                tmptxt = oRead.ReadLine()
                ' The match is exact, so a line with trailing spaces does not open an event.
                ' eveInOutlook counts here, before any property of the event is read.
                If tmptxt = "BEGIN:VEVENT" Then
                    _alarmSet = False
                    veventCount += 1
                    inEvent = True
                    eveInOutlook += 1
                End If
                ' Keys are tested with InStr(...) = 1, so a key counts only at the very start of a
                ' line. The ElseIf chain stops at the first matching key, and lines before the
                ' first BEGIN:VEVENT or between events are ignored.
                If inEvent Then

                    ' CALID must come before EVENTID in each event: oFolder is set here and
                    ' released at END:VEVENT, and the EVENTID branch adds new items to it. The
                    ' CALID value itself is not used; the folder comes from zUID.
                    If InStr(tmptxt, "CALID") = 1 Then
                        Call ICSParser.getICSValue(tmptxt)
                        If zUID <> "" Then
                            If isApp = False Then
                                ' folderOlId may be the string 'Default', which the EVENTID branch
                                ' below treats as "leave the item where it is".
                                folderOlId = OutlookCalendarLib.GetGroupCalOLId(zUID)
                            Else
                                folderOlId = OutlookCalendarLib.GetAppCalOLId(zUID)
                            End If
                            oFolder = getMapiFolder(folderOlId, oFolder)
                        End If
                    ElseIf InStr(tmptxt, "EVENTID") = 1 Then
                        oIndEventId = ICSParser.getICSValue(tmptxt)

                        ' While ChkFirst is True no local mapping is looked up, so every event is
                        ' treated as new. The string "0" stands for "no Outlook item".
                        If ChkFirst <> True Then
                            oIndOutlookId = Events.getOutlookId(oIndEventId)
                        Else
                            oIndOutlookId = "0"
                        End If

                        If oIndOutlookId <> "0" Then

                            oAppt = getMapiItem(oIndOutlookId)

                            ' An existing item found in another folder is moved into the target
                            ' one. Move returns a new item with its own EntryID, so the stored
                            ' mapping is switched from the old ID to the new one, and the sync
                            ' time is set from the moved copy.
                            If folderOlId <> "Default" And folderOlId <> oAppt.Parent.EntryID Then
                                Dim evId As String
                                evId = oAppt.EntryID
                                oAppt = oAppt.Move(oFolder)
                                oAppt.Save()
                                OlGroupSyncTime = oAppt.LastModificationTime.ToUniversalTime
                                Events.updateOLEventId(evId, oAppt.EntryID)
                            End If
                        Else
                            oAppt = oFolder.Items.Add("IPM.Appointment")
                        End If

                        ' New and existing appointments both start with no recurrence, so a series
                        ' is rebuilt only from this event's RRULE line; without one the item stays
                        ' single.
                        oAppt.ClearRecurrencePattern()

                    ElseIf InStr(tmptxt, "DTSTART") = 1 Then
                        ' DTSTART comes in three forms. With TZID, the local time is set in the
                        ' Outlook time zone named by getTZObj. A value ending in Z is UTC. An
                        ' 8-character date-only value such as YYYYMMDD goes to Start. Any other
                        ' form leaves the start unchanged.
                        If tmptxt.Contains("TZID") Then
                            tzidname = ICSParser.getTZObj(tmptxt)

                            If (Not tzidname Is Nothing) Then
                                ' The zone is assigned before the local start time so that the
                                ' time is taken in that zone.
                                strCurrTZ = tZons.Item(tzidname)
                                oAppt.StartTimeZone = strCurrTZ
                                oAppt.StartInStartTimeZone = ICSParser.getICSDate(ICSParser.getICSValue(tmptxt), False)
                            End If
                        Else
                            If tmptxt.EndsWith("Z") Then
                                oAppt.StartUTC = ICSParser.getICSDate(ICSParser.getICSValue(tmptxt), False)
                            Else
                                If ICSParser.getICSValue(tmptxt).Length = 8 Then
                                    oAppt.Start = ICSParser.getICSDate(ICSParser.getICSValue(tmptxt), False)
                                End If
                            End If
                        End If
                    ElseIf InStr(tmptxt, "DTEND") = 1 Then
                        ' DTEND uses the same three forms as DTSTART. A date-only end also marks
                        ' the event all-day, and here getICSDate is called with True, unlike for
                        ' the start.
                        If tmptxt.Contains("TZID") Then
                            tzidname = ICSParser.getTZObj(tmptxt)
                            If (Not tzidname Is Nothing) Then
                                strCurrTZ = tZons.Item(tzidname)
                                oAppt.EndTimeZone = strCurrTZ
                                oAppt.EndInEndTimeZone = ICSParser.getICSDate(ICSParser.getICSValue(tmptxt), False)
                            End If
                        Else
                            If tmptxt.EndsWith("Z") Then
                                oAppt.EndUTC = ICSParser.getICSDate(ICSParser.getICSValue(tmptxt), False)
                            Else
                                If ICSParser.getICSValue(tmptxt).Length = 8 Then
                                    Dim allDayEnd As Date = ICSParser.getICSDate(ICSParser.getICSValue(tmptxt), True)
                                    oAppt.AllDayEvent = True
                                    oAppt.End = allDayEnd
                                    allDay = False
                                End If
                            End If
                        End If
                    ElseIf InStr(tmptxt, "DESCRIPTION") = 1 Then
                        oAppt.Body = cal.CreateCR(ICSParser.getICSValue(tmptxt))
                    ElseIf InStr(tmptxt, "LOCATION") = 1 Then
                        oAppt.Location = ICSParser.getICSValue(tmptxt)
                    ElseIf InStr(tmptxt, "ATTENDEE") = 1 Then

                    ElseIf InStr(tmptxt, "SUMMARY") = 1 Then
                        oAppt.Subject = ICSParser.getICSValue(tmptxt)
                    ElseIf InStr(tmptxt, "CLASS") = 1 Then
                        ' Only PRIVATE maps to olPrivate; PUBLIC, CONFIDENTIAL and any other value
                        ' become olNormal.
                        If ICSParser.getICSValue(tmptxt) = "PRIVATE" Then
                            oAppt.Sensitivity = Outlook.OlSensitivity.olPrivate
                        Else
                            oAppt.Sensitivity = Outlook.OlSensitivity.olNormal
                        End If

                    ElseIf InStr(tmptxt, "LAST-MODIFIED") = 1 Then
                        Dim strdt As String
                        ' exists chooses the END:VEVENT action. New items get "Nothing" directly.
                        ' For existing items chkConf receives the EntryID, the event ID and the
                        ' LAST-MODIFIED value, and its answer is matched at END:VEVENT as "Check"
                        ' or "False".
                        If oIndOutlookId <> "0" Then
                            strdt = ICSParser.getICSDateStr(ICSParser.getICSValue(tmptxt))
                            exists = Events.chkConf(oAppt.EntryID, oIndEventId, strdt)
                        Else
                            exists = "Nothing"
                        End If


                    ElseIf InStr(tmptxt, "IMPORTANT") = 1 Then
                        ' IMPORTANT carries the numeric Outlook importance written by the
                        ' exporter; for example, IMPORTANT:2 sets Importance to 2.
                        oAppt.Importance = CShort(ICSParser.getICSValue(tmptxt))
                    ElseIf InStr(tmptxt, "TRANSP") = 1 Then
                        ' TRANSPARENT marks the time as free; OPAQUE or any other value marks it
                        ' as busy.
                        If ICSParser.getICSValue(tmptxt) = "TRANSPARENT" Then
                            oAppt.BusyStatus = Outlook.OlBusyStatus.olFree
                        Else
                            oAppt.BusyStatus = Outlook.OlBusyStatus.olBusy
                        End If
                    ElseIf InStr(tmptxt, "STATUS") = 1 Then
                        ' Only a numeric STATUS is an importance; a word such as CONFIRMED is left alone.
                        If IsNumeric(ICSParser.getICSValue(tmptxt)) Then oAppt.Importance = CShort(ICSParser.getICSValue(tmptxt))
                    ElseIf InStr(tmptxt, "UID") = 1 Then
                        ' cId is the event's UID. It is stored in the mapping and ties an override
                        ' to its series.
                        cId = ICSParser.getICSValue(tmptxt)
                    ElseIf InStr(tmptxt, "RRULE") = 1 Then
                        ' getRRuleValue builds the pattern on oAppt itself; the returned value is
                        ' kept in rec but never read.
                        oAppt.ClearRecurrencePattern()
                        Dim rec = ICSParser.getRRuleValue(tmptxt, oAppt)

                    ElseIf InStr(tmptxt, "EXDATE") = 1 Then
                        ICSParser.DeleteRecur(oAppt, ICSParser.getICSValue(tmptxt))
                    ElseIf InStr(tmptxt, "RECURRENCE-ID") = 1 Then
                        ' Marks the event as an override of one occurrence. recurrId keeps the raw
                        ' value that is later used to find the occurrence. recurrOccDt holds it in
                        ' UTC: a Z value is taken as is, and any other value is converted from
                        ' local time.
                        recurOcc = True
                        recurrId = ICSParser.getICSValue(tmptxt)
                        If tmptxt.EndsWith("Z") Then
                            recurrOccDt = ICSParser.getICSDate(ICSParser.getICSValue(tmptxt), False)
                        Else
                            recurrOccDt = ICSParser.getICSDate(ICSParser.getICSValue(tmptxt), False).ToUniversalTime
                        End If

                    ElseIf InStr(tmptxt, "BEGIN:VALARM") = 1 Then

                    ElseIf InStr(tmptxt, "ACTION:DISPLAY") = 1 Then
                        ' _alarmSet is reset at each BEGIN:VEVENT and END:VEVENT, so a TRIGGER
                        ' counts only after an ACTION:DISPLAY in the same event.
                        oAppt.ReminderSet = True
                        _alarmSet = True
                    ElseIf InStr(tmptxt, "TRIGGER") = 1 Then
                        If _alarmSet = True Then
                            ' A trigger such as -PT15M, the form the exporter writes, is turned by
                            ' getALRMValue into the minutes before start.
                            oAppt.ReminderMinutesBeforeStart = ICSParser.getALRMValue(tmptxt)
                        End If

                    ElseIf InStr(tmptxt, "END:VEVENT") = 1 Then
                        _alarmSet = False
                        inEvent = False
                        ' An override is not saved here. The filled appointment itself is stored
                        ' together with the UID, the UTC occurrence time and the raw
                        ' RECURRENCE-ID, and addBreakEventInGroupCal later copies its fields onto
                        ' the real occurrence.
                        If recurOcc Then
                            Dim recurrbreakOutlookObj As Outlook.AppointmentItem = oAppt
                            Dim recurrbreakJsonobj As JsonObject = New JsonObject

                            recurrbreakJsonobj.Put("UID", cId)
                            recurrbreakJsonobj.Put("RECURROBJ", recurrbreakOutlookObj)
                            recurrbreakJsonobj.Put("RECURRDATE", recurrOccDt)
                            recurrbreakJsonobj.Put("AND", recurrId)
                            recurrBreakArr.Put(recurrbreakJsonobj)
                            recurOcc = False
                        ElseIf exists = "Nothing" Then
                            oAppt.Save()
                            numInsert = numInsert + 1
                            oAppt.ReminderOverrideDefault = True
                            If oAppt.LastModificationTime.ToUniversalTime() > OlGroupSyncTime Then
                                OlGroupSyncTime = oAppt.LastModificationTime.ToUniversalTime()
                            End If
                            Events.Mapping2OL(oAppt.EntryID, oIndEventId, oFolder.EntryID, cId)
                            oAppt.Close(Outlook.OlInspectorClose.olSave)
                        ElseIf exists = "Check" Then
                            oAppt.Save()
                            oAppt.ReminderOverrideDefault = True
                            If oAppt.LastModificationTime.ToUniversalTime() > OlGroupSyncTime Then
                                OlGroupSyncTime = oAppt.LastModificationTime.ToUniversalTime()
                            End If
                            Events.reAddGroupEvents(oAppt.EntryID, zUID, oIndEventId, oFolder.EntryID, cId)
                        ElseIf exists = "False" Then
                            oAppt = Nothing
                            oAppt = getMapiItem(oIndOutlookId)
                        End If
                        ' Both are released after every event, which is why the next event needs
                        ' its own CALID line before EVENTID.
                        oAppt = Nothing
                        oFolder = Nothing
                    End If
                End If

            Catch ex As Exception
                LogTheMessage("EvdezaCalendar.calGrpUtil : Exception in Group event parsing " + ex.StackTrace, 0)
                LogTheMessage("EvdezaCalendar.calGrpUtil : Exception in Group event parsing " + ex.Source, 0)
                LogTheMessage("EvdezaCalendar.calGrpUtil : Exception in Group event parsing " + ex.ToString, 0)
                ' Errors accumulate in olGroupEveExp and are reported once after the loop rather
                ' than per event.
                olGroupEveExp += vbCrLf & vbCrLf & ex.ToString
                oAppt = Nothing
            End Try
        End While

        If Not String.IsNullOrEmpty(olGroupEveExp) Then
            sendError(olGroupEveExp, "Error in Evdeza Group Events adding in MS Outlook")
            olGroupEveExp = ""
        End If

        oRead.Close()

        ' Overrides are applied only after every event in the file has been saved and mapped, so
        ' the series an override names by UID can be found wherever it appears in the file.
        If recurrBreakArr.Length > 0 Then
            addBreakEventInGroupCal(recurrBreakArr)
        End If

        LogTheMessage("EvdezaCalendar.calGrpUtil : ITEMS ADDED TO OUTLOOK ::: " & numInsert, 0)
        LogTheMessage("EvdezaCalendar.calGrpUtil : TOTAL ITEMS FROM EVDEZA ::: " & eveInOutlook, 0)
        ' ZOSI and ZOTI put the new-item count and the total-event count into syncDetJsonObj.
        syncDetJsonObj.Put("ZOSI", numInsert)
        syncDetJsonObj.Put("ZOTI", eveInOutlook)

        LogTheMessage("EvdezaCalendar.calGrpUtil : ================================ Ended FileParser================================", 0)

    End Function

    ''' <summary>
    ''' Asks the server for events deleted since lastModificationTime and deletes their Outlook
    ''' copies. The reply is "0" or empty when there is nothing to delete; otherwise it is a JSON
    ''' object whose keys are the deleted event IDs, and its values are not read. Any failure ends
    ''' the loop and is logged and passed to checkErrorMsg.
    ''' </summary>
    Public Function DelGroupEventsFromEvdeza(ByVal zohoid As String, ByVal lastModificationTime As String)

        Dim delEveLisId As String
        Dim delEvelisttemp As String = HttpReq.getDeletedIdsFromEvdeza(zohoid, lastModificationTime)
        Dim outlookId As String

        Try
            If delEvelisttemp <> "0" And Not String.IsNullOrEmpty(delEvelisttemp) Then
                Dim iterator As IEnumerator
                Dim delEvelist As IDictionary

                ' JsonConvert.Import parses the reply. A reply that is not a JSON object fails the
                ' cast and lands in the Catch.
                delEvelist = CType(JsonConvert.Import(delEvelisttemp), IDictionary)
                If delEvelist.Count > 0 Then

                    iterator = delEvelist.Keys.GetEnumerator
                    While iterator.MoveNext

                        delEveLisId = iterator.Current.ToString

                        outlookId = OutlookCalendarLib.getOutlookGrpEveId(delEveLisId)

                        ' An ID with no Outlook mapping comes back as "0" and is skipped.
                        If outlookId <> "0" Then
                            Events.DelOL(outlookId)
                        End If

                    End While
                End If
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calGrpUtil : Exception while getting Grp Eve from evdeza " + ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calGrpUtil : Exception while getting Grp Eve from evdeza " + ex.Source, 0)
            LogTheMessage("EvdezaCalendar.calGrpUtil : Exception while getting Grp Eve from evdeza " + ex.ToString, 0)
            checkErrorMsg(ex)
        End Try

    End Function

    ''' <summary>
    ''' Reports deletions made in Outlook. It reads the mapping rows stored for the Outlook folder
    ''' from the local database in data.zip, lets Events.getDeletedGroupIds derive the IDs to delete
    ''' for the remote folder, and sends them when the list is not empty. Under On Error Resume Next
    ''' a failing statement is passed over, so the function reaches Return True whatever the steps
    ''' do.
    ''' </summary>
    Public Function DelGroupEventsFromOl(ByVal outlookFolderId As String, ByVal zohofolderid As String) As Boolean

        On Error Resume Next

        Dim dbPath, seleString As Object
        Dim jResult As JsonArray
        dbPath = gsEvdezaUserFolder & "\data.zip"
        ' Single quotes in the folder ID are doubled so the value stays inside the SQL string
        ' literal; for example, a'b is written as 'a''b'.
        seleString = "select AA2,BB2,DD2 from TABLE2 where CC2='" & Replace(outlookFolderId, "'", "''") & "'"
        jResult = Database.ReadData(dbPath, seleString, True)
        Dim deletedEvents As String = Events.getDeletedGroupIds(jResult, zohofolderid)
        If Not String.IsNullOrEmpty(deletedEvents) Then
            HttpReq.delGroupEventsInEvdeza(deletedEvents, zohofolderid)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Exports the appointments of one Outlook folder as iCalendar text and uploads it to the
    ''' remote folder evdezaFolderId. The text is built in memory, written to OutlookAppCalendar.ics
    ''' or OutlookGroupCalendar.ics, read back and sent. The returned IDs are then stored through
    ''' AddIdsToCalMappingTable. Either every appointment or only those changed since
    ''' TmpGroupOlSyncTime is written, as chosen below.
    ''' </summary>
    Public Function GetGroupEventsFromOutlook(ByVal outlookFolderId As String, ByVal evdezaFolderId As String, Optional ByVal isapp As Boolean = False)

        Dim folderItems As Outlook.Items
        Dim oAppt As Outlook.AppointmentItem
        Dim strMapiObj As String
        Dim oIndOutlookId, oIndEventId, calId As String
        Dim bodyText As Object
        Dim exists As String
        Dim exportCount As Short
        Dim fileNo As Short
        Dim oFolder As Outlook.MAPIFolder
        Dim fullIcs As String
        Dim tmpRestrict As String
        Dim nowRestricted As String
        Dim fullExportMatches(), oIndTimeZone() As String
        Dim eveInOutlook, insertionCount, eveId As Integer
        Dim zErrorFlag As Boolean
        Dim ip As Short
        Dim strIPSource As String
        Dim strEvdezaSource As String
        Dim recurDeletebrk As String
        Dim TimeZoneStr As Object
        Dim CalFile As String
        Dim iRecordCount As Integer
        Dim iItems As Short
        Dim oResult, oSearchExp As Object
        Dim jTemp, jItem As JsonArray
        Dim jResult As JsonArray
        Dim i As Short
        Dim result As String
        Dim isZoloClassification As String
        Dim outLookEntryIdList As Object
        Dim blnRecurrOccur As Boolean
        Dim changedIcs As String
        Dim hasEvents As Boolean = False
        Dim uidToEntryId As JsonObject = New JsonObject()
        Dim sysTimeZone As TimeZone = TimeZone.CurrentTimeZone
        Dim tzstr As String

        blnRecurrOccur = False
        If isapp Then
            CalFile = gsEvdezaUserFolder & "\OutlookAppCalendar.ics"
        Else
            CalFile = gsEvdezaUserFolder & "\OutlookGroupCalendar.ics"
        End If

        Dim sFname As String

        Try

            ' Builds a comma-separated list of the entry IDs stored under CC1 = 'EVDEZA'. On the
            ' first sync the list stays empty.
            If ChkFirst <> True Then
                sFname = gsEvdezaUserFolder & "\data.zip"
                oSearchExp = "select AA1 from TABLE1 where CC1='EVDEZA'"
                jTemp = Database.ReadData(sFname, oSearchExp, True)
                iRecordCount = jTemp.Count
                If iRecordCount > 0 Then
                    outLookEntryIdList = ""
                    For iItems = 0 To iRecordCount - 1
                        jItem = CType(jTemp.Item(iItems), JsonArray)

                        ' The first ID is stored without a comma, so the list reads id1,id2,...
                        ' with no leading separator.
                        If iItems = 0 Then
                            outLookEntryIdList = jItem.Item(0)
                        Else
                            outLookEntryIdList = outLookEntryIdList & "," & jItem.Item(0)
                        End If
                    Next
                End If
            End If

            zErrorFlag = False
            fileNo = CShort(FreeFile())
            exportCount = 0

            oFolder = getMapiFolder(outlookFolderId, oFolder)
            folderItems = oFolder.Items
            strIPSource = oFolder.EntryID
            ' Restrict keeps only items whose message class is exactly IPM.Appointment.
            folderItems = folderItems.Restrict("[MessageClass] = 'IPM.Appointment'")
            ' FileMode.Create empties an old file, so nothing of an export whose upload failed is
            ' left past the new content. Encoding.UTF8 writes a byte-order mark at the start.
            Using oFile As New System.IO.FileStream(CalFile, System.IO.FileMode.Create)
                Using oWrite As New StreamWriter(oFile, Encoding.UTF8)
                    Try

                        oWrite.Write("BEGIN:VCALENDAR" & vbCrLf)
                        ' No line break follows this header; the next block written starts with
                        ' vbCrLf and ends the line.
                        oWrite.Write("X-WR-TIMEZONE:" & TimeZoneInfo.Local.DisplayName)

                        If folderItems.Count > 0 Then

                            strEvdezaSource = evdezaFolderId
                            ' Filter keeps the stored IDs that contain this folder's EntryID as a
                            ' substring. The full export runs only when exactly one ID matches,
                            ' giving UBound 0. No match gives an empty array with UBound -1, and
                            ' an empty list gives the ReDim'd array with UBound 4; both of those
                            ' take the changed-items branch.
                            If outLookEntryIdList <> "" Then
                                fullExportMatches = Filter(Split(outLookEntryIdList, ","), oFolder.EntryID, True)
                            Else
                                ReDim fullExportMatches(4)
                            End If

                            If UBound(fullExportMatches) = 0 Then
                                For Each oAppt In folderItems
                                    Dim eventStart As String = fullIcs
                                    Try
                                        ' Splits the Outlook zone name at ") ". For a name such as
                                        ' "(UTC+01:00) Place", index 1 is "Place", which is used
                                        ' as the TZID. A name without ") " has no index 1, so a
                                        ' recurring timed event in that zone throws and is
                                        ' dropped.
                                        oIndTimeZone = Regex.Split(oAppt.StartTimeZone.Name, "\) ")
                                        exportCount += 1
                                        fullIcs += vbNewLine & "BEGIN:VEVENT"
                                        hasEvents = True
                                        fullIcs = fullIcs & vbNewLine & "CALID:" & strEvdezaSource

                                        ' In the full export an item with no remote ID ("0") gets
                                        ' no EVENTID line at all, while the first sync writes
                                        ' EVENTID:0. AddtoConf records the modification time of
                                        ' items that do have an ID.
                                        If ChkFirst <> True Then
                                            oIndEventId = Events.getzohoId(oAppt.EntryID)

                                            If oIndEventId <> "0" Then
                                                Events.AddtoConf(oAppt.EntryID, oIndEventId, oAppt.LastModificationTime)
                                                fullIcs = fullIcs & vbNewLine & "EVENTID:" & oIndEventId
                                                eveId += 1
                                            End If
                                        Else
                                            fullIcs += vbNewLine & "EVENTID:0"
                                            eveId += 1
                                        End If

                                        ' All-day events are written as dates, with FormatICalDate
                                        ' getting True only for the end. Recurring timed events
                                        ' keep their local time with a TZID so the series follows
                                        ' its zone; other timed events are written from their UTC
                                        ' start and end.
                                        If oAppt.AllDayEvent = True Then
                                            Dim startDt = oAppt.Start
                                            Dim endDt = oAppt.End

                                            fullIcs += vbNewLine & "DTSTART;VALUE=DATE:" & cal.FormatICalDate(startDt, False)
                                            fullIcs += vbNewLine & "DTEND;VALUE=DATE:" & cal.FormatICalDate(endDt, True)
                                        Else
                                            If (oAppt.IsRecurring = True And oAppt.AllDayEvent = False) Then

                                                fullIcs = fullIcs & vbNewLine & "DTSTART;TZID=" & oIndTimeZone(1) & ":" & cal.FormatICalTZDateTime(oAppt.StartInStartTimeZone)
                                                fullIcs = fullIcs & vbNewLine & "DTEND;TZID=" & oIndTimeZone(1) & ":" & cal.FormatICalTZDateTime(oAppt.EndInEndTimeZone)
                                            Else

                                                fullIcs += vbNewLine & "DTSTART:" & cal.FormatICalDateTime(CDate(oAppt.StartUTC))
                                                fullIcs += vbNewLine & "DTEND:" & cal.FormatICalDateTime(CDate(oAppt.EndUTC))

                                            End If

                                        End If

                                        If oAppt.IsRecurring = True Then
                                            ' The text from gen_recur_eventOlItem is appended as
                                            ' is. When blnRecurrOccur is True after this call,
                                            ' deleted occurrences are added as EXDATE, and changed
                                            ' occurrences are appended after END:VEVENT.
                                            fullIcs = fullIcs & vbNewLine & cal.gen_recur_eventOlItem(oAppt, blnRecurrOccur)
                                            If blnRecurrOccur Then
                                                recurDeletebrk = cal.getRecurrDeleteEvent(oAppt)
                                                If recurDeletebrk <> "" Then
                                                    fullIcs = fullIcs & vbNewLine & "EXDATE:" & recurDeletebrk
                                                End If
                                            End If
                                            TimeZoneStr = oAppt.StartTimeZone
                                            ' Each recurring event's time zone block is gathered
                                            ' in tzstr, which is written ahead of all events in
                                            ' the file.
                                            TimeZoneStr = Events.getTimeZoneObj(oAppt.Start, oAppt.End, oAppt.StartTimeZone)
                                            tzstr = tzstr & TimeZoneStr & vbNewLine
                                        End If

                                        ' LOCATION is written only when it is not empty, and
                                        ' wrapText is applied to the whole property line.
                                        If IsDBNull(oAppt.Location) = False And Len(oAppt.Location) > 0 Then
                                            fullIcs += vbNewLine & cal.wrapText("LOCATION:" & oAppt.Location)
                                        End If

                                        ' A reminder becomes a VALARM with a negative minute
                                        ' trigger; 15 minutes before start gives TRIGGER:-PT15M,
                                        ' which the parser reads back into
                                        ' ReminderMinutesBeforeStart.
                                        If oAppt.ReminderSet = True Then
                                            fullIcs += vbNewLine & "BEGIN:VALARM"
                                            fullIcs += vbNewLine & "ACTION:DISPLAY"
                                            fullIcs = fullIcs & vbNewLine & "TRIGGER:-PT" & oAppt.ReminderMinutesBeforeStart & "M"
                                            fullIcs += vbNewLine & "END:VALARM"
                                        End If

                                        fullIcs = fullIcs & vbNewLine & "IMPORTANT:" & oAppt.Importance
                                        fullIcs = fullIcs & vbNewLine & "CREATED:" & cal.FormatICalDateTime(oAppt.CreationTime)

                                        fullIcs = fullIcs & vbNewLine & cal.wrapText("SUMMARY:" & cal.CreateCR(oAppt.Subject))

                                        ' olNormal gives PUBLIC and olConfidential gives
                                        ' CONFIDENTIAL; every other sensitivity, olPrivate and
                                        ' olPersonal included, gives PRIVATE.
                                        If oAppt.Sensitivity = Outlook.OlSensitivity.olNormal Then
                                            fullIcs += vbNewLine & "CLASS:PUBLIC"
                                        ElseIf oAppt.Sensitivity = Outlook.OlSensitivity.olConfidential Then
                                            fullIcs += vbNewLine & "CLASS:CONFIDENTIAL"
                                        Else
                                            fullIcs += vbNewLine & "CLASS:PRIVATE"
                                        End If

                                        bodyText = Events.getAppointmentBody(oAppt)

                                        If Len(bodyText) > 0 Then
                                            fullIcs = fullIcs & vbNewLine & cal.wrapText("DESCRIPTION:" & cal.RemoveCR(bodyText))
                                        End If

                                        fullIcs = fullIcs & vbNewLine & "LAST-MODIFIED:" & cal.FormatICalDateTime(oAppt.LastModificationTime)
                                        ' In the full export the UID is the Outlook EntryID
                                        ' itself, so the map entry added below has the same key
                                        ' and value.
                                        fullIcs += vbNewLine & "UID:" & oAppt.EntryID
                                        fullIcs = fullIcs & vbNewLine & "X-OUTLOOK-ENTRYID:" + oAppt.EntryID
                                        fullIcs = fullIcs & vbNewLine & "X-OUTLOOK-FLDR-ENTRYID:" + strIPSource
                                        fullIcs += vbNewLine & "END:VEVENT"

                                        If blnRecurrOccur Then
                                            ' Changed occurrences are appended as separate events
                                            ' after the series, which they name by its EntryID.
                                            result = cal.getRecurrBreakEvent(oAppt, strEvdezaSource, oAppt.EntryID)
                                            If result <> "" Then
                                                fullIcs = fullIcs & vbNewLine & result
                                            End If
                                        End If

                                        ' uidToEntryId maps each exported UID to its Outlook
                                        ' EntryID. It is passed to AddIdsToCalMappingTable so the
                                        ' upload reply can be tied back to Outlook items.
                                        uidToEntryId.Put(oAppt.EntryID, oAppt.EntryID)
                                        oAppt = Nothing

                                    Catch ex As Exception
                                        ' The half-built event is dropped, so only whole events go up.
                                        fullIcs = eventStart
                                        evdezaGroupEveExp += vbCrLf & vbCrLf & ex.ToString
                                        LogTheMessage("EvdezaCalendar.calGrpUtil : Inner exception: Grp Eve from outlook " + ex.StackTrace, 0)
                                        LogTheMessage("EvdezaCalendar.calGrpUtil : " + ex.Source, 0)
                                        LogTheMessage("EvdezaCalendar.calGrpUtil : " + ex.ToString, 0)
                                    End Try
                                Next
                            Else

                                For Each oAppt In folderItems
                                    Dim eventStart As String = changedIcs
                                    Try
                                        oIndTimeZone = Regex.Split(oAppt.StartTimeZone.Name, "\) ")

                                        ' Only items modified after TmpGroupOlSyncTime, compared
                                        ' in UTC, are exported. With TmpGroupOlSyncTime at 10:00
                                        ' UTC, an item changed at 10:05 UTC is written and
                                        ' OlGroupSyncTime becomes at least 10:05, while an item
                                        ' changed at 09:59 is skipped.
                                        If oAppt.LastModificationTime.ToUniversalTime() > TmpGroupOlSyncTime Then

                                            If oAppt.LastModificationTime.ToUniversalTime() > OlGroupSyncTime Then
                                                OlGroupSyncTime = oAppt.LastModificationTime.ToUniversalTime()
                                            End If

                                            exportCount += 1
                                            eveId += 1
                                            changedIcs = changedIcs & vbNewLine & "BEGIN:VEVENT"
                                            hasEvents = True
                                            changedIcs = changedIcs & vbNewLine & "CALID:" & strEvdezaSource

                                            ' Unlike the full export, an item without a remote ID
                                            ' gets EVENTID:0 here as well, so every event in this
                                            ' branch has an EVENTID line.
                                            If ChkFirst <> True Then
                                                oIndEventId = Events.getzohoId(oAppt.EntryID)
                                                If oIndEventId <> "0" Then
                                                    Events.AddtoConf(oAppt.EntryID, oIndEventId, oAppt.LastModificationTime)
                                                    changedIcs = changedIcs & vbNewLine & "EVENTID:" & oIndEventId
                                                Else
                                                    changedIcs += vbNewLine & "EVENTID:0"
                                                End If
                                            Else
                                                changedIcs += vbNewLine & "EVENTID:0"
                                            End If

                                            If oAppt.AllDayEvent = True Then
                                                Dim startDt = oAppt.Start
                                                Dim endDt = oAppt.End

                                                changedIcs += vbNewLine & "DTSTART;VALUE=DATE:" & cal.FormatICalDate(startDt, False)
                                                changedIcs += vbNewLine & "DTEND;VALUE=DATE:" & cal.FormatICalDate(endDt, True)

                                            Else
                                                If (oAppt.IsRecurring = True And oAppt.AllDayEvent = False) Then
                                                    Dim startTzDt As Date = oAppt.StartInStartTimeZone
                                                    Dim endTzDt As Date = oAppt.EndInEndTimeZone

                                                    changedIcs = changedIcs & vbNewLine & "DTSTART;TZID=" & oIndTimeZone(1) & ":" & cal.FormatICalTZDateTime(startTzDt)
                                                    changedIcs = changedIcs & vbNewLine & "DTEND;TZID=" & oIndTimeZone(1) & ":" & cal.FormatICalTZDateTime(endTzDt)
                                                Else

                                                    changedIcs += vbNewLine & "DTSTART:" & cal.FormatICalDateTime(CDate(oAppt.StartUTC))
                                                    changedIcs += vbNewLine & "DTEND:" & cal.FormatICalDateTime(CDate(oAppt.EndUTC))
                                                End If

                                            End If

                                            If oAppt.IsRecurring = True Then
                                                changedIcs = changedIcs & vbNewLine & cal.gen_recur_eventOlItem(oAppt, blnRecurrOccur)
                                                If blnRecurrOccur Then
                                                    recurDeletebrk = cal.getRecurrDeleteEvent(oAppt)
                                                    If recurDeletebrk <> "" Then
                                                        changedIcs = changedIcs & vbNewLine & "EXDATE:" & recurDeletebrk
                                                    End If

                                                End If
                                                TimeZoneStr = oAppt.StartTimeZone
                                                TimeZoneStr = Events.getTimeZoneObj(oAppt.Start, oAppt.End, oAppt.StartTimeZone)
                                                tzstr = tzstr & TimeZoneStr & vbNewLine

                                            End If

                                            If IsDBNull(oAppt.Location) = False And Len(oAppt.Location) > 0 Then
                                                changedIcs += vbNewLine & cal.wrapText("LOCATION:" & oAppt.Location)
                                            End If

                                            If oAppt.ReminderSet = True Then
                                                changedIcs += vbNewLine & "BEGIN:VALARM"
                                                changedIcs += vbNewLine & "ACTION:DISPLAY"
                                                changedIcs = changedIcs & vbNewLine & "TRIGGER:-PT" & oAppt.ReminderMinutesBeforeStart & "M"
                                                changedIcs += vbNewLine & "END:VALARM"
                                            End If

                                            changedIcs = changedIcs & vbNewLine & "IMPORTANT:" & oAppt.Importance
                                            changedIcs = changedIcs & vbNewLine & "CREATED:" & cal.FormatICalDateTime(oAppt.CreationTime)

                                            changedIcs = changedIcs & vbNewLine & cal.wrapText("SUMMARY:" & cal.CreateCR(oAppt.Subject))

                                            If oAppt.Sensitivity = Outlook.OlSensitivity.olNormal Then
                                                changedIcs += vbNewLine & "CLASS:PUBLIC"
                                            ElseIf oAppt.Sensitivity = Outlook.OlSensitivity.olConfidential Then
                                                changedIcs += vbNewLine & "CLASS:CONFIDENTIAL"
                                            Else
                                                changedIcs += vbNewLine & "CLASS:PRIVATE"
                                            End If

                                            bodyText = Events.getAppointmentBody(oAppt)

                                            If Len(bodyText) > 0 Then
                                                changedIcs = changedIcs & vbNewLine & cal.wrapText("DESCRIPTION:" & cal.RemoveCR(bodyText))
                                            End If

                                            changedIcs = changedIcs & vbNewLine & "LAST-MODIFIED:" & cal.FormatICalDateTime(oAppt.LastModificationTime)
                                            ' The UID already stored for this item is reused so
                                            ' the remote side keeps treating it as the same event;
                                            ' an item without one falls back to its EntryID. calId
                                            ' is also the key in uidToEntryId and the series
                                            ' reference for occurrence overrides.
                                            calId = OutlookCalendarLib.getUIDFromOutlookId(oAppt.EntryID)

                                            If calId <> "" Then
                                                changedIcs = changedIcs & vbNewLine & "UID:" & calId
                                            Else
                                                calId = oAppt.EntryID
                                                changedIcs = changedIcs & vbNewLine & "UID:" & calId
                                            End If

                                            changedIcs = changedIcs & vbNewLine & "X-OUTLOOK-ENTRYID:" + oAppt.EntryID
                                            changedIcs = changedIcs & vbNewLine & "X-OUTLOOK-FLDR-ENTRYID:" + strIPSource
                                            changedIcs += vbNewLine & "END:VEVENT"

                                            If blnRecurrOccur Then
                                                result = cal.getRecurrBreakEvent(oAppt, strEvdezaSource, calId)
                                                If result <> "" Then
                                                    changedIcs = changedIcs & vbNewLine & result
                                                End If
                                            End If

                                            uidToEntryId.Put(calId, oAppt.EntryID)
                                            oAppt = Nothing

                                        End If

                                    Catch ex As Exception
                                        ' The half-built event is dropped, so only whole events go up.
                                        changedIcs = eventStart
                                        LogTheMessage("EvdezaCalendar.calGrpUtil : Inner Exception grpEve from outlook " + ex.StackTrace, 0)
                                        LogTheMessage("EvdezaCalendar.calGrpUtil : " + ex.Source, 0)
                                        LogTheMessage("EvdezaCalendar.calGrpUtil : " + ex.ToString, 0)
                                        evdezaGroupEveExp += vbCrLf & vbCrLf & ex.ToString
                                    End Try

                                Next

                            End If

                        End If

                        ' At most one of changedIcs and fullIcs holds text, since the two loops
                        ' exclude each other. The time zone blocks in tzstr are written first,
                        ' then the events, and each buffer is emptied once written.
                        If String.IsNullOrEmpty(changedIcs) = False Then
                            If tzstr = "" Then
                                oWrite.Write(vbCrLf & changedIcs & vbCrLf)
                            Else
                                oWrite.Write(vbCrLf & tzstr)
                                oWrite.Write(changedIcs & vbCrLf)
                            End If

                            changedIcs = ""
                        End If

                        If String.IsNullOrEmpty(fullIcs) = False Then
                            If tzstr = "" Then
                                oWrite.Write(vbCrLf & fullIcs & vbCrLf)
                            Else
                                oWrite.Write(vbCrLf & tzstr)
                                oWrite.Write(fullIcs & vbCrLf)
                            End If
                            fullIcs = ""
                        End If
                        ' END:VCALENDAR is written even when no event was built.
                        oWrite.Write("END:VCALENDAR" & vbCrLf)

                    Catch ex As Exception
                        LogTheMessage("EvdezaCalendar.calGrpUtil : Outer Exp " + ex.StackTrace, 0)
                        LogTheMessage("EvdezaCalendar.calGrpUtil : " + ex.Source, 0)
                        LogTheMessage("EvdezaCalendar.calGrpUtil : " + ex.ToString, 0)

                        evdezaGroupEveExp += vbCrLf & vbCrLf & ex.ToString
                    End Try

                End Using
            End Using

            ' The upload happens only when at least one BEGIN:VEVENT was built. The file is read
            ' back so the text sent is exactly what was written, and File.ReadAllText drops the
            ' UTF-8 byte-order mark.
            If hasEvents = True Then

                Try
                    Dim calData As String

                    If isapp Then
                        calData = File.ReadAllText(gsEvdezaUserFolder & "\OutlookAppCalendar.ics")
                    Else
                        calData = File.ReadAllText(gsEvdezaUserFolder & "\OutlookGroupCalendar.ics")
                    End If

                    ' The server reply, uidToEntryId and the folder's EntryID go to
                    ' AddIdsToCalMappingTable, which stores the new mappings.
                    Events.AddIdsToCalMappingTable(HttpReq.AddGroupEventsToEvdezaNew(calData, gEvdezaTicketId, strEvdezaSource), uidToEntryId, strIPSource)
                    hasEvents = False
                    ' Both export files are emptied, whichever one was used; this is reached only
                    ' when the upload and mapping calls returned without an exception.
                    File.WriteAllText(gsEvdezaUserFolder & "\OutlookAppCalendar.ics", "")
                    File.WriteAllText(gsEvdezaUserFolder & "\OutlookGroupCalendar.ics", "")
                Catch ex As UnauthorizedAccessException
                    ' An access error is reported on its own and is not added to
                    ' evdezaGroupEveExp.
                    sendError(ex.ToString(), "File Exception")
                Catch ex As Exception
                    evdezaGroupEveExp += vbCrLf & vbCrLf & ex.ToString
                    LogTheMessage("EvdezaCalendar.calGrpUtil : Exception while file read/write " + ex.ToString, 0)
                End Try

            End If

            ' Collected per-event errors are sent once, after the upload attempt.
            If String.IsNullOrEmpty(evdezaGroupEveExp) = False Then
                sendError(evdezaGroupEveExp, "Parsing Outlook Group Events to add in Evdeza")
            End If

        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calGrpUtil : Exception in grp eve from outlook ", 0)
            LogTheMessage(ex.ToString, 0)

            ' An outer failure sends the collected event errors and clears them when there are
            ' any; otherwise it sends the failure itself.
            If Not String.IsNullOrEmpty(evdezaGroupEveExp) Then
                sendError(evdezaGroupEveExp, "Parsing Outlook Group Events to add in Evdeza")
                evdezaGroupEveExp = ""
            Else
                sendError(ex.ToString, "Parsing Outlook Group Events to add in Evdeza")
            End If
        End Try

    End Function


    ''' <summary>
    ''' Finishes a group folder download. When logged in, it parses the downloaded file into the
    ''' folder for the given ID after RemoveGroupString, fetches the server time as the new group
    ''' sync time and stores the folder's sync time. The HTTP flags and request objects are reset
    ''' whether or not the login check passed.
    ''' </summary>
    Public Function CompleteGroupTask(ByVal zohofldid As String, ByVal isapp As Boolean)

        Try
            If gsLoginSuccess Then
                GroupFileICSParser(isapp, RemoveGroupString(zohofldid))
                EvdezaGroupSyncTime = HttpReq.getServerTime("true")
                Events.setFolderSyncTime(zohofldid)
            End If
            HTTPPutBool = False
            HTTPGetBool = False
            NoPutEvent = False
            oXMLGetGroupEventHttp = Nothing
            oXMLPutGroupEventHttp = Nothing


        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calGrpUtil : Error in Complete group task " & ex.ToString, 0)
            checkErrorMsg(ex)
        End Try

    End Function

    ''' <summary>
    ''' Applies the occurrence overrides collected by GroupFileICSParser. For each entry it finds
    ''' the series item through the UID mapping and looks up the occurrence by its original start,
    ''' which is the RECURRENCE-ID text converted by getICSDateStr. It then copies the parsed fields
    ''' onto the occurrence and saves it as an exception. Each entry has its own Try, so a missing
    ''' series or occurrence skips only that entry.
    ''' </summary>
    Public Function addBreakEventInGroupCal(recurrArr As JsonArray) As String

        Try

            LogTheMessage("EvdezaCalendar.calGrpUtil : recurr brak event adding started", 0)

            Dim iLoop As Integer
            Dim outlookEventapp As Outlook.AppointmentItem: Dim outlookEveOccur As Outlook.AppointmentItem
            For iLoop = 0 To recurrArr.Length - 1
                Try
                    LogTheMessage("EvdezaCalendar.calGrpUtil : =======start=========", 0)
                    Dim jsonObj As JsonObject = CType(recurrArr(iLoop), JsonObject)

                    Dim zResultoutllookId As String = OutlookCalendarLib.getOutlookGrpEveId(CStr(jsonObj("UID")))
                    Dim ogTime As Date = jsonObj("RECURRDATE")
                    outlookEventapp = CType(jsonObj("RECURROBJ"), Outlook.AppointmentItem)
                    Dim outlookParentEvent As Outlook.AppointmentItem = Nothing

                    outlookParentEvent = getMapiItem(zResultoutllookId)
                    ' GetOccurrence needs the original start of the occurrence, not its new time,
                    ' and throws when the series has no occurrence at that time.
                    outlookEveOccur = outlookParentEvent.GetRecurrencePattern().GetOccurrence(ICSParser.getICSDateStr(jsonObj("AND").ToString()))

                    outlookEveOccur.Subject = outlookEventapp.Subject

                    ' For an all-day override only the flag is set, so the occurrence keeps its
                    ' own dates; a timed override takes the parsed UTC start and end.
                    If outlookEventapp.AllDayEvent = True Then
                        outlookEveOccur.AllDayEvent = True
                    Else
                        outlookEveOccur.AllDayEvent = False
                        outlookEveOccur.StartUTC = outlookEventapp.StartUTC
                        outlookEveOccur.EndUTC = outlookEventapp.EndUTC
                    End If

                    outlookEveOccur.Body = outlookEventapp.Body
                    outlookEveOccur.Location = outlookEventapp.Location
                    outlookEveOccur.Importance = outlookEventapp.Importance
                    outlookEveOccur.BusyStatus = outlookEventapp.BusyStatus

                    ' Only the reminder lead time is copied, and only when the parsed appointment
                    ' has a reminder; ReminderSet itself is not copied.
                    If outlookEventapp.ReminderSet = True Then
                        outlookEveOccur.ReminderMinutesBeforeStart = outlookEventapp.ReminderMinutesBeforeStart
                    End If
                    outlookEveOccur.Save()
                    ' The override's save raises the high-water mark just as other saves during
                    ' import do.
                    If outlookEveOccur.LastModificationTime.ToUniversalTime() > OlGroupSyncTime Then
                        OlGroupSyncTime = outlookEveOccur.LastModificationTime.ToUniversalTime()
                    End If

                    ' The occurrence and the series are closed with save, while the parsed
                    ' appointment, which was never saved, is discarded.
                    outlookEveOccur.Close(Outlook.OlInspectorClose.olSave)
                    outlookEventapp.Close(Outlook.OlInspectorClose.olDiscard)
                    outlookParentEvent.Close(Outlook.OlInspectorClose.olSave)
                Catch ex As Exception
                    LogTheMessage("EvdezaCalendar.calGrpUtil : error message " + ex.StackTrace, 0)
                    LogTheMessage("EvdezaCalendar.calGrpUtil : error " + ex.Source, 0)
                    LogTheMessage("EvdezaCalendar.calGrpUtil : repeat " + ex.ToString, 0)

                End Try
            Next

        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calGrpUtil : recur break exception message: " & ex.Message, 0)
            LogTheMessage("EvdezaCalendar.calGrpUtil : recur break exception stacktrace : " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calGrpUtil : recur break exception source : " & ex.Source, 0)
            Return ""
        End Try
    End Function

End Module
