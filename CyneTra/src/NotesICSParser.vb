' Notes counterparts of dorvaNor's TasksIcsParser/Tasks routines, over CyneTra's tables: TABLE10 folder map
' (AA10 name, BB10 Outlook id, CC10 service id), TABLE12 note map (AA12 Outlook id, BB12 service id, CC12 Outlook folder id),
' TABLE13 notes changed in Outlook since the last sync (AA13 Outlook id, BB13 service id, CC13 Outlook time), TABLE16 folders re-made in Outlook.
Module NotesICSParser
    ''' <summary>
    ''' "EntryID#Name," for every folder below Fldr, depth first, a parent before its subfolders.
    ''' </summary>
    Public Function FindCal(ByVal Fldr As Outlook.Folders) As String
        Dim calLst As String = ""
        For ct = 1 To Fldr.Count
            calLst = calLst & Fldr(ct).EntryID & "#" & Fldr(ct).Name & ","
            If Fldr(ct).Folders.Count > 0 Then calLst = calLst & FindCal(Fldr(ct).Folders)
        Next
        Return calLst
    End Function

    ' The first column of the first row, or "0" when the query finds none.
    Private Function FirstValue(ByVal qry As String, ByVal value As String) As String
        Dim rows As JsonArray = ReadData(qry, True, bGetRegUserPath & EVDEZA_USER_DATA, value)
        Return If(rows.Count = 0, "0", "" & rows(0)(0))
    End Function

    Public Function GetOLfldIdByzohofldId(ByVal zohofldId As String) As String
        Return FirstValue("select BB10 from TABLE10 where CC10=@p0", zohofldId)
    End Function

    Public Function getOlnoteIdByZohonoteId(ByVal zohonoteId As String) As String
        Return FirstValue("select AA12 from TABLE12 where BB12=@p0", Trim(zohonoteId))
    End Function

    ''' <summary>
    ''' Drops the note mappings of an Outlook folder (CC12), as dorvaNor's updateOLTaskIdindb does for tasks.
    ''' </summary>
    Public Sub updateOLNoteIdindb(ByVal OLfolderId As String)
        ReadData("delete from TABLE12 where CC12=@p0", True, bGetRegUserPath & EVDEZA_USER_DATA, OLfolderId)
    End Sub

    ''' <summary>
    ''' "Nothing": the note was not changed in Outlook since the last sync; "False": the Outlook change is newer
    ''' (Outlook wins); "Check": the service's change is at least as new.
    ''' </summary>
    Public Function chkConf(ByVal OutlookStr As String, ByVal EvdezaStr As String, ByVal EvdezaModTime As String) As String
        Dim olTime As String = FirstValue("select CC13 from TABLE13 where BB13=@p0", Trim(EvdezaStr))
        If olTime = "0" Then Return "Nothing"
        Return If(Date.Parse(olTime) > Date.Parse(EvdezaModTime), "False", "Check")
    End Function

    ''' <summary>
    ''' Outlook won a conflict: its text goes back to the service as an upload of that one note.
    ''' </summary>
    Public Sub ModifynoteinEvdeza(ByVal evdezaId As String, ByVal body As String, ByVal folderId As String)
        uploadFileURL(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=addnote&ticket=" & gEvdezaTicketId, "BEGIN:VJOURNAL" & vbCrLf & "BEGIN:VNOTE" & vbCrLf & "NOTEID:" & evdezaId &
                      vbCrLf & "DESCRIPTION:" & RemoveCR(body) & vbCrLf & "CATEGORYID:" & folderId & vbCrLf & "END:VNOTE" & vbCrLf & "END:VJOURNAL")
    End Sub

    ''' <summary>
    ''' The notes of the service categories in commaIds ("11,12,": folders made again in Outlook after a declined
    ''' delete) become new notes in their Outlook folders; the TABLE16 list is then done.
    ''' </summary>
    Public Sub getNotesbyFolder(ByVal commaIds As String)
        For Each n As JsonObject In ReadNotes(urlAccess(BIZ_SERVERURL & "/notes/SyncoutlookNotes?", "action=getAllNotes&modtime=0&ticket=" & gEvdezaTicketId, False))
            If InStr("," & commaIds, "," & n("cateId") & ",") > 0 Then
                Dim itm As Outlook.NoteItem = golapp.GetNamespace("MAPI").GetFolderFromID(GetOLfldIdByzohofldId(n("cateId"))).Items.Add(Outlook.OlItemType.olNoteItem)
                itm.Body = n("description")
                itm.Save()
                addzohonotesinoutlook(itm.EntryID, n("noteId"), itm.Parent.EntryID)
            End If
        Next
        ReadData("delete from TABLE16", True, bGetRegUserPath & EVDEZA_USER_DATA)
    End Sub

    ''' <summary>
    ''' Reads the getAllNotes reply kept in EvdezaNotes.ics and hands its notes to Parsing.
    ''' </summary>
    Public Function outlookNotesParser() As Boolean
        Return Parsing(ReadNotes(IO.File.ReadAllText(bGetRegUserPath & EVDEZA_USER_ICS)))
    End Function

    ''' <summary>
    ''' Notes of a getAllNotes reply, the VNOTE text the client uploads: BEGIN:VJOURNAL, then per note BEGIN:VNOTE,
    ''' NOTEID, CATEGORYID, DESCRIPTION (line breaks as \n, commas as \,), LAST-MODIFIED (yyyy-MM-dd HH:mm:ss), END:VNOTE;
    ''' END:VJOURNAL. Each becomes {noteId, cateId, description, last-modified}.
    ''' </summary>
    Function ReadNotes(ByVal text As String) As JsonArray
        Dim keys As New Dictionary(Of String, String) From {{"NOTEID", "noteId"}, {"CATEGORYID", "cateId"}, {"DESCRIPTION", "description"}, {"LAST-MODIFIED", "last-modified"}}
        Dim note As New JsonObject
        ReadNotes = New JsonArray
        For Each line As String In Split(Replace(text, vbCr, ""), vbLf)
            If line = "BEGIN:VNOTE" Then note = New JsonObject
            If keys.ContainsKey(Split(line, ":")(0)) Then note.Put(keys(Split(line, ":")(0)), Replace(Replace(getICSValue(line), "\n", vbCrLf), "\,", ","))
            If line = "END:VNOTE" Then ReadNotes.Put(note)
        Next
    End Function
End Module
