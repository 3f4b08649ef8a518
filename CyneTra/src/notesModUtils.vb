' Holds the shared state and helpers that sync Outlook notes with a remote notes service: global
' flags, folder id/name arrays, sync timestamps, and file names that are appended to the user data
' path in bGetRegUserPath. Parsing takes a JSON array of remote notes, writes them into Outlook
' notes through golapp, and records each mapping through the Notes and NotesICSParser modules. It
' also reads and updates the local database file through Database. urlAccess and uploadFileURL
' send requests to the server. bGetRegUserPath, defaultfolderid, Chknote and OlnoteSyncTime must
' be set before Parsing runs, because it and LogTheMessage read them directly.
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Jayrock.Json

Module notesModUtils
    Public gstrProgID As String
    Public gsSyncModule As String
    Public gblnNewExpl As Boolean
    Public gsEvdezaUserLogFile As String
    ''' <summary>
    ''' A single Outlook application object is created when the module is first used, and every
    ''' Outlook lookup and note creation in Parsing goes through it.
    ''' </summary>
    Public golapp As New Outlook.Application
    Public gcolExplWrap As New Collection
    ' Global Constants
    Public Const REG_PATH As String = "Software\EvdezaCALENDAR\GE\OutlookEdition"
    Public Const R_KEY_USER_PATH = "userdatapath"
    Public BIZ_SERVERURL As String

    ''' <summary>
    ''' Base folder for per-user files; the file-name constants below begin with a backslash so that
    ''' plain concatenation forms a full path.
    ''' </summary>
    Public bGetRegUserPath As String
    Public ZCalDel As Boolean
    Public OCalDel As Boolean

    ' Global Constants For Evdeza USER Data
    Public Const EVDEZA_LOG_FILE = "\zohonotes.log"
    Public Const EVDEZA_USER_DATA = "\data.zip"
    Public Const EVDEZA_USER_ICS = "\EvdezaNotes.ics"
    Public Const OUTLOOK_USER_ICS = "\OutlookNotes.ics"
    Public Const OUTLOOK_CONF_ICS = "\confcalendar.ics"
    ' Global Constants For Evdeza USER token. TicketId, CalendarURL and FolderId
    Public Const EVDEZA_USER_XML = "\test.xml"
    Public Const gsEvdezaAddinVersion = "1.0"
    'global constants for datetime sec
    Public Const DB_DATE_TIME_SEC_FORMAT = "YYYY-MM-DD HH:MM:SS"
    Public Const DB_DATE_TIME_LOG_SEC_FORMAT = "DDD MMM DD HH:MM:SS YYYY"
    Public Const DB_DATE_TIME_LOG_FORMAT = "YYYY-MM-DD HH:MM:SS"

    Public gsLoginSuccess As Boolean
    Public gsLogoutSuccess As Boolean
    Public notesDetjsonObj As New JsonObject
    Public Declare Sub Sleep Lib "kernel32" Alias "Sleep" (ByVal dwMilliseconds As Long)
    Public oXMLAddnotestozohoHttp As String
    Public servicechk As String
    Public HTTPGetnoteBool As Boolean
    Public HTTPAddnoteBool As Boolean
    Public NoNotetoadd As Boolean
    Public Chknote As Boolean
    ''' <summary>
    ''' Each array holds id/name pairs of type FolderDetails.
    ''' </summary>
    Public Outlook_folders() As FolderDetails
    Public Evdeza_folders() As FolderDetails
    Public addtozoho_folders() As FolderDetails
    Public addtooutlook_folders() As FolderDetails
    Public getdeletedOl_folders() As FolderDetails
    Public chkfoldernotes As String
    Public all_folders As String
    Public defaultfolderid As String
    Public ZohonoteSyncTime As String
    ''' <summary>
    ''' Parsing raises this to the latest modification time of the Outlook notes it writes.
    ''' </summary>
    Public OlnoteSyncTime As Date
    Public TmpZohonoteSyncTime As String
    Public TmpOlnoteSyncTime As Date
    Public OlFolderName As String
    Public OLfolderId As String
    Public zohofolder As String
    Public EvdezaFldrId As String
    Public sUserId As String
    Public EvdezaUserId As String
    Public ZUID As String
    Public Mig As String
    Public EvdezaSyncTime As String
    Public OlSyncTime As Date
    Public TmpEvdezaSyncTime As String
    Public TmpOlSyncTime As Date
    Public allDay As Boolean
    Public gsEvdezaUserFolder As String
    Public gEvdezaTicketId As String
    Public conflictfolder As String
    Public Structure FolderDetails
        Dim id As String
        Dim name As String
    End Structure
    Private nID As Integer


    ' Database function Declarations for the SQLite database.
    Public Declare Sub sqlite3_open Lib "SQLite3VB.dll" (ByVal FileName As String, ByRef handle As Long)
    Public Declare Sub sqlite3_close Lib "SQLite3VB.dll" (ByVal DB_Handle As Long)
    Public Declare Function sqlite_get_table Lib "SQLite3VB.dll" (ByVal DB_Handle As Long, ByVal SQLString As String, ByRef errStr As String) As Object()
    Public Declare Function number_of_rows_from_last_call Lib "SQLite3VB.dll" () As Long

    ' User Functions Declaration for Evdeza CALENDAR.
    Public Function sGetEvdezaUserFldr(ByVal szohoid As String) As String
        Dim sModPath As String
        Dim sRetPath As String
        sModPath = My.Application.Info.DirectoryPath
        If Directory.Exists(sModPath + "\data\" + szohoid) Then
            sRetPath = sModPath + "\data\" + szohoid
        Else
            If Not Directory.Exists(sModPath + "\data") Then
                Directory.CreateDirectory(sModPath & "\data")
                Directory.CreateDirectory(sModPath & "\data\" & szohoid)
                sRetPath = sModPath + "\data\" + szohoid
            Else
                Directory.CreateDirectory(sModPath & "\data\" & szohoid)
                sRetPath = sModPath + "\data\" + szohoid
            End If
        End If
        sGetEvdezaUserFldr = sRetPath
    End Function

    ' Function to Log Messages()
    Public Sub LogTheMessage(ByVal sLogMsg As String)
        On Error GoTo logerrorHandler
        If sLogMsg = "" Then Exit Sub
        Dim nLogFile As Short
        Dim sLogMessage As String
        Dim sLogFile As String
        ' FreeFile supplies an unused file number, so the log does not clash with other files
        ' opened through the legacy file API.
        nLogFile = CShort(FreeFile())
        sLogFile = bGetRegUserPath & EVDEZA_LOG_FILE
        sLogMessage = "[" & Now & "] - " & sLogMsg
        FileOpen(nLogFile, sLogFile, OpenMode.Append)
        PrintLine(nLogFile, sLogMessage)
        FileClose(nLogFile)
        Exit Sub
logerrorHandler:
        sMsgDlg("Error while writing log message")
        sMsgDlg("Error while writing log message" + Err.Source)
        sMsgDlg("Error while writing log message" + Err.GetException().Message)
        sMsgDlg("Error while writing log message" + Err.GetException().StackTrace)
    End Sub

    ''' <summary>
    ''' For each remote note, picks the target Outlook folder and finds or creates the matching
    ''' note. chkConf then returns "Nothing", "Check" or "False", which decides whether the remote
    ''' body overwrites Outlook or the Outlook body is sent back. Afterwards it stores the count of
    ''' written notes under "AZN" and fetches notes for the folders listed in TABLE16.
    ''' </summary>
    Public Function Parsing(ByVal notesArray As JsonArray) As Boolean
        Dim eventDetailJson As New JsonObject
        LogTheMessage("Parsing Called")
        On Error GoTo errorHandle
        Dim olNote As Outlook.NoteItem
        Dim olFolder As Outlook.MAPIFolder
        Dim json_count As Integer
        Dim oldate As Date
        Dim olid As String
        Dim evdezaId As String
        Dim newId As String
        Dim zohofolderId As String
        Dim des As String
        Dim count As Integer
        Dim checkcon As String
        Dim p As Integer
        Dim AddtoOlCount As Integer
        AddtoOlCount = 0
        json_count = notesArray.Count
        ' Each element must be an object with last-modified, cateId, noteId and description keys;
        ' a missing or non-date last-modified raises an error and jumps to errorHandle.
        If (notesArray.Count > 0) Then
            For count = 0 To json_count - 1
                Dim noteJson As JsonObject = notesArray.Item(count)
                oldate = CDate(noteJson("last-modified"))
                zohofolderId = noteJson("cateId")
                evdezaId = noteJson("noteId")
                des = noteJson("description")
                ' Notes in the default category go to Outlook's default Notes folder; any other
                ' category is mapped to an Outlook folder EntryID through the stored mapping.
                If zohofolderId <> defaultfolderid Then
                    newId = NotesICSParser.GetOLfldIdByzohofldId(zohofolderId)
                    olFolder = golapp.GetNamespace("MAPI").GetFolderFromID(newId)
                Else
                    newId = "Default"
                    olFolder = golapp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderNotes)
                End If
                ' With Chknote set, every note is treated as having no Outlook counterpart, so
                ' each one is created new.
                If Chknote = False Then
                    olid = NotesICSParser.getOlnoteIdByZohonoteId(evdezaId)
                Else
                    olid = "0"
                End If
                If olid <> "0" Then
                    olNote = golapp.GetNamespace("MAPI").GetItemFromID((olid))
                    ' If a mapped note now lives in a different folder, the database row is first
                    ' updated using the old parent id, then the old item is deleted and a fresh
                    ' one created in the target folder. Default-folder notes are never moved.
                    If newId <> "Default" And newId <> olNote.Parent.EntryID Then
                        NotesICSParser.updateOLNoteIdindb(olNote.Parent.EntryID)
                        olNote.Delete()

                        olNote = olFolder.Items.Add(Outlook.OlItemType.olNoteItem)
                    End If
                Else
                    olNote = olFolder.Items.Add(Outlook.OlItemType.olNoteItem)
                End If
                ' Only notes that already existed are conflict-checked; new items always take the
                ' "Nothing" path.
                If olid <> "0" Then
                    checkcon = NotesICSParser.chkConf(olNote.EntryID, evdezaId, CStr(oldate))
                Else
                    checkcon = "Nothing"
                End If
                If checkcon = "Nothing" Then
                    ' The sync time only moves forward. With OlnoteSyncTime 10:00 and a note time
                    ' of 10:05, it becomes 10:05; a later note at 09:00 leaves it at 10:05. The
                    ' date 1/1/4501 is swapped for the current time. Here the time is read before
                    ' Save, but the "Check" branch reads it after Save.
                    If olNote.LastModificationTime > OlnoteSyncTime Then
                        If olNote.LastModificationTime = "1/1/4501" Then
                            OlnoteSyncTime = Now()
                        Else
                            OlnoteSyncTime = olNote.LastModificationTime
                        End If
                    End If
                    olNote.Body = des
                    AddtoOlCount += 1
                    olNote.Save()
                    Notes.addzohonotesinoutlook(olNote.EntryID, evdezaId, olFolder.EntryID)
                ElseIf checkcon = "Check" Then
                    olNote.Body = des
                    AddtoOlCount += 1
                    olNote.Save()
                    If olNote.LastModificationTime > OlnoteSyncTime Then
                        If olNote.LastModificationTime = "1/1/4501" Then
                            OlnoteSyncTime = Date.Now
                        Else
                            OlnoteSyncTime = olNote.LastModificationTime
                        End If
                    End If
                    Notes.addzohonotesinoutlook(olNote.EntryID, evdezaId, olFolder.EntryID)
                    olNote.Save()
                ElseIf checkcon = "False" Then
                    NotesICSParser.ModifynoteinEvdeza(evdezaId, olNote.Body, zohofolderId)
                    olNote = Nothing
                End If
            Next
            LogTheMessage("Parsing ended")
        End If
        ' Counts notes written in both the "Nothing" and "Check" branches.
        notesDetjsonObj.Put("AZN", AddtoOlCount)
        LogTheMessage("Adding deleted folders notes")
        Dim ConfDatadbName As String
        Dim Getfld As JsonArray
        Dim Getfldcount As Integer
        Dim arr As JsonArray
        Dim commaIds As String
        ConfDatadbName = bGetRegUserPath & EVDEZA_USER_DATA
        ' Every AA16 value is joined with a trailing comma, for example ids 5 and 9 give "5,9,".
        ' No rows leave the string empty, and then the folder fetch is skipped.
        Getfld = Database.ReadData("select AA16 from TABLE16", True, ConfDatadbName)
        Getfldcount = Getfld.Count
        commaIds = ""
        If Getfldcount > 0 Then
            arr = CType(Getfld(0), JsonArray)
            For p = 0 To Getfldcount - 1
                commaIds = commaIds & Getfld(p)(0) & ","
            Next
        End If
        If commaIds <> "" Then
            NotesICSParser.getNotesbyFolder(commaIds)
        End If
        Exit Function
' Any error stops the remaining notes and skips both the AZN count and the deleted-folder step;
' the details are only logged.
errorHandle:
        LogTheMessage(" Error in  notes parser " & Err.Description)
        LogTheMessage(" Error in  notes parser " & Err.Source)
        LogTheMessage(" Error in  notes parser " & Err.Number)
        LogTheMessage(" Error in  notes parser " & Err.GetException().StackTrace)
        LogTheMessage(" Error in  notes parser " & Err.GetException().Source)
        LogTheMessage(" Error in  notes parser " & Err.GetException().Message)
    End Function

    ''' <summary>
    ''' Type 0 shows an information icon, 1 critical and 2 exclamation; any other value shows
    ''' nothing.
    ''' </summary>
    Public Sub sMsgDlg(ByVal SMsg As String, Optional ByVal nDlgType As Integer = 0)
        If nDlgType = 0 Then
            MsgBox(SMsg, MsgBoxStyle.Information, "Evdeza CALENDAR Outlook Edition")
        ElseIf nDlgType = 1 Then
            MsgBox(SMsg, MsgBoxStyle.Critical, "Evdeza CALENDAR Outlook Edition")
        ElseIf nDlgType = 2 Then
            MsgBox(SMsg, MsgBoxStyle.Exclamation, "Evdeza CALENDAR Outlook Edition")
        End If
    End Sub
    ''' <summary>
    ''' Doubles single quotes so the text can sit inside a SQL string literal: O'Neil becomes
    ''' O''Neil.
    ''' </summary>
    Public Function escape(ByVal str As String) As String
        escape = Replace(str, "'", "''")
    End Function

    ''' <summary>
    ''' Clears both deletion flags and deletes every row of TABLE13 in the user database; errors are
    ''' logged rather than raised.
    ''' </summary>
    Public Sub cleanUp()
        Try
            LogTheMessage("clean up in process")
            ZCalDel = False
            OCalDel = False
            ' clean the database
            Dim dbName As String
            dbName = bGetRegUserPath & EVDEZA_USER_DATA
            Database.ReadData("delete FROM TABLE13", True, dbName)
        Catch ex As Exception
            LogTheMessage(ex.Source)
            LogTheMessage(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Assigns and returns the same value, so an assignment can be used inside an expression.
    ''' </summary>
    Public Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
    '   Get the Value From ICS Event
    Public Function getICSValue(ByVal str As String) As String
        ' Returns the text after the first colon: "SUMMARY:Hello" gives "Hello". With no colon,
        ' InStr returns 0, so the whole string comes back.
        getICSValue = Mid(str, InStr(str, ":") + 1, Len(str))
    End Function
    ' Communication from Outlook to Evdeza
    Public Function urlAccess(ByVal url As String, ByVal content As String, Optional ByVal gets As Boolean = False) As String
        Dim AAresponse As String = ""
        LogTheMessage(url & content)

        Dim AAheaders As New WebHeaderCollection
        AAheaders.Add("From", "Outlook")
        Try
            'Create the request object
            Dim oHttpReq As HttpWebRequest = Nothing
            oHttpReq = WebRequest.Create(url)
            If StrComp(content, "") > 0 Then
                ' The whole header collection is replaced with one holding only "From: Outlook",
                ' and this must happen before the request stream is opened.
                oHttpReq.Headers = AAheaders
                oHttpReq.Method = "POST"
                oHttpReq.ContentType = "application/x-www-form-urlencoded"
                Dim sd As Byte() = System.Text.UTF8Encoding.UTF8.GetBytes(content)
                ' The length is the UTF-8 byte count, not the character count; "é" is one
                ' character but two bytes.
                oHttpReq.ContentLength = sd.Length
                Dim AAstddata As IO.Stream = oHttpReq.GetRequestStream()
                AAstddata.Write(sd, 0, sd.Length)
                AAstddata.Close()

            Else
                oHttpReq.Headers = AAheaders
                oHttpReq.Method = "GET"
                oHttpReq.ContentType = "text/plain"
            End If

            ' The 30-second limit covers GetResponse; a slower server raises an error that is
            ' logged here.
            oHttpReq.Timeout = 30000 ' 30 seconds
            oHttpReq.UserAgent = "PelviVo"
            Dim oHttpResp As HttpWebResponse = CType(oHttpReq.GetResponse, HttpWebResponse)
            Dim oreader As New IO.StreamReader(oHttpResp.GetResponseStream)
            AAresponse = oreader.ReadToEnd
            oHttpResp.Close()
            oHttpResp = Nothing
            oHttpReq = Nothing
        Catch ex As Exception
            LogTheMessage("Error in URL access : " + ex.Message)
            LogTheMessage("Error in URL access : " + ex.StackTrace)
            LogTheMessage("Error in URL access : " + ex.Source)

        End Try
        urlAccess = AAresponse
    End Function
    ' Communication from Outlook to Evdeza
    Public Function uploadFileURL(ByVal url As String, ByVal content As String, ByVal olxml As String) As String
        Dim UFresponse As String

        LogTheMessage("url  " & url)
        LogTheMessage("content  " & content)
        LogTheMessage("olxml  " & olxml)

        Try

            'Create the request object
            Dim UFheaders As New WebHeaderCollection
            UFheaders.Add("From", "Outlook")
            Dim objHttpReq As HttpWebRequest = CType(WebRequest.Create(url & content), HttpWebRequest)
            objHttpReq.Method = "POST"
            objHttpReq.Headers = UFheaders
            objHttpReq.KeepAlive = False
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(olxml)

            Dim requestStream As IO.Stream = objHttpReq.GetRequestStream()
            requestStream.Write(byteArray, 0, byteArray.Length)
            requestStream.Close()

            Dim webResponse As WebResponse = objHttpReq.GetResponse()
            ' The request stream variable is reused to hold the response stream.
            requestStream = webResponse.GetResponseStream()
            Dim responseReader As New IO.StreamReader(requestStream)
            UFresponse = responseReader.ReadToEnd()
            responseReader.Close()
            webResponse.Close()

        Catch ex As Exception
            LogTheMessage("upload file url :: " & ex.Source)
            LogTheMessage("upload file url :: " & ex.StackTrace)
            LogTheMessage("upload file url :: " & ex.Message)
        End Try
        uploadFileURL = UFresponse
    End Function

End Module
