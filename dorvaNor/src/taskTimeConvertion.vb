Imports System
Imports System.Threading
Imports System.Collections.Generic
Imports Jayrock.Json
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions

Public Class taskTimeConvertion
    ''' <summary>
    ''' Kernel32 fills the structure passed by reference and returns one of the TIME_ZONE_ID_* codes
    ''' below, which tells whether standard time, daylight time or no daylight rule is in force, or
    ''' -1 on failure.
    ''' </summary>
    Private Declare Function GetTimeZoneInformation Lib "kernel32" Alias "GetTimeZoneInformation" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer
    Private Const TIME_ZONE_ID_INVALID As Integer = -1
    Private Const TIME_ZONE_ID_STANDARD As Integer = 1
    Private Const TIME_ZONE_ID_UNKNOWN As Integer = 0
    Private Const TIME_ZONE_ID_DAYLIGHT As Integer = 2

    ''' <summary>
    ''' Mirrors the Win32 SYSTEMTIME layout field for field: eight 16-bit values in this order, so
    ''' the marshalled structure lines up with what kernel32 writes.
    ''' </summary>
    Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    ''' <summary>
    ''' Mirrors the Win32 TIME_ZONE_INFORMATION layout; Bias is in minutes, with UTC equal to local
    ''' time plus Bias, and StandardBias and DaylightBias are added to it in their seasons.
    ''' </summary>
    Private Structure TIME_ZONE_INFORMATION

        Public Bias As Integer

        ''' <summary>
        ''' VBFixedArray(63) declares 64 bytes, the size of the Win32 name field of 32 UTF-16
        ''' characters.
        ''' </summary>
        <VBFixedArray(63)> _
        Public StandardName() As Byte
        Public StandardDate As SYSTEMTIME
        Public StandardBias As Integer

        <VBFixedArray(63)> _
        Public DaylightName() As Byte

        Public DaylightDate As SYSTEMTIME
        Public DaylightBias As Integer
        ''' <summary>
        ''' Array fields of a structure start as Nothing, so this must run before the structure is
        ''' passed to GetTimeZoneInformation; each ReDim(63) gives the 64 bytes the layout needs.
        ''' </summary>
        Public Sub Initialize()
            ReDim StandardName(63)
            ReDim DaylightName(63)
        End Sub
    End Structure


    ''' <summary>
    ''' Builds yyyymmdd text from the year, month and day parts, e.g. 5 March 2025 gives "2025"
    ''' &amp; "03" &amp; "05" = "20250305"; both branches do the same steps, so eDay True or False
    ''' gives the same text, and the time of day is dropped.
    ''' </summary>
    Public Function FormatICalDate(ByRef thedate As Date, Optional ByRef eDay As Boolean = False) As String
        Dim retstr As String = ""
        Dim cYear As String, cMonth As String
        Dim wdNum As Short
        If eDay Then
            ' The FirstDayOfWeek and FirstWeekOfYear arguments only affect week-based parts, so
            ' they have no effect on the year, month and day taken here.
            cYear = DatePart(DateInterval.Year, thedate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            wdNum = DatePart(DateInterval.Month, thedate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            cMonth = mypad(wdNum)
            wdNum = DatePart(DateInterval.Day, thedate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            retstr = cYear & cMonth & mypad(wdNum)
        Else
            cYear = DatePart(DateInterval.Year, thedate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            wdNum = DatePart(DateInterval.Month, thedate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            cMonth = mypad(wdNum)
            wdNum = DatePart(DateInterval.Day, thedate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            retstr = cYear & cMonth & mypad(wdNum)
        End If
        FormatICalDate = retstr
    End Function
    ''' <summary>
    ''' Left-pads to two digits: 7 formats as "7" and becomes "07", while 12 stays "12";
    ''' FormatNumber with 0 decimals drops any fraction, and the callers here only pass months and
    ''' days, so no digit grouping appears.
    ''' </summary>
    Public Function mypad(ByRef thenum As Short) As String
        Dim tmpstr As String = FormatNumber(thenum, 0)
        If Len(tmpstr) < 2 Then
            tmpstr = "0" & tmpstr
        End If
        mypad = tmpstr
    End Function

    ''' <summary>
    ''' Sets the module-wide Outlook application, user data path, ticket and server URL before
    ''' anything else, because every helper below reads these globals rather than taking them as
    ''' arguments; SetUsertaskvalue then runs before the sync itself.
    ''' </summary>
    Public Function tasktriggerfn(ByVal app As Microsoft.Office.Interop.Outlook.Application, ByVal zticket As String, ByVal upath As String, ByVal serverurl As String) As JsonObject
        Dim userjsonobj As New JsonObject
        golApp = app
        bGetRegUserPath = upath
        LogTheMessage("Task Sync Started....")
        gEvdezaTicketId = zticket
        BIZ_SERVERURL = serverurl
        Call SetUsertaskvalue()
        tasktriggerfn = mainFunction()
    End Function
    ''' <summary>
    ''' Runs one full sync in a fixed order: deletions seen on the server, the Outlook folder list,
    ''' deletions seen in Outlook, the server folder list, folder mapping, folder creation and
    ''' renaming, then task deletions and task transfer; the returned object carries the four
    ''' counters, or Nothing if an exception was shown in message boxes.
    ''' </summary>
    Public Function mainFunction() As JsonObject
        Try
            ' The four counters start at zero on every run, so the returned object only reflects
            ' this sync.
            taskDetJsonObj.Put("TOT", 0)
            taskDetJsonObj.Put("TZT", 0)
            taskDetJsonObj.Put("AOT", 0)
            taskDetJsonObj.Put("AZT", 0)
            Dim i, k As Integer
            Dim folders As String, zfolders As String
            LogTheMessage("Main Function called")

            ' The deletion checks come before the mapping steps because they remove TABLE14 rows,
            ' and the mapping decides which folders are new by looking for TABLE14 rows.
            Call cleanUp()
            Call GetDeletedzhtaskFolders()
            folders = GetOlICSTasksfolder() 'Get the folder from outlook
            Call GetDeletedOutltaskFolders()


            zfolders = Gettaskfolderfromzoho() 'Get the folders from evdeza

            ' Outlook folders with a TABLE14 row go to the mapped list and the rest are queued for
            ' creation on the server; the next call does the same for server folders, queueing
            ' unknown ones for creation in Outlook.
            Call mapOutlooktaskfolders(folders) 'map the outlook tasks folder (folder which has same entry id)
            Call mapZohotaskfolders(zfolders)   'map the evdeza tasks folder (folder which has same cat id)
            '*************** Folder Sync between Outlook and Evdeza started -  Finished folder mapping properly ***************
            Call addtaskfolder() 'Add the task folder to evdeza.
            Call getaddedzohotaskFolder() ' add the evdeza catname and in TABLE15 & used to compare the evdeza name with outlookname... 19 march.
            Chktask = False
            ' Chktask is True only when the first-sync check answers "0".
            If Tasks.chkforfirsttaskSync("0") = "0" Then
                Chktask = True
            End If
            ' The current sync times are copied before any task is moved.
            TmpOltaskSyncTime = OltaskSyncTime
            TmpZohotaskSyncTime = ZohotaskSyncTime

            Call getDeletedOltasks()
            Call getDeletedZohotasks()
            '***************Task Sync between Outlook and Evdeza started.. Getting task from Outlook with the folder ***********
            'Get the tasks from ICS
            Dim addicstaskresult As String = Tasks.listtasksbyfolder()
            NoTasktoadd = True
            ' "False" and an empty string both skip the detail fetch; only "False" goes to the
            ' Else branch, so an empty list is still handed to the upload step.
            If addicstaskresult <> "False" And addicstaskresult <> "" Then
                addicstaskresult = Tasks.gettasksICS(addicstaskresult)
            End If
            Call GetTasksfromzoho()
            '*************** Task SYnc between Outlook and Evdeza Started - Listing all the tasks need to sync and Call the function addtaksEVDEZA ***************
            If addicstaskresult <> "False" Then
                Call Tasks.addtaskstozoho(addicstaskresult)
            Else
                ' With nothing to upload, the upload is marked as done so the completion step can
                ' proceed.
                NoTasktoadd = False
                HTTPAddtaskBool = True
            End If
            Call Tasks.CompleteTasksSync()
            Return taskDetJsonObj
        Catch ex As System.Exception
            MsgBox("Main function error " & ex.Source)
            MsgBox("Main function error " & ex.StackTrace)
            MsgBox("Main function error " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Each TABLE14 row pairs a folder name (AA14), an Outlook folder EntryID (BB14) and a server
    ''' category id (CC14), as the inserts elsewhere in this class write them; a row whose category
    ''' the server reports as gone while the Outlook folder still exists offers to delete the
    ''' Outlook folder.
    ''' </summary>
    Public Sub GetDeletedzhtaskFolders()

        'Select the folder
        LogTheMessage("Getting Deleted Task folders from evdeza")
        Dim tasksqldbpath As String = bGetRegUserPath & "\data.zip"
        Dim IsZhFolderExist, IsOutlookFolderExist As String
        Dim a As Integer
        Dim checkresults As JsonArray
        Dim results As JsonArray = CType(ReadData(tasksqldbpath, "select CC14,AA14,BB14 from TABLE14", True), JsonArray)
        Dim rowCount As Long = results.Count
        If rowCount > 0 Then
            For a = 0 To rowCount - 1
                checkresults = results.Item(a)
                ' Because the column order of this select is CC14, AA14, BB14, index 0 is the
                ' server id, 1 the name and 2 the Outlook EntryID.
                IsZhFolderExist = isZhtaskfolderExist(checkresults(0))
                IsOutlookFolderExist = Me.IsoutlooktaskFolderexist(checkresults(2))
                If Trim(IsZhFolderExist) = "false" Then
                    If Trim(IsOutlookFolderExist) <> "false" Then
                        ' Any answer other than No deletes the Outlook folder through its EntryID.
                        If MsgBox(" '" & checkresults(1) & "'  Folder has been deleted in evdeza.Do you want to delete it in Outlook too?", MsgBoxStyle.YesNo) <> MsgBoxResult.No Then
                            golApp.Application.GetNamespace("MAPI").GetFolderFromID(checkresults(2)).Delete()
                        End If

                        ' The TABLE14 and TABLE15 rows are removed whatever the answer, so a kept
                        ' Outlook folder has no row left and the Outlook-side mapping treats it as
                        ' new, sending it to the server again.
                        Dim delfoldersinsqldb As JsonArray = CType(ReadData(tasksqldbpath, "delete FROM TABLE14 where CC14='" & escape(CStr(checkresults(0))) & "'", True), JsonArray)
                        Dim delutlfoldersinsqldb As JsonArray = CType(ReadData(tasksqldbpath, "delete FROM TABLE15 where BB15='" & escape(CStr(checkresults(0))) & "'", True), JsonArray)
                    End If

                ElseIf Trim(IsZhFolderExist) = "-1" Then

                End If
            Next a
        End If
    End Sub
    ''' <summary>
    ''' Returns the server's reply with line breaks removed, e.g. "false" or "-1"; when the request
    ''' raises an error, the result is also "false", the same as a reply saying the category is
    ''' missing.
    ''' </summary>
    Public Function isZhtaskfolderExist(ByVal catId As String) As String
        On Error GoTo ErrorHandler
        LogTheMessage("Is zohotaskfolderexist is called")
        isZhtaskfolderExist = Replace(urlAccess(BIZ_SERVERURL & "/tasks/SyncOutlookTasks?", "action=isCategoryIdExist&catId=" & catId & "&ticket=" & gEvdezaTicketId & "", True), vbNewLine, "")
        Exit Function
ErrorHandler:
        LogTheMessage("Error in Isfolderexist :" & Err.Description)
        isZhtaskfolderExist = "false"
    End Function

    ''' <summary>
    ''' Returns the text "true" or "false" rather than a Boolean, to match how callers compare it;
    ''' "false" is also returned when the folder list is empty or any error occurs.
    ''' </summary>
    Public Function IsoutlooktaskFolderexist(ByVal outlookid As String) As String
        'Select the folder
        LogTheMessage("IsoutlooktaskFolderexist  called")
        On Error GoTo ErrorHandler
        Dim globalFolder As Object, outlookfolders As String, arrchlength As Integer
        Dim a As Integer, arresult() As String, fldresults() As String, b As Integer
        globalFolder = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        ' The folder list is comma-separated pieces, each split on "#" with the EntryID first.
        outlookfolders = FindCal(globalFolder.Folders)

        If outlookfolders <> "" Then
            arresult = Split(outlookfolders, ",")
            arrchlength = UBound(arresult)
            ' The loop reads split pieces 0 to UBound-1, so the piece after the last comma is not
            ' read; for "a#x,b#y," that is three pieces, of which "a#x" and "b#y" are checked.
            For a = 0 To arrchlength - 1
                fldresults = Split(arresult(a), "#")
                ' For a two-part "id#name" piece, UBound is 1, so this inner loop runs once per
                ' piece.
                For b = 0 To UBound(fldresults) - 1
                    If fldresults(0) = outlookid Then
                        IsoutlooktaskFolderexist = "true"
                        Exit Function
                    Else
                        IsoutlooktaskFolderexist = "false"
                    End If
                Next b
            Next a
        Else
            IsoutlooktaskFolderexist = "false"
        End If
        Exit Function
ErrorHandler:
        LogTheMessage("Error in Isoutlookfolderexist :" & Err.Description)
        IsoutlooktaskFolderexist = "false"
    End Function
    ''' <summary>
    ''' The subfolders under the default Tasks folder are listed, and the same text is kept in
    ''' alltask_folders for later steps.
    ''' </summary>
    Public Function GetOlICSTasksfolder()
        Dim globalFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        'Select the folder
        globalFolder = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        LogTheMessage("Getting Outlook folders")
        GetOlICSTasksfolder = FindCal(globalFolder.Folders)
        alltask_folders = GetOlICSTasksfolder
    End Function
    ''' <summary>
    ''' Handles TABLE14 rows whose Outlook folder is gone while the server category still exists;
    ''' Yes removes the folder's tasks and the category on the server, and No records the category
    ''' so the later mapping can recreate the folder in Outlook.
    ''' </summary>
    Public Sub GetDeletedOutltaskFolders()
        LogTheMessage("Getting deleted folders from outlook")

        ' Starts with two empty slots and grows by one per recorded folder; entries are filled
        ' from index 0 up through delcount, so slots beyond the last recorded folder stay empty.
        getdeletedOltask_folders = New FolderDetails(1) {}
        chkfoldertasks = "false"
        Dim tasksqldbpath As String = bGetRegUserPath & "\data.zip"
        Dim IsZhFolderExist, IsOutlookFolderExist As String
        Dim a, b, c As Integer
        Dim delcount As Integer
        ' The column order here is BB14, AA14, CC14, so index 0 is the Outlook EntryID, 1 the name
        ' and 2 the server id, the reverse of the earlier deletion check.
        Dim results As JsonArray = CType(ReadData(tasksqldbpath, "select BB14,AA14,CC14 from TABLE14", True), JsonArray)
        Dim rowCount As Long = results.Count
        Dim checkresults As JsonArray
        Dim arresult() As String, arrchlength As Integer, folds() As String
        If rowCount > 0 Then
            For b = 0 To rowCount - 1
                checkresults = results.Item(b)
                IsOutlookFolderExist = IsoutlooktaskFolderexist(checkresults(0))
                IsZhFolderExist = isZhtaskfolderExist(checkresults(2))

                If IsOutlookFolderExist = "false" Then
                    If IsZhFolderExist <> "false" Then
                        a = MsgBox(" '" & checkresults(1) & "'  Folder has been deleted in outlook.Do you want to delete it in evdeza too?", MsgBoxStyle.YesNo)
                        If a <> MsgBoxResult.No Then
                            ' The folder is opened by its EntryID even though the existence check
                            ' did not find it under Tasks, so that its tasks and its subfolders'
                            ' tasks can be deleted on the server first.
                            Dim fold As Microsoft.Office.Interop.Outlook.MAPIFolder = golApp.Application.GetNamespace("MAPI").GetFolderFromID(checkresults(0))
                            Call gettasksfromdeletedFlr(checkresults(0))
                            arresult = Split(FindCal(fold.Folders), ",")
                            arrchlength = UBound(arresult)
                            ' Each subfolder found under the deleted folder has its tasks sent for
                            ' server deletion as well, using the first "#" part as its EntryID.
                            For a = 0 To arrchlength - 1
                                folds = Split(arresult(a), "#")
                                For c = 0 To UBound(folds) - 1
                                    Call gettasksfromdeletedFlr(folds(0))
                                Next c
                            Next a


                            ' The category is deleted on the server after its tasks, and its
                            ' TABLE15 name row goes with it.
                            Dim result As String = deletetaskfolderinzoho(checkresults(2))

                            ReadData(tasksqldbpath, "delete FROM TABLE15 where BB15='" & escape(CStr(checkresults(2))) & "'", False)
                        Else
                            ' When the server copy is kept, its id and name are recorded here;
                            ' because its TABLE14 row is removed below, the server mapping later
                            ' finds no row for this category and queues it for creation in
                            ' Outlook, where the new folder is matched against this list.
                            chkfoldertasks = "true"

                            ReDim Preserve getdeletedOltask_folders(UBound(getdeletedOltask_folders) + 1)
                            getdeletedOltask_folders(delcount).id = checkresults(2)
                            getdeletedOltask_folders(delcount).name = checkresults(1)
                            delcount = delcount + 1

                            ' TABLE17 rows tied to the vanished Outlook folder are dropped.
                            Dim delfoldersinsqldb As JsonArray = CType(ReadData(tasksqldbpath, "delete from TABLE17  where CC17== '" & checkresults(0) & "' ", True), JsonArray)
                        End If
                        ' Runs after both answers, so the TABLE14 row always goes once the user
                        ' has been asked.
                        Dim delzhfoldersinsqldb As JsonArray = CType(ReadData(tasksqldbpath, "delete from TABLE14  where BB14== '" & checkresults(0) & "' ", True), JsonArray)
                    End If
                End If
            Next b
        End If
    End Sub
    ''' <summary>
    ''' Sends the delete request for one category and returns the server reply unchanged.
    ''' </summary>
    Public Function deletetaskfolderinzoho(ByVal EvdezaId As String)
        deletetaskfolderinzoho = urlAccess(BIZ_SERVERURL & "/tasks/SyncOutlookTasks?", "action=deleteTaskCategory&catId=" & EvdezaId & "&ticket=" & gEvdezaTicketId & "", True)
    End Function
    ''' <summary>
    ''' Returns the raw server list of categories, which the callers split into "id#name" pieces.
    ''' </summary>
    Public Function Gettaskfolderfromzoho()
        Dim taskRes As String = urlAccess(BIZ_SERVERURL & "/tasks/SyncOutlookTasks?", "action=getTaskCategories&ticket=" & gEvdezaTicketId & "", True)
        LogTheMessage("Getting task folder from evdeza  : " & taskRes)
        Gettaskfolderfromzoho = taskRes
    End Function
    ''' <summary>
    ''' Splits Outlook folders into mapped ones, meaning those with a TABLE14 row for their EntryID,
    ''' and new ones to add to the server.
    ''' </summary>
    Public Sub mapOutlooktaskfolders(ByVal outlookfolder As String)
        On Error GoTo ErrorHandler
        Dim tasksqldbpath As String = bGetRegUserPath & "\data.zip"
        Dim dbresults, resultcatid As String, arresult() As String, fldresults() As String
        Dim i As Integer = 0, m As Integer, j As Integer = 0, k As Integer = 0
        ' Both lists start with one empty slot, and each new entry first grows the array and then
        ' fills the previous last slot; after n entries UBound is n with slots 0 to n-1 filled,
        ' which is why every reader loops to UBound-1.
        addtozohotask_Folders = New FolderDetails(0) {}
        Outlooktask_folders = New FolderDetails(0) {}
        LogTheMessage("Mapping Outlook Folders")
        arresult = Split(outlookfolder, ",")
        For i = 0 To UBound(arresult) - 1
            fldresults = Split(arresult(i), "#")
            For m = 0 To UBound(fldresults) - 1
                resultcatid = checkOLtaskexistindb(fldresults(0), fldresults(1))
                ' The count of matching rows comes back as a Long; any count other than 0 means
                ' mapped.
                If resultcatid = 0 Then
                    ReDim Preserve addtozohotask_Folders(UBound(addtozohotask_Folders) + 1)
                    addtozohotask_Folders(j).id = fldresults(0)
                    addtozohotask_Folders(j).name = fldresults(1)
                    j = j + 1
                Else
                    ReDim Preserve Outlooktask_folders(UBound(Outlooktask_folders) + 1)
                    Outlooktask_folders(k).id = fldresults(0)
                    Outlooktask_folders(k).name = fldresults(1)
                    k = k + 1
                End If
            Next m
        Next i
        Exit Sub
ErrorHandler:
        LogTheMessage("map outlook task folders error" & Err.Description)
        ' A failing piece is logged and the loop moves on to the next statement, so one bad entry
        ' does not stop the mapping.
        Resume Next
    End Sub
    ''' <summary>
    ''' Splits server categories into mapped ones, meaning those with a TABLE14 row for their id,
    ''' and ones to create in Outlook; entries named "default" are not mapped but give the default
    ''' category id.
    ''' </summary>
    Public Sub mapZohotaskfolders(ByVal zohofolder As String)
        LogTheMessage("Mapping evdeza folders")
        On Error GoTo ErrorHandler
        Dim outlookcatid, zc, tasksqldbpath As String
        Dim olglobal As Outlook.MAPIFolder
        olglobal = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        tasksqldbpath = bGetRegUserPath & "\data.zip"
        Dim i, j As Integer, arresult() As String, fldresults() As String
        Dim k, m As Integer
        k = 0 : m = 0
        Zohotask_folders = New FolderDetails(0) {}
        addtooutlooktask_Folders = New FolderDetails(0) {}
        defaultTaskfolderid = ""   ' the signed-in user's own default category is taken below
        arresult = Split(zohofolder, ",") 'Evdeza folder is holding here (id#name,id#name,id#name)
        For i = 0 To UBound(arresult) - 1
            fldresults = Split(arresult(i), "#")
            For j = 0 To UBound(fldresults) - 1
                If fldresults(1) <> "default" Then
                    On Error GoTo ErrorHandler
                    outlookcatid = checkZHtaskexistindb(fldresults(0), fldresults(1))
                    If outlookcatid = 0 Then
                        ReDim Preserve addtooutlooktask_Folders(UBound(addtooutlooktask_Folders) + 1)
                        addtooutlooktask_Folders(m).id = fldresults(0)
                        addtooutlooktask_Folders(m).name = fldresults(1)
                        m = m + 1
                    Else
                        ReDim Preserve Zohotask_folders(UBound(Zohotask_folders) + 1)
                        Zohotask_folders(k).id = fldresults(0)
                        Zohotask_folders(k).name = fldresults(1)
                        k = k + 1
                    End If
                Else
                    ' Only the first "default" entry sets the id, because the check keeps any
                    ' earlier value.
                    If defaultTaskfolderid = "" Then defaultTaskfolderid = fldresults(0)
                End If
            Next j
        Next i
        Exit Sub
ErrorHandler:
        Resume Next
    End Sub
    ''' <summary>
    ''' Counts TABLE14 rows for an Outlook EntryID after trimming and removing line breaks; catname
    ''' is not used in the query.
    ''' </summary>
    Public Function checkOLtaskexistindb(ByVal catId As String, ByVal catname As String) As Long
        Dim OlFolderPath As String = bGetRegUserPath & "\data.zip"

        Dim searchOutlookrec As JsonArray = CType(ReadData(OlFolderPath, "select * from TABLE14 where BB14 =='" & Replace(Trim(catId), vbNewLine, "") & "'", True), JsonArray)
        checkOLtaskexistindb = searchOutlookrec.Count()
    End Function
    ''' <summary>
    ''' Counts TABLE14 rows for a server category id; catname is not used in the query.
    ''' </summary>
    Public Function checkZHtaskexistindb(ByVal zohocatid As String, ByVal catname As String) As Long
        Dim OlFolderPath As String = bGetRegUserPath & "\data.zip"
        Dim searchZohorec As JsonArray = CType(ReadData(OlFolderPath, "select * from TABLE14 where CC14 =='" & escape(Trim(zohocatid)) & "'", True), JsonArray)
        checkZHtaskexistindb = searchZohorec.Count()
    End Function
    ''' <summary>
    ''' For mapped folders whose names differ between the two sides, decides which name wins, then
    ''' creates queued server folders in Outlook and queued Outlook folders on the server, storing a
    ''' TABLE14 row for each pair.
    ''' </summary>
    Public Sub addtaskfolder()
        On Error GoTo ErrorHandler
        LogTheMessage("Adding task folder to evdeza")
        Dim olglobal As Outlook.MAPIFolder
        olglobal = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        Dim tasksqldbpath As String = bGetRegUserPath & "\data.zip"
        Dim zresult, checkresults As JsonArray
        'code for outlook to Evdeza Tasks folder Sync 
        Dim evdezaFolderIndex As Integer, corscatid As String, i As Integer, evdezaFolderName As String, fldresultzid As String
        For i = 0 To UBound(Outlooktask_folders) - 1
            zresult = CType(ReadData(tasksqldbpath, "select CC14 from TABLE14 where BB14=='" & Outlooktask_folders(i).id & "'", True), JsonArray)
            If (zresult.Count > 0) Then
                checkresults = zresult.Item(0)

                ' An index of -1 means the stored category id is not in this run's mapped server
                ' list, and nothing is done for that folder.
                evdezaFolderIndex = getEvdezaTaskName(CType(checkresults(0), String)) 'Get the evdeza catid from array
                If evdezaFolderIndex < 0 Then

                Else
                    evdezaFolderName = Zohotask_folders(evdezaFolderIndex).name
                    corscatid = Zohotask_folders(Replace(evdezaFolderIndex, vbNewLine, "")).id
                    If evdezaFolderName <> "" Then
                        If Outlooktask_folders(i).name <> evdezaFolderName Then
                            ' TABLE15 holds server names stored by the upsert step that
                            ' mainFunction calls after this method, so here it holds names from
                            ' the previous run.
                            Dim FoundUpdateZohocat As JsonArray = CType(ReadData(tasksqldbpath, "select * from TABLE15 where AA15 =='" & escape(evdezaFolderName) & "'", True), JsonArray)
                            ' If the current server name is not in TABLE15, it counts as renamed
                            ' on the server and is copied to the Outlook folder; otherwise the
                            ' Outlook name is sent to the server under the same category id.
                            If FoundUpdateZohocat.Count = 0 Then
                                golApp.Application.GetNamespace("MAPI").GetFolderFromID(Outlooktask_folders(i).id).Name = Zohotask_folders(evdezaFolderIndex).name
                                Dim uptabZohocatname As JsonArray = CType(ReadData(tasksqldbpath, "update TABLE14 set AA14='" & escape(evdezaFolderName) & "' where BB14=='" & Outlooktask_folders(i).id & "'", True), JsonArray)
                            Else
                                fldresultzid = addtaskfoldertozoho(Outlooktask_folders(i).name, corscatid) 'Add the folder to evdeza
                                'Update the name in evdeza to outlook folder name in Table14 where zohocatname
                                Dim uptabZohocatname As JsonArray = CType(ReadData(tasksqldbpath, "update TABLE14 set AA14='" & escape(Outlooktask_folders(i).name) & "' where BB14=='" & Outlooktask_folders(i).id & "'", True), JsonArray)
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        LogTheMessage(" UBound(addtooutlooktask_Folders)  : " & UBound(addtooutlooktask_Folders))
        ' Server categories are created in Outlook before new Outlook folders are sent up.
        Call addFoldersToOutlook()
        Dim k As Integer, fldresult As String, catid As String
        For k = 0 To UBound(addtozohotask_Folders) - 1
            If addtozohotask_Folders(k).name <> "" Then
                ' Passing 0 as the category id asks the server to create a category; the returned
                ' text is its new id.
                catid = addtaskfoldertozoho(addtozohotask_Folders(k).name, 0)

                ' A reply of "-1" adds no TABLE14 row, so the folder stays unmapped and is offered
                ' again on the next run.
                If catid <> "-1" Then
                    Dim insertinsqldb As JsonArray = CType(ReadData(tasksqldbpath, "insert into TABLE14 values('" & escape(addtozohotask_Folders(k).name) & "','" & addtozohotask_Folders(k).id & "','" & escape(catid) & "','FALSE','')", True), JsonArray)
                End If
            End If
        Next k
        Exit Sub
ErrorHandler:
        LogTheMessage("error while adding:     " & Err.Description)
        LogTheMessage("error while adding : " & Err.Source)
        LogTheMessage("errror while adas : " & Err.ToString)
        LogTheMessage(Err.Number)
    End Sub
    ''' <summary>
    ''' Creates an Outlook subfolder under Tasks for each queued server category and stores the new
    ''' EntryID in TABLE14; when the category was kept after its Outlook folder vanished, the new
    ''' EntryID is also written to TABLE19.
    ''' </summary>
    Public Function addFoldersToOutlook()
        LogTheMessage("add task folders to outlook")
        Dim newFolderId, catId, tasksqldbpath As String
        Dim j As Integer, jStart As Integer
        Dim globalFolder As Outlook.MAPIFolder, k As Integer
        tasksqldbpath = bGetRegUserPath & "\data.zip"
        globalFolder = golApp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks)
        On Error GoTo ErrorHandler
' The error handler jumps back to this label with jStart moved past the failing entry.
AddFolders:
        For j = jStart To UBound(addtooutlooktask_Folders) - 1
            LogTheMessage(" UBound(addtooutlooktask_Folders)  : " & UBound(addtooutlooktask_Folders))
            If addtooutlooktask_Folders(j).name = "" Then

            Else
                LogTheMessage("addtooutlooktask_Folders(j).name ---" & addtooutlooktask_Folders(j).name)
                ' Adding a subfolder whose name already exists raises an error, which goes to the
                ' handler below.
                newFolderId = globalFolder.Folders.Add(addtooutlooktask_Folders(j).name).EntryID
                catId = addtooutlooktask_Folders(j).id
                LogTheMessage(newFolderId & "----------" & catId & "---count is -----" & UBound(getdeletedOltask_folders) - 1)
                For k = 0 To UBound(getdeletedOltask_folders) - 1
                    If getdeletedOltask_folders(k).id = catId Then
                        Dim insertdeletedinsqldb As JsonArray = CType(ReadData(tasksqldbpath, "insert into TABLE19 values('" & escape(getdeletedOltask_folders(k).id) & "','" & newFolderId & "','" & escape(addtooutlooktask_Folders(j).name) & "')", True), JsonArray)
                    End If
                Next k
                Dim insertinsqldb As JsonArray = CType(ReadData(tasksqldbpath, "insert into TABLE14 values('" & escape(addtooutlooktask_Folders(j).name) & "','" & newFolderId & "','" & escape(addtooutlooktask_Folders(j).id) & "','FALSE','')", True), JsonArray)
            End If
        Next j
        Exit Function
ErrorHandler:
        ' The message reports a name clash for whichever error occurs here.
        sMsgDlg("A folder with this name " & addtooutlooktask_Folders(j).name & " is already exits. Use another name.", 0)
        ' The folders after the failing one are still added.
        jStart = j + 1
        Resume AddFolders
    End Function
    ''' <summary>
    ''' Returns the index of the matching id in the mapped server list, or -1 if there is none; with
    ''' duplicates, the last match wins because the loop does not stop early.
    ''' </summary>
    Public Function getEvdezaTaskName(ByVal zId As String) As Integer
        Dim foundid As Integer = -1, i As Integer
        For i = 0 To UBound(Zohotask_folders) - 1
            If Zohotask_folders(i).id = zId Then
                foundid = i
            End If
        Next i
        getEvdezaTaskName = foundid
    End Function
    ''' <summary>
    ''' The folder name is percent-encoded with Uri.EscapeDataString so spaces and symbols survive
    ''' the query string; the reply is trimmed and stripped of line breaks to give a bare id.
    ''' </summary>
    Public Function addtaskfoldertozoho(ByVal catname As String, ByVal zohocatid As String) As String
        LogTheMessage("add task folder to evdeza ")
        addtaskfoldertozoho = Trim(Replace(uploadFileURL(BIZ_SERVERURL & "/tasks/SyncOutlookTasks?", "action=addEditTaskCategory&catNewName=" & Uri.EscapeDataString(catname) & "&catId=" & zohocatid & "&ticket=" & gEvdezaTicketId & "", True), vbNewLine, ""))
    End Function
    ''' <summary>
    ''' Fetches the server list again after folder creation and upserts each non-default category
    ''' into TABLE15 by id, so the next run can tell a server-side rename from an Outlook-side one.
    ''' </summary>
    Public Sub getaddedzohotaskFolder()
        Dim j, i As Integer, arresult() As String, fldresults() As String
        Dim tasksqldbpath As String = bGetRegUserPath & "\data.zip"
        arresult = Split(Gettaskfolderfromzoho(), ",")
        For i = 0 To UBound(arresult) - 1
            fldresults = Split(arresult(i), "#")
            For j = 0 To UBound(fldresults) - 1
                If fldresults(1) <> "default" Then '"#default#default#false"
                    Dim searchZohorec As JsonArray = CType(ReadData(tasksqldbpath, "select * from TABLE15 where BB15 =='" & escape(fldresults(0)) & "'", True), JsonArray)
                    If searchZohorec.Count = 0 Then
                        Dim insertzohoFold As JsonArray = CType(ReadData(tasksqldbpath, "insert into TABLE15 values('" & escape(fldresults(1)) & "','" & escape(fldresults(0)) & "')", True), JsonArray)
                    Else
                        Dim InserzohoFold As JsonArray = CType(ReadData(tasksqldbpath, "update TABLE15 set AA15 = '" & escape(fldresults(1)) & "' where BB15 ='" & escape(fldresults(0)) & "'", True), JsonArray)
                    End If
                End If
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' Opens the folder by EntryID and, for each task in it, finds the linked server task id, asks
    ''' the server to delete it and removes the TABLE17 link row.
    ''' </summary>
    Public Sub gettasksfromdeletedFlr(ByVal olFldId As String)
        Dim olTask As Microsoft.Office.Interop.Outlook.TaskItem
        Dim grItems As Microsoft.Office.Interop.Outlook.Items
        Dim zohotaskId As String
        Dim tasksqldbpath As String = bGetRegUserPath & "\data.zip"
        grItems = golApp.Application.GetNamespace("MAPI").GetFolderFromID(olFldId).Items
        For Each olTask In grItems
            zohotaskId = getZohotaskIdfromdb(olTask.EntryID)
            Call Callzohotaskdelete(zohotaskId, gEvdezaTicketId)
            LogTheMessage("zId--------" & zohotaskId)
            Dim delfoldersinsqldb As JsonArray = CType(ReadData(tasksqldbpath, " delete from TABLE17  where AA17== '" & olTask.EntryID & "' ", True), JsonArray)
        Next
    End Sub

End Class
