' Runs one notes sync pass between Outlook's Notes folder and a remote server, using a local
' database file under the user path as the map between Outlook folder EntryIDs and server folder
' ids. notestriggerfn stores the Outlook application, user path, ticket and server URL in shared
' fields that every later step reads, then callmain runs the folder and note steps in a fixed
' order. Folders are first split into mapped and unmapped lists on each side, addnotesfolder then
' creates or renames folders from those lists, and notes are handled after that. Four counters in
' notesDetjsonObj are reset at the start and returned as the result.
Imports Jayrock.Json
Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' The ProgId lets COM clients create this class by that name.
''' </summary>
<System.Runtime.InteropServices.ProgId("TimeConvertion_NET.TimeConvertion")>
Public Class notesTimeConvertion

    ''' <summary>
    ''' Entry point: the shared fields must be set before callmain, because the helpers read them
    ''' instead of taking parameters.
    ''' </summary>
    Public Function notestriggerfn(ByVal app As Outlook.Application, ByVal zticket As String, ByVal upath As String, ByVal serverurl As String) As JsonObject
        golapp = app
        bGetRegUserPath = upath
        LogTheMessage("notes trigger function called ")
        gEvdezaTicketId = zticket
        BIZ_SERVERURL = serverurl
        SetUsernotevalue()

        Return callmain()
    End Function
    ''' <summary>
    ''' Returns notesDetjsonObj even after an error, because the handler falls through to endpart,
    ''' so callers may get counters that were only partly updated.
    ''' </summary>
    Public Function callmain() As JsonObject
        On Error GoTo Err

        notesDetjsonObj.Put("TON", 0)
        notesDetjsonObj.Put("AON", 0)
        notesDetjsonObj.Put("TZN", 0)
        notesDetjsonObj.Put("AZN", 0)
        Chknote = False
        ' Chknote is True only when chkforfirstSync returns "0".
        If chkforfirstSync("0") = "0" Then
            Chknote = True
        End If
        cleanUp()
        GetDeletedzohoFolders()

        Dim olfolder As String
        Dim zohofolder As String
        ' The mapping arrays must be filled before addnotesfolder, which reads Outlook_folders,
        ' Evdeza_folders and both add lists.
        olfolder = GetOlICSNotesfolder()
        GetDeletedOutlFolders()
        zohofolder = GetNotefolderfromzoho()
        mapOutlooknotefolders(olfolder)
        mapZohonotefolders(zohofolder)
        addnotesfolder()

        getaddedzohoFolder()
        ' The sync times are copied after the folder work and before any note step runs.
        TmpOlnoteSyncTime = OlnoteSyncTime
        TmpZohonoteSyncTime = ZohonoteSyncTime

        getDeletedOlnotes()
        getDeletedZohonotes()

        Dim Onotesxml As String
        Onotesxml = listnotesbyfolder()

        NoNotetoadd = True
        ' listnotesbyfolder signals no Outlook notes with the literal string "false"; in that case
        ' the upload is skipped and only the two flags are set.
        If Onotesxml <> "false" Then
            Onotesxml = getnotesICS(Onotesxml)
            LogTheMessage("outlook notes  " & Onotesxml)
        End If
        GetNotesfromzoho()
        If Onotesxml <> "false" Then
            Call addnotestozoho(Onotesxml)
        Else
            NoNotetoadd = False
            HTTPAddnoteBool = True
        End If

        CompleteNotesSync()

        GoTo endpart
Err:
        LogTheMessage(Err.Description)
        LogTheMessage(Err.Source)
endpart:
        LogTheMessage("values  " & notesDetjsonObj.Item("TON"))
        LogTheMessage("values  " & notesDetjsonObj.Item("AON"))
        LogTheMessage("values  " & notesDetjsonObj.Item("TZN"))
        LogTheMessage("values  " & notesDetjsonObj.Item("AZN"))
        Return notesDetjsonObj
    End Function

    ''' <summary>
    ''' Splits the Outlook folder list into folders already in TABLE10 (Outlook_folders) and new
    ''' ones (addtozoho_folders); it sets no return value.
    ''' </summary>
    Function mapOutlooknotefolders(ByVal outlookfolder As String) As String
        LogTheMessage("Mapping Outlook Folders ")
        Dim zId, dbPath As String
        On Error GoTo Err

        dbPath = bGetRegUserPath & "\data.zip"
        Dim entries(), entryParts() As String
        Dim i, t, c, oc As Integer
        entries = Split(outlookfolder, ",")
        c = 0

        ' Each add grows the array by one before filling slot c, so one empty slot always trails
        ' the filled ones and loops over it stop at UBound - 1.
        ReDim addtozoho_folders(0)
        ReDim Outlook_folders(0)

        ' The last split element is skipped, so the list is expected to end with a comma:
        ' "a#Work,b#Home," visits two entries.
        For i = 0 To UBound(entries) - 1
            entryParts = Split(entries(i), "#")
            ' For an "id#name" entry, entryParts has two elements, so this body runs once.
            For t = 0 To UBound(entryParts) - 1
                ' A zero row count means the Outlook id has no TABLE10 row yet.
                zId = checkdbdata(entryParts(0), entryParts(1))
                If zId = 0 Then
                    ReDim Preserve addtozoho_folders(UBound(addtozoho_folders) + 1)
                    addtozoho_folders(c).id = entryParts(0)
                    addtozoho_folders(c).name = entryParts(1)

                    c = c + 1
                Else
                    ReDim Preserve Outlook_folders(UBound(Outlook_folders) + 1)
                    Outlook_folders(oc).id = entryParts(0)
                    Outlook_folders(oc).name = entryParts(1)
                    oc = oc + 1
                End If
            Next t
        Next i
        Exit Function
Err:
        ' Any error shows a message box, is logged, and Resume Next carries on with the statement
        ' after the failing one.
        MsgBox(Err.Description)

        LogTheMessage("Error in mapOutlooknotefolders  : " & Err.Description)
        LogTheMessage("Error in mapOutlooknotefolders  : " & Err.Source)
        LogTheMessage("Error in mapOutlooknotefolders  : " & Err.Number)

        Resume Next
    End Function
    ''' <summary>
    ''' Splits the server folder list into folders already mapped in TABLE10 (Evdeza_folders) and
    ''' new ones (addtooutlook_folders). Entries named "default" go in neither list.
    ''' </summary>
    Function mapZohonotefolders(ByVal zohofolder As String)
        LogTheMessage("Mapping evdeza notes folders called ")
        Dim defaultfolder As Outlook.MAPIFolder
        On Error GoTo Err
        defaultfolder = golapp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes)
        Dim dbPath As String = bGetRegUserPath & "\data.zip"

        Dim entries(), entryParts() As String
        Dim i, t, c, cid As Integer
        Dim zcatId As String
        cid = 0

        ' Both arrays start with two slots, so after n adds slot n is still empty and is reached
        ' by loops that stop at UBound - 1.
        ReDim Evdeza_folders(1)
        ReDim addtooutlook_folders(1)
        defaultfolderid = ""   ' the signed-in user's own default category is taken below
        entries = Split(zohofolder, ",")
        For i = 0 To UBound(entries) - 1
            entryParts = Split(entries(i), "#")

            For t = 0 To UBound(entryParts) - 1

                If entryParts(1) <> "default" Then
                    On Error GoTo Err
                    zcatId = checkzohodata(entryParts(0), entryParts(1))
                    If zcatId = 0 Then
                        ReDim Preserve addtooutlook_folders(UBound(addtooutlook_folders) + 1)
                        addtooutlook_folders(cid).id = entryParts(0)
                        addtooutlook_folders(cid).name = entryParts(1)
                        cid = cid + 1
                    Else
                        ReDim Preserve Evdeza_folders(UBound(Evdeza_folders) + 1)
                        Evdeza_folders(c).id = entryParts(0)
                        Evdeza_folders(c).name = entryParts(1)
                        c = c + 1
                    End If

                Else
                    ' Only the first "default" entry's id is kept.
                    If defaultfolderid = "" Then
                        defaultfolderid = entryParts(0)
                    End If
                End If
            Next t
        Next i
        Exit Function
Err:
        ' Every error here shows the same dialog text, whatever the cause, and then resumes.
        sMsgDlg("Folder already exists", 0)
        LogTheMessage("Error in mapZohonotefolders  :  " & Err.Description)
        LogTheMessage("Error in mapZohonotefolders  :  " & Err.Source)
        LogTheMessage("Error in mapZohonotefolders  :  " & Err.Number)
        Resume Next
    End Function
    ''' <summary>
    ''' Sends catname (URL-escaped) and the parent id to the server's addCate action and returns the
    ''' reply with line breaks removed and trimmed; addnotesfolder treats "-1" as a failed create.
    ''' </summary>
    Function addnotefoldertozoho(ByVal catname As String, ByVal zohocatid As String) As String
        addnotefoldertozoho = Trim(Replace(urlAccess(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=addCate&catname=" & Uri.EscapeDataString(catname) & "&catzid=" & zohocatid & "&ticket=" & gEvdezaTicketId, False), vbCrLf, ""))
    End Function
    ''' <summary>
    ''' Returns how many TABLE10 rows hold this Outlook id in BB10; catname is not used.
    ''' </summary>
    Function checkdbdata(ByVal catId As String, ByVal catname As String) As Long

        LogTheMessage("check id in db " & catId)
        Dim dbPath As String

        dbPath = bGetRegUserPath & "\data.zip"

        Return ReadData("select * from TABLE10 where BB10 =='" & SqlText(catId) & "'", True, dbPath).Count
    End Function
    ''' <summary>
    ''' Same check against CC10, the server-side id column; the id is trimmed first.
    ''' </summary>
    Function checkzohodata(ByVal zohocatid As String, ByVal catname As String) As Long
        LogTheMessage("checkzohodata   called  evdeza id : " & zohocatid)

        Dim dbPath As String
        dbPath = bGetRegUserPath & "\data.zip"

        Return ReadData("select * from TABLE10 where CC10 =='" & SqlText(Trim(zohocatid)) & "'", True, dbPath).Count
    End Function

    ''' <summary>
    ''' The id passed in is matched against BB10, the Outlook column, and that row's CC10 becomes
    ''' the parent; with no row the folder is created with parent 0.
    ''' </summary>
    Function addeditfolder(ByVal zohocatid As String, ByVal catname As String) As String

        Dim dbPath As String
        dbPath = bGetRegUserPath & "\data.zip"
        Dim result As JsonArray
        result = ReadData("select CC10 from TABLE10 where BB10 =='" & SqlText(zohocatid) & "'", True, dbPath)

        If result.Count > 0 Then
            Dim parentfolder As JsonArray
            parentfolder = result.Item(0)
            addeditfolder = addnotefoldertozoho(catname, parentfolder.Item(0))
        Else
            addeditfolder = addnotefoldertozoho(catname, 0)
        End If

    End Function
    ''' <summary>
    ''' Fetches the server folder list again and upserts each non-default folder into TABLE11 by its
    ''' id, so TABLE11 ends up with one name per server id.
    ''' </summary>
    Sub getaddedzohoFolder()

        Dim dbPath As String
        dbPath = bGetRegUserPath & "\data.zip"

        Dim entries(), entryParts() As String
        Dim i, t As Integer

        entries = Split(GetNotefolderfromzoho(), ",")
        For i = 0 To UBound(entries) - 1
            entryParts = Split(entries(i), "#")

            For t = 0 To UBound(entryParts) - 1
                If entryParts(1) <> "default" Then
                    If ReadData("select * from TABLE11 where BB11 =='" & SqlText(entryParts(0)) & "'", True, dbPath).Count = 0 Then

                        ReadData("insert into TABLE11 values('" & escape(entryParts(1)) & "','" & SqlText(entryParts(0)) & "')", True, dbPath)

                    Else
                        ReadData("update TABLE11 set AA11 = '" & escape(entryParts(1)) & "' where BB11 ='" & SqlText(entryParts(0)) & "'", True, dbPath)
                    End If
                End If
            Next t
        Next i
    End Sub
    ''' <summary>
    ''' Three passes: reconcile names of mapped folders, create Outlook folders for new server
    ''' folders, then create server folders for new Outlook folders.
    ''' </summary>
    Sub addnotesfolder()
        LogTheMessage("addnotesfolder called")
        Dim catid_c, zid As String
        Dim dbPath As String
        On Error GoTo Err
        Dim defaultfolder As Outlook.MAPIFolder

        Dim rs1 As JsonArray
        Dim rs2 As JsonArray

        defaultfolder = golapp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes)

        dbPath = bGetRegUserPath & "\data.zip"
        Dim i, j, k As Integer
        LogTheMessage("Total Outlook folder count " & UBound(Outlook_folders))
        For i = 0 To UBound(Outlook_folders) - 1
            LogTheMessage(Outlook_folders(i).id & "   " & Outlook_folders(0).id)
            rs1 = ReadData("select CC10 from TABLE10 where BB10=='" & SqlText(Outlook_folders(i).id) & "'", True, dbPath)

            If rs1.Count > 0 Then
                Dim row As JsonArray
                Dim newfolder, pid, pname As String
                Dim index As Integer
                row = rs1.Item(0)
                ' Finds the mapped server folder's position in Evdeza_folders, or -1 when it is
                ' absent.
                index = getEvdezaName(row.Item(0))
                ' A mapped service id missing from Evdeza_folders ends the whole sub, so no
                ' folders are created on either side in this run.
                If index < 0 Then

                    Exit Sub

                End If
                pname = Evdeza_folders(index).name
                pid = Evdeza_folders(Replace(index, vbCrLf, "")).id
                ' A name is changed only when the Outlook and server names differ.
                If pname <> "" Then
                    If Outlook_folders(i).name <> pname Then
                        newfolder = ""

                        rs2 = ReadData("select * from TABLE11 where AA11 =='" & SqlText(pname) & "'", True, dbPath)

                        ' When no TABLE11 row has the server name, the Outlook folder is renamed
                        ' to match it; otherwise a server folder with the Outlook name is created
                        ' under pid, and TABLE10 keeps the Outlook name.
                        If rs2.Count = 0 Then

                            golapp.GetNamespace("MAPI").GetFolderFromID(Outlook_folders(i).id).Name = Evdeza_folders(index).name
                            rs1 = ReadData("update TABLE10 set AA10='" & SqlText(pname) & "' where BB10=='" & SqlText(Outlook_folders(i).id) & "'", True, dbPath)
                        Else
                            newfolder = addnotefoldertozoho(Outlook_folders(i).name, pid)
                            rs1 = ReadData("update TABLE10 set AA10='" & SqlText(Outlook_folders(i).name) & "' where BB10=='" & SqlText(Outlook_folders(i).id) & "'", True, dbPath)
                        End If
                    End If
                End If
            End If
        Next i
        ' New server folders become subfolders of the default Notes folder, and their new EntryIDs
        ' are stored in TABLE10 with flag 'FALSE'.
        For j = 0 To UBound(addtooutlook_folders) - 1

            Dim fresult As String
            ' Entries with an empty name, such as the trailing spare slot, are skipped.
            If addtooutlook_folders(j).name <> "" Then

                catid_c = defaultfolder.Folders.Add(addtooutlook_folders(j).name).EntryID
                fresult = addtooutlook_folders(j).id

                ' If the server id also appears in getdeletedOl_folders, TABLE16 records the old
                ' id, the new EntryID and the name.
                For k = 0 To UBound(getdeletedOl_folders) - 1
                    If getdeletedOl_folders(k).id = fresult Then
                        rs1 = ReadData("insert into TABLE16 values('" & SqlText(getdeletedOl_folders(k).id) & "','" & SqlText(catid_c) & "','" & escape(addtooutlook_folders(j).name) & "')", True, dbPath)
                    End If

                Next

                rs2 = ReadData("insert into TABLE10 values('" & escape(addtooutlook_folders(j).name) & "','" & SqlText(catid_c) & "','" & SqlText(addtooutlook_folders(j).id) & "','FALSE','')", True, dbPath)

            End If
        Next j

        LogTheMessage("No of Folders to add in Evdeza " & UBound(addtozoho_folders) - 1)
        ' New Outlook folders are created on the server at top level (parent 0).
        For j = 0 To UBound(addtozoho_folders) - 1
            If addtozoho_folders(j).name <> "" Then
                zid = addnotefoldertozoho(addtozoho_folders(j).name, 0)
                ' When the server replies "-1", no mapping row is written.
                If zid <> "-1" Then
                    rs1 = ReadData("insert into TABLE10 values('" & escape(addtozoho_folders(j).name) & "','" & SqlText(addtozoho_folders(j).id) & "','" & SqlText(zid) & "','FALSE','')", True, dbPath)
                End If

            End If
        Next

        Exit Sub
' No Resume here, so the first error ends the sub and later folders in the pass are not processed.
Err:
        LogTheMessage("error while adding Folder to Evdeza:     " & Err.Description)
        LogTheMessage("error while adding Folder to Evdeza:     " & Err.Source)
        LogTheMessage("error while adding Folder to Evdeza:     " & Err.ToString)
    End Sub
    ''' <summary>
    ''' Linear scan that returns the index of the last matching id, or -1 when none match.
    ''' </summary>
    Function getEvdezaName(ByVal zId As String) As Integer
        Dim i, matchIndex As Integer

        matchIndex = -1

        For i = 0 To UBound(Evdeza_folders) - 1
            If Evdeza_folders(i).id = zId Then
                matchIndex = i

            End If
        Next i

        getEvdezaName = matchIndex

    End Function
    ''' <summary>
    ''' Doubles single quotes so values can sit inside quoted SQL literals: O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
End Class
Public Class Addnotereadystatehander

End Class
