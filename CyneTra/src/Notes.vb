' Synchronises Outlook notes and note folders with a remote server through urlAccess requests to
' BIZ_SERVERURL. It keeps the pairing of Outlook EntryIDs to server ids in a local database file
' at bGetRegUserPath\data.zip. Outgoing changes are written by listnotesbyfolder into
' OutlookNotes.ics and sent by addnotestozoho; CompleteNotesSync later reads that reply from the
' shared field oXMLAddnotestozohoHttp to record new pairings, while GetNotesfromzoho saves
' incoming notes into EvdezaNotes.ics. GetOlICSNotesfolder must run before listnotesbyfolder
' because it fills all_folders, and SetUsernotevalue and setNoteSyncTime load and store the two
' sync times that bound each exchange. Deletions travel both ways in separate passes for folders
' and notes, and every expired-session reply clears gEvdezaTicketId and gsLoginSuccess.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports System.Text.Encoding
Imports Jayrock.Json
Module Notes
    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal by doubling each apostrophe, so
    ''' O'Neil becomes O''Neil; joining it with "" first turns Nothing into an empty string before
    ''' Replace runs.
    ''' </summary>
    Private Function SqlText(value As Object) As String
        Return Replace(value & "", "'", "''")
    End Function

    ''' <summary>
    ''' Returns the subfolder list that NotesICSParser.FindCal builds from the default Notes folder
    ''' and also stores it in all_folders, which listnotesbyfolder later splits to reach each
    ''' subfolder; on an error only the log is written, so the function returns Nothing and
    ''' all_folders keeps its earlier value.
    ''' </summary>
    Public Function GetOlICSNotesfolder() As String
        Try
            Dim foldersmatrix As String = NotesICSParser.FindCal(golapp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes).Folders)
            GetOlICSNotesfolder = foldersmatrix
            all_folders = foldersmatrix
            LogTheMessage("Total folders from outlook : " & foldersmatrix)
        Catch ex As Exception
            LogTheMessage("GetOlICSNotesfolder Err " & ex.Source)
            LogTheMessage("GetOlICSNotesfolder Err " & ex.ToString)
            LogTheMessage("GetOlICSNotesfolder Err " & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Asks the server for its note categories with action=getCategories and returns the raw reply
    ''' unchanged, leaving any parsing to the caller.
    ''' </summary>
    Function GetNotefolderfromzoho() As String
        Dim zohofolders As String
        zohofolders = urlAccess(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=getCategories&ticket=" & gEvdezaTicketId, False)
        LogTheMessage(" Folders from Evdeza   " & zohofolders)
        Return zohofolders
    End Function
    ''' <summary>
    ''' Creates one Outlook folder under the default Notes folder for each comma-separated entry of
    ''' allval, splitting each entry at "#" and naming the new folder after its second field;
    ''' entries whose second field is "default" are skipped.
    ''' </summary>
    Sub addzohoNotesfolder(allval As String)
        LogTheMessage("add evdeza note folder to outlook ")
        Dim notesFolder As Outlook.MAPIFolder = golapp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes)
        Dim oStr As String() = Split(allval, ",")
        Dim entryParts() As String
        Dim i, j As Integer
        ' The loop stops one short of UBound, so the piece after the last comma is not visited; a
        ' list such as "a#Work,b#Home," yields two folders, Work and Home.
        For i = 0 To UBound(oStr) - 1

            entryParts = Split(oStr(i), "#")

            If Not entryParts(1) = "default" Then

                ' For an entry with exactly one "#", UBound(entryParts) is 1, so this inner loop
                ' runs once; an entry with two "#" signs would make it run twice.
                For j = 0 To UBound(entryParts) - 1
                    LogTheMessage("Name  " & entryParts(0) & " ID   " & entryParts(1))

                    notesFolder.Folders.Add(entryParts(1))
                Next
            End If

        Next

    End Sub
    ''' <summary>
    ''' Handles folders removed on the server: each TABLE10 row is checked on the server with
    ''' Isfolderexist and in Outlook with Isoutlookfolderexist, and only a folder the server reports
    ''' as "false" that still exists in Outlook is offered for deletion.
    ''' </summary>
    Public Function GetDeletedzohoFolders()
        LogTheMessage("Getting Deleted Folders from evdeza ....")
        Dim dbPath, fres As String
        dbPath = bGetRegUserPath & "\data.zip"
        ' The select order makes zrow(0) the server folder id (CC10), zrow(1) the folder name
        ' (AA10) and zrow(2) the Outlook folder EntryID (BB10); the indexes below rely on this
        ' order.
        Dim zfnames As JsonArray = ReadData("select CC10,AA10,BB10 from TABLE10", True, dbPath)

        Dim zcnt As Long = zfnames.Count
        If zcnt > 0 Then
            Dim zrow As JsonArray
            For i = 0 To zcnt - 1
                zrow = zfnames.Item(i)
                fres = Isfolderexist(zrow(0))
                Dim fresol As String
                fresol = Isoutlookfolderexist(zrow(2))
                LogTheMessage("folder name " & zrow(1) & " chkolflid " & fresol & " flidchk " & fres)
                ' Trim strips spaces around the server reply before it is compared with "false".
                If Trim(fres) = "false" Then

                    If Not Trim(fresol) = "false" Then
                        Dim box = MsgBox(" '" & zrow(1) & "'  Folder has been deleted in evdeza.Do you want to delete it in Outlook too?", MsgBoxStyle.YesNo)
                        ' Any answer other than No, that is Yes, deletes the Outlook folder found
                        ' by its EntryID.
                        If Not box = MsgBoxResult.No Then

                            Dim todelfolder As Outlook.MAPIFolder
                            todelfolder = golapp.Application.GetNamespace("MAPI").GetFolderFromID(zrow(2))
                            Dim n = golapp.Application.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes)
                            Dim its = todelfolder.Items
                            golapp.Application.GetNamespace("MAPI").GetFolderFromID(zrow(2)).Delete()
                        End If

                        ' The local rows for this folder in TABLE10 and TABLE11 are removed
                        ' whether the user answered Yes or No, so the same folder is not asked
                        ' about again on the next pass.
                        ReadData("delete FROM TABLE10 where CC10='" & SqlText(zrow(0)) & "'", True, dbPath)
                        ReadData("delete FROM TABLE11 where BB11='" & SqlText(zrow(0)) & "'", True, dbPath)
                    End If
                ElseIf Trim(fres) = "-1" Then

                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns the server's reply to checkdeleteCategory for the given category id with CRLF
    ''' removed; callers read "false" as a category that no longer exists. On an error the handler
    ''' also returns "false", so a failed request is read the same way as a deleted category.
    ''' </summary>
    Function Isfolderexist(catId As String)
        On Error GoTo L0
        Dim url As String = BIZ_SERVERURL & "/notes/SyncoutlookNotes?"
        Dim vfolders As String = urlAccess(url, "action=checkdeleteCategory&catzid=" & catId & "&ticket=" & gEvdezaTicketId, False)
        vfolders = Replace(vfolders, vbCrLf, "")
        Isfolderexist = vfolders
        LogTheMessage("Isfolderexist in evdeza " & vfolders)
        Exit Function
