' Moves appointments between Outlook and a calendar service and keeps a local ID-mapping database
' in data.zip in step. GetOlICSClndr turns Outlook folders into iCalendar text and writes it to a
' file. It uploads the file and passes the service's reply to AddIdsToCalMappingTable, which
' stores rows of Outlook ID, service ID, folder and UID in TABLE2 through Mapping2OL. DelSyncOl
' and getDeletedIds compare TABLE2 rows with Outlook and send batched delete requests, while DelOL
' and emptiedEvdezaCal remove Outlook items together with their rows. State is shared through
' ModUtil: the user folder, the login flag and ticket, the sync times stored by setSyncTime and
' setFolderSyncTime, and error buffers that are reported once and then cleared. getTimeZoneObj,
' helped by GetAdjustment, DisplayTransitionInfo and getWeekNo, builds the VTIMEZONE blocks that
' recurring events need.
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Threading
Imports Microsoft.Win32
Imports Jayrock.Json
Imports Jayrock
Module Events
   ''' <summary>
   ''' One CalFun instance is shared by every builder in this module. It supplies the iCalendar date
   ''' and time formatting, the recurrence text, the line wrapping and the other text helpers called
   ''' on cal below.
   ''' </summary>
   Dim cal As New CalFun
#Region "Sync events from Outlook"


   ''' <summary>
   ''' Exports appointments to the service one folder at a time. Passes 0 to rCount - 1 take the
   ''' Outlook folders listed in folderRows, and the extra pass with x = rCount takes the default
   ''' calendar folder. Each pass writes Outlookcalendar.ics, uploads it when it holds any event,
   ''' records the returned ID mappings and empties the file. Per-item errors are gathered in
   ''' evdezaEveExp and reported once at the end.
   ''' </summary>
   Public Function GetOlICSClndr(ByRef folderRows As Jayrock.Json.JsonArray, ByVal zUserId As String, ByVal rCount As Integer, Optional isGroup As Boolean = False) As String
       Dim OlApp As Microsoft.Office.Interop.Outlook.Application
       Try
           Dim FolderItems As Microsoft.Office.Interop.Outlook.Items
           Dim Folderitem As Microsoft.Office.Interop.Outlook.AppointmentItem
           Dim ReadICS As String

           ' Holds, as an Object, the comma-separated AA1 list built below. A folder whose EntryID
           ' matches exactly one entry of the list goes through the full-export loop. Every other
           ' folder goes through the loop that exports only items changed since TmpOlSyncTime, and
           ' so does every folder when the list is empty.
           Dim fullExportFolderIds As Object
           Dim i As Int16
           Dim x As Object
           Dim rowData As Jayrock.Json.JsonArray
           Dim entry_id As Jayrock.Json.JsonArray
           Dim EveArr As Jayrock.Json.JsonArray
           Dim entryID As String
           Dim OutlookStr As String = ""
           Dim eventsIcs As String = ""
           Dim evdezaStr As String

           Dim OlFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
           ' Counts exported events over all passes and is stored as OLTI in syncDetJsonObj after
           ' the loop. In the full-export loop after the first sync, an item with no stored
           ' service ID is still written but is not counted. In the changed-items loop, every item
           ' that is written counts.
           Dim EveCount As Integer = 0
           Dim recrBool As Boolean
           Dim evdezaFldr As String
           ' Gathers one VTIMEZONE block for each recurring item. The blocks are written into the
           ' file ahead of the pass's event text, so a zone is defined before any DTSTART or DTEND
           ' that names it by TZID.
           Dim icsMessage As String = ""
           ' Maps the UID written for each event to the item's Outlook EntryID. The service
           ' replies with UID#serviceID pairs, and AddIdsToCalMappingTable looks each UID up here
           ' to recover the Outlook ID that it stores in TABLE2.
           Dim datas As Jayrock.Json.JsonObject = New Jayrock.Json.JsonObject
           Dim notAddId2Conf As Boolean
           notAddId2Conf = False
           Dim OlTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
           Dim FileNo As Int16
           ' After the first sync, the AA1 values of the TABLE1 rows marked EVDEZA are joined
           ' into one comma-separated list. The list decides below whether a folder is exported
           ' in full or only its changes.
           If Not ModUtil.ChkFirst Then
               'SELECT  taxanomies and TABLE1 mapping  from db
               Dim dbPath As String = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
               Dim sqlQuery As Object = "select AA1 from TABLE1 where CC1='EVDEZA'"

               ' ReadData returns the rows as a JsonArray of JsonArrays. Each row of this query
               ' holds one element, the AA1 value, which is read as rowData(0).
               Dim res As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)

               Dim cntX As Integer = res.Count
               If cntX > 0 Then
                   fullExportFolderIds = ""
                   ' Joins the values with no trailing comma, so rows A, B and C give "A,B,C". A
                   ' value that itself holds a comma becomes two entries when Split later cuts the
                   ' list.
                   For i = 0 To cntX - 1
                       rowData = res(i) 'individual row
                       If i = 0 Then
                           fullExportFolderIds = rowData(0) ' list of taxa. 
                       Else
                           fullExportFolderIds = fullExportFolderIds & "," & rowData(0)
                       End If
                   Next
               End If
           End If
           '******END********
           'FileOpen required no more for ics hv to make it as regular file handling
           FileNo = FreeFile()
           i = 0

           ' The Try covers a single pass. A folder that cannot be opened, written or uploaded is
           ' logged or reported, and the loop goes on with the next folder instead of ending the
           ' export.
           For x = 0 To rCount
               Try
                   If x < rCount Then
                       entry_id = folderRows(x)
                       ' Column 0 of each folderRows row is an Outlook folder EntryID. The same
                       ' value later finds the mapped service calendar through GetCalEvdezaId.
                       OlFolder = ModUtil.getMapiFolder(entry_id(0).ToString(), OlFolder)
                   Else
                       OlFolder = ModUtil.getMapiFolder(OlFolder)
                   End If

                   FolderItems = OlFolder.Items
                   ' Written as X-OUTLOOK-FLDR-ENTRYID on every event. It is also passed to
                   ' AddIdsToCalMappingTable, which stores it as CC2 of new TABLE2 rows, and
                   ' DelSyncOl and emptiedEvdezaCal later select rows by that column.
                   Dim fldsEntryId As String = OlFolder.EntryID
                   ' Keeps only items whose MessageClass is IPM.Appointment. Both For Each loops
                   ' below type each element as AppointmentItem, so they meet no other item class.
                   FolderItems = FolderItems.Restrict("[MessageClass] = 'IPM.Appointment'")

                   ' Create truncates the file, so no text of an earlier pass remains after this
                   ' one's, even when that pass's upload failed before the file was emptied.
                   Using fs As FileStream = New FileStream(ModUtil.gsEvdezaUserFolder & "\" & "Outlookcalendar.ics", FileMode.Create)
                       Using sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.UTF8)
                           Try
                               sw.WriteLine("BEGIN:VCALENDAR")
                               ' Write is used here, not WriteLine. The header line is ended by
                               ' the vbNewLine that starts each block written after it.
                               sw.Write(("X-WR-TIMEZONE:" + System.TimeZoneInfo.Local.DisplayName))
                               ' An empty folder skips both loops, and the file then holds only
                               ' the two header lines and END:VCALENDAR.
                               If FolderItems.Count > 0 Then
                                   Dim muidArray() As String = Nothing
                                   If x < rCount Then
                                       ' Listed folders use the service calendar mapped to them;
                                       ' the default folder pass uses EvdezaFldrId.
                                       evdezaFldr = ModUtil.RemoveGroupString(EvdezaCalendarLib.GetCalEvdezaId(CStr(entry_id(0))))
                                   Else
                                       evdezaFldr = ModUtil.EvdezaFldrId
                                   End If

                                   ' Split yields one entry per AA1 value, and Filter keeps the
                                   ' entries that contain this folder's EntryID as a substring.
                                   ' With the list "A,B" and folder A, muidArray is {"A"} with
                                   ' upper bound 0. With folder C, Filter returns an empty array
                                   ' whose upper bound is -1.
                                   If fullExportFolderIds <> "" Then
                                       Dim al = Split(fullExportFolderIds, ",")
                                       muidArray = Filter(al, OlFolder.EntryID, True)

                                   Else
                                       ' An upper bound of 4 never equals 0, so an empty list
                                       ' always sends the folder to the changed-items loop.
                                       ReDim muidArray(4)
                                   End If
                                   ' Only exactly one matching entry selects the full export. No
                                   ' match (upper bound -1) and several matches (upper bound 1 or
                                   ' more) both fall through to the changed-items loop.
                                   If (UBound(muidArray) = 0) Then
                                       LogTheMessage("EvdezaCalendar.calEvent : first if conditon", 0)
                                       ' Full export writes every appointment whatever its
                                       ' modification time. It leaves OlSyncTime untouched, unlike
                                       ' the changed-items loop.
                                       For Each Folderitem In FolderItems
                                           ' The item's text starts at this length, so a
                                           ' failing item leaves no half-written VEVENT.
                                           Dim icsLen As Integer = Len(eventsIcs)
                                           recrBool = False
                                           Try
                                               Dim zoneNameSeparator As String = "\) "
                                               ' Splits the Outlook zone name at each ") ". A name
                                               ' such as "(UTC-05:00) Eastern Time (US & Canada)"
                                               ' gives {"(UTC-05:00", "Eastern Time (US &
                                               ' Canada)"}, and element 1 becomes the TZID. A name
                                               ' without ") " leaves one element, and reading
                                               ' element 1 for a recurring timed item then throws
                                               ' into this item's catch.
                                               Dim TimeZnArray() As String = Regex.Split(Folderitem.StartTimeZone.Name, zoneNameSeparator)

                                               i = i + 1
                                               eventsIcs = eventsIcs & vbNewLine & "BEGIN:VEVENT"
                                               notAddId2Conf = True
                                               eventsIcs = eventsIcs & vbNewLine & "CALID:" & evdezaFldr
                                               ' After the first sync, an item that has a stored
                                               ' service ID is exported with that ID as EVENTID,
                                               ' and AddtoConf records its modification time. An
                                               ' item with no mapping is still written, but with no
                                               ' EVENTID line. On the first sync every item gets
                                               ' EVENTID:0.
                                               If Not ModUtil.ChkFirst Then
                                                   ReadICS = getzohoId(Folderitem.EntryID)
                                                   If (ReadICS <> "0") Then
                                                       ' Records the Outlook modification time for chkConf.
                                                       ' The Date is turned into text with the current
                                                       ' culture, and chkConf parses it back with
                                                       ' DateTime.Parse, so both must run under the same
                                                       ' culture. The item's row is replaced on every call.
                                                       AddtoConf(Folderitem.EntryID, ReadICS, Folderitem.LastModificationTime)
                                                       eventsIcs = eventsIcs & vbNewLine & "EVENTID:" & ReadICS
                                                       EveCount = EveCount + 1
                                                   End If
                                               Else
                                                   eventsIcs = eventsIcs & vbNewLine & "EVENTID:0"
                                                   EveCount = EveCount + 1
                                               End If
                                               ' All-day events use the local Start and End dates
                                               ' as VALUE=DATE, so they carry no zone and need no
                                               ' VTIMEZONE block.
                                               If Folderitem.AllDayEvent Then
                                                   Dim allDayStart As DateTime = Folderitem.Start
                                                   Dim allDayEnd As DateTime = Folderitem.End
                                                   eventsIcs = eventsIcs & vbNewLine & "DTSTART;VALUE=DATE:" & cal.FormatICalDate(allDayStart, False)
                                                   eventsIcs = eventsIcs & vbNewLine & "DTEND;VALUE=DATE:" & cal.FormatICalDate(allDayEnd, True)
                                               Else
                                                   ' Recurring timed events keep their own zone. Their
                                                   ' times are taken in the start and end zones and
                                                   ' labelled with the TZID from TimeZnArray, and
                                                   ' getTimeZoneObj adds the matching VTIMEZONE below.
                                                   ' One-off timed events are written in UTC and need
                                                   ' no zone block.
                                                   If (Folderitem.IsRecurring = True) And Not (Folderitem.AllDayEvent) Then
                                                       eventsIcs = eventsIcs & vbNewLine & "DTSTART;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalTZDateTime(Folderitem.StartInStartTimeZone)
                                                       eventsIcs = eventsIcs & vbNewLine & "DTEND;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalTZDateTime(Folderitem.EndInEndTimeZone)
                                                   Else
                                                       eventsIcs = eventsIcs & vbNewLine & "DTSTART" & ":" & cal.FormatICalDateTime(Folderitem.StartUTC)
                                                       eventsIcs = eventsIcs & vbNewLine & "DTEND" & ":" & cal.FormatICalDateTime(Folderitem.EndUTC)
                                                   End If
                                               End If

                                               If Folderitem.IsRecurring Then
                                                   ' gen_recur_eventOlItem returns the recurrence text
                                                   ' and receives recrBool, which was reset to False
                                                   ' for this item. When recrBool comes back True,
                                                   ' deleted occurrences are written as EXDATE and
                                                   ' changed occurrences are appended after END:VEVENT.
                                                   eventsIcs = eventsIcs & vbNewLine & cal.gen_recur_eventOlItem(Folderitem, recrBool)
                                                   If recrBool Then
                                                       Dim Strdate As String
                                                       ' getRecurrDeleteEvent returns the deleted
                                                       ' occurrence dates as one text. Nothing is written
                                                       ' when that text is empty.
                                                       Strdate = cal.getRecurrDeleteEvent(Folderitem)
                                                       If (Strdate <> "") Then
                                                           eventsIcs = eventsIcs & vbNewLine & "EXDATE:" & Strdate
                                                       End If
                                                   End If

                                                   Dim appointmentTimeZone As Microsoft.Office.Interop.Outlook.TimeZone = Folderitem.StartTimeZone

                                                   ' getTimeZoneObj finds the Windows zone with
                                                   ' FindSystemTimeZoneById, which throws for an
                                                   ' unknown ID. That exception lands in this item's
                                                   ' catch, which drops the item's text, and the export
                                                   ' goes on with the next item.
                                                   icsMessage = icsMessage & getTimeZoneObj(Folderitem.Start, Folderitem.End, Folderitem.StartTimeZone) & vbNewLine
                                               End If
                                               ' Location is written only when it has text. The
                                               ' whole property line, name included, is passed to
                                               ' wrapText.
                                               If IsDBNull(Folderitem.Location) = False And Len(Folderitem.Location) > 0 Then
                                                   eventsIcs = eventsIcs & vbNewLine & cal.wrapText("LOCATION:" & Folderitem.Location)
                                               End If
                                               If (Folderitem.ReminderSet = True) Then
                                                   eventsIcs = eventsIcs & vbNewLine & ("BEGIN:VALARM")
                                                   eventsIcs = eventsIcs & vbNewLine & "ACTION:DISPLAY"
                                                   ' A reminder set 15 minutes before the start gives
                                                   ' TRIGGER:-PT15M, a negative duration counted from
                                                   ' the event start.
                                                   eventsIcs = eventsIcs & vbNewLine & ("TRIGGER:-PT" & Folderitem.ReminderMinutesBeforeStart & "M")
                                                   eventsIcs = eventsIcs & vbNewLine & ("END:VALARM")
                                               End If
                                               ' Importance is written as its numeric enum value
                                               ' under IMPORTANT, which is not a standard iCalendar
                                               ' property.
                                               eventsIcs = eventsIcs & vbNewLine & "IMPORTANT:" & Folderitem.Importance
                                               eventsIcs = eventsIcs & vbNewLine & "CREATED:" & cal.FormatICalDateTime(Folderitem.CreationTime)

                                               eventsIcs = eventsIcs & vbNewLine & cal.wrapText("SUMMARY:" + cal.CreateCR(Folderitem.Subject))
                                               ' olNormal maps to PUBLIC and olConfidential to
                                               ' CONFIDENTIAL. Every other sensitivity, private or
                                               ' personal, is sent as PRIVATE.
                                               If Folderitem.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olNormal Then
                                                   eventsIcs = eventsIcs & vbNewLine & "CLASS:PUBLIC"
                                               ElseIf Folderitem.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential Then
                                                   eventsIcs = eventsIcs & vbNewLine & "CLASS:CONFIDENTIAL"
                                               Else
                                                   eventsIcs = eventsIcs & vbNewLine & "CLASS:PRIVATE"
                                               End If
                                               Dim bodyText As Object
                                               bodyText = getAppointmentBody(Folderitem)
                                               If Len(bodyText) > 0 Then
                                                   eventsIcs = eventsIcs & vbNewLine & cal.wrapText("DESCRIPTION:" + cal.RemoveCR(bodyText))
                                               End If

                                               eventsIcs = eventsIcs & vbNewLine & "LAST-MODIFIED:" & cal.FormatICalDateTime(Folderitem.LastModificationTime)
                                               ' In the full export the UID is the Outlook EntryID
                                               ' itself, the same value as X-OUTLOOK-ENTRYID, so
                                               ' datas maps the EntryID to itself.
                                               eventsIcs = eventsIcs & vbNewLine & "UID:" & Folderitem.EntryID

                                               eventsIcs = eventsIcs & vbNewLine & "X-OUTLOOK-ENTRYID:" & Folderitem.EntryID
                                               eventsIcs = eventsIcs & vbNewLine & "X-OUTLOOK-FLDR-ENTRYID:" & fldsEntryId

                                               eventsIcs = eventsIcs & vbNewLine & "END:VEVENT"
                                               If recrBool Then ' its recurring event then get all brekaing neanings
                                                   ' Changed occurrences are appended as separate text
                                                   ' after the master's END:VEVENT. They receive the
                                                   ' master's UID, which is the EntryID here, and that
                                                   ' UID ties them to this series.
                                                   ReadICS = cal.getRecurrBreakEvent(Folderitem, evdezaFldr, Folderitem.EntryID)
                                                   If ReadICS <> "" Then
                                                       eventsIcs = eventsIcs & vbNewLine & ReadICS
                                                   End If
                                               End If
                                               datas.Put(Folderitem.EntryID, Folderitem.EntryID)

                                               Folderitem = Nothing

                                           Catch ex As Exception
                                               eventsIcs = Left(eventsIcs, icsLen)
                                               ' Kept for one report after all folders are done.
                                               ' The full error text of every failed item is kept,
                                               ' not only its message.
                                               evdezaEveExp = evdezaEveExp & vbNewLine + vbNewLine & ex.ToString
                                               LogTheMessage("EvdezaCalendar.calEvent : Excepiton in generating ics from outlook " & ex.Message, 0)
                                           End Try
                                           Folderitem = Nothing
                                       Next

                                   Else
                                       ' In the changed-items loop, only items modified after
                                       ' TmpOlSyncTime are written. It runs for folders without
                                       ' exactly one match in the AA1 list, and for every folder
                                       ' when that list is empty.
                                       For Each Folderitem In FolderItems
                                           ' The same rollback mark as in the full-export loop,
                                           ' taken on OutlookStr so that a failing item leaves no
                                           ' partial VEVENT behind.
                                           Dim icsLen As Integer = Len(OutlookStr)
                                           recrBool = False
                                           Try
                                               Dim zoneNameSeparator As String = "\) "
                                               Dim TimeZnArray() As String = Regex.Split(Folderitem.StartTimeZone.Name, zoneNameSeparator)
                                               ' Times are compared in UTC. With TmpOlSyncTime at
                                               ' 09:00 and an item changed at 09:30, the item is
                                               ' written, and OlSyncTime rises to 09:30 unless it
                                               ' already holds a later time. setSyncTime later
                                               ' stores OlSyncTime plus one second. Items changed
                                               ' at or before 09:00 are skipped without a log entry
                                               ' and are not counted.
                                               If Folderitem.LastModificationTime.ToUniversalTime > ModUtil.TmpOlSyncTime Then
                                                   If Folderitem.LastModificationTime.ToUniversalTime > ModUtil.OlSyncTime Then
                                                       ModUtil.OlSyncTime = Folderitem.LastModificationTime.ToUniversalTime
                                                   End If
                                                   i = i + 1
                                                   EveCount = EveCount + 1
                                                   OutlookStr = OutlookStr & vbNewLine & "BEGIN:VEVENT"
                                                   notAddId2Conf = True
                                                   OutlookStr = OutlookStr & vbNewLine & "CALID:" & evdezaFldr
                                                   If Not ModUtil.ChkFirst Then
                                                       ReadICS = getzohoId(Folderitem.EntryID)
                                                       ' Unlike the full export, an item without a stored
                                                       ' service ID is written here with EVENTID:0 and is
                                                       ' still counted.
                                                       If (ReadICS <> "0") Then
                                                           AddtoConf(Folderitem.EntryID, ReadICS, Folderitem.LastModificationTime)
                                                           OutlookStr = OutlookStr & vbNewLine & "EVENTID:" & ReadICS
                                                       Else
                                                           OutlookStr = OutlookStr & vbNewLine & "EVENTID:0"
                                                       End If
                                                   Else
                                                       OutlookStr = OutlookStr & vbNewLine & "EVENTID:0"
                                                   End If

                                                   If Folderitem.AllDayEvent Then
                                                       Dim allDayStart As DateTime = Folderitem.Start
                                                       Dim allDayEnd As DateTime = Folderitem.End
                                                       OutlookStr = OutlookStr & vbNewLine & "DTSTART;VALUE=DATE:" & cal.FormatICalDate(allDayStart, False)
                                                       OutlookStr = OutlookStr & vbNewLine & "DTEND;VALUE=DATE:" & cal.FormatICalDate(allDayEnd, True)
                                                   Else
                                                       If (Folderitem.IsRecurring = True) And Not (Folderitem.AllDayEvent) Then
                                                           Dim StartDateTime As DateTime = Folderitem.StartInStartTimeZone
                                                           Dim endDateTime As DateTime = Folderitem.EndInEndTimeZone
                                                           OutlookStr = OutlookStr & vbNewLine & "DTSTART;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalTZDateTime(StartDateTime)
                                                           OutlookStr = OutlookStr & vbNewLine & "DTEND;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalTZDateTime(endDateTime)
                                                       Else
                                                           OutlookStr = OutlookStr & vbNewLine & "DTSTART" & ":" & cal.FormatICalDateTime(Folderitem.StartUTC)
                                                           OutlookStr = OutlookStr & vbNewLine & "DTEND" & ":" & cal.FormatICalDateTime(Folderitem.EndUTC)
                                                       End If
                                                   End If

                                                   If Folderitem.IsRecurring Then
                                                       OutlookStr = OutlookStr & vbNewLine & cal.gen_recur_eventOlItem(Folderitem, recrBool)
                                                       If recrBool Then
                                                           Dim Strdate As String
                                                           Strdate = cal.getRecurrDeleteEvent(Folderitem)
                                                           If (Strdate <> "") Then
                                                               OutlookStr = OutlookStr & vbNewLine & "EXDATE:" & Strdate
                                                           End If
                                                       End If

                                                       Dim appointmentTimeZone As Microsoft.Office.Interop.Outlook.TimeZone = Folderitem.StartTimeZone

                                                       icsMessage = icsMessage & getTimeZoneObj(Folderitem.Start, Folderitem.End, Folderitem.StartTimeZone) & vbNewLine
                                                   End If


                                                   If IsDBNull(Folderitem.Location) = False And Len(Folderitem.Location) > 0 Then
                                                       OutlookStr = OutlookStr & vbNewLine & cal.wrapText("LOCATION:" & Folderitem.Location)
                                                   End If
                                                   If (Folderitem.ReminderSet = True) Then
                                                       OutlookStr = OutlookStr & vbNewLine & ("BEGIN:VALARM")
                                                       OutlookStr = OutlookStr & vbNewLine & "ACTION:DISPLAY"
                                                       OutlookStr = OutlookStr & vbNewLine & ("TRIGGER:-PT" & Folderitem.ReminderMinutesBeforeStart & "M")
                                                       OutlookStr = OutlookStr & vbNewLine & ("END:VALARM")
                                                   End If
                                                   OutlookStr = OutlookStr & vbNewLine & "IMPORTANT:" & Folderitem.Importance
                                                   OutlookStr = OutlookStr & vbNewLine & "CREATED:" & cal.FormatICalDateTime(Folderitem.CreationTime)

                                                   OutlookStr = OutlookStr & vbNewLine & cal.wrapText("SUMMARY:" + cal.CreateCR(Folderitem.Subject))
                                                   If Folderitem.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olNormal Then
                                                       OutlookStr = OutlookStr & vbNewLine & "CLASS:PUBLIC"
                                                   ElseIf Folderitem.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential Then
                                                       OutlookStr = OutlookStr & vbNewLine & "CLASS:CONFIDENTIAL"
                                                   Else
                                                       OutlookStr = OutlookStr & vbNewLine & "CLASS:PRIVATE"
                                                   End If
                                                   Dim bodyText As Object
                                                   bodyText = getAppointmentBody(Folderitem)
                                                   If Len(bodyText) > 0 Then
                                                       OutlookStr = OutlookStr & vbNewLine & cal.wrapText("DESCRIPTION:" + cal.RemoveCR(bodyText))
                                                   End If

                                                   OutlookStr = OutlookStr & vbNewLine & "LAST-MODIFIED:" & cal.FormatICalDateTime(Folderitem.LastModificationTime)
                                                   ' Uses the UID already known for this Outlook ID
                                                   ' from getUIDFromOutlookId. An empty result falls
                                                   ' back to the EntryID, as in the full export. The
                                                   ' chosen UID is reused for changed occurrences and
                                                   ' as the key in datas, so the reply's UIDs can be
                                                   ' matched.
                                                   Dim UID As String = OutlookCalendarLib.getUIDFromOutlookId(Folderitem.EntryID)
                                                   If (UID <> "") Then
                                                       OutlookStr = OutlookStr & vbNewLine & "UID:" & UID
                                                   Else
                                                       UID = Folderitem.EntryID
                                                       OutlookStr = OutlookStr & vbNewLine & "UID:" & UID
                                                   End If

                                                   OutlookStr = OutlookStr & vbNewLine & "X-OUTLOOK-ENTRYID:" & Folderitem.EntryID
                                                   OutlookStr = OutlookStr & vbNewLine & "X-OUTLOOK-FLDR-ENTRYID:" & fldsEntryId

                                                   OutlookStr = OutlookStr & vbNewLine & "END:VEVENT"
                                                   If recrBool Then ' its recurring event then get all brekaing neanings
                                                       ReadICS = cal.getRecurrBreakEvent(Folderitem, evdezaFldr, UID)
                                                       If ReadICS <> "" Then
                                                           OutlookStr = OutlookStr & vbNewLine & ReadICS
                                                       End If
                                                   End If
                                                   datas.Put(UID, Folderitem.EntryID)

                                                   Folderitem = Nothing

                                               End If
                                           Catch ex As Exception
                                               ' Logged here and also kept in evdezaEveExp for the
                                               ' single report. Trimming OutlookStr back to icsLen
                                               ' leaves the other items of the pass intact.
                                               LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics stktrace" & ex.StackTrace, 0)
                                               LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics src" & ex.Source, 0)
                                               LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics msg" & ex.Message, 0)
                                               OutlookStr = Left(OutlookStr, icsLen)
                                               evdezaEveExp = evdezaEveExp & vbNewLine + vbNewLine & ex.ToString
                                           End Try
                                           Folderitem = Nothing
                                       Next
                                   End If

                               End If
                               ' A pass runs only one of the two loops, so normally at most one of
                               ' these blocks has text. icsMessage goes first so that zone
                               ' definitions come before the events. Clearing the buffer keeps
                               ' this pass's events out of the next folder's file.
                               If (String.IsNullOrEmpty(OutlookStr) = False) Then
                                   If icsMessage = "" Then
                                       sw.Write(vbNewLine & OutlookStr & vbNewLine)
                                   Else
                                       sw.Write(vbNewLine & icsMessage)
                                       sw.Write(OutlookStr & vbNewLine)
                                   End If
                                   OutlookStr = ""
                               End If
                               If (String.IsNullOrEmpty(eventsIcs) = False) Then
                                   If icsMessage = "" Then
                                       sw.Write(vbNewLine & eventsIcs & vbNewLine)
                                   Else
                                       sw.Write(vbNewLine & icsMessage)
                                       sw.Write(eventsIcs & vbNewLine)
                                   End If
                                   eventsIcs = ""
                               End If
                               ' A pass that finishes without an error in writing ends its file
                               ' with END:VCALENDAR even when no event was added.
                               sw.Write("END:VCALENDAR" & vbNewLine)
                           Catch ex As Exception
                               ' Catches failures while writing. The Using blocks still close the
                               ' stream, and the upload check below then runs on whatever was
                               ' written.
                               evdezaEveExp = evdezaEveExp & vbNewLine + vbNewLine & ex.ToString
                           End Try
                       End Using
                   End Using

                   ' Set as soon as any item of this folder starts exporting, so an empty folder
                   ' causes no request. evdezaFldr is always assigned before this flag can be
                   ' set.
                   If (notAddId2Conf) Then

                       ' The whole file, zone blocks and events together, is the request body.
                       ' evdezaFldr selects the target calendar, and isGroup only changes the last
                       ' argument of AddToEvdezaNew.
                       Dim body As String = File.ReadAllText(ModUtil.gsEvdezaUserFolder + "\" & "Outlookcalendar.ics")
                       Dim response As String
                       If (isGroup) Then
                           response = HttpReq.AddToEvdezaNew(body, ModUtil.gEvdezaTicketId, evdezaFldr, True)
                       Else
                           response = HttpReq.AddToEvdezaNew(body, ModUtil.gEvdezaTicketId, evdezaFldr, False)
                       End If
                       ' The reply lists UID#serviceID pairs. Together with datas, it becomes new
                       ' TABLE2 rows tied to this folder's EntryID.
                       AddIdsToCalMappingTable(response, datas, fldsEntryId)
                       notAddId2Conf = False
                       ' Empties the file once the request has returned. Resetting the flag lets
                       ' the next pass decide again whether it has anything to send.
                       File.WriteAllText(ModUtil.gsEvdezaUserFolder + "\" & "Outlookcalendar.ics", "")
                   End If

               Catch ex As UnauthorizedAccessException
                   ' Access errors on the .ics file are sent at once and end only this pass. Other
                   ' errors are logged and kept for the combined report.
                   sendError(ex.ToString, "File Exception")
               Catch ex As Exception
                   LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics stktrace" & ex.StackTrace, 0)
                   LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics src" & ex.Source, 0)
                   LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics msg" & ex.Message, 0)
                   evdezaEveExp = evdezaEveExp & vbNewLine + vbNewLine & ex.ToString
               End Try
           Next
           ' Reports once for all folders and then clears the buffer, so the next run starts with
           ' no old errors.
           LogTheMessage("EvdezaCalendar.calEvent : TOTAL ITEMS FROM OUTLOOK :::  " & CStr(EveCount), 0)
           syncDetJsonObj.Put("OLTI", EveCount)
           If Not String.IsNullOrEmpty(ModUtil.evdezaEveExp) Then
               sendError(ModUtil.evdezaEveExp, "Parsing Outlook Events to add in Evdeza")
               ModUtil.evdezaEveExp = ""
           End If
       Catch ex As Exception
           ' Reached only for failures outside the per-folder Try, such as the TABLE1 read. Any
           ' kept item errors take precedence, and in that case the new exception is not sent.
           If Not String.IsNullOrEmpty(ModUtil.evdezaEveExp) Then
               sendError(ModUtil.evdezaEveExp, "Parsing Outlook Events to add in Evdeza")
               ModUtil.evdezaEveExp = ""
           Else
               sendError(ex.ToString, "Parsing Outlook Events to add in Evdeza")
           End If

       End Try
   End Function

   ''' <summary>
   ''' Returns the item's plain-text body. Every builder in this module writes DESCRIPTION only when
   ''' the returned text is non-empty.
   ''' </summary>
   Public Function getAppointmentBody(ByVal item As Microsoft.Office.Interop.Outlook.AppointmentItem) As String
       Return item.Body
   End Function

   'Get Evdeza Id from outlook id
   Public Function getzohoId(ByVal OlId As String) As String
       ' For an Outlook EntryID, returns BB2 of its TABLE2 row with trailing spaces removed, or
       ' "0" when no row exists. Callers treat "0" as not yet mapped.
       Dim dbPath As String = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
       If Not OlId = "0" Then
           Dim sqlQuery As String = "select BB2 from TABLE2 where AA2='" & EscapeSql(OlId) & "'"
           Dim result As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
           Dim cnt As Integer = result.Count
           If (cnt > 0) Then
               Return (result(0))(0).ToString.TrimEnd() & ""
           Else
               Return "0"
           End If
       Else
           Dim sqlQuery As String = "SELECT count(*) FROM TABLE2"
           Dim result As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
           Dim cnt As Integer = result.Count
           If ((result(0))(0) > 0) Then
               Return CStr(cnt)
           Else
               Return "0"
           End If

       End If
   End Function
   'Get Evdeza Id from outlook id
   Public Function getzohoIdUsingUID(ByVal uid As String) As String
       ' The same lookup as getzohoId, but by DD2, the UID column. AddIdsToCalMappingTable uses it
       ' to skip UIDs that already have a row.
       Dim dbPath As String = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
       If Not uid = "0" Then
           Dim sqlQuery As String = "select BB2 from TABLE2 where DD2='" & EscapeSql(uid) & "'"
           Dim result As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
           Dim cnt As Integer = result.Count
           If (cnt > 0) Then
               Return (result(0))(0).ToString.TrimEnd() & ""
           Else
               Return "0"
           End If
       End If
   End Function

   'Used to map outlook folder to db
   Public Function Mapping2OL(ByVal OlStr As String, ByVal EvdezaStr As String, ByVal OlFldStr As String, ByVal UID As String) As Boolean
       ' On Error is set first, so a failing read or insert jumps to es, and the function returns
       ' False instead of throwing.
       On Error GoTo es
       Dim dbPath As Object
       Dim sqlQuery As Object

       dbPath = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
       ' The Outlook ID is trimmed in the same way for the check and for the insert, so both use
       ' the same key. An existing row is left as it is, even when its service ID differs.
       sqlQuery = "select * from TABLE2 where AA2='" & EscapeSql(Trim(OlStr.TrimEnd())) & "'"

       Dim resul As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
       Dim cnt As Integer = resul.Count

       If cnt = 0 Then
           Dim sqlInQuery As Object
           ' Values are given in column order: AA2 Outlook ID, BB2 service ID, CC2 folder ID, DD2
           ' UID, then the constant 'OUTLOOK'. With no column list, the statement relies on TABLE2
           ' having exactly these five columns in this order.
           sqlInQuery = "insert into TABLE2 values('" & EscapeSql(Trim(OlStr.TrimEnd())) & "','" & EscapeSql(Trim(EvdezaStr.TrimEnd())) & "','" & EscapeSql(Trim(OlFldStr.TrimEnd())) & "','" & EscapeSql(Trim(UID.TrimEnd())) & "','OUTLOOK')"

           Dim res As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlInQuery, True)
           Return True
       Else
           Return True
       End If
es:
       ' One specific error number shows a message box asking the user to open Outlook. Every
       ' other error is only logged, with its source, text and stack trace.
       If Err.Number = -2147352567 Then
           MsgBox("You have closed outlook. Please open outlook to stat sync.")
       Else
           LogTheMessage("EvdezaCalendar.calEvent : Error mapping to outlook in pfolders " & Err.Source, 0)
           LogTheMessage("EvdezaCalendar.calEvent : Error mapping to outlook in pfolders " & Err.ToString, 0)
           LogTheMessage("EvdezaCalendar.calEvent : Error mapping to outlook in pfolders " & Err.GetException.StackTrace, 0)
       End If
       Return False
   End Function

   'Adds event to conflict table of database

   Public Function AddtoConf(ByVal OutlookStr As String, ByVal EvdezaStr As String, ByVal OlModTime As String) As Boolean
       ' Writes one TABLE4 row holding the Outlook ID, the trimmed service ID and the
       ' modification-time text. chkConf reads that time back by service ID. Returns True whenever
       ' the write call returns.
       Dim dbPath As Object
       Dim sqlQuery As Object

       dbPath = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
       sqlQuery = "insert or replace into TABLE4 values('" & EscapeSql(OutlookStr) & "','" & EscapeSql(Trim(EvdezaStr.TrimEnd())) & "','" & EscapeSql(OlModTime.TrimEnd()) & "')"

       Dim res As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
       AddtoConf = True
   End Function
   'Get outlook id from evdeza event id

   Public Function getOutlookId(ByVal evdezaEveId As String) As String
       ' The reverse of getzohoId. It finds AA2 for a service event ID, after trimming that ID,
       ' and returns "0" when no row matches.
       Dim dbPath As Object
       Dim sqlQuery As Object
       dbPath = gsEvdezaUserFolder & "\" & "data.zip"
       sqlQuery = "select AA2 from TABLE2 where BB2='" & EscapeSql(evdezaEveId.TrimEnd()) & "'"
       Dim result As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
       Dim cnt As Integer = result.Count
       If (cnt > 0) Then
           Return (result(0))(0).ToString.TrimEnd()
       Else
           Return "0"
       End If
   End Function
   Public Function chkConf(ByVal OutlookStr As String, ByVal EvdezaStr As String, ByVal EvdezaModTime As String) As String
       LogTheMessage("EvdezaCalendar.calEvent : chkConf fiction called", 0)
       Dim dbPath As Object
       Dim sqlQuery As Object

       dbPath = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
       ' Reads the Outlook modification time that AddtoConf stored for this service event.
       sqlQuery = "select CC4 from TABLE4 where BB4='" & EscapeSql(Trim(EvdezaStr.TrimEnd())) & "'"
       Dim res As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
       Dim cnt As Int16 = res.Count

       ' Returns text, not a Boolean. It gives "Nothing" when no time was stored, "False" when the
       ' stored Outlook time is later than the service time, and "Check" otherwise, equal times
       ' included. With Outlook at 10:05 and the service at 10:00 the result is "False"; with
       ' 10:00 and 10:05 it is "Check".
       If cnt = 0 Then
           Return "Nothing"
       Else
           Dim resultValue As Jayrock.Json.JsonArray = res(0)
           ' Both times go through DateTime.Parse with the current culture. Text that does not
           ' parse throws to the caller, since this method has no Try.
           Dim zTime As DateTime = DateTime.Parse(EvdezaModTime)
           LogTheMessage("EvdezaCalendar.calEvent : zTime in checkconf : " & zTime.ToString.TrimEnd(), 0)
           Dim oTime As DateTime = DateTime.Parse(resultValue(0).ToString.TrimEnd())
           LogTheMessage("EvdezaCalendar.calEvent : oTime : " & CStr(oTime), 0)

           If (oTime > zTime) Then
               'resolve conflict in othre function 
               Return "False"
           Else
               Return "Check"
           End If
       End If
   End Function

   ''' <summary>
   ''' Rebuilds one Outlook item as a single-event calendar in confcalendar.ics, carrying the given
   ''' service calendar and event IDs, and sends it with ReAdd2Evdeza. Unlike GetOlICSClndr, it adds
   ''' ORGANIZER and ATTENDEE lines. It chooses the zone output by comparing the item's start-zone
   ''' name with the computer's standard zone name.
   ''' </summary>
   Public Function reAdd(ByVal OlId As String, ByVal ZFldId As String, ByVal EvdezaId As String, ByVal OlFldId As String) As Boolean
       'this function readd event in evdeza if deleted
       Dim FileNo As Int16
       Try
           Dim OlTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
           Dim zoneNameSeparator As String = "\) "
           Dim item As Microsoft.Office.Interop.Outlook.AppointmentItem = ModUtil.getMapiItem(OlId)
           Dim icsText As Object
           Dim recurrBool As Boolean = False
           Dim timeZoneBlock As String
           FileNo = FreeFile()
           Dim TimeZnArray() As String = Regex.Split(item.StartTimeZone.Name, zoneNameSeparator)
           ' OpenMode.Output truncates the file, so each call starts from an empty file. icsText
           ' starts unset, so the text built below begins with a line break.
           FileOpen(FileNo, ModUtil.gsEvdezaUserFolder & "\" & "confcalendar.ics", OpenMode.Output)
           icsText = icsText & vbNewLine & "X-WR-TIMEZONE:" & System.TimeZoneInfo.Local.DisplayName
           icsText = icsText & vbNewLine & "BEGIN:VEVENT"
           icsText = icsText & vbNewLine & "CALID:" & ZFldId
           icsText = icsText & vbNewLine & "EVENTID:" & EvdezaId
           ' A recurring all-day event whose start-zone name differs from the computer's standard
           ' name gets TZID plus a date. Every other all-day event gets VALUE=DATE.
           If (item.AllDayEvent) Then
               If (item.IsRecurring = True) Then
                   If String.Compare(item.StartTimeZone.Name, OlTimeZone.StandardName) = 0 Then
                       icsText = icsText & vbNewLine & "DTSTART;VALUE=DATE:" & cal.FormatICalDate(item.Start, False)
                       icsText = icsText & vbNewLine & "DTEND;VALUE=DATE:" & cal.FormatICalDate(item.End, True)
                   Else
                       icsText = icsText & vbNewLine & "DTSTART;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalDate(item.StartInStartTimeZone, False)
                       icsText = icsText & vbNewLine & "DTEND;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalDate(item.EndInEndTimeZone, True)
                   End If
               Else
                   icsText = icsText & vbNewLine & "DTSTART;VALUE=DATE:" & cal.FormatICalDate(item.Start, False)
                   icsText = icsText & vbNewLine & "DTEND;VALUE=DATE:" & cal.FormatICalDate(item.End, True)
               End If

           Else
               ' Timed events are written in UTC, except a recurring event whose start-zone name
               ' differs from the computer's standard name. That event gets zone-local times with
               ' TZID.
               If (item.IsRecurring = True) Then
                   'i dont hav custom timezone.
                   If String.Compare(item.StartTimeZone.Name, OlTimeZone.StandardName) = 0 Then

                       icsText = icsText & vbNewLine & "DTSTART" & ":" & cal.FormatICalDateTime(item.StartUTC)
                       icsText = icsText & vbNewLine & "DTEND" & ":" & cal.FormatICalDateTime(item.EndUTC)

                   Else
                       icsText = icsText & vbNewLine & "DTSTART;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalTZDateTime(item.StartInStartTimeZone)
                       icsText = icsText & vbNewLine & "DTEND;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalTZDateTime(item.EndInEndTimeZone)
                   End If
               Else

                   icsText = icsText & vbNewLine & "DTSTART" & ":" & cal.FormatICalDateTime(item.StartUTC)
                   icsText = icsText & vbNewLine & "DTEND" & ":" & cal.FormatICalDateTime(item.EndUTC)
               End If

           End If
           If item.IsRecurring Then
               icsText = icsText & vbNewLine & cal.gen_recur_eventOlItem(item, recurrBool)
               ' timeZoneBlock collects the VTIMEZONE block here, not an EXDATE list.
               timeZoneBlock = timeZoneBlock & getTimeZoneObj(item.Start, item.End, item.StartTimeZone)
           End If

           If IsDBNull(item.Location) = False And Len(item.Location) > 0 Then
               icsText = icsText & vbNewLine & cal.wrapText("LOCATION:" & item.Location)
           End If
           Dim appointmentTimeZone As Microsoft.Office.Interop.Outlook.TimeZone = item.StartTimeZone
           If (item.ReminderSet = True) Then
               icsText = icsText & vbNewLine & ("BEGIN:VALARM")
               icsText = icsText & vbNewLine & "ACTION:DISPLAY"
               icsText = icsText & vbNewLine & ("TRIGGER:-PT" & item.ReminderMinutesBeforeStart & "M")
               icsText = icsText & vbNewLine & ("END:VALARM")
           End If
           icsText = icsText & vbNewLine & "IMPORTANT:" & item.Importance
           icsText = icsText & vbNewLine & "CREATED:" & cal.FormatICalDateTime(item.CreationTime)

           ' ORGANIZER carries the organizer's display name as CN. Each recipient becomes an
           ' ATTENDEE line with its name and address.
           icsText = icsText & vbNewLine & "ORGANIZER;CN=" & item.Organizer
           Dim recipients As Microsoft.Office.Interop.Outlook.Recipients
           recipients = item.Recipients
           If recipients.Count > 0 Then
               For Each recipient As Microsoft.Office.Interop.Outlook.Recipient In recipients
                   icsText = icsText & vbNewLine & "ATTENDEE;CN=" & recipient.Name & ":MAILTO:" & recipient.Address
               Next
           End If
           recipients = Nothing

           icsText = icsText & vbNewLine & cal.wrapText("SUMMARY:" + cal.CreateCR(item.Subject))

           If item.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olNormal Then
               icsText = icsText & vbNewLine & "CLASS:PUBLIC"
           ElseIf item.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential Then
               icsText = icsText & vbNewLine & "CLASS:CONFIDENTIAL"
           Else
               icsText = icsText & vbNewLine & "CLASS:PRIVATE"
           End If
           Dim bodyText As Object
           bodyText = getAppointmentBody(item)
           If Len(bodyText) > 0 Then
               icsText = icsText & vbNewLine & cal.wrapText("DESCRIPTION:" + cal.RemoveCR(bodyText))
           End If
           icsText = icsText & vbNewLine & "LAST-MODIFIED:" & cal.FormatICalDateTime(item.LastModificationTime)
           icsText = icsText & vbNewLine & "UID:" & item.EntryID
           icsText = icsText & vbNewLine & "END:VEVENT"
           icsText = icsText & vbNewLine & "END:VCALENDAR"
           ' The file holds BEGIN:VCALENDAR, then the zone block if there is one, then icsText,
           ' whose first line is X-WR-TIMEZONE. PrintLine ends each write with a line break.
           If (timeZoneBlock <> "") Then
               PrintLine(FileNo, "BEGIN:VCALENDAR")
               PrintLine(FileNo, timeZoneBlock)
               PrintLine(FileNo, icsText)
           Else
               PrintLine(FileNo, "BEGIN:VCALENDAR")
               PrintLine(FileNo, icsText)
           End If
           FileClose(FileNo)
           ' The file is closed before it is read back, and the request result becomes the return
           ' value. A caught exception leaves the default value False.
           Return HttpReq.ReAdd2Evdeza(File.ReadAllText(ModUtil.gsEvdezaUserFolder & "\" & "confcalendar.ics"), ModUtil.gEvdezaTicketId, OlFldId)
       Catch ex As UnauthorizedAccessException
           sendError(ex.ToString, "File Exception")
       Catch ex As Exception
           LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics in readd stktrace" & ex.StackTrace, 0)
           LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics  in readd src" & ex.Source, 0)
           LogTheMessage("EvdezaCalendar.calEvent : Exception while generating ics  in readd msg" & ex.Message, 0)
           ' A failure between FileOpen and FileClose would otherwise leave confcalendar.ics open, and
           ' every later FileOpen of it would fail.
           FileClose(FileNo)
       End Try
   End Function

   Public Sub setSyncTime()
       Dim sqlInQuery As Object
       ' Adds one second before storing, so an OlSyncTime of 10:00:00 is saved as 10:00:01. Both
       ' times share the single TABLE5 row where AA5 = 1.
       Dim OSyncTime2 As DateTime = ModUtil.OlSyncTime.AddSeconds(1.0)
       Dim dbPath As String = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
       LogTheMessage("EvdezaCalendar.calEvent : outlook time " & ModUtil.OlSyncTime.ToString() & " add sec " & OSyncTime2.ToString, 0)
       ' The Outlook time is written with DateTime.ToString under the current culture. The service
       ' time is stored as the text it already is.
       sqlInQuery = "update TABLE5 set BB5= '" & OSyncTime2.ToString.TrimEnd() & "',CC5= '" & EscapeSql(ModUtil.EvdezaSyncTime) & "' where AA5=1"
       Dim res As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlInQuery, True)
   End Sub

   Public Function DelSyncOl(ByVal folderList As Jayrock.Json.JsonArray) As Boolean
       Dim sqlQuery As Object
       Dim OlFolderId As Object
       Dim i As Int16
       Dim evdezaId As Object
       Dim OlFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
       Try
           Dim dbPath As Object = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
           ' Column 0 of each folderList row is an Outlook folder EntryID. getDeletedIds checks
           ' the TABLE2 rows synced from that folder, as pairs of Outlook ID and service ID.
           Dim resultCount As Integer = folderList.Count
           If resultCount > 0 Then
               For i = 0 To resultCount - 1
                   evdezaId = (folderList(i))(0)
                   sqlQuery = "select AA2,BB2 from TABLE2 where CC2='" & EscapeSql(evdezaId) & "'"
                   Dim res2 As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
                   getDeletedIds(res2)
               Next
           End If
           ' The same call as in the last pass of GetOlICSClndr, so the rows of the default folder
           ' are checked after the listed folders.
           OlFolder = ModUtil.getMapiFolder(OlFolder)
           sqlQuery = "select AA2,BB2 from TABLE2 where CC2='" & EscapeSql(OlFolder.EntryID) & "'"
           Dim res3 As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
           getDeletedIds(res3)
           ' Per-item errors from getDeletedIds are reported here in one message. An error that
           ' escapes getDeletedIds ends the method in the catch, which returns the default value
           ' False.
           If Not String.IsNullOrEmpty(ModUtil.evdezaEveDelExp) Then
               ModUtil.sendError(ModUtil.evdezaEveDelExp, "Delete MS Outlook events in Evdeza ")
               ModUtil.evdezaEveDelExp = ""
           End If
           DelSyncOl = True
           LogTheMessage("EvdezaCalendar.calEvent : Exiting DelSyncOl Method", 0)
       Catch ex As Exception
           LogTheMessage("EvdezaCalendar.calEvent : Exception while delete delsyncol " & ex.Message, 0)
           sendError(ex.ToString, "Delete MS Outlook events in Evdeza")
       End Try
   End Function

   ''' <summary>
   ''' Order matters here. Downloaded events are applied to Outlook first, then the server time is
   ''' fetched, and only then are both times saved, because setSyncTime writes EvdezaSyncTime.
   ''' </summary>
   Public Sub CompleteOtherTask(Optional ByVal Bool As Boolean = False)
       ' The calls before the flag resets can throw. The resets are then skipped, and
       ' checkErrorMsg handles the exception.
       Try
           If ModUtil.gsLoginSuccess Then
               'to parse evdeza ics and add it to outlook   
               ICSParser.FileICSParser()
               Dim val As String = "true"
               ModUtil.EvdezaSyncTime = HttpReq.getServerTime(val)
               LogTheMessage("EvdezaCalendar.calEvent : update Evdeza Sync Time : " & ModUtil.EvdezaSyncTime, 0)
               ' To set outlook sync time (latest modified time ) and evdeza sync time tpo db.
               setSyncTime()
           End If
           ' Cleared whether or not the login flag was set, which also releases the two request
           ' objects held in ModUtil.
           ModUtil.HTTPPutBool = False
           ModUtil.HTTPGetBool = False
           ModUtil.NoPutEvent = False
           ModUtil.oXMLGetEventHttp = Nothing
           ModUtil.oXMLPutEventHttp = Nothing
       Catch ex As Exception
           LogTheMessage("EvdezaCalendar.calEvent : Exception in complettask " & ex.Message, 0)
           ModUtil.checkErrorMsg(ex)
       End Try
   End Sub
   ''' <summary>
   ''' Turns the upload reply into TABLE2 rows. ReplaceSlashn cleans the reply, which holds
   ''' UID#serviceID pairs separated by ";", for example "U1#101;U2#102". entrydetails maps each UID
   ''' to its Outlook EntryID, and folderId becomes CC2.
   ''' </summary>
   Public Sub AddIdsToCalMappingTable(ByVal response As String, ByVal entrydetails As Jayrock.Json.JsonObject, ByVal folderId As String)
       Try
           If ModUtil.gsLoginSuccess Then
               Dim responseText As String = HttpReq.ReplaceSlashn(response)
               If (responseText <> "" And responseText <> "null") Then
                   Dim DatArr() As String
                   Dim EveArr() As String
                   Dim i As Int16
                   Dim olId As String
                   Dim OutlookStr As String
                   Dim evdeza As String
                   Dim Newcount As Int16 = 0
                   ' The raw response is tested for ";", while the cleaned text is the one split.
                   ' A pair without "#" makes EveArr(1) throw, and the catch then ends processing
                   ' of the remaining pairs.
                   If response.Contains(";") Then

                       DatArr = Split(responseText, ";")

                       For i = 0 To UBound(DatArr)
                           EveArr = Split(DatArr(i), "#")
                           olId = EveArr(0)
                           OutlookStr = entrydetails(olId).ToString().TrimEnd()
                           evdeza = EveArr(1)
                           Newcount = Newcount + 1
                           ' On the first sync each pair goes to Mapping2OL, which itself skips
                           ' Outlook IDs that are already present. Later syncs add a row only when
                           ' no row holds this UID and the service ID is not "null". At each
                           ' mapping, OLSI is set to the running count of pairs seen so far.
                           If (ModUtil.ChkFirst) Then
                               Mapping2OL(OutlookStr, Trim(evdeza.TrimEnd()), folderId.TrimEnd(), olId.TrimEnd())
                               ModUtil.syncDetJsonObj.Put("OLSI", Newcount)

                           ElseIf getzohoIdUsingUID(olId) = "0" And LCase(evdeza) <> "null" Then
                               'db doesn't have an entry for this outlook id in table2, add it
                               Mapping2OL(OutlookStr, Trim(evdeza.TrimEnd()), folderId.TrimEnd(), olId.TrimEnd())
                               ModUtil.syncDetJsonObj.Put("OLSI", Newcount)
                           End If
                       Next
                   Else
                       EveArr = Split(responseText, "#")
                       olId = EveArr(0)
                       OutlookStr = entrydetails(olId).ToString().TrimEnd()
                       evdeza = EveArr(1)
                       Newcount = Newcount + 1
                       If (ModUtil.ChkFirst) Then
                           Mapping2OL(OutlookStr, Trim(evdeza.TrimEnd()), folderId.TrimEnd(), olId.TrimEnd())
                           ModUtil.syncDetJsonObj.Put("OLSI", Newcount)

                       ElseIf getzohoIdUsingUID(olId) = "0" And LCase(evdeza) <> "null" Then
                           'db doesn't have an entry for this outlook id in table2, add it
                           Mapping2OL(OutlookStr, Trim(evdeza.TrimEnd()), folderId.TrimEnd(), olId.TrimEnd())
                           ModUtil.syncDetJsonObj.Put("OLSI", Newcount)
                       End If
                   End If
               End If
           End If
       Catch ex As Exception
           LogTheMessage("EvdezaCalendar.calEvent : Error has " & ex.ToString, 0)
           LogTheMessage(ex.Message, 0)
       End Try
   End Sub
   ''' <summary>
   ''' Builds the text of one changed occurrence of a series: a VEVENT with the given UID and a
   ''' RECURRENCE-ID holding the occurrence's original start, OrgDate. The result begins with a line
   ''' break, so it can be appended right after the master's END:VEVENT.
   ''' </summary>
   Public Function GetRecurrICS(ByRef oolAppt As Microsoft.Office.Interop.Outlook.AppointmentItem, ByRef ZcalId As String, ByRef OrgDate As DateTime, ByVal isAllDay As Boolean, ByVal UID As String) As String
       Dim icsMessage As String = ""
       Dim OlTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
       Dim icsFullStr As String

       Dim TimeZoneStr As String
       Dim zoneNameSeparator As String = "\) "
       Dim icsFileTemp As String

       Dim appointmentTimeZone As Microsoft.Office.Interop.Outlook.TimeZone = oolAppt.StartTimeZone

       Dim TimeZnArray() As String = Regex.Split(oolAppt.StartTimeZone.Name, zoneNameSeparator)
       icsFileTemp = ""
       LogTheMessage("EvdezaCalendar.calEvent : starting to write recurrr break ", 0)
       icsFileTemp = vbNewLine & "BEGIN:VEVENT"
       icsFileTemp = icsFileTemp & vbNewLine & "CALID:" & ZcalId
       ' EVENTID is the stored service ID for this occurrence's EntryID, or "0" when it has none.
       icsFileTemp = icsFileTemp & vbNewLine & "EVENTID:" & getzohoId(oolAppt.EntryID)

       TimeZoneStr = icsMessage & getTimeZoneObj(oolAppt.Start, oolAppt.End, oolAppt.StartTimeZone) & vbNewLine

       If (oolAppt.AllDayEvent) Then
           icsFileTemp = icsFileTemp & vbNewLine & "DTSTART;VALUE=DATE:" & cal.FormatICalDate((oolAppt.Start), False)
           icsFileTemp = icsFileTemp & vbNewLine & "DTEND;VALUE=DATE:" & cal.FormatICalDate((oolAppt.End), True)

       Else
           Dim StartDateTime As DateTime = oolAppt.StartInStartTimeZone
           Dim endDateTime As DateTime = oolAppt.EndInEndTimeZone

           ' Timed occurrences always carry the series zone as TZID. One-off events in
           ' GetOlICSClndr are written in UTC instead.
           icsFileTemp = icsFileTemp & vbNewLine & "DTSTART;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalTZDateTime(StartDateTime)
           icsFileTemp = icsFileTemp & vbNewLine & "DTEND;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalTZDateTime(endDateTime)

       End If

       If IsDBNull(oolAppt.Location) = False And Len(oolAppt.Location) > 0 Then
           icsFileTemp = icsFileTemp & vbNewLine & cal.wrapText("LOCATION:" & oolAppt.Location)
       End If
       If (oolAppt.ReminderSet = True) Then
           icsFileTemp = icsFileTemp & vbNewLine & ("BEGIN:VALARM")
           icsFileTemp = icsFileTemp & vbNewLine & "ACTION:DISPLAY"
           icsFileTemp = icsFileTemp & vbNewLine & ("TRIGGER:-PT" & oolAppt.ReminderMinutesBeforeStart & "M")
           icsFileTemp = icsFileTemp & vbNewLine & ("END:VALARM")
       End If
       icsFileTemp = icsFileTemp & vbNewLine & "IMPORTANT:" & oolAppt.Importance
       icsFileTemp = icsFileTemp & vbNewLine & "CREATED:" & cal.FormatICalDateTime(oolAppt.CreationTime)

       Dim recipients As Microsoft.Office.Interop.Outlook.Recipients
       recipients = oolAppt.Recipients
       If recipients.Count > 0 Then
           For Each recipient As Microsoft.Office.Interop.Outlook.Recipient In recipients
               icsFileTemp = icsFileTemp & vbNewLine & "ATTENDEE;CN=" & recipient.Name & ":MAILTO:" & recipient.Address
           Next
       End If
       recipients = Nothing

       icsFileTemp = icsFileTemp & vbNewLine & cal.wrapText("SUMMARY:" + cal.CreateCR(oolAppt.Subject))

       If oolAppt.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olNormal Then
           icsFileTemp = icsFileTemp & vbNewLine & "CLASS:PUBLIC"
       ElseIf oolAppt.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential Then
           icsFileTemp = icsFileTemp & vbNewLine & "CLASS:CONFIDENTIAL"
       Else
           icsFileTemp = icsFileTemp & vbNewLine & "CLASS:PRIVATE"
       End If
       Dim bodyText As Object
       bodyText = getAppointmentBody(oolAppt)
       If Len(bodyText) > 0 Then
           icsFileTemp = icsFileTemp & vbNewLine & cal.wrapText("DESCRIPTION:" + cal.RemoveCR(bodyText))
       End If
       icsFileTemp = icsFileTemp & vbNewLine & "LAST-MODIFIED:" & cal.FormatICalDateTime(oolAppt.LastModificationTime)
       icsFileTemp = icsFileTemp & vbNewLine & "UID:" & UID

       ' isAllDay selects the form: a timed series gets RECURRENCE-ID with the TZID, and an
       ' all-day series gets a bare date.
       icsFileTemp = icsFileTemp & vbNewLine & If(Not isAllDay, "RECURRENCE-ID;TZID=" & TimeZnArray(1) & ":" & cal.FormatICalDateTime((OrgDate)), "RECURRENCE-ID:" & cal.FormatICalDate((OrgDate), False))

       icsFileTemp = icsFileTemp & vbNewLine & "END:VEVENT"

       icsFullStr = icsFileTemp
       icsFileTemp = ""

       Return icsFullStr
   End Function
   ''' <summary>
   ''' Rewrites AA2 on every TABLE2 row that holds the old Outlook ID, keeping the service ID,
   ''' folder and UID.
   ''' </summary>
   Public Sub updateOLEventId(ByVal OldOLId As String, ByRef newOLId As String)
       Dim dbPath As String = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
       Dim sqlQuery As String = "update TABLE2 set AA2='" & EscapeSql(newOLId) & "' WHERE AA2='" & EscapeSql(OldOLId) & "'"
       Dim info As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
   End Sub
   Public Sub DelOL(ByVal OlId As String)
       ' getMapiItem runs before the Try, so a failure there reaches the caller. A missing item
       ' changes nothing, and its TABLE2 row stays too. The row is removed only after Delete
       ' returns, so a failing delete keeps the mapping.
       Dim item As Microsoft.Office.Interop.Outlook.AppointmentItem = ModUtil.getMapiItem(OlId)
       Try
           If (item IsNot Nothing) Then
               item.Delete()
               Dim dbPath As String = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
               Dim sqlQuery As Object
               sqlQuery = "delete from TABLE2 where AA2='" & EscapeSql(OlId) & "'"
               Dim res As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
           End If
       Catch ex As Exception
           LogTheMessage("EvdezaCalendar.calEvent : Exception in delOL method " & ex.Message, 0)
           ' The error is kept in olEveDelExp for a later report, and the method returns normally.
           olEveDelExp = olEveDelExp & vbNewLine + vbNewLine & ex.ToString
       End Try
   End Sub

   ''' <summary>
   ''' Takes TABLE2 rows of Outlook ID and service ID. It collects the service IDs of items that
   ''' Outlook holds in a folder named "Deleted Items", or no longer holds at all, and sends them to
   ''' delEvdeza. IDs are joined with a trailing comma, for example "101,102,".
   ''' </summary>
   Public Function getDeletedIds(ByVal Array As Jayrock.Json.JsonArray) As String
       Try
           Dim i As Integer
           Dim OlId As String
           Dim idList As String
           Dim outlookItem As Microsoft.Office.Interop.Outlook.AppointmentItem
           Dim evdezaId As String
           Dim evdezaFldId As String
           Dim count As Integer = 0
           Dim delCount As Integer = 0
           ' break and break2 are separate thresholds for the two paths. Each rises by 20 when its
           ' own path's count reaches it, and the shared idList is then sent and cleared. IDs left
           ' over are sent after the loop.
           Dim break As Integer = 20
           Dim break2 As Integer = 20
           For i = 0 To Array.Count - 1
               Dim valueRowArray As Jayrock.Json.JsonArray = Array(i)
               OlId = valueRowArray(0)
               evdezaId = valueRowArray(1).trimend
               outlookItem = ModUtil.getMapiItem(OlId)
               Try
                   If (outlookItem IsNot Nothing) Then

                       ' An item counts as deleted only when its parent folder's Name equals
                       ' "Deleted Items" exactly.
                       If CType(outlookItem.Parent, Microsoft.Office.Interop.Outlook.Folder).Name = "Deleted Items" Then
                           If (evdezaFldId <> "0") Then
                               count = count + 1
                               idList = idList & evdezaId & ","
                               If count = break Then
                                   break = break + 20
                                   HttpReq.delEvdeza(idList)
                                   idList = ""
                               End If
                           End If
                       End If

                   Else
                       'the item is not present in outlook. so remove that ven in evdeza also
                       If (evdezaFldId <> "0") Then
                           idList = idList & evdezaId & ","
                           delCount = delCount + 1
                           If (delCount = break2) Then
                               break2 = break2 + 20
                               HttpReq.delEvdeza(idList)
                               idList = ""
                           End If
                       End If
                   End If
                   outlookItem = Nothing
               Catch ex As Exception
                   LogTheMessage("EvdezaCalendar.calEvent : Exception in getDeletedId method " & ex.Message, 0)
                   ' A failure on one row is kept in evdezaEveDelExp, and the loop continues with
                   ' the next row.
                   evdezaEveDelExp = evdezaEveDelExp & vbNewLine + vbNewLine & ex.ToString
               End Try
           Next

           If Not String.IsNullOrEmpty(idList) Then
               HttpReq.delEvdeza(idList)
           End If
           ' Returns the leftover list that was just sent, or an empty value when nothing was left
           ' over.
           Return idList
       Catch ex As Exception
           Throw ex
       End Try
   End Function


   ''' <summary>
   ''' Works like getDeletedIds, but rows carry a third column. Items found in "Deleted Items" send
   ''' that third value to the group delete request. Items missing from Outlook send the service ID
   ''' through delEvdeza.
   ''' </summary>
   Public Function getDeletedGroupIds(ByVal Array As Jayrock.Json.JsonArray, ByVal zohofldid As String) As String
       Dim delEvetArr As Jayrock.Json.JsonArray

       Dim i As Integer
       Dim OlId As String
       Dim idList As String
       Dim outlookItem As Microsoft.Office.Interop.Outlook.AppointmentItem
       Dim evdezaId As String
       Dim itemFldId As String
       Dim count As Integer = 0
       Dim delCount As Integer = 0
       Dim break As Integer = 20
       Dim break2 As Integer = 20
       ' A row that fails, for example one with fewer than three columns, is kept in
       ' EvdezaGroupEveDelExp, and the loop goes on.
       For i = 0 To Array.Count - 1
           Try
               delEvetArr = Array(i)
               OlId = delEvetArr(0).ToString.TrimEnd()
               evdezaId = delEvetArr(1).ToString.TrimEnd()
               itemFldId = delEvetArr(2)
               outlookItem = ModUtil.getMapiItem(OlId)

               If (outlookItem IsNot Nothing) Then

                   If CType(outlookItem.Parent, Microsoft.Office.Interop.Outlook.Folder).Name = "Deleted Items" Then
                       ' count rises for every row in Deleted Items, even when itemFldId is "0"
                       ' and no ID is added. A batch can therefore be sent with fewer than 20 IDs.
                       count = count + 1
                       'if itemFldId is 0, that means this event was synced in the conf folder
                       If (itemFldId <> "0") Then
                           idList = idList & itemFldId & ","
                           If (count = break) Then
                               break = break + 20
                               HttpReq.delGroupEventsInEvdeza(idList, zohofldid)
                               idList = ""
                           End If
                       End If
                   End If
               Else
                   'the item is not present in outlook. so remove that ven in evdeza also
                   If (itemFldId <> "0") Then
                       idList = idList & evdezaId & ","
                       delCount = delCount + 1
                       If (delCount = break2) Then
                           break2 = break2 + 20
                           HttpReq.delEvdeza(idList)
                           idList = ""
                       End If
                   End If

               End If
               outlookItem = Nothing

           Catch ex As Exception
               EvdezaGroupEveDelExp = EvdezaGroupEveDelExp & vbNewLine + vbNewLine & ex.ToString
           End Try
       Next
       ' Kept row errors are reported before the final leftover request is sent.
       If Not String.IsNullOrEmpty(EvdezaGroupEveDelExp) Then
           sendError(EvdezaGroupEveDelExp, "MS outlook events delete in evdeza")
           EvdezaGroupEveDelExp = ""
       End If
       If Not String.IsNullOrEmpty(idList) Then
           HttpReq.delGroupEventsInEvdeza(idList, zohofldid)
       End If
       getDeletedGroupIds = idList
   End Function

   ''' <summary>
   ''' Does for one group calendar what setSyncTime does overall. OlGroupSyncTime plus one second
   ''' and EvdezaGroupSyncTime go to the TABLE7 row whose CC7 equals the given service calendar ID.
   ''' </summary>
   Public Sub setFolderSyncTime(ByVal zohoid As String)
       Dim sqlInQuery As Object
       Dim OSyncTime2 As DateTime = ModUtil.OlGroupSyncTime.AddSeconds(1.0)
       Dim dbPath As String = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
       LogTheMessage("EvdezaCalendar.calEvent : OUTLOOK time " & OSyncTime2.ToString() & "evdeza time " & ModUtil.EvdezaGroupSyncTime, 0)
       sqlInQuery = "update TABLE7 set FF7='" & OSyncTime2.ToString & "',GG7='" & EscapeSql(ModUtil.EvdezaGroupSyncTime) & "' where CC7='" & EscapeSql(zohoid) & "'"
       Dim res As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlInQuery, True)
   End Sub

   ''' <summary>
   ''' Rebuilds one Outlook item as a calendar in OutlookGroupUser.ics with the given calendar ID,
   ''' event ID and UID, and sends it with AddGroupEventsToEvdezaNew. Timed events are always
   ''' written in UTC, and no VTIMEZONE block is added.
   ''' </summary>
   Public Function reAddGroupEvents(ByVal OlId As String, ByVal ZFldId As String, ByVal EvdezaId As String, ByVal OlFldId As String, ByVal UID As String) As Boolean
       'this function readd event in evdeza if deleted
       Dim zoneNameSeparator As String = "\) "
       Dim OutlookStr As Object
       ' getMapiItem runs outside the Try, so its failures reach the caller. A Nothing item throws
       ' inside the Try and is only logged.
       Dim item As Microsoft.Office.Interop.Outlook.AppointmentItem = ModUtil.getMapiItem(OlId)
       Dim EventId As String
       Dim recurrBool As Boolean = False

       Dim FileNo As Int16

       Try
           FileNo = FreeFile()
           ' FileMode.Create truncates the file. The whole calendar text is written in one Write,
           ' and both streams are closed before the file is read back.
           Using fs As FileStream = New FileStream(ModUtil.gsEvdezaUserFolder & "\" & "OutlookGroupUser.ics", FileMode.Create)
               Using sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.UTF8)
                   OutlookStr = "BEGIN:VCALENDAR"
                   OutlookStr = OutlookStr & vbNewLine & "X-WR-TIMEZONE:" & System.TimeZoneInfo.Local.DisplayName
                   OutlookStr = OutlookStr & vbNewLine & "BEGIN:VEVENT"
                   OutlookStr = OutlookStr & vbNewLine & "CALID:" & ZFldId
                   OutlookStr = OutlookStr & vbNewLine & "EVENTID:" & EvdezaId
                   If (item.AllDayEvent) Then
                       OutlookStr = OutlookStr & vbNewLine & "DTSTART;VALUE=DATE:" & cal.FormatICalDate(item.Start, False)
                       OutlookStr = OutlookStr & vbNewLine & "DTEND;VALUE=DATE:" & cal.FormatICalDate(item.End, True)

                   Else
                       OutlookStr = OutlookStr & vbNewLine & "DTSTART:" & cal.FormatICalDateTime(item.StartUTC)
                       OutlookStr = OutlookStr & vbNewLine & "DTEND:" & cal.FormatICalDateTime(item.EndUTC)
                   End If
                   If item.IsRecurring Then
                       OutlookStr = OutlookStr & vbNewLine & cal.gen_recur_eventOlItem(item, recurrBool)

                   End If

                   If IsDBNull(item.Location) = False And Len(item.Location) > 0 Then
                       OutlookStr = OutlookStr & vbNewLine & cal.wrapText("LOCATION:" & item.Location)
                   End If

                   If (item.ReminderSet = True) Then
                       OutlookStr = OutlookStr & vbNewLine & ("BEGIN:VALARM")
                       OutlookStr = OutlookStr & vbNewLine & "ACTION:DISPLAY"
                       OutlookStr = OutlookStr & vbNewLine & ("TRIGGER:-PT" & item.ReminderMinutesBeforeStart & "M")
                       OutlookStr = OutlookStr & vbNewLine & ("END:VALARM")
                   End If
                   OutlookStr = OutlookStr & vbNewLine & "IMPORTANT:" & item.Importance
                   OutlookStr = OutlookStr & vbNewLine & "CREATED:" & cal.FormatICalDateTime(item.CreationTime)

                   OutlookStr = OutlookStr & vbNewLine & "ORGANIZER;CN=" & item.Organizer
                   Dim recipients As Microsoft.Office.Interop.Outlook.Recipients
                   recipients = item.Recipients
                   If recipients.Count > 0 Then
                       For Each recipient As Microsoft.Office.Interop.Outlook.Recipient In recipients
                           OutlookStr = OutlookStr & vbNewLine & "ATTENDEE;CN=" & recipient.Name & ":MAILTO:" & recipient.Address
                       Next
                   End If
                   recipients = Nothing

                   OutlookStr = OutlookStr & vbNewLine & cal.wrapText("SUMMARY:" + cal.CreateCR(item.Subject))

                   If item.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olNormal Then
                       OutlookStr = OutlookStr & vbNewLine & "CLASS:PUBLIC"
                   ElseIf item.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential Then
                       OutlookStr = OutlookStr & vbNewLine & "CLASS:CONFIDENTIAL"
                   Else
                       OutlookStr = OutlookStr & vbNewLine & "CLASS:PRIVATE"
                   End If
                   Dim bodyText As Object
                   bodyText = getAppointmentBody(item)
                   If Len(bodyText) > 0 Then
                       OutlookStr = OutlookStr & vbNewLine & cal.wrapText("DESCRIPTION:" + cal.RemoveCR(bodyText))
                   End If
                   OutlookStr = OutlookStr & vbNewLine & "LAST-MODIFIED:" & cal.FormatICalDateTime(item.LastModificationTime)
                   OutlookStr = OutlookStr & vbNewLine & "UID:" & UID

                   OutlookStr = OutlookStr & vbNewLine & "END:VEVENT"
                   OutlookStr = OutlookStr & vbNewLine & "END:VCALENDAR"
                   sw.Write(OutlookStr)
                   OutlookStr = ""
               End Using
           End Using
           Dim response As Object = HttpReq.AddGroupEventsToEvdezaNew(File.ReadAllText(ModUtil.gsEvdezaUserFolder & "\" & "OutlookGroupUser.ics"), ModUtil.gEvdezaTicketId, ZFldId)
       Catch ex As UnauthorizedAccessException
           sendError(ex.ToString, "File Exception")
       Catch ex As Exception
           LogTheMessage("EvdezaCalendar.calEvent : Error in readding group events", 0)
       End Try
   End Function

   ''' <summary>
   ''' Builds a VTIMEZONE block for an Outlook zone. The offsets come from the zone name:
   ''' "(UTC+01:00) Amsterdam, Berlin" gives strTemp1(0) = "+01:00" and strTemp2 = {"+01", "00"}.
   ''' The transition rules come from the Windows zone with the same ID, for the current year. The
   ''' branch taken depends on whether that zone observes daylight time now, not on sDate or eDate.
   ''' </summary>
   Public Function getTimeZoneObj(ByVal sDate As DateTime, ByVal eDate As DateTime, ByVal appTimezone As Microsoft.Office.Interop.Outlook.TimeZone) As String

       Dim ltimezone As String = ""
       ' FindSystemTimeZoneById throws for an unknown ID. Only the middle branch below has its own
       ' Try, so this failure, and the name parsing below, reach the caller.
       Dim timeZoneObj As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(appTimezone.ID)
       Dim adjratingobj As System.TimeZoneInfo.AdjustmentRule() = timeZoneObj.GetAdjustmentRules()
       Dim startyear As Integer = sDate.Year
       Dim endYear As Integer = eDate.Year
       ' A name without "(UTC" leaves one element, so reading strTemp(1) throws. Integer.Parse
       ' reads the signed hour, so "+01" gives 1.
       Dim strTemp() As String = Regex.Split(appTimezone.Name, "\(UTC")
       Dim strTemp1() As String = Regex.Split(strTemp(1), "\)")
       Dim strTemp2() As String = Regex.Split(strTemp1(0), ":")
       Dim offsetHour As Integer = Integer.Parse(strTemp2(0))
       Dim day As String = ""

       Dim tmpoffsetHour As String
       Dim fromoffsetHour As String

       Dim newDateObj As DateTimeOffset = DateTime.SpecifyKind(CDate(sDate.ToString), DateTimeKind.Local)

       ' The daylight offset is taken to be the standard offset plus one hour, keeping the
       ' minutes. "+01:00" yields tmpoffsetHour "+02" and a daylight offset of "+0200".
       offsetHour = offsetHour + 1
       If offsetHour >= 0 Then
           ' Hours of zero or more are padded to two digits and given a plus sign: 2 becomes "+02"
           ' and 11 becomes "+11".
           If offsetHour < 10 Then
               tmpoffsetHour = "+0" & offsetHour

           Else
               tmpoffsetHour = "+" & offsetHour
           End If
       Else
           Dim myString As Object
           myString = Convert.ToString(offsetHour)
           If myString.Contains("-") Then
               Dim numbers() As String
               numbers = Regex.Split(myString, "-")

               If -(numbers(1) < 0 & numbers(1)) > -10 Then
                   tmpoffsetHour = "-0" & numbers(1)
               Else
                   tmpoffsetHour = offsetHour
               End If
           End If

       End If


       'this below peice code of vtimez one not confirmed with google prpfile
       If timeZoneObj.SupportsDaylightSavingTime Then
           ' Uses Now, not the event dates, to choose between this branch and the next. Both then
           ' read the adjustment rule for the current year.
           If timeZoneObj.IsDaylightSavingTime(Now) Then
               If Not adjratingobj.Length = 0 Then
                   Dim adjratingObj1 As TimeZoneInfo.AdjustmentRule = GetAdjustment(adjratingobj, Now.Year)
                   If adjratingObj1 Is Nothing Then
                       LogTheMessage("EvdezaCalendar.calEvent :    No adjustment rules available for this year.", 0)
                   Else

                       ltimezone = ltimezone & "BEGIN:VTIMEZONE" & vbNewLine

                       ' DAYLIGHT goes from the standard offset to the daylight one, "+0100" to
                       ' "+0200" for the example above. A fixed-date rule becomes an RRULE by
                       ' month and day with no DTSTART line. A floating rule goes through
                       ' DisplayTransitionInfo with the event's start year.
                       Dim transition1 As TimeZoneInfo.TransitionTime = adjratingObj1.DaylightTransitionStart
                       Dim zoneNameSeparator As String = "\) "
                       Dim TimeZnArray() As String = Regex.Split(appTimezone.Name, zoneNameSeparator)
                       ltimezone = ltimezone & "TZID:" & TimeZnArray(1) & vbNewLine
                       ltimezone = ltimezone & "BEGIN:DAYLIGHT" & vbNewLine

                       ltimezone = ltimezone & "TZOFFSETFROM:" & Regex.Replace(strTemp1(0), ":", "") & vbNewLine
                       ltimezone = ltimezone & "TZOFFSETTO:" & tmpoffsetHour & strTemp2(1) & vbNewLine

                       If transition1.IsFixedDateRule = True Then
                           ltimezone = ltimezone & "RRULE:FREQ=YEARLY;BYMONTH=" & transition1.Month & ";BYMONTHDAY=" & transition1.Day & vbNewLine
                       Else
                           ltimezone = ltimezone & DisplayTransitionInfo(transition1, sDate.Year) & vbNewLine
                       End If
                       ltimezone = ltimezone & "END:DAYLIGHT" & vbNewLine

                       Dim transition2 As TimeZoneInfo.TransitionTime = adjratingObj1.DaylightTransitionEnd
                       ltimezone = ltimezone & "BEGIN:STANDARD" & vbNewLine
                       ' Daylight time can end in an earlier month than it starts, when its period
                       ' spans the new year. In that case the end rule is read again for the
                       ' current year, and the STANDARD DTSTART uses the year after the event's
                       ' end year.
                       If transition2.Month < transition1.Month Then
                           transition2 = GetAdjustment(adjratingobj, Now.Year).DaylightTransitionEnd
                           endYear = endYear + 1
                       Else
                           LogTheMessage("EvdezaCalendar.calEvent : no adj obj", 0)
                       End If

                       ' STANDARD reverses the offsets, from daylight back to standard: "+0200" to
                       ' "+0100".
                       ltimezone = ltimezone & "TZOFFSETFROM:" & tmpoffsetHour & strTemp2(1) & vbNewLine
                       ltimezone = ltimezone & "TZOFFSETTO:" & Regex.Replace(strTemp1(0), ":", "") & vbNewLine
                       If transition2.IsFixedDateRule = True Then
                           ltimezone = ltimezone & "RRULE:FREQ=YEARLY;BYMONTH=" & transition2.Month & ";BYMONTHDAY=" & transition2.Day & vbNewLine
                       Else
                           ltimezone = ltimezone & DisplayTransitionInfo(transition2, endYear) & vbNewLine
                       End If
                       ltimezone = ltimezone & "END:STANDARD" & vbNewLine
                       ltimezone = ltimezone & "END:VTIMEZONE" & vbNewLine
                   End If
               End If
           Else
               LogTheMessage("EvdezaCalendar.calEvent : Timezone dont have daylight on this month " & appTimezone.Name & " Subject  ", 0)
               Try
                   If Not adjratingobj.Length = 0 Then
                       Dim adjratingObj1 As TimeZoneInfo.AdjustmentRule = GetAdjustment(adjratingobj, Now.Year)
                       ' When no rule covers the current year, a STANDARD-only block is written
                       ' with the same offset on both sides.
                       If adjratingObj1 Is Nothing Then
                           LogTheMessage("EvdezaCalendar.calEvent :    No adjustment rules available for this year-----.", 0)
                           ltimezone = ltimezone & "BEGIN:VTIMEZONE" & vbNewLine
                           Dim zoneNameSeparator As String = "\) "
                           Dim TimeZnArray() As String = Regex.Split(appTimezone.Name, zoneNameSeparator)
                           ltimezone = ltimezone & "TZID:" & TimeZnArray(1) & vbNewLine
                           ltimezone = ltimezone & "BEGIN:STANDARD" & vbNewLine
                           ltimezone = ltimezone & "TZOFFSETFROM:" & Regex.Replace(strTemp1(0), ":", "") & vbNewLine
                           ltimezone = ltimezone & "TZOFFSETTO:" & Regex.Replace(strTemp1(0), ":", "") & vbNewLine
                           ltimezone = ltimezone & "END:STANDARD" & vbNewLine
                           ltimezone = ltimezone & "END:VTIMEZONE"
                       Else
                           Dim transition1 As TimeZoneInfo.TransitionTime = adjratingObj1.DaylightTransitionStart
                           ltimezone = ltimezone & "BEGIN:VTIMEZONE" & vbNewLine
                           ' The zone has daylight time even while it is not in effect today, so
                           ' the block is the same as in the branch above: TZID, DAYLIGHT, STANDARD.
                           Dim TimeZnArray() As String = Regex.Split(appTimezone.Name, "\) ")
                           ltimezone = ltimezone & "TZID:" & TimeZnArray(1) & vbNewLine
                           ltimezone = ltimezone & "BEGIN:DAYLIGHT" & vbNewLine
                           ltimezone = ltimezone & "TZOFFSETFROM:" & Regex.Replace(strTemp1(0), ":", "") & vbNewLine
                           ltimezone = ltimezone & "TZOFFSETTO:" & tmpoffsetHour & strTemp2(1) & vbNewLine
                           If transition1.IsFixedDateRule = True Then
                               ltimezone = ltimezone & "RRULE:FREQ=YEARLY;BYMONTH=" & transition1.Month & ";BYMONTHDAY=" & transition1.Day & vbNewLine
                           Else
                               ltimezone = ltimezone & DisplayTransitionInfo(transition1, sDate.Year) & vbNewLine
                           End If
                           ltimezone = ltimezone & "END:DAYLIGHT" & vbNewLine

                           ltimezone = ltimezone & "BEGIN:STANDARD" & vbNewLine
                           Dim transition2 As TimeZoneInfo.TransitionTime = adjratingObj1.DaylightTransitionEnd
                           ' Here, in the case that spans the new year, the end transition is read
                           ' from next year's adjustment rule, and the end year again moves one
                           ' past the event's end.
                           If transition2.Month < transition1.Month Then
                               LogTheMessage("EvdezaCalendar.calEvent : getting end transiotion", 0)
                               transition2 = GetAdjustment(adjratingobj, Now.Year + 1).DaylightTransitionEnd

                               endYear = endYear + 1
                           End If
                           ltimezone = ltimezone & "TZOFFSETFROM:" & tmpoffsetHour & strTemp2(1) & vbNewLine
                           ltimezone = ltimezone & "TZOFFSETTO:" & Regex.Replace(strTemp1(0), ":", "") & vbNewLine

                           If transition2.IsFixedDateRule = True Then
                               ltimezone = ltimezone & "RRULE:FREQ=YEARLY;BYMONTH=" & transition2.Month & ";BYMONTHDAY=" & transition2.Day & vbNewLine
                           Else
                               ltimezone = ltimezone & DisplayTransitionInfo(transition2, endYear) & vbNewLine
                           End If
                           ltimezone = ltimezone & "END:STANDARD" & vbNewLine

                           ltimezone = ltimezone & "END:VTIMEZONE"
                       End If
                   End If
               Catch ex As Exception
                   ' Errors in this branch are only logged. Whatever was already appended to
                   ' ltimezone is returned as it stands.
                   LogTheMessage("EvdezaCalendar.calEvent : Exception in getTZ for ics cons " & ex.Source, 0)
                   LogTheMessage("EvdezaCalendar.calEvent : Exception in getTZ for ics cons " & ex.StackTrace, 0)
               End Try
           End If

       Else
           'the timer zone doesnt follow daylight saving's'
           ltimezone = ltimezone & "BEGIN:VTIMEZONE" & vbNewLine
           ' Zones without daylight saving get a STANDARD-only block. "(UTC+05:30) …" gives
           ' "+0530" for both TZOFFSETFROM and TZOFFSETTO.
           Dim zoneNameSeparator As String = "\) "
           Dim TimeZnArray() As String = Regex.Split(appTimezone.Name, zoneNameSeparator)
           ltimezone = ltimezone & "TZID:" & TimeZnArray(1) & vbNewLine

           ltimezone = ltimezone & "BEGIN:STANDARD" & vbNewLine
           ltimezone = ltimezone & "TZOFFSETFROM:" & Regex.Replace(strTemp1(0), ":", "") & vbNewLine
           ltimezone = ltimezone & "TZOFFSETTO:" & Regex.Replace(strTemp1(0), ":", "") & vbNewLine
           ltimezone = ltimezone & "END:STANDARD" & vbNewLine
           ltimezone = ltimezone & "END:VTIMEZONE"
       End If

       Return ltimezone
   End Function
   ''' <summary>
   ''' Returns the first rule whose start year is at most the given year and whose end year is at
   ''' least that year, comparing years only. Returns Nothing when no rule matches or the array is
   ''' empty.
   ''' </summary>
   Private Function GetAdjustment(ByVal adjustments() As TimeZoneInfo.AdjustmentRule, ByVal year As Integer) As TimeZoneInfo.AdjustmentRule
       For Each adjustment As TimeZoneInfo.AdjustmentRule In adjustments
           If adjustment.DateStart.Year <= year And adjustment.DateEnd.Year >= year Then
               Return adjustment
           End If
       Next
       Return Nothing
   End Function

   ''' <summary>
   ''' Turns a floating transition, such as the second Sunday of March at 02:00, into a DTSTART for
   ''' the given year plus a yearly RRULE. Week follows TimeZoneInfo, where 5 means the last such
   ''' weekday of the month.
   ''' </summary>
   Private Function DisplayTransitionInfo(ByVal transition As TimeZoneInfo.TransitionTime, ByVal year As Integer) As String
       Dim ltimezone As String = ""
       Static calendarLocal As System.Globalization.Calendar = System.Globalization.CultureInfo.CurrentCulture.Calendar
       ' The week's slot starts on day Week*7-6: day 8 for week 2 and day 29 for week 5. The
       ' transition day is the first wanted weekday on or after that day.
       Dim firstDayOfMonth As Integer = ((transition.Week * 7) - 6)
       Dim dayOfWeekOfFirstDayOfMonth As Integer = calendarLocal.GetDayOfWeek(New DateTime(year, transition.Month, 1))
       Dim dayOfWeekOfTransition As Integer = CType(transition.DayOfWeek, Integer)
       Dim transitionDay As Integer
       Dim useFourthOccurrence As Boolean = False
       ' For March 2024 and the second Sunday: March 1 is a Friday (5) and Sunday is 0. Since 5 >
       ' 0, the day is 8 + (7 - 5) + 0 = 10.
       If dayOfWeekOfFirstDayOfMonth <= dayOfWeekOfTransition Then
           transitionDay = firstDayOfMonth + (dayOfWeekOfTransition - dayOfWeekOfFirstDayOfMonth)
       Else
           transitionDay = firstDayOfMonth + ((7 - dayOfWeekOfFirstDayOfMonth) + dayOfWeekOfTransition)
       End If
       'Check to see if the day number calculated is actually too high
       Dim daysInMonth As Integer = calendarLocal.GetDaysInMonth(year, transition.Month)
       ' Week 5 can run past the end of the month. For the last Sunday of October 2024, which
       ' starts on a Tuesday (2), 29 + 5 = 34 > 31, so the day steps back a week to 27.
       If transitionDay > daysInMonth Then

           transitionDay = transitionDay - 7
       End If

       ' Pads month, day, hour and minute to two digits, giving for example
       ' "DTSTART:20240310T020000". Seconds are always 00.
       ltimezone = "DTSTART:" & year & IIf(transition.Month < 10, "0" + CStr(transition.Month), transition.Month) & IIf(transitionDay < 10, "0" + CStr(transitionDay), transitionDay) & "T" & IIf(transition.TimeOfDay.Hour < 10, "0" + CStr(transition.TimeOfDay.Hour), transition.TimeOfDay.Hour) & IIf(transition.TimeOfDay.Minute < 10, "0" + CStr(transition.TimeOfDay.Minute), transition.TimeOfDay.Minute) & "00" & vbNewLine

       ltimezone = ltimezone & "RRULE:FREQ=YEARLY;BYMONTH=" & transition.Month
       ltimezone = ltimezone & ";BYDAY="

       Dim val As Object
       val = getWeekNo(year, transition.Month, transition.Day)
       ' getWeekNo returns 4 or 5 for months of 28, 30 and 31 days. When that result is not above
       ' Week, BYDAY gets -1, meaning the last one; otherwise it gets the Week number. So Week 5
       ' yields "-1SU;" and Week 2 yields "2SU;". The RRULE keeps a trailing semicolon.
       If val = transition.Week Or val < transition.Week Then
           ltimezone = ltimezone & -1

       Else
           ltimezone = ltimezone & transition.Week
       End If

       If transition.DayOfWeek = DayOfWeek.Sunday Then
           ltimezone = ltimezone & "SU;"

       ElseIf transition.DayOfWeek = DayOfWeek.Saturday Then
           ltimezone = ltimezone & "SA;"

       ElseIf transition.DayOfWeek = DayOfWeek.Monday Then
           ltimezone = ltimezone & "MO;"

       ElseIf transition.DayOfWeek = DayOfWeek.Tuesday Then
           ltimezone = ltimezone & "TU;"
       ElseIf transition.DayOfWeek = DayOfWeek.Wednesday Then
           ltimezone = ltimezone & "WE;"

       ElseIf transition.DayOfWeek = DayOfWeek.Thursday Then
           ltimezone = ltimezone & "TH;"


       ElseIf transition.DayOfWeek = DayOfWeek.Friday Then
           ltimezone = ltimezone & "FR;"

       End If
       Return ltimezone
   End Function

   ''' <summary>
   ''' Tells whether a weekday, given as 0 for Sunday through 6 for Saturday, occurs five times in
   ''' the month: 5 when it does and 4 otherwise. The weekdays of days 29 to 31 are the first day's
   ''' weekday and the next one or two, wrapping from 6 to 0.
   ''' </summary>
   Public Function getWeekNo(ByVal year As Integer, ByVal month As Integer, ByVal transitionDay As Integer)
       Static calendarLocal As System.Globalization.Calendar = System.Globalization.CultureInfo.CurrentCulture.Calendar
       Dim firstDayOfMonth As Integer = calendarLocal.GetDayOfWeek(New DateTime(year, month, 1))
       Dim dayNoOfLastDay As Integer = calendarLocal.GetDaysInMonth(year, month)
       Dim xx As Integer
       Dim yy As Integer
       Dim zz As Integer


       ' A 28-day month holds every weekday exactly four times.
       If dayNoOfLastDay = 28 Then
           Return 4
       Else
           ' In a 30-day month, days 29 and 30 fall on the first day's weekday and the next one. A
           ' Saturday start wraps the second of these to Sunday, 0.
           If dayNoOfLastDay = 30 Then
               If firstDayOfMonth + 1 = 7 Then
                   yy = 0
                   If (transitionDay = firstDayOfMonth Or transitionDay = yy) Then
                       Return 5
                   Else
                       Return 4

                   End If
               Else
                   yy = firstDayOfMonth + 1
                   If (transitionDay = firstDayOfMonth Or transitionDay = yy) Then
                       Return 5
                   Else
                       Return 4
                   End If
               End If

           Else
               ' For October 2024, 31 days starting on a Tuesday (2), weekdays 2, 3 and 4 return 5
               ' and Sunday (0) returns 4.
               If dayNoOfLastDay = 31 Then


                   xx = firstDayOfMonth + 1
                   If xx = 7 Then
                       yy = 0
                       zz = 1
                       If (transitionDay = firstDayOfMonth Or transitionDay = yy Or transitionDay = zz) Then
                           Return 5
                       Else
                           Return 4
                       End If
                   Else
                       yy = xx
                       If xx + 1 = 7 Then
                           zz = 0
                           If (transitionDay = firstDayOfMonth Or transitionDay = yy Or transitionDay = zz) Then
                               Return 5
                           Else
                               Return 4
                           End If
                       Else
                           zz = xx + 1
                           If zz = 7 Then
                               zz = 1
                               If (transitionDay = firstDayOfMonth Or transitionDay = yy Or transitionDay = zz) Then
                                   Return 5
                               Else
                                   Return 4
                               End If
                           Else
                               If (transitionDay = firstDayOfMonth Or transitionDay = yy Or transitionDay = zz) Then
                                   Return 5
                               Else
                                   Return 4
                               End If
                           End If
                       End If
                   End If


               End If
           End If
       End If


   End Function

   ''' <summary>
   ''' Asks the service which calendars were emptied since EvdezaSyncTime. The answer is a JSON
   ''' object keyed by service calendar ID. For the default calendar, every mapped item of the
   ''' default Outlook folder is deleted. For other calendars, the Outlook folders linked to them
   ''' in TABLE7 (BB7 for calendar CC7) are cleared the same way. Only items with a TABLE2 row are
   ''' touched, so items never synced stay. There is no Try, so an answer that is not a JSON object
   ''' makes the cast throw to the caller.
   ''' </summary>
   Public Function emptiedEvdezaCal()
       ' Runs only when the login flag is set. Otherwise the method does nothing.
       If ModUtil.gsLoginSuccess Then
           LogTheMessage("EvdezaCalendar.calEvent : Deleting Event in Outlook emptied calendar of evdeza ...", 0)
           Dim OlFldr As Microsoft.Office.Interop.Outlook.MAPIFolder
           Dim EmptyObj As IDictionary
           ' The request carries EvdezaSyncTime as lastSyncTime and the ticket as authtoken.
           Dim res As String = HttpReq.urlAccess(ModUtil.CAL_SERVER & "/outlook/api/private/getAllCalendarEmptyTime?", "lastSyncTime=" & ModUtil.EvdezaSyncTime & "&authtoken=" & ModUtil.gEvdezaTicketId, True)
           Dim idditr As IEnumerator
           Dim key As Object
           EmptyObj = Jayrock.Json.Conversion.JsonConvert.Import(res)
           Dim cnt As Integer = EmptyObj.Count
           Dim fldrId As String
           Dim fldrevt As JsonObject
           Dim dbPath As Object
           Dim rs As Jayrock.Json.JsonArray
           Dim i2 As Integer
           Dim OlDelId As String
           dbPath = ModUtil.gsEvdezaUserFolder & "\" & "data.zip"
           If cnt > 0 Then
               idditr = EmptyObj.Keys.GetEnumerator()
               ' Each key is a service calendar ID, and each value is an object with an EMPTY_TIME
               ' entry, which is read here as text.
               While idditr.MoveNext()
                   key = idditr.Current
                   fldrevt = EmptyObj(key)
                   fldrId = key.ToString()
                   Dim evdezaBeforeTime As String = fldrevt("EMPTY_TIME").ToString
                   Dim i As Integer
                   If ModUtil.EvdezaFldrId = fldrId Then

                       OlFldr = ModUtil.getMapiFolder(OlFldr)
                       Dim sqlQuery As String = "select AA2 from TABLE2 where CC2='" & EscapeSql(OlFldr.EntryID) & "'"
                       rs = Database.ReadData(dbPath, sqlQuery, True)
                       Dim rsCnt As Integer = rs.Count

                       If rsCnt > 0 Then
                           ' rs is read before any deletion, so DelOL removing TABLE2 rows does
                           ' not disturb this loop. Rows whose Outlook item no longer exists are
                           ' skipped and keep their row.
                           For i = 0 To rsCnt - 1
                               OlDelId = (rs(i))(0)
                               Dim IitmToBeDeleted As Microsoft.Office.Interop.Outlook.AppointmentItem = ModUtil.getMapiItem(OlDelId)
                               If IitmToBeDeleted IsNot Nothing Then
                                   ' and delete the item in the db for this outlook id.
                                   DelOL(IitmToBeDeleted.EntryID)
                               End If
                           Next
                       End If
                   Else
                       ' One service calendar can have several TABLE7 rows. Each BB7 value is an
                       ' Outlook folder EntryID, matched against CC2 of TABLE2.
                       Dim sqlQuery As String = "select BB7 from TABLE7 where CC7='" & EscapeSql(fldrId) & "'"
                       Dim rScop As Jayrock.Json.JsonArray = Database.ReadData(dbPath, sqlQuery, True)
                       Dim scopCnt As Integer = rScop.Count
                       If scopCnt > 0 Then
                           For i = 0 To scopCnt - 1
                               Dim OlFolder As String = (rScop(i))(0)
                               Dim sqlQuery1 As String = "select AA2 from TABLE2 where CC2='" & EscapeSql(OlFolder) & "'"
                               rs = Database.ReadData(dbPath, sqlQuery1, True)
                               Dim rsCnt As Integer = rs.Count

                               If rsCnt > 0 Then
                                   For i2 = 0 To rsCnt - 1
                                       OlDelId = (rs(i2))(0)
                                       Dim IitmToBeDeleted As Microsoft.Office.Interop.Outlook.AppointmentItem = ModUtil.getMapiItem(OlDelId)
                                       If IitmToBeDeleted IsNot Nothing Then
                                           ' and delete the item in the db for this outlook id.
                                           DelOL(IitmToBeDeleted.EntryID)
                                       End If
                                   Next
                               End If
                           Next
                       End If
                   End If
               End While
           End If
       End If
   End Function

   'Doubles single quotes so a value can stand inside a quoted SQL literal
   Private Function EscapeSql(ByVal value As String) As String
       ' Nothing is returned as it is, and concatenation then treats it as empty text. O'Brien
       ' becomes O''Brien, which SQL reads back as O'Brien.
       If value Is Nothing Then
           Return value
       End If
       Return value.Replace("'", "''")
   End Function


#End Region
End Module
