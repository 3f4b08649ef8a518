' Keeps Outlook calendar folders in step with calendar mappings stored in the database file at
' bGetRegUserPath\data.zip, which every method here reaches through ReadData with SQL text. Rows
' of TABLE7 tie an Outlook folder EntryID (BB7) to a key (CC7), where a _GRP or _APP suffix marks
' group and app calendars, and EE7 serves as a seen flag. The scanning methods first set EE7=0 for
' one class of rows and then set EE7=1 for each folder still found in Outlook. DelCalOlCheck and
' OulookGroupCalDeleteCheck then treat rows left unmarked as folders removed from Outlook, so the
' matching scan has to run before them. Event lookups use TABLE2, which pairs an Outlook item id
' (AA2) with a UID (DD2), and addBreakEvent copies edited occurrences onto recurring appointments.
Imports Microsoft.Office.Interop
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports System.IO


Public Module OutlookCalendarLib

    'Method            : AddCalToOutlook
    '*********************************************************************************************************************************************
    '                    To add the evdeza folders in outlook
    '*********************************************************************************************************************************************
    Public Function AddCalToOutlook(EvdezaFldrs As String) As Boolean
        ' Takes a JSON object of key to folder name and, for each key, either creates an Outlook
        ' subfolder and records its mapping, or renames the mapped folder as ChkCalConf directs.
        Dim ByRequestFldrs As IDictionary
        Dim ByRequestAllFldrs As New JsonArray
        Dim olFldr As Outlook.MAPIFolder
        Dim olsubFldr As Outlook.MAPIFolder
        Dim bSyncFlag As Boolean

        LogTheMessage("Adding Folder To Outlook ...", 0)
        ' EvdezaFldrs must be a JSON object of service id to folder name. An array or scalar
        ' fails the cast to IDictionary, and the exception leaves the method.
        ByRequestFldrs = JsonConvert.Import(EvdezaFldrs)
        ' olFldr is still Nothing when passed in; the returned folder is the parent that new
        ' calendars are added under and is also handed to the id lookup in the existing-mapping
        ' branch.
        olFldr = getMapiFolder(olFldr)
        Dim fldrsArr() As String
        fldrsArr = Split(EvdezaFldrs, ",")
        ' An empty object skips the loop, and the method still logs and returns True.
        If (ByRequestFldrs.Count > 0) Then
            For Each key As Object In ByRequestFldrs.Keys
                ' The calendar whose key equals EvdezaFldrId is not created as a subfolder.
                If key.ToString() <> EvdezaFldrId Then
                    ' GetCalOLId returns "0" when TABLE7 has no row for this key, and that value
                    ' selects the create branch.
                    Dim OutlookCalendarFolderId As String = GetCalOLId(key.ToString())
                    ' OutlookFolderName is not declared here, so after the loop it holds the name
                    ' of the last key that was not skipped.
                    OutlookFolderName = ByRequestFldrs(key).ToString()
                    Dim olfolder As Outlook.MAPIFolder
                    If OutlookCalendarFolderId = "0" Then
                        Try
                            ' An exception from Add, for example a name Outlook rejects, goes to
                            ' checkErrorMsg and no mapping is recorded for that key.
                            olfolder = olFldr.Folders.Add(ByRequestFldrs(key).ToString())
                            ' bSyncFlag keeps its default False, so the mapping call runs after
                            ' each successful Add.
                            If (bSyncFlag = False) Then
                                Dim AddedIcs As Object = EvdezaCalendarLib.AddCalMapping(olfolder.EntryID, olfolder.Name, key.ToString())
                            End If

                        Catch ex As Exception
                            checkErrorMsg(ex)
                        End Try

                    Else
                        ' The stored EntryID is resolved under the root folder obtained earlier.
                        olfolder = getMapiFolder(OutlookCalendarFolderId, olFldr)
                        ' The answer is compared as the text "False" or "True"; any other value
                        ' leaves the folder untouched.
                        Dim conflag As String = EvdezaCalendarLib.ChkCalConf(OutlookCalendarFolderId, ByRequestFldrs(key).ToString())
                        Dim olfoldername As String = ByRequestFldrs(key).ToString()
                        Try
                            If (conflag = "False") Then
                                olfolder.Name = olfoldername
                            ElseIf (conflag = "True") Then
                                olfolder.Name = olfoldername
                                ' On "True", the calendar is created through HttpReq with the name
                                ' and key, and the folder's EntryID and name are recorded again
                                ' with AddCalMapping.
                                HttpReq.CreateEvdezaCalendar(ByRequestFldrs(key).ToString() & "", key.ToString())
                                olfolder.Name = olfoldername
                                Dim AddedIcs As Object = EvdezaCalendarLib.AddCalMapping(olfolder.EntryID, olfolder.Name, key.ToString())
                            End If
                            Dim a As Boolean = True
                        Catch ex As Exception
                                LogTheMessage("EvdezaCalendar.calOutlookLib : Error in Adding calendat to outlook ", 0)
                                checkErrorMsg(ex)
                        End Try

                    End If
                End If
            Next
        End If
        LogTheMessage("EvdezaCalendar.calOutlookLib : Exiting addcaltooutlook method", 0)
        ' True comes back even when individual folders failed; only an exception outside the
        ' per-key Try blocks, such as the cast of the parsed JSON, leaves the method without a
        ' result.
        Return True
    End Function

    Public Function AddCalToOutlookOLD(EvdezaFldrs As String) As Boolean
        Dim Olfolders As Outlook.MAPIFolder
        Dim Olsubfolders As Outlook.MAPIFolder
        Dim sMsg As String
        Dim retVal As Boolean
        Dim bResponseOK As Boolean

        LogTheMessage("EvdezaCalendar.calOutlookLib : Add Cal To Outlook OLD", 0)
        Try
            bResponseOK = False
            Dim bNotNeedToSync As Boolean = False
            Dim AllSelFldrs As IDictionary
            Dim ByRequestAllFldrs As New JsonArray
            AllSelFldrs = JsonConvert.Import(EvdezaFldrs)
            ' Uses the default Calendar folder of the MAPI namespace directly as the parent, not
            ' getMapiFolder.
            Olfolders = golApp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
            If (AllSelFldrs.Count > 0) Then
                For Each key As Object In AllSelFldrs.Keys
                    Try
                        If key.ToString <> EvdezaFldrId Then
                            Dim OutlookCalendarFolderId As String = GetCalOLId(key.ToString())
                            LogTheMessage("EvdezaCalendar.calOutlookLib Getting outlook folder ID " & OutlookCalendarFolderId, 0)
                            If OutlookCalendarFolderId = "0" Then
                                LogTheMessage("EvdezaCalendar.calOutlookLib Going to add folder in outlook ", 0)
                                Olsubfolders = Olfolders.Folders.Add(AllSelFldrs(key).ToString())
                                If bNotNeedToSync = False Then
                                    Dim AddedIcs As Object = EvdezaCalendarLib.AddCalMapping(Olsubfolders.EntryID, Olsubfolders.Name, key.ToString())
                                End If
                            Else
                                LogTheMessage("EvdezaCalendar.calOutlookLib Folder already available in outlook", 0)
                                ' Resolves the mapped folder by its stored EntryID across the
                                ' whole namespace, not within the parent.
                                Olsubfolders = golApp.GetNamespace("MAPI").GetFolderFromID(OutlookCalendarFolderId)
                                LogTheMessage("EvdezaCalendar.calOutlookLib Folder name " & Olsubfolders.Name, 0)
                                Dim answercalConf As String = EvdezaCalendarLib.ChkCalConf(OutlookCalendarFolderId, AllSelFldrs(key).ToString())
                                If answercalConf = "False" Then
                                    LogTheMessage("EvdezaCalendar.calOutlookLib Conflict False set calendar name alone", 0)
                                    Olsubfolders.Name = AllSelFldrs(key).ToString()
                                ElseIf answercalConf = "True" Then
                                    LogTheMessage("EvdezaCalendar.calOutlookLib Conflict True create calendar in evdeza", 0)
                                    HttpReq.CreateEvdezaCalendar(AllSelFldrs(key).ToString() & "", key.ToString())
                                    Olsubfolders.Name = AllSelFldrs(key).ToString()
                                    Dim AddedIcs As Object = EvdezaCalendarLib.AddCalMapping(Olsubfolders.EntryID, Olsubfolders.Name, key.ToString())
                                End If
                                retVal = True
                            End If
                        End If
                    Catch ex As Exception
                        ' Every per-folder exception, whatever its cause, shows this rename prompt
                        ' and adds to evdezaCalAddToOlExp.
                        sMsg = "The folder name '" & AllSelFldrs(key).ToString() & "' already exists! Please rename"
                        sMsgDlg(sMsg, MsgBoxStyle.OkOnly)
                        LogTheMessage("EvdezaCalendar.calOutlookLib Error while adding calendar to outlook :" + ex.Source, 0)
                        LogTheMessage("EvdezaCalendar.calOutlookLib Error while adding calendar to outlook :" + ex.StackTrace, 0)
                        LogTheMessage("EvdezaCalendar.calOutlookLib Error while adding calendar to outlook :" + ex.ToString(), 0)
                        ' Each failure is appended after a blank line, so the sent text lists one
                        ' exception per block.
                        evdezaCalAddToOlExp = evdezaCalAddToOlExp & vbCrLf & vbCrLf & ex.ToString()
                    End Try
                Next
            End If
            ' The outer Catch can only be reached by failures outside the per-key Try, such as the
            ' JSON cast or the default folder lookup, and in that case the function falls through
            ' and returns the Boolean default False.
            Return True
        Catch ex As Exception
            ' The collected text is sent and cleared only here. After a normal run it stays in
            ' evdezaCalAddToOlExp.
            sendError(evdezaCalAddToOlExp, "Add Outlook Calendar to Evdeza")
            evdezaCalAddToOlExp = ""
        End Try
    End Function

    '*********************************************************************************************************************************************
    'Method     : GetCalOLId
    'Uses       : To get Outlook calendarId of the evdeza calendar id passed
    '*********************************************************************************************************************************************
    Public Function GetCalOLId(ByVal calendarFolderId As String) As String
        ' Looks up the Outlook EntryID mapped to a key. For "abc" the query is select BB7 from
        ' TABLE7 where CC7='abc'; no row gives "0", otherwise the first column of the first row.
        Dim OlId As String
        Dim ods As New JsonArray
        Dim olpods As New JsonArray
        ods = ReadData(bGetRegUserPath & "\data.zip", "select BB7 from TABLE7 where CC7='" & SqlText(calendarFolderId) & "'", True)
        If ods.Count = 0 Then
            OlId = "0"
        Else
            olpods = ods(0)
            ' Concatenating with "" turns a Nothing cell into an empty string rather than failing.
            OlId = "" & olpods(0)
        End If
        Return OlId
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal: O'Neil becomes
    ''' O''Neil. Convert.ToString of Nothing gives an empty string, so a null value becomes ''.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns a JsonObject of EntryID to name for the root folder and every folder below it, and
    ''' refreshes the EE7 seen flags for plain calendars on the way. On any exception it reports
    ''' through sendError and returns Nothing.
    ''' </summary>
    Public Function getOutlookFldr() As JsonObject
        Dim folders As Outlook.Folders
        Dim olFolder As Outlook.MAPIFolder
        Dim folderJsonObj As New JsonObject
        Dim accountSelDBPath As String = bGetRegUserPath & "\data.zip"

        Try
            LogTheMessage("EvdezaCalendar.calOutlookLib : Getting Outlook Fldr", 0)
            olFolder = getMapiFolder(olFolder)
            ' OlFolderName and OlFolderid keep the root folder's name and id; DelCalOlCheck
            ' compares against OlFolderid so the root itself is never sent for deletion.
            OlFolderName = olFolder.Name
            OlFolderid = olFolder.EntryID
            folderJsonObj.Put(olFolder.EntryID, olFolder.Name)
            ' Plain rows, those not ending in _GRP or _APP, are reset to unseen before FindCal
            ' marks the ones still present; reversing the order would clear the marks just set.
            Dim IsAvail As JsonArray = ReadData(accountSelDBPath, "update TABLE7 set EE7=0 where CC7 not LIKE '%_GRP' and CC7 not LIKE '%_APP'", True)
            FindCal(olFolder.Folders, folderJsonObj)
            LogTheMessage("EvdezaCalendar.calOutlookLib : OUTLOOK FOLDER'S LIST : " & folderJsonObj.Count, 0)
            Return folderJsonObj
        Catch ex As Exception
            sendError(ex.ToString(), "Getting all outlook folders")
            LogTheMessage("EvdezaCalendar.calOutlookLib : Error in getting outlook folder", 0)
        End Try

    End Function
    ''' <summary>
    ''' Walks a folder collection depth first, adding each EntryID and name to folderJsonObj and
    ''' setting EE7=1 on TABLE7 rows for folders that are still present. It returns sMsg, which
    ''' stays empty.
    ''' </summary>
    Public Function FindCal(ByVal Fldr As Microsoft.Office.Interop.Outlook.Folders, ByVal folderJsonObj As JsonObject) As String
        Dim sMsg As String = ""
        ' The counters are Int16, so a single level must hold no more than 32767 folders.
        Dim icount, i As Int16
        Dim accountSelDBPath As String
        accountSelDBPath = bGetRegUserPath & "\data.zip"
        icount = Fldr.Count()
        ' Outlook folder collections are indexed from 1, so the loop runs from 1 to Count.
        For i = 1 To icount
            folderJsonObj.Put(Fldr(i).EntryID, Fldr(i).Name)
            ' The existence check skips _GRP rows, but the update below filters only on BB7, so it
            ' marks every row that has this EntryID.
            Dim IsAvail As JsonArray = ReadData(accountSelDBPath, "select * from TABLE7 where BB7='" & SqlText(Fldr(i).EntryID) & "' and CC7 not like '%_GRP'", True)
            If IsAvail.Count > 0 Then
                Dim aFolders As JsonArray = ReadData(accountSelDBPath, "update TABLE7 set EE7=1 WHERE BB7='" & SqlText(Fldr(i).EntryID) & "'", True)
            End If
            ' Recursing here is what makes the result cover nested folders as well as the top
            ' level.
            If Fldr(i).Folders.Count > 0 Then
                FindCal(Fldr(i).Folders, folderJsonObj)
            End If
        Next
        Return sMsg
    End Function

    'Method            : DelCalOlCheck
    Public Function DelCalOlCheck() As Boolean
        ' Sends a delete request for each plain calendar whose folder the last getOutlookFldr scan
        ' did not find. The function result is the outcome of the last DelEvdezaCal call, or False
        ' when none ran.
        LogTheMessage("EvdezaCalendar.calOutlookLib : Getting deleted folders from outlook ...", 0)
        Try
            Dim accountSelDBPath As String
            accountSelDBPath = bGetRegUserPath & "\data.zip"
            Dim AllEvdezaFldrs As JsonArray = ReadData(accountSelDBPath, "select BB7,AA7 from TABLE7 WHERE EE7!=1 and CC7 not LIKE '%_GRP' and CC7 not LIKE '%_APP'", True) ' get all the deleted calendars
            Dim icount As Integer = AllEvdezaFldrs.Count
            Dim idx As Integer
            ' Nothing is deleted unless gsLoginSuccess is True; And evaluates both sides.
            If icount > 0 And gsLoginSuccess = True Then
                For idx = 0 To icount - 1
                    Dim folderRow As JsonArray
                    Try
                        folderRow = AllEvdezaFldrs(idx)
                        Dim evdezaFldrId As String = EvdezaCalendarLib.GetCalEvdezaId("" & folderRow(0))
                        ' A row is skipped when it has no remote id ("0") or when it is the root
                        ' folder recorded by getOutlookFldr.
                        If evdezaFldrId <> "0" And (OlFolderid <> CStr(folderRow(0))) Then
                            DelCalOlCheck = EvdezaCalendarLib.DelEvdezaCal(evdezaFldrId, CStr(folderRow(1)), False)
                            ' When ZCalDel is set and the remote delete returned False, the pair
                            ' is recorded in TABLE1 with the source 'OUTLOOK'; cleanUp empties
                            ' that table.
                            If ZCalDel = True And DelCalOlCheck = False Then
                                Dim strSql As JsonArray = ReadData(accountSelDBPath, "insert into TABLE1 values('" & SqlText(folderRow(0)) & "','" & SqlText(evdezaFldrId) & "','OUTLOOK')", True)
                            End If
                        End If
                    Catch ex As Exception
                        ' Per-row failures are collected rather than raised, so one bad row does
                        ' not stop the rest; the collected text is sent once after the loop and
                        ' then cleared.
                        evdezaCalDelExp = evdezaCalDelExp & vbCrLf & vbCrLf & ex.ToString()
                    End Try
                Next
            End If
            If Not String.IsNullOrEmpty(evdezaCalDelExp) Then
                sendError(evdezaCalDelExp, "Delete Outlook Calendar in Evdeza")
                evdezaCalDelExp = ""
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calOutlookLib : Error in getting deleted outlook folders ", 0)
            If Not String.IsNullOrEmpty(evdezaCalDelExp) Then
                sendError(evdezaCalDelExp, "Delete Outlook Calendar in Evdeza")
                evdezaCalDelExp = ""
            Else
                sendError(ex.ToString(), "Delete Outlook Calendar in Evdeza")
            End If
        End Try

    End Function
    ''' <summary>
    ''' Asks before deleting an Outlook folder, but the TABLE2 rows with CC2 equal to the folder id
    ''' and its TABLE7 row are removed before the answer is checked, so they are gone whichever
    ''' button is chosen.
    ''' </summary>
    Public Function DelOlCal(ByVal OlFld As String) As Boolean
        Dim msg As String
        Dim dim_cnt As Integer
        Dim olFolder As Outlook.MAPIFolder = getMapiFolder(OlFld, olFolder)
        Dim result As Short = sMsgDlg("Are you sure you want to delete the folder '" & olFolder.Name & "' in outlook ?, and move all of its contents into deleted items folder in outlook.", MsgBoxStyle.YesNo)
        Dim accountSelDBPath As String = bGetRegUserPath & "\data.zip"
        Dim Del_Table As JsonArray = ReadData(accountSelDBPath, "delete FROM TABLE2 where CC2='" & SqlText(OlFld) & "'", True)
        Del_Table = ReadData(accountSelDBPath, "delete FROM TABLE7 where BB7='" & SqlText(OlFld) & "'", True)
        Try
            ' Any answer other than No deletes the folder and returns True; No sets OCalDel and
            ' returns False.
            If result <> MsgBoxResult.No Then
                olFolder.Delete()
                Return True
            Else
                OCalDel = True
                Return False
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calOutlookLib : Error in deleting outlook folder", 0)
            ' A failed Delete is logged and the exception is passed on to the caller.
            Throw ex
        End Try

    End Function

    'Method            : cleanUp
    Public Sub cleanUp()
        ' Resets ZCalDel and OCalDel, empties TABLE8, TABLE4 and TABLE1, and truncates the
        ' calendar .ics files in gsEvdezaUserFolder.
        LogTheMessage("EvdezaCalendar.calOutlookLib : Cleaning Files ....", 0)
        ZCalDel = False
        OCalDel = False
        Dim accountSelDBPath As String
        Dim strSql As String
        Dim odAllEvents As New JsonArray
        Dim c As Integer
        accountSelDBPath = bGetRegUserPath & "\data.zip"

        strSql = "delete FROM TABLE8"
        odAllEvents = ReadData(accountSelDBPath, strSql, True)

        strSql = "delete FROM TABLE4"
        odAllEvents = ReadData(accountSelDBPath, strSql, True)

        strSql = "delete FROM TABLE1"
        odAllEvents = ReadData(accountSelDBPath, strSql, True)


        ' WriteAllText with an empty string creates these three files when they do not exist,
        ' while the four below are truncated only if already present.
        File.WriteAllText(gsEvdezaUserFolder & "\confcalendar.ics", "")
        File.WriteAllText(gsEvdezaUserFolder & "\Outlookcalendar.ics", "")
        File.WriteAllText(gsEvdezaUserFolder & "\Zohocalendar.ics", "")

        If File.Exists(gsEvdezaUserFolder & "\EvdezaGroupCalendar.ics") Then
            File.WriteAllText(gsEvdezaUserFolder & "\EvdezaGroupCalendar.ics", "")
        End If
        If File.Exists(gsEvdezaUserFolder & "\OutlookGroupCalendar.ics") Then
            File.WriteAllText(gsEvdezaUserFolder & "\OutlookGroupCalendar.ics", "")
        End If
        If File.Exists(gsEvdezaUserFolder & "\EvdezaAppcalendar.ics") Then
            File.WriteAllText(gsEvdezaUserFolder & "\EvdezaAppcalendar.ics", "")
        End If
        If File.Exists(gsEvdezaUserFolder & "\OutlookAppCalendar.ics") Then
            File.WriteAllText(gsEvdezaUserFolder & "\OutlookAppCalendar.ics", "")
        End If
    End Sub

    ''' <summary>
    ''' Maps an Outlook item id to its UID through TABLE2, with trailing whitespace removed. No row
    ''' gives "", unlike the UID-to-id lookups below, which give "0".
    ''' </summary>
    Public Function getUIDFromOutlookId(ByVal outlookId As String) As String
        Dim uid As String = ""
        Dim strSql = "select DD2 FROM TABLE2 where AA2='" & SqlText(outlookId) & "'"
        Dim uidArr As JsonArray = ReadData(bGetRegUserPath & "\data.zip", strSql, True)
        If uidArr.Count > 0 Then
            uid = (CType(uidArr(0), JsonArray))(0).ToString().TrimEnd()
        End If
        getUIDFromOutlookId = uid
    End Function

    Public Function OulookGroupCalDeleteCheck(ByVal grpId As String) As Boolean
        LogTheMessage("EvdezaCalendar.calOutlookLib : Getting deleted folders from outlook ...", 0)
        ' Picks up the group calendar row still at EE7=0, meaning FindGroupCal(grp_id) has not
        ' marked it as found. Only the first row is used.
        Dim AllEvdezaFldrs As JsonArray = ReadData(bGetRegUserPath & "\data.zip", "select BB7,AA7,CC7 from TABLE7 WHERE EE7==0 and CC7 ='" & SqlText(grpId) & "'", True) ' get all the deleted calendars
        Dim Flag As Boolean
        Dim evdezaCalId As String
        Dim olId As String
        If AllEvdezaFldrs.Count > 0 And gsLoginSuccess = True Then
            Dim folderRow As JsonArray = AllEvdezaFldrs(0)

            olId = CStr(folderRow(0))
            Dim key As String = CStr(folderRow(2))
            ' Splits CC7 on underscores: "g1_GRP" gives "g1" and "GRP" as the two arguments below.
            ' A key without an underscore has no second part, and indexing it raises an exception.
            Dim keys() As String = key.Split("_")
            If key <> "0" And (OlFolderid <> CStr(folderRow(0))) Then
                Flag = EvdezaCalendarLib.DelEvdezaGroupCal(keys(0), keys(1), False)
            Else
                ' Flag is True when nothing has to be deleted: no unseen row, no login, or the row
                ' is the root folder.
                Flag = True
            End If
        Else
            Flag = True
        End If

        ' Only when the remote group delete returns False is the Outlook folder removed together
        ' with its local rows; olId is always set on that path.
        If Flag = False Then
            DelGroupOlCal(olId, grpId)
        End If
        Return Flag
    End Function
    ''' <summary>
    ''' Resets the seen flag for one group key, then checks only the direct children of the root
    ''' folder. Each match is appended as EntryID#Name followed by a comma and marked seen; two
    ''' matches give "id1#Work,id2#Team,".
    ''' </summary>
    Public Function FindGroupCal(ByVal grp_id As String) As String
        Dim resJson As New JsonObject
        Dim Olfolder As Outlook.MAPIFolder
        Dim cfolders As Outlook.Folders
        Dim i, icount As Int16
        Dim sDBPath As String
        Dim response As String
        Olfolder = getMapiFolder(Olfolder)
        cfolders = Olfolder.Folders
        response = ""
        sDBPath = bGetRegUserPath & "\data.zip"
        ' This reset and the Count read in the log call run outside the Try, so their failures
        ' reach the caller; failures inside the Try go to checkErrorMsg and the function returns
        ' Nothing.
        Dim IsAvail As JsonArray = ReadData(sDBPath, "update TABLE7 set EE7=0 where CC7 ='" & SqlText(grp_id) & "'", False)
        LogTheMessage("EvdezaCalendar.calOutlookLib : Folder count in outlook " & cfolders.Count, 0)
        Try

            icount = cfolders.Count()
            For i = 1 To icount

                IsAvail = ReadData(sDBPath, "select * from TABLE7 where BB7='" & SqlText(cfolders(i).EntryID) & "' and CC7 ='" & SqlText(grp_id) & "'", True)
                If IsAvail.Count > 0 Then
                    response = response & cfolders(i).EntryID & "#" & cfolders(i).Name + ","
                    Dim aFolders As JsonArray = ReadData(sDBPath, "update TABLE7 set EE7=1 WHERE BB7='" & SqlText(cfolders(i).EntryID) & "'", True)
                End If

            Next
            Return response
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calOutlookLib : Error while taking group calendar list in outlook", 0)
            checkErrorMsg(ex)
        End Try

    End Function
    ''' <summary>
    ''' Same scan as the keyed overload, but it covers every _GRP row and also descends into
    ''' subfolders through FindCal.
    ''' </summary>
    Public Function FindGroupCal() As String
        Dim resJson As New JsonObject
        Dim Olfolder As Outlook.MAPIFolder
        Dim cfolders As Outlook.Folders
        Dim i, icount As Int16
        Dim sDBPath As String
        Dim response As String
        Olfolder = getMapiFolder(Olfolder)
        cfolders = Olfolder.Folders
        response = ""
        sDBPath = bGetRegUserPath & "\data.zip"
        Dim IsAvail As JsonArray = ReadData(sDBPath, "update TABLE7  set EE7=0 where CC7 like '%_GRP'", False)
        LogTheMessage("EvdezaCalendar.calOutlookLib : Folder count in outlook " & cfolders.Count, 0)
        Try

            icount = cfolders.Count()
            For i = 1 To icount

                IsAvail = ReadData(sDBPath, "select * from TABLE7 where BB7='" & SqlText(cfolders(i).EntryID) & "' and CC7 LIKE '%_GRP'", True)
                If IsAvail.Count > 0 Then
                    response = response & cfolders(i).EntryID & "#" & cfolders(i).Name + ","
                    Dim aFolders As JsonArray = ReadData(sDBPath, "update TABLE7 set EE7=1 WHERE BB7='" & SqlText(cfolders(i).EntryID) & "'", True)
                End If
                If cfolders(i).Folders.Count > 0 Then
                    ' FindCal fills resJson, which is then discarded. Its only effect here is
                    ' marking non-_GRP rows in nested folders as seen, so group folders below the
                    ' top level are never reported.
                    FindCal(cfolders(i).Folders, resJson)
                End If


            Next
            Return response
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calOutlookLib : Error while taking group calendar list in outlook", 0)
            checkErrorMsg(ex)
        End Try

    End Function

    ''' <summary>
    ''' App calendar version of the group scan, covering rows whose CC7 ends in _APP.
    ''' </summary>
    Public Function findAppCal() As String
        Dim resJson As New JsonObject
        Dim Olfolder As Outlook.MAPIFolder
        Dim cfolders As Outlook.Folders
        Dim i, icount As Int16
        Dim sDBPath As String
        Dim response As String
        Olfolder = getMapiFolder(Olfolder)
        cfolders = Olfolder.Folders
        response = ""
        sDBPath = bGetRegUserPath & "\data.zip"
        Dim IsAvail As JsonArray = ReadData(sDBPath, "update TABLE7 set EE7=0 where CC7 like '%_APP'", False)

        LogTheMessage("EvdezaCalendar.calOutlookLib : Folder count in outlook " & cfolders.Count, 0)
        Try

            icount = cfolders.Count()
            For i = 1 To icount

                IsAvail = ReadData(sDBPath, "select * from TABLE7 where BB7='" & SqlText(cfolders(i).EntryID) & "' and CC7 LIKE '%_APP'", True)
                If IsAvail.Count > 0 Then
                    response = response & cfolders(i).EntryID & "#" & cfolders(i).Name + ","
                    Dim aFolders As JsonArray = ReadData(sDBPath, "update TABLE7 set EE7=1 WHERE BB7='" & SqlText(cfolders(i).EntryID) & "'", True)
                End If
                If cfolders(i).Folders.Count > 0 Then
                    ' FindCal excludes only _GRP rows, so nested _APP folders do get EE7=1 here
                    ' but are not added to the response.
                    FindCal(cfolders(i).Folders, resJson)
                End If


            Next
            Return response
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calOutlookLib : Error while taking app calendar list in outlook", 0)
            checkErrorMsg(ex)
        End Try

    End Function


    ''' <summary>
    ''' Deletes the local TABLE2, TABLE7 and TABLE21 rows before deleting the Outlook folder, so a
    ''' failing Delete leaves the folder in place with its rows already gone. With no declared
    ''' return type it returns True on success and Nothing after an error.
    ''' </summary>
    Public Function DelGroupOlCal(ByVal olfld As String, ByVal ZOHOiD As String)
        Dim olFolder As Outlook.MAPIFolder
        Try
            olFolder = getMapiFolder(olfld, olFolder)
            Dim accountSelDBPath As String
            accountSelDBPath = bGetRegUserPath & "\data.zip"
            Dim strSql As JsonArray = ReadData(accountSelDBPath, "delete FROM TABLE2 where CC2='" & SqlText(olfld) & "'", True)
            strSql = ReadData(accountSelDBPath, "delete FROM TABLE7 where BB7='" & SqlText(olfld) & "'", True)
            strSql = ReadData(accountSelDBPath, "delete FROM TABLE21 where AA21='" & SqlText(ZOHOiD) & "'", True)
            olFolder.Delete()
            Return True
        Catch ex As Exception
            sendError(ex.ToString(), "Group Calendar delete in outlook")
            LogTheMessage("EvdezaCalendar.calOutlookLib : Error while deleting group and app calendar in outlook", 0)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the folder id of a group calendar by appending _GRP: "42" queries CC7='42_GRP'.
    ''' Trailing whitespace is trimmed from the result, and no row gives "0".
    ''' </summary>
    Public Function GetGroupCalOLId(ByVal calendarFolderId As String) As String
        Dim OlId As String
        Dim ods As New JsonArray
        Dim olpods As New JsonArray
        Dim stSql As String = "select BB7 from TABLE7 where CC7='" & SqlText(calendarFolderId) & "_GRP'"
        ods = ReadData(bGetRegUserPath & "\data.zip", "select BB7 from TABLE7 where CC7='" & SqlText(calendarFolderId) & "_GRP'", True)
        If ods.Count = 0 Then
            OlId = "0"
        Else
            olpods = ods(0)
            OlId = "" & olpods(0).ToString.TrimEnd() & ""
        End If
        Return OlId
    End Function

    ''' <summary>
    ''' Returns the first AA2 stored in TABLE2 for a UID, or "0"; when several rows share the UID,
    ''' the first row returned wins.
    ''' </summary>
    Public Function getOutlookGrpEveId(ByVal uid As String) As String
        Dim outId As String
        Dim strSql As String = "select AA2 from TABLE2 where DD2='" & SqlText(uid) & "'"
        Dim chkArr As JsonArray = ReadData(bGetRegUserPath & "\data.zip", strSql, True)
        If chkArr.Count > 0 Then
            outId = ((CType(chkArr(0), JsonArray))(0)).ToString()
        Else
            outId = "0"
        End If
        Return outId
    End Function

    ''' <summary>
    ''' Runs the same query as getOutlookGrpEveId and gives the same result.
    ''' </summary>
    Public Function getOutlookIdByUID(ByVal uid As String) As String
        Dim outId As String
        Dim strSql As String = "select AA2 from TABLE2 where DD2='" & SqlText(uid) & "'"
        Dim chkArr As JsonArray = ReadData(bGetRegUserPath & "\data.zip", strSql, True)
        If chkArr.Count > 0 Then
            outId = ((CType(chkArr(0), JsonArray))(0)).ToString()
        Else
            outId = "0"
        End If
        Return outId
    End Function

    ''' <summary>
    ''' App calendar counterpart of GetGroupCalOLId, using the _APP suffix; unlike the group version
    ''' it does not trim the result.
    ''' </summary>
    Public Function GetAppCalOLId(ByVal calendarFolderId As String) As String
        Dim OlId As String
        Dim ods As New JsonArray
        Dim olpods As New JsonArray
        ods = ReadData(bGetRegUserPath & "\data.zip", "select BB7 from TABLE7 where CC7='" & SqlText(calendarFolderId) & "_APP'", True)
        If ods.Count = 0 Then
            OlId = "0"
        Else
            olpods = ods(0)
            OlId = "" & olpods(0)
        End If
        Return OlId
    End Function
    ''' <summary>
    ''' Each element of recurrArr is a JsonObject holding UID, RECURRDATE, RECURROBJ (an appointment
    ''' with the new values) and AND (the occurrence date text). Fields are copied from RECURROBJ
    ''' onto the matching occurrence of the master appointment found by UID. It returns "" only
    ''' after an outer failure and Nothing otherwise.
    ''' </summary>
    Public Function addBreakEvent(ByVal recurrArr As JsonArray) As String

        Try

            Dim RootFolder As Outlook.MAPIFolder
            Dim childEvent, SyncEvent As Outlook.AppointmentItem
            For num As Integer = 0 To recurrArr.Length - 1
                Try
                    Dim breakdata As JsonObject = CType(recurrArr(num), JsonObject)
                    Dim outLookID As String = getOutlookGrpEveId(breakdata("UID"))
                    Dim br_date As Date = breakdata("RECURRDATE")
                    childEvent = breakdata("RECURROBJ")
                    ' The master item is found through the TABLE2 id for the UID; a UID with no
                    ' row yields "0", and the resulting failure is caught by the per-item Catch.
                    Dim calFolderItem As Outlook.AppointmentItem = getMapiItem(outLookID)
                    LogTheMessage("EvdezaCalendar.calOutlookLib : br date " + br_date.ToString(), 0)
                    LogTheMessage("EvdezaCalendar.calOutlookLib : TIME " + ICSParser.getICSDateStr(breakdata("AND").ToString()).ToString(), 0)
                    ' GetOccurrence needs the exact original start of an occurrence; a date with
                    ' no occurrence raises an error, which is logged before the loop moves to the
                    ' next element.
                    SyncEvent = calFolderItem.GetRecurrencePattern().GetOccurrence(ICSParser.getICSDateStr(breakdata("AND").ToString()))

                    SyncEvent.Subject = childEvent.Subject
                    LogTheMessage("EvdezaCalendar.calOutlookLib : child subject " + childEvent.Subject, 0)
                    Dim allday As Boolean = (childEvent.AllDayEvent)

                    ' All-day items copy only the flag; StartUTC and EndUTC are copied only for
                    ' timed items.
                    If allday = True Then
                        SyncEvent.AllDayEvent = True
                    Else
                        SyncEvent.AllDayEvent = False
                        SyncEvent.StartUTC = childEvent.StartUTC
                        SyncEvent.EndUTC = childEvent.EndUTC

                    End If
                    SyncEvent.Body = childEvent.Body
                    SyncEvent.Location = childEvent.Location
                    SyncEvent.Importance = childEvent.Importance
                    SyncEvent.BusyStatus = childEvent.BusyStatus
                    ' The reminder lead time is copied only when the source has a reminder;
                    ' ReminderSet itself is not copied.
                    If childEvent.ReminderSet Then
                        SyncEvent.ReminderMinutesBeforeStart = childEvent.ReminderMinutesBeforeStart
                    End If
                    LogTheMessage("EvdezaCalendar.calOutlookLib : brek evebefore save " & SyncEvent.LastModificationTime.ToUniversalTime(), 0)
                    SyncEvent.Save()


                    ' OlSyncTime only moves forward, ending at the latest UTC modification time
                    ' among the occurrences saved in this call.
                    If (SyncEvent.LastModificationTime.ToUniversalTime() > OlSyncTime) Then
                        OlSyncTime = SyncEvent.LastModificationTime.ToUniversalTime()
                        LogTheMessage("EvdezaCalendar.calOutlookLib : olsync time " & OlSyncTime, 0)
                    End If
                    ' The occurrence and master are closed with save and the source appointment
                    ' with discard, so the source's own state is not written back.
                    SyncEvent.Close(Outlook.OlInspectorClose.olSave)
                    childEvent.Close(Outlook.OlInspectorClose.olDiscard)
                    calFolderItem.Close(Outlook.OlInspectorClose.olSave)


                Catch ex As Exception
                    LogTheMessage("EvdezaCalendar.calOutlookLib : error message " + ex.StackTrace(), 0)
                    LogTheMessage("EvdezaCalendar.calOutlookLib : error " + ex.Source(), 0)
                    LogTheMessage("EvdezaCalendar.calOutlookLib : repeat " + ex.ToString(), 0)
                End Try
            Next

            LogTheMessage("EvdezaCalendar.calOutlookLib : olsync time after time is " & OlSyncTime, 0)
        Catch ex As Exception

            LogTheMessage("EvdezaCalendar.calOutlookLib : recur break exception message: " + ex.Message, 0)
            LogTheMessage("EvdezaCalendar.calOutlookLib : recur break exception stacktrace : " + ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calOutlookLib : recur break exception source : " + ex.Source, 0)
            Return ""
        End Try

    End Function

End Module