L0:
        LogTheMessage("Isfolderexist :" & Err.Description)
        Return "false"
    End Function
    ''' <summary>
    ''' Handles the opposite direction: folders listed in TABLE10 that are gone from Outlook but
    ''' still on the server. Yes removes the folder's notes and the category on the server; No keeps
    ''' the category and records it in getdeletedOl_folders with chkfoldernotes set to "true". In
    ''' both cases the TABLE10 row is removed.
    ''' </summary>
    Public Function GetDeletedOutlFolders()
        LogTheMessage("Getting Deleted Folders from Outlook...  ")
        Dim dbPath As String

        dbPath = bGetRegUserPath & "\data.zip"
        ' Unlike GetDeletedzohoFolders, this select puts the Outlook EntryID first: zrow(0) is
        ' BB10, zrow(1) the name AA10 and zrow(2) the server id CC10.
        Dim ofnames As JsonArray = ReadData("select BB10,AA10,CC10 from TABLE10", True, dbPath)
        Dim zcnt As Long = ofnames.Count

        ' Starts with a two-element array (indexes 0 and 1) and chkfoldernotes "false"; both are
        ' reset on every call, so results from an earlier run do not carry over.
        getdeletedOl_folders = New FolderDetails(1) {}
        chkfoldernotes = "false"

        Try
            If zcnt > 0 Then
                Dim zrow As JsonArray
                Dim i As Integer
                Dim rflcnt As Integer = 0
                Dim box As Integer
                Dim inOutlook, onServer As String
                For i = 0 To zcnt - 1
                    zrow = ofnames.Item(i)

                    inOutlook = Isoutlookfolderexist(zrow(0))
                    onServer = Isfolderexist(zrow(2))
                    LogTheMessage("folder name " & zrow(1) & " is in outlook --> " & inOutlook & "is in evdeza ---> " & onServer)
                    If inOutlook = "false" Then
                        If Not onServer = "false" Then
                            LogTheMessage("entered")
                            box = MsgBoxResult.No
                            If zrow(1) <> "General" Then
                                box = MsgBox(" '" & zrow(1) & "'  Folder has been deleted in outlook.Do you want to delete it in evdeza too?", MsgBoxStyle.YesNo)
                            End If

                            ' For the folder named General no question is asked, and it is
                            ' kept on the server as on a No.
                            If Not box = MsgBoxResult.No Then


                                Dim todelfolder As Outlook.MAPIFolder
                                todelfolder = golapp.GetNamespace("MAPI").GetFolderFromID(zrow(0))
                                ' Notes of the folder itself are deleted on the server first, then
                                ' the notes of every subfolder FindCal lists under it, and only
                                ' after that the category itself.
                                getnotesfromdeletedFlr(zrow(0))
                                Dim subfolderList As String
                                subfolderList = NotesICSParser.FindCal(todelfolder.Folders)
                                LogTheMessage("Folders to be deleted are " & subfolderList)
                                Dim entries As String() = Split(subfolderList, ",")
                                Dim entryParts() As String
                                Dim j, h As Integer
                                For h = 0 To UBound(entries) - 1
                                    entryParts = Split(entries(h), "#")

                                    For j = 0 To UBound(entryParts) - 1

                                        ' entryParts(0) is the subfolder's Outlook EntryID, used
                                        ' to open it by id and delete each of its notes on the
                                        ' server.
                                        getnotesfromdeletedFlr(entryParts(0))
                                        LogTheMessage("outlook id is---------" & entryParts(0) & "name is---------" & entryParts(1))
                                    Next
                                Next


                                ' The category is deleted on the server and then the TABLE11 rows
                                ' tied to its server id are dropped.
                                deletefolderinzoho(zrow(2))
                                ReadData("delete from TABLE11 where BB11 == '" & SqlText(zrow(2)) & "'", True, dbPath)
                            Else
                                chkfoldernotes = "true"
                                LogTheMessage("add to getdeletedolfolfer stru")
                                ' The array grows by one per recorded folder while rflcnt fills
                                ' from index 0, so after k folders it holds k+2 slots with the
                                ' last two unused; one folder gives slots 0 to 2 with only slot 0
                                ' filled.
                                ReDim Preserve getdeletedOl_folders(UBound(getdeletedOl_folders) + 1)
                                getdeletedOl_folders(rflcnt).id = zrow(2)
                                getdeletedOl_folders(rflcnt).name = zrow(1)
                                rflcnt = rflcnt + 1
                                ' With No, the note pairings in TABLE12 whose CC12 matches this
                                ' server category id are dropped.
                                ReadData("delete from TABLE12  where CC12== '" & SqlText(zrow(2)) & "' ", True, dbPath)
                            End If
                            ' This row removal runs for both answers, so each folder is handled
                            ' only once.
                            ReadData("delete from TABLE10  where BB10== '" & SqlText(zrow(0)) & "' ", True, dbPath)
                            LogTheMessage("Finished evdeza fld delete")

                        End If

                    End If
                Next

            End If
        Catch ex As Exception
            LogTheMessage("getDeletedoutlookfolder  error " & ex.StackTrace)
            LogTheMessage("getDeletedoutlookfolder  error " & ex.Message)
            LogTheMessage("getDeletedoutlookfolder  error " & ex.Source)
        End Try
    End Function

    ''' <summary>
    ''' Returns "true" as soon as outlookid equals the first "#"-field of an entry in the FindCal
    ''' list of the default Notes folder's subfolders; a scanned mismatch, an empty list or an error
    ''' gives "false".
    ''' </summary>
    Public Function Isoutlookfolderexist(outlookid As String) As String
        LogTheMessage("============Isoutlookfolderexist  " & outlookid & "=============")
        On Error GoTo L0
        Dim v_folders As String

        v_folders = NotesICSParser.FindCal(golapp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes).Folders)
        If Not v_folders = "" Then
            Dim Str As String() = Split(v_folders, ",")
            Dim objStr() As String
            Dim i, j As Integer
            ' For "id1#A,id2#B," the outer loop visits two entries and the inner loop, running
            ' once per entry, compares id1 and then id2 against outlookid.
            For i = 0 To UBound(Str) - 1
                objStr = Split(Str(i), "#")

                For j = 0 To UBound(objStr) - 1
                    If objStr(0) = outlookid Then


                        Return "true"
                    End If
                    ' Set to "false" after each mismatch, so the value returned after the loops
                    ' means no entry matched.
                    Isoutlookfolderexist = "false"
                Next
            Next
            Return Isoutlookfolderexist
        Else
            Isoutlookfolderexist = "false"
            Return Isoutlookfolderexist
        End If

        Exit Function
L0:
        LogTheMessage("Isoutlookfolderexist :" & Err.Description)
        LogTheMessage("Isoutlookfolderexist :" & Err.GetException().GetBaseException().Message)
        LogTheMessage("Isoutlookfolderexist :" & Err.Source)
        LogTheMessage("Isoutlookfolderexist :" & Err.ToString)
        Isoutlookfolderexist = "false"
        Return Isoutlookfolderexist
    End Function
    ''' <summary>
    ''' Asks the server to delete the category with action=delCate and returns its reply as the
    ''' function's value.
    ''' </summary>
    Public Function deletefolderinzoho(EvdezaId As String)
        LogTheMessage("deletefolderinzoho called ZOHOID = " & EvdezaId)
        Dim response As String = urlAccess(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=delCate&catzid=" & EvdezaId & "&ticket=" & gEvdezaTicketId & "", False)
        LogTheMessage("REsponse  :: " + response)
        deletefolderinzoho = response
    End Function
    ''' <summary>
    ''' Deletes on the server every note in the Outlook folder with the given EntryID, looking up
    ''' each note's server id in TABLE12 and then removing that pairing row by the note's EntryID.
    ''' </summary>
    Sub getnotesfromdeletedFlr(olFldId As String)
        LogTheMessage(" getnotesfromdeletedFlr outlook folder id " & olFldId)

        Dim folderItems As Outlook.Items = golapp.GetNamespace("MAPI").GetFolderFromID(olFldId).Items
        For Each itm As Outlook.NoteItem In folderItems
            Dim dbPath As String
            Dim zId As String
            zId = getZohonoteIdfromdb(itm.EntryID)
            Callzohodelete(zId, gEvdezaTicketId)
            LogTheMessage("zId--------" & zId)
            dbPath = bGetRegUserPath & "\data.zip"
            ReadData(" delete from TABLE12  where AA12== '" & SqlText(itm.EntryID) & "' ", True, dbPath)
        Next


    End Sub
    ''' <summary>
    ''' Writes OutlookNotes.ics with one VNOTE block for each note changed after TmpOlnoteSyncTime,
    ''' first from the default Notes folder and then from each subfolder in all_folders, so
    ''' GetOlICSNotesfolder must have filled that list first. Along the way it raises OlnoteSyncTime
    ''' to the newest modification time it sees and stores the number of exported notes under "TON"
    ''' in notesDetjsonObj.
    ''' </summary>
    Public Function listnotesbyfolder() As Boolean
        LogTheMessage("Entering listnotesbyfolder method")
        LogTheMessage("before witting")
        Dim fptr As Integer = FreeFile()

        ' FileMode.Create replaces any earlier OutlookNotes.ics, so the file holds only this run's
        ' export; the nested Using blocks close the writer and the stream even if an error
        ' escapes.
        Using fs As FileStream = New FileStream(bGetRegUserPath + "\OutlookNotes.ics", FileMode.Create)
            Using st As StreamWriter = New StreamWriter(fs, UTF8)
                st.Write("BEGIN:VJOURNAL" & vbCrLf)
                st.Write("X-WR-TIMEZONE:IST" & vbCrLf)
                Dim oStr As String() = Split(all_folders, ",")
                Dim idObj() As String
                Dim folder As Outlook.MAPIFolder = golapp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes)
                Dim Itms As Outlook.Items = folder.Items
                Dim str, str1, zid, zfid As String
                Dim exportedCount As Integer
                For Each itm As Outlook.NoteItem In Itms
                    LogTheMessage("Lastmodification of the notes " & itm.LastModificationTime & "----Time from DB----" & TmpOlnoteSyncTime)
                    Try
                        ' Example: with TmpOlnoteSyncTime at 10:00, a note last modified at 10:05
                        ' is exported and, if OlnoteSyncTime was still earlier, OlnoteSyncTime
                        ' becomes 10:05; a note modified at 09:59 is skipped.
                        If itm.LastModificationTime > TmpOlnoteSyncTime Then
                            exportedCount = exportedCount + 1
                            If itm.LastModificationTime > OlnoteSyncTime Then
                                OlnoteSyncTime = itm.LastModificationTime
                            End If

                            zid = getZohonoteIdfromdb(itm.EntryID)
                            ' A note that already has a server id ("0" means none) gets a TABLE13
                            ' row with its modification time before it is exported again.
                            If Not zid = "0" Then
                                notesConflictEntry(itm.EntryID, zid, itm.LastModificationTime)
                            End If
                            zfid = getzohofIdfromdb(folder.EntryID)

                            ' Blocks from the default folder carry CATEGORY but no CATEGORYID,
                            ' while the subfolder blocks below also carry the server folder id
                            ' from TABLE10.
                            str = "BEGIN:VNOTE"
                            str += vbCrLf & "NOTEID:" + zid
                            ' RemoveCR escapes line breaks and commas in the body so each note's
                            ' DESCRIPTION stays on one line of the file.
                            str += vbCrLf & "DESCRIPTION:" & RemoveCR(itm.Body)
                            str += vbCrLf & "OUTLOOKID:" + itm.EntryID
                            str += vbCrLf & "CATEGORY:" & folder.Name
                            str += vbCrLf & "LAST-MODIFIED:" & itm.LastModificationTime
                            str += vbCrLf & "END:VNOTE"

                            LogTheMessage(" " & str)

                            st.Write(str & vbCrLf)
                        End If

                    Catch ex As Exception
                        ' An error on one note is logged and the loop moves on to the next, so a
                        ' single failing item does not stop the export.
                        LogTheMessage("Error parsing outlook notes : " & ex.StackTrace)
                        LogTheMessage("Error parsing outlook notes : " & ex.Source)
                        LogTheMessage("Error parsing outlook notes : " & ex.Message)

                    End Try
                Next

                LogTheMessage("Going to all folders ")
                For i = 0 To UBound(oStr) - 1
                    idObj = Split(oStr(i), "#")
                    For j = 0 To UBound(idObj) - 1
                        LogTheMessage("idObj(0).ToStrin   " & idObj(0).ToString)
                        ' The folder is opened by idObj(j); with one "#" per entry the loop runs
                        ' only for j = 0, the EntryID part.
                        Dim folderobj As Outlook.MAPIFolder = golapp.GetNamespace("MAPI").GetFolderFromID(idObj(j))
                        Dim ItmsVal As Outlook.Items = folderobj.Items

                        For Each noteitm As Outlook.NoteItem In ItmsVal
                            LogTheMessage(" -------" & noteitm.LastModificationTime & "-----" & TmpOlnoteSyncTime)
                            Try
                                If noteitm.LastModificationTime > TmpOlnoteSyncTime Then
                                    exportedCount = exportedCount + 1
                                    If noteitm.LastModificationTime > OlnoteSyncTime Then
                                        OlnoteSyncTime = noteitm.LastModificationTime
                                    End If

                                    zid = getZohonoteIdfromdb(noteitm.EntryID)
                                    zfid = getzohofIdfromdb(folderobj.EntryID)
                                    If Not zid = "0" Then
                                        notesConflictEntry(noteitm.EntryID, zid, noteitm.LastModificationTime)
                                    End If

                                    str1 = "BEGIN:VNOTE"
                                    str1 = str1 & vbCrLf & "NOTEID:" + zid
                                    str1 = str1 & vbCrLf & "DESCRIPTION:" & RemoveCR(noteitm.Body)
                                    str1 = str1 & vbCrLf & "OUTLOOKID:" + noteitm.EntryID
                                    str1 = str1 & vbCrLf & "LAST-MODIFIED:" & noteitm.LastModificationTime
                                    str1 = str1 & vbCrLf & "CATEGORYID:" & zfid
                                    str1 = str1 & vbCrLf & "CATEGORY:" & folderobj.Name
                                    str1 = str1 & vbCrLf & "END:VNOTE"

                                    st.Write(str1 & vbCrLf)
                                End If
                            Catch ex As Exception
                                LogTheMessage("Error parsing outlook notes : " & ex.StackTrace)
                                LogTheMessage("Error parsing outlook notes : " & ex.Source)
                                LogTheMessage("Error parsing outlook notes : " & ex.Message)
                            End Try
                        Next

                    Next
                Next
                ' exportedCount starts at the Integer default of 0 and counts the notes written by
                ' both loops.
                notesDetjsonObj.Put("TON", exportedCount)
                st.Write("END:VJOURNAL")
            End Using
        End Using

        ' The string "true" is converted to the Boolean True on return.
        listnotesbyfolder = "true"
    End Function
    ''' <summary>
    ''' Escapes text for a one-line field: each LF and each CR becomes the two characters \n,
    ''' doubled \n pairs are then merged, and commas become \,. Example: "a" CR LF "b,c" becomes
    ''' a\n\nb,c after the first two steps, then a\nb,c, and finally a\nb\,c.
    ''' </summary>
    Function RemoveCR(ByRef thestr As String) As String
        thestr = Replace(thestr, vbLf, "\n")
        thestr = Replace(thestr, vbCr, "\n")
        thestr = Replace(thestr, "\n\n", "\n")
        thestr = Replace(thestr, ",", "\,")
        RemoveCR = thestr
    End Function
    Public Sub GetNotesfromzoho()

        LogTheMessage("Getting notes from evdeza")
        Dim responses As String

        ' Only notes changed on the server after TmpZohonoteSyncTime are requested, and the raw
        ' reply becomes EvdezaNotes.ics.
        responses = urlAccess(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=getAllNotes&modtime=" & TmpZohonoteSyncTime & "&ticket=" & gEvdezaTicketId, False)
        LogTheMessage("From EVDEZA Notes :: " & responses)
        writeZohonoteinFile(responses)
    End Sub
    ''' <summary>
    ''' Uploads the exported notes text with action=addnote and keeps the reply in
    ''' oXMLAddnotestozohoHttp, which CompleteNotesSync parses later into note pairings; the
    ''' function returns "true" whatever the reply is.
    ''' </summary>
    Public Function addnotestozoho(Olxml As String) As String

        oXMLAddnotestozohoHttp = uploadFileURL(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=addnote&ticket=" & gEvdezaTicketId, Olxml)


        LogTheMessage("Response from evdeza " & oXMLAddnotestozohoHttp)

        addnotestozoho = "true"
    End Function
    ''' <summary>
    ''' Returns the text listnotesbyfolder wrote to OutlookNotes.ics; the str argument is not read.
    ''' If the read fails, the error is logged and the function returns Nothing.
    ''' </summary>
    Function getnotesICS(str As String) As String
        On Error GoTo L0
        getnotesICS = File.ReadAllText(bGetRegUserPath & "\OutlookNotes.ics")
        GoTo L1
L0:
        LogTheMessage("Err.descrioption : " & Err.Description)
        LogTheMessage("err.number : " & Err.Number)
L1:
        LogTheMessage("Recevied Events")
    End Function

    ''' <summary>
    ''' Returns the server note id paired with an Outlook note EntryID in TABLE12, or "0" when there
    ''' is no pairing; callers test for "0" before treating the note as known. On an exception it
    ''' logs and returns Nothing.
    ''' </summary>
    Function getZohonoteIdfromdb(outlookid As String) As String

        Try

            Dim zId As String
            Dim resStr As JsonArray
            Dim dbPath As String
            Dim zcnt As Long
            Dim zrow As JsonArray
            dbPath = bGetRegUserPath & "\data.zip"
            resStr = ReadData("select BB12 from TABLE12 where AA12=='" + SqlText(outlookid) + "' ", True, dbPath)
            zcnt = resStr.Count

            If zcnt = 0 Then
                zId = "0"

            Else


                zrow = resStr.Item(0)
                zId = zrow(0).ToString()

            End If

            LogTheMessage("evdeza id modified  " + zId)
            getZohonoteIdfromdb = zId
        Catch ex As Exception
            LogTheMessage("get evdeza id error " + ex.Message)
            LogTheMessage("get evdeza id error " + ex.Source)
            LogTheMessage("get evdeza id error " + ex.StackTrace)
        End Try

    End Function


    ''' <summary>
    ''' Returns the server folder id CC10 paired in TABLE10 with an Outlook folder EntryID; the
    ''' integer 0 assigned for a missing row converts to the string "0".
    ''' </summary>
    Function getzohofIdfromdb(outlookFolderId As String) As String

        Dim resStr As JsonArray
        Dim dbPath As String
        Dim zfId As String
        Dim zcnt As Long
        Dim zrow As JsonArray
        dbPath = bGetRegUserPath & "\data.zip"
        resStr = ReadData("select CC10 from TABLE10 where BB10== '" & SqlText(outlookFolderId) & "' ", True, dbPath)
        zcnt = resStr.Count
        If zcnt = 0 Then
            zfId = 0

        Else

            zrow = resStr.Item(0)

            zfId = zrow(0)

        End If
        getzohofIdfromdb = zfId
    End Function

    ''' <summary>
    ''' Finishes a sync. When NoNotetoadd is True, it records pairings for notes the server just
    ''' created, then counts them under "AON" and runs NotesICSParser.outlookNotesParser. After that
    ''' it fetches the server time in milliseconds, saves both sync times through setNoteSyncTime
    ''' and clears the HTTP flags.
    ''' </summary>
    Sub CompleteNotesSync()
        LogTheMessage("Entering CompleteNotesSync")
        gsLoginSuccess = True

        Dim nids As String
        Dim cnt As Integer
        If NoNotetoadd = True Then

            ' The upload reply is read as semicolon-separated pairs of server id = Outlook
            ' EntryID. Example: "12=AB;34=CD;" splits into "12=AB", "34=CD" and an empty last
            ' piece, which the loop to UBound - 1 leaves out, so two pairings are stored.
            nids = Replace(oXMLAddnotestozohoHttp, vbCrLf, "")
            Dim nres As String() = Split(nids, ";")
            Dim zid, onid As String
            Dim objVal() As String
            Dim i As Integer
            If nids <> "" And nids <> "null" Then

                For i = 0 To UBound(nres) - 1
                    objVal = Split(nres(i), "=")
                    onid = objVal(1)
                    zid = objVal(0)
                    ' The note is opened by its EntryID so that its parent folder's EntryID can be
                    ' stored with the pairing.
                    Dim noteitm As Outlook.NoteItem = CType(golapp.GetNamespace("MAPI").GetItemFromID(onid), Outlook.NoteItem)
                    cnt += 1
                    addzohonotesinoutlook(Trim(onid), Trim(zid), noteitm.Parent.EntryID)
                Next

            End If
        End If
        notesDetjsonObj.Put("AON", cnt)
        NotesICSParser.outlookNotesParser()
        ' This returns Nothing when the session check fails; the time this sync started from is
        ' then kept.
        ZohonoteSyncTime = getnoteServerTime("true")
        If ZohonoteSyncTime = "" Then ZohonoteSyncTime = TmpZohonoteSyncTime
        ' setNoteSyncTime writes OlnoteSyncTime, as raised during the export, together with this
        ' server time.
        setNoteSyncTime()
        HTTPAddnoteBool = False
        HTTPGetnoteBool = False

        NoNotetoadd = False
    End Sub
    ''' <summary>
    ''' Saves the raw server reply as EvdezaNotes.ics, replacing any earlier file because of
    ''' FileMode.Create; on a write error the user sees a dialog and the error is logged.
    ''' </summary>
    Function writeZohonoteinFile(EvdezaStr As String) As Boolean
        On Error GoTo L0
        LogTheMessage("Calling")

        Dim loc As String = bGetRegUserPath & "\EvdezaNotes.ics"

        Using fs As FileStream = New FileStream(loc, FileMode.Create)
            Using st As StreamWriter = New StreamWriter(fs, UTF8)
                st.Write(EvdezaStr)
            End Using
        End Using

        LogTheMessage("Completed Writing")

        writeZohonoteinFile = True

        GoTo L1
L0:
        sMsgDlg("Error While writing Evdeza Value", 0)
        writeZohonoteinFile = False
        LogTheMessage("Error While writing Evdeza Value " & Err.Description)
L1:
        Return True
    End Function
    ''' <summary>
    ''' Stores one TABLE12 pairing of Outlook EntryID, server note id and parent folder EntryID,
    ''' with the EntryID repeated in the fourth column and "OUTLOOK" in the fifth. If a row for the
    ''' EntryID already exists, nothing is inserted, so a repeated call keeps the first pairing. The
    ''' Boolean result is returned as the string "True" or "False".
    ''' </summary>
    Function addzohonotesinoutlook(outlookid As String, EvdezaId As String, OlFldStr As String) As String
        LogTheMessage("inside add-----------" + EvdezaId)
        On Error GoTo L0
        Dim dbPath As String
        Dim zcnt As Long
        Dim resStr As JsonArray

        dbPath = bGetRegUserPath & "\data.zip"
        ' Each value is trimmed because the ids come from split server text.
        resStr = ReadData("select * from TABLE12 where AA12='" + SqlText(Trim(outlookid)) + "'", True, dbPath)

        zcnt = resStr.Count

        If zcnt = 0 Then
            resStr = ReadData("insert into TABLE12 values('" & SqlText(Trim(outlookid)) & "','" & SqlText(Trim(EvdezaId)) & "','" & SqlText(Trim(OlFldStr)) & "','" & SqlText(Trim(outlookid)) & "','OUTLOOK')", True, dbPath)
            Return True
        Else

            Return False
        End If

L0:
        LogTheMessage("Error in addzohonotesinoutlook : " & Err.Description)
        LogTheMessage("Error in addzohonotesinoutlook : " & Err.Number)
        LogTheMessage("Error in addzohonotesinoutlook : " & Err.Source)
        Return False
    End Function
    ''' <summary>
    ''' Loads the last sync times from the TABLE5 row with AA5 = 2: BB5 is the Outlook-side time and
    ''' CC5 the server-side time. A stored "0" or a missing row sets the Outlook time to five years
    ''' before now, and a missing row also sets the server time to "0".
    ''' </summary>
    Sub SetUsernotevalue()

        LogTheMessage("SetUsernotevalue function called")
        Dim dbPath As String
        Dim oval As JsonArray
        Dim resStr As JsonArray
        resStr = New JsonArray()
        oval = New JsonArray()
        Dim fdate As Date = Now
        fdate = fdate.AddYears(-5)
        dbPath = bGetRegUserPath & "\data.zip"

        resStr = ReadData("select BB5,CC5 from TABLE5 where AA5=2", True, dbPath)
        If resStr.Count > 0 Then
            oval = resStr.Item(0)

            If oval(0) = "0" Then
                fdate.AddYears(-5)
                OlnoteSyncTime = fdate
            Else

                OlnoteSyncTime = oval(0)
            End If
            ZohonoteSyncTime = oval(1)
        Else
            OlnoteSyncTime = fdate
            ZohonoteSyncTime = "0"
        End If

        LogTheMessage("Oultook time in DB " & OlnoteSyncTime & " Evdeza time in db  " & ZohonoteSyncTime)
    End Sub
    ''' <summary>
    ''' With a real EntryID, returns its paired server note id or "0". With "0" as the argument, it
    ''' returns the number of rows in TABLE12 as a string, or "0" when the table is empty.
    ''' </summary>
    Function chkforfirstSync(OlId As String) As String

        Dim resStr As JsonArray
        Dim zrow As JsonArray
        Dim dbPath As String
        Dim zcnt As Long
        dbPath = bGetRegUserPath & "\data.zip"


        If Not OlId = "0" Then
            resStr = ReadData("select BB12 from TABLE12 where AA12='" + SqlText(OlId) + "'", True, dbPath)
            zcnt = resStr.Count
            If zcnt > 0 Then
                zrow = resStr.Item(0)

                chkforfirstSync = zrow(0)

            Else
                chkforfirstSync = "0"
            End If
        Else
            resStr = ReadData("SELECT count(*) FROM TABLE12", True, dbPath)
            zcnt = resStr(0)(0)
            If zcnt > 0 Then

                chkforfirstSync = zcnt

            Else
                chkforfirstSync = "0"
            End If
        End If
    End Function
    ''' <summary>
    ''' Saves both sync times to the TABLE5 row with AA5 = 2 and then empties both exchange files.
    ''' The Outlook time is first moved forward two seconds, so a note last changed at 10:05:00 is
    ''' stored against 10:05:02 and is then earlier than the stored value.
    ''' </summary>
    Sub setNoteSyncTime()

        Dim dbPath As String
        dbPath = bGetRegUserPath & "\data.zip"

        OlnoteSyncTime = OlnoteSyncTime.AddSeconds(2)

        ReadData("update TABLE5 set BB5= '" & SqlText(OlnoteSyncTime) & "',CC5= '" & SqlText(ZohonoteSyncTime) & "' where AA5= 2", True, dbPath)

        Try

            ' Both exchange files are emptied after the times are saved.
            System.IO.File.WriteAllText(bGetRegUserPath & "\OutlookNotes.ics", "")
            System.IO.File.WriteAllText(bGetRegUserPath & "\EvdezaNotes.ics", "")

        Catch ex As Exception
            LogTheMessage("Error in setNoteSyncTime :  " & ex.Message)
            LogTheMessage("Error in setNoteSyncTime :  " & ex.StackTrace)
            LogTheMessage("Error in setNoteSyncTime :  " & ex.Source)
        End Try
    End Sub
    ''' <summary>
    ''' Finds paired Outlook notes that were deleted: a note whose parent folder is named "Deleted
    ''' Items" or "Trash", or that can no longer be opened by its EntryID, has its server copy
    ''' deleted through Callzohodelete, which also drops the TABLE12 row.
    ''' </summary>
    Function getDeletedOlnotes() As Boolean
        On Error Resume Next
        LogTheMessage("Entering getDeletedOlNotes Method ... ")
        Dim dbPath As String
        dbPath = bGetRegUserPath & "\data.zip"
        Dim sqlSt As String = "select AA12 from TABLE12"
        Dim resStr As JsonArray
        resStr = ReadData(sqlSt, True, dbPath)
        Dim zcnt As Long = resStr.Count
        If zcnt > 0 Then
            Dim zrow As JsonArray
            Dim ono As Microsoft.Office.Interop.Outlook.NoteItem
            Dim i As Integer
            Dim outid, zid As String
            For i = 0 To zcnt - 1
                zrow = resStr.Item(i)
                outid = zrow(0)
                ono = CType(golapp.GetNamespace("MAPI").GetItemFromID(outid), Outlook.NoteItem)
                If Not ono Is Nothing Then

                    Dim fld As Outlook.Folder = CType(ono.Parent, Outlook.Folder)
                    If fld.Name = "Deleted Items" Or fld.Name = "Trash" Then
                        LogTheMessage("in deleted items folder")
                        zid = chkforfirstSync(outid)
                        If Not zid = "0" Then
                            Callzohodelete(zid, gEvdezaTicketId)
                        End If
                    End If
                Else
                    zid = chkforfirstSync(outid)
                    If Not zid = "0" Then
                        Callzohodelete(zid, gEvdezaTicketId)
                    End If

                End If
                ' Clearing ono matters under On Error Resume Next: when GetItemFromID fails for
                ' the next id, ono stays Nothing and that note takes the Else branch instead of
                ' being judged by the previous note's folder.
                ono = Nothing
            Next
        End If
        getDeletedOlnotes = True
        LogTheMessage("Exiting getDeletedOlNotes Method")
    End Function
    ''' <summary>
    ''' Deletes one note on the server with action=delnote and removes the TABLE12 row with that
    ''' server id only when the reply shows no expired session; the IAM argument is not used, and
    ''' the global gEvdezaTicketId is sent instead.
    ''' </summary>
    Sub Callzohodelete(EvdezaId As String, IAM As String)
        LogTheMessage("Delete notes event  from evdeza ")
        Dim respDel As String
        Dim dbPath As String
        respDel = urlAccess(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=delnote&noteId=" & EvdezaId & "&ticket=" & gEvdezaTicketId, False)
        respDel = Replace(respDel, vbCrLf, "")

        ' Two replies count as an expired session: the exact text "Session Invalid" and any reply
        ' containing the server's HTML error message. Both clear the ticket and the login flag,
        ' prompt the user and leave the pairing row in place.
        If respDel = "Session Invalid" Then

            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Exit Sub
        End If
        If InStr(respDel, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then

            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)

            Exit Sub
        End If
        dbPath = bGetRegUserPath & "\data.zip"
        ReadData("delete from TABLE12 where BB12='" & SqlText(EvdezaId) & "'", True, dbPath)

    End Sub

    ''' <summary>
    ''' Fetches the server ids of notes deleted on the server, finds each paired Outlook note
    ''' through NotesICSParser.getOlnoteIdByZohonoteId, and deletes it with DelOLNotes when a
    ''' pairing exists.
    ''' </summary>
    Function getDeletedZohonotes() As Boolean

        Dim resDel As String
        On Error GoTo L0
        LogTheMessage("getting deleted notes from evdeza...")
        resDel = urlAccess(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=getDeletedNotes&ticket=" & gEvdezaTicketId, False)
        LogTheMessage("Res-------" & resDel)
        resDel = Replace(resDel, vbCrLf, "")
        ' On "Session Invalid", control falls through to L0, so the error lines are logged with an
        ' empty Err and the function returns False.
        If resDel = "Session Invalid" Then

            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
        Else
            ' A ";" is appended and the loop runs up to UBound itself, so every piece is looked
            ' up, including the empty one after the last semicolon; "7;9" becomes "7;9;", and the
            ' ids 7, 9 and "" are tried.
            resDel = Replace(resDel, vbCrLf, "") + ";"
            If Not String.IsNullOrEmpty(resDel) Then
                Dim delnidstr() As String = Split(resDel, ";")
                Dim olNoteId As String
                Dim i As Integer
                For i = 0 To UBound(delnidstr)
                    LogTheMessage(delnidstr(i))

                    olNoteId = NotesICSParser.getOlnoteIdByZohonoteId(delnidstr(i))
                    If Not olNoteId = "0" Then
                        DelOLNotes(olNoteId)
                    End If
                Next


            End If
            getDeletedZohonotes = True
            GoTo L1

        End If
L0:
        LogTheMessage("Error in EvdezaDelSync : " & Err.Description)
        LogTheMessage("Error in EvdezaDelSync : " & Err.Number)
        LogTheMessage("Error in EvdezaDelSync : " & Err.Source)
        getDeletedZohonotes = False
L1:
        LogTheMessage("Exiting EvdezaDelSync Method")
        Exit Function
    End Function

    ''' <summary>
    ''' Deletes the Outlook note with the given EntryID and its TABLE12 row; when the id does not
    ''' resolve to a note, neither happens.
    ''' </summary>
    Sub DelOLNotes(OlId As String)
        LogTheMessage("Delete from outlook called")
        Dim dbPath As String
        Dim nitm As Outlook.NoteItem = CType(golapp.GetNamespace("MAPI").GetItemFromID(OlId), Outlook.NoteItem)
        If Not nitm Is Nothing Then
            nitm.Delete()
            dbPath = bGetRegUserPath & "\data.zip"
            ReadData("delete from TABLE12 where AA12='" & SqlText(OlId) & "'", True, dbPath)
        End If
    End Sub
    ''' <summary>
    ''' Returns the server's current time as text from action=ctime, passing isMillis through;
    ''' CompleteNotesSync asks with "true". On either expired-session reply the ticket and login
    ''' flag are cleared and the function returns Nothing.
    ''' </summary>
    Function getnoteServerTime(Optional isMillis As String = "") As String

        Dim reqTime As String

        reqTime = urlAccess(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=ctime&isMillis=" & isMillis & "&ticket=" & gEvdezaTicketId, False)
        reqTime = Replace(reqTime, vbCrLf, "")
        If reqTime = "Session Invalid" Then
            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
        ElseIf InStr(reqTime, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then

            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)


        Else
            getnoteServerTime = reqTime
        End If

    End Function

    ''' <summary>
    ''' Inserts one TABLE13 row of Outlook EntryID, server note id and Outlook modification time;
    ''' the export calls it for notes that already have a pairing. On failure the error is logged
    ''' and the function returns False.
    ''' </summary>
    Function notesConflictEntry(ByVal OutlookStr As String, ByVal EvdezaStr As String, ByVal OlModTime As String) As Boolean
        Try
            Dim dbPath As String
            dbPath = bGetRegUserPath & "\data.zip"
            ReadData("insert into TABLE13 values('" & SqlText(OutlookStr) & "','" & SqlText(EvdezaStr) & "','" & SqlText(OlModTime) & "')", True, dbPath)
            notesConflictEntry = True
        Catch ex As Exception
            LogTheMessage("Conflict error " & ex.Message)
            LogTheMessage("Conflict error " & ex.Source)
            LogTheMessage("Conflict error " & ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' Creates a COM object by its ProgID through late binding, hands it the note as Item and
    ''' returns its Body; the message boxes pause at each step.
    ''' </summary>
    Public Function GetRedempdesc(ByVal olApt As Outlook.NoteItem) As String

        MsgBox("chaek")
        Dim redempdesc As String

        Dim rdmItem = CreateObject("Redemption.RDOSession")
        MsgBox("chaek-----------1")
        rdmItem.Item = olApt
        MsgBox("chaek------------2")
        MsgBox("check redemption ")

        redempdesc = rdmItem.Body


        GetRedempdesc = redempdesc
    End Function
End Module
