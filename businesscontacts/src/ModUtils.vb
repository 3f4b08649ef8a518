' Holds the shared state and helpers for a two-way contact sync between Outlook and a remote
' service, along with its log and VCF file handling. DoProcess drives a run: it counts rows in the
' local conMapping table to choose a first or later sync, exports Outlook contacts to VCF files,
' uploads them through HttpReq, triggers remote deletes, and saves both sides' sync times for the
' next run. Almost all state lives in public module fields, so callers must set
' gsEvdezaUserFolder, bGetRegUserPath, EvdezaUserId, olcontactFldr and gEvdezaTicketId first, and
' bIntializeLogFile must run before logging writes anything. Option Compare Text makes string
' comparisons here case-insensitive, so a check such as OldVcf <> "False" also matches "false".
Option Compare Text

Imports System.IO

Module ModUtils
    Public    evdezaConErr As String
    Public    evdezaConDeleteErr As String
    Public    olConErr As String
    Public    olConDeleteErr As String
    Public olConFileGenerrationErr As String
    Public evdezaConFileParserErr As String

    Public gstrProgID As String
    Public gsSyncModule As String
    Public gblnNewExpl As Boolean
    Public gsEvdezaUserLogFile As String
    Public Const REG_PATH As String = "Software\EvdezaCALENDAR\GE\OutlookEdition"
    Public Const R_KEY_USER_PATH As String = "userdatapath"
    Public CON_URL As String
    Public Const EVDEZA_LOG_FILE As String = "\zohocontacts.log"
    Public Const EVDEZA_USER_DATA As String = "\data.zip"
    Public Const EVDEZA_USER_VCF As String = "\Zohocontact.vcf"
    Public Const EVDEZA_USER_ORG_VCF As String = "\EvdezaOrgContact.vcf"
    Public Const OUTLOOK_USER_VCF As String = "\Outlookcontact.vcf"
    Public Const ContactOLFld As String = "\OutlookContactImages"
    Public Const ContactEvdezaFld As String = "\EvdezaContactImages"
    Public Const gsEvdezaAddinVersion As String = "1.1"
    Public Const DB_DATE_TIME_SEC_FORMAT As String = "YYYY-MM-DD HH:MM:SS"
    Public Const DB_DATE_TIME_LOG_SEC_FORMAT As String = "DDD MMM DD HH:MM:SS YYYY"
    Public Const DB_DATE_TIME_LOG_FORMAT As String = "YYYY-MM-DD HH:MM:SS"
    ''' <summary>
    ''' The single Outlook Application instance behind every Outlook call in these modules,
    ''' including the log header and the error reports.
    ''' </summary>
    Public golApp As New Microsoft.Office.Interop.Outlook.Application
    ''' <summary>
    ''' Count of extra numbered Outlookcontact_N.vcf files: DoProcess uploads files 1 through this
    ''' value and cleanupFiles deletes them.
    ''' </summary>
    Public  TotalFiles As Integer
    public gcolExplWrap As New Collection
    ''' <summary>
    ''' Bitness of the running process, "64" or "32", sent with error reports.
    ''' </summary>
    Public bitVersion As String = If(System.Environment.Is64BitProcess, "64", "32")


    Public oXMLGetEventHttp As String
    Public oXMLOrgGetEventHttp As String
    Public oXMLPutEventHttp As String
    Public oXMLOrgPutEventHttp As String
    Public HTTPGetEvent As String
    Public HTTPPutEvent As String
    Public HTTPGetBool As Boolean
    Public HTTPPutBool As Boolean
    Public NoPutEvent As Boolean
    Public ChkFirst As Boolean
    Public gsLoginSuccess As Boolean
    Public gsLogoutSuccess As Boolean
    Public zohomodule As String
    Public ZCalDel As Boolean
    Public OCalDel As Boolean
    Public Profile As String
    Public OlFolderName As String
    Public OlFolderid As String
    Public EvdezaFolder As String
    Public EvdezaFldrId As String
    Public olcontactFldr As String
    Public sUserId As String
    Public EvdezaUserId As String
    Public ZUID As String
    Public Mig As String
    Public EvdezaSyncTime As String
    Public OlSyncTime As DateTime
    Public TmpEvdezaSyncTime As String
    Public TmpOlSyncTime As DateTime
    ''' <summary>
    ''' Outlook-side sync time. DoProcess loads it from servertiminings or sets it, then saves it
    ''' one second later through Contacts.servertimingsupdate.
    ''' </summary>
    Public updateoutlookcontacttime As DateTime
    Public updatezohocontacttime As String
    Public gEvdezaTicketId1 As String
    Public allDay As Boolean
    Public gsEvdezaUserFolder As String
     Public bGetRegUserPath As String
     Public gEvdezaTicketId As String
     Public CAL_SERVER As String
    ''' <summary>
    ''' Sets the order in a later sync: 1 exports Outlook contacts before fetching remote VCF data,
    ''' and 2 fetches first. Any other value does neither, so nothing is uploaded.
    ''' </summary>
    Public winningvalue As Short
    Private nID As Short
    ''' <summary>
    ''' Run counters under keys OIP, OIA, ZIP and ZIA. They are shared module state: DoProcess
    ''' resets them to 0, and writeZohocontactStr also zeroes ZIP and ZIA on empty input.
    ''' </summary>
    Public cntJson As New Jayrock.Json.JsonObject

    ''' <summary>
    ''' Runs one contact sync and returns cntJson. Any runtime error jumps to ErrHandler, which logs
    ''' the description, source and number and then falls into Done, so the caller gets the counters
    ''' either way and never sees the exception.
    ''' </summary>
    Function DoProcess() As Jayrock.Json.JsonObject
       On Error GoTo ErrHandler

        Dim OldVcf As String = ""
        Dim tgroupid As String = ""
        Dim slvcfile As String = ""

        Dim Zohocontact As Jayrock.Json.JsonArray
        ' This local shadows the module field of the same name, which is why the field is always
        ' written with the ModUtils prefix below. The local only supplies the five-years-back
        ' fallback.
        Dim updateoutlookcontacttime As DateTime = Now
        Dim i As Integer
        updateoutlookcontacttime = updateoutlookcontacttime.AddYears(-5)
        Dim dbPath As String
        cntJson.Put("OIP", 0)
        cntJson.Put("OIA", 0)
        cntJson.Put("ZIP", 0)
        cntJson.Put("ZIA", 0)

        dbPath = bGetRegUserPath & EVDEZA_USER_DATA
        ' readdata returns rows as arrays, and for a count query row 0 column 0 holds the count.
        ' For example, [[0]] sends control to the first-sync branch and [[12]] to the later-sync
        ' branch.
        Dim conTotal As Jayrock.Json.JsonArray = database.readdata(dbPath, "select count(*) from conMapping", True)
        Dim totalCount As Integer = conTotal.Count
        Dim totRecordSet As Jayrock.Json.JsonArray = conTotal(0)
        Dim zohsrtime As String = ""

        If CInt(totRecordSet(0)) > 0 Then

            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Second sync process started... ", 0)

            Contacts.MakingDBFlagDelete()

            ' With no stored timings, the Outlook time falls back to five years before now and the
            ' remote time to "0", and these are passed on as the starting points of the exports.
            Zohocontact = database.readdata(dbPath, "select outlooktime,zohotime from servertiminings", True)
            If Zohocontact.Count > 0 Then

                Dim dbOutlook As Jayrock.Json.JsonArray = Zohocontact(0)
                ModUtils.updateoutlookcontacttime = CDate(dbOutlook(0))
                zohsrtime = dbOutlook(1).ToString
                ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : EVDEZA TIME :: " & zohsrtime)
            Else
                ModUtils.updateoutlookcontacttime = updateoutlookcontacttime
                zohsrtime = "0"
            End If
            Dim vcftext As String
            If ModUtils.winningvalue = 1 Then
                OldVcf = ContactsUtil.GetOlVCFCon(ModUtils.olcontactFldr, ModUtils.EvdezaUserId, ModUtils.updateoutlookcontacttime, "Secondtime")
                ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Status of the outlook datas : " & OldVcf)

                vcftext = HttpReq.getEvdezaVCF(ModUtils.EvdezaUserId, zohsrtime, gEvdezaTicketId)

            ElseIf (ModUtils.winningvalue = 2) Then

                vcftext = HttpReq.getEvdezaVCF(ModUtils.EvdezaUserId, zohsrtime, gEvdezaTicketId)

                OldVcf = ContactsUtil.GetOlVCFCon(ModUtils.olcontactFldr, ModUtils.EvdezaUserId, ModUtils.updateoutlookcontacttime, "Secondtime")

            End If

            ' An OldVcf of "" or "False" means there was no Outlook export, so only OIP and OIA
            ' are zeroed. Otherwise the base Outlookcontact.vcf goes first, then
            ' Outlookcontact_1.vcf up to TotalFiles; for example, TotalFiles 2 uploads three
            ' files.
            If OldVcf <> "" And OldVcf <> "False" Then

                ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Total files " & ModUtils.TotalFiles)
                Dim cont As String = ContactsUtil.getOLVCF(OldVcf, ModUtils.OUTLOOK_USER_VCF)
                HttpReq.Add2Zohocon(cont, gEvdezaTicketId)

                For i = 0 To ModUtils.TotalFiles - 1

                    Dim s As String = ContactsUtil.getOLVCF(OldVcf, "\Outlookcontact_" & (i + 1) & ".vcf")
                    ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Add to evdeza process started ...")
                    HttpReq.Add2Zohocon(s, gEvdezaTicketId)
                    ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Add to evdeza process ended ...")
                Next
            Else
                cntJson.Put("OIP", 0)
                cntJson.Put("OIA", 0)

            End If

            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : delete in evdeza process started ...")

            ' Remote deletions run after the uploads in every later sync, even when no Outlook
            ' data was exported.
            HttpReq.delZohocon(gEvdezaTicketId)
            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Delete in evdeza process ended ...")

            ' The new remote time is read only after the uploads and deletes have finished.
            ModUtils.updatezohocontacttime = HttpReq.getzohocontactservertiming()
            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Server timings of evdeza : " & ModUtils.updatezohocontacttime)
            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Server timings of outlook : " & ModUtils.updateoutlookcontacttime)
            ' The time is advanced by one second before saving. For example, 10:00:00 is stored as
            ' 10:00:01, which the next run reads back from servertiminings.
            ModUtils.updateoutlookcontacttime = ModUtils.updateoutlookcontacttime.AddSeconds(1)

            Contacts.servertimingsupdate(ModUtils.updateoutlookcontacttime, ModUtils.updatezohocontacttime)
            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Second sync process ended....")

        Else
            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : First sync with outlook started ... ", 0)

            ' A first sync uses the current time as the Outlook mark and passes "-1" as the remote
            ' time.
            ModUtils.updateoutlookcontacttime = Now

            OldVcf = ContactsUtil.GetOlVCFCon(ModUtils.olcontactFldr, ModUtils.EvdezaUserId, ModUtils.updateoutlookcontacttime, "Firsttime")

            'send /receive
            Dim vCardSet As String
            vCardSet = HttpReq.getEvdezaVCF(ModUtils.EvdezaUserId, "-1", gEvdezaTicketId)

            If OldVcf <> "" And OldVcf <> "False" Then
                Dim cn As String = ContactsUtil.getOLVCF(OldVcf, ModUtils.OUTLOOK_USER_VCF)
                HttpReq.Add2Zohocon(cn, gEvdezaTicketId)


                ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Total files " & ModUtils.TotalFiles)
                Dim ctr As Integer = 0
                For ctr = 0 To ModUtils.TotalFiles - 1

                    Dim s As String = ContactsUtil.getOLVCF(OldVcf, "\Outlookcontact_" & (ctr + 1) & ".vcf")
                    ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Add to evdeza process started ...")
                    HttpReq.Add2Zohocon(s, gEvdezaTicketId)
                    ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Add to evdeza process ended ...")
                Next
            Else
                cntJson.Put("OIP", 0)
                cntJson.Put("OIA", 0)
            End If
            ModUtils.updatezohocontacttime = HttpReq.getzohocontactservertiming()

            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Server timings of outlook :  " & ModUtils.updateoutlookcontacttime)
            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Server timings of evdeza : " & ModUtils.updatezohocontacttime)
            ' Applies the same one-second advance as the later-sync branch before both times are
            ' saved.
            ModUtils.updateoutlookcontacttime = ModUtils.updateoutlookcontacttime.AddSeconds(1)
            Contacts.servertimingsupdate(ModUtils.updateoutlookcontacttime, ModUtils.updatezohocontacttime)

            ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : First sync with outlook ended ... ", 0)
        End If
        GoTo Done

ErrHandler:
        ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Error description - Do process  " & Err.Description)

        ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Error Source - Do process  " & Err.Source)

        ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Error Number - Do process  " & Err.Number)

Done:
        ModUtils.LogTheMessage("EvdezaContacts.contactModuleAction : Completed Contact Sync" & cntJson.ToString)
        Return cntJson
    End Function
    ''' <summary>
    ''' Appends one UTF-8 line ending in CRLF to gsEvdezaUserLogFile. An empty message writes
    ''' nothing. The path must be set by bIntializeLogFile first; if it is empty or the file fails
    ''' to open, the message is silently dropped.
    ''' </summary>
    Public Function LogTheMessage(ByVal sLogMsg As String, Optional logInt As Integer = 0)
        On Error GoTo ErrHandler
        Dim str As String

        ' Free File Descript.      
        If logInt <> 0 Then
            ' Only a caller passing 105 gets a dialog. Because logInt is ByVal, the reset and the
            ' increment stay inside this call.
            If logInt = 105 Then
                ModUtils.sMsgDlg("Error while writting Log file for the message" & sLogMsg)
                logInt = 100
            End If
            logInt = logInt + 1

        End If
        If sLogMsg <> "" Then
            ' Each line carries a CONTACT MODULE prefix and the local time in brackets.
            str = "CONTACT MODULE : [" & Now.ToLocalTime() & "] - " & sLogMsg & vbCrLf
            ' FileMode.Append creates the file when it is missing and writes at its end. Any
            ' exception, including one from an empty path, lands on ErrHandler.
            Dim fs As FileStream = File.Open(gsEvdezaUserLogFile, FileMode.Append)
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
            fs.Write(bytes, 0, bytes.Length)
            fs.Close()
       End If
ErrHandler:
        ' Both the normal path and the error path reach this return, so callers always get
        ' VariantType.Null.
        Return VariantType.Null
    End Function
    ''' <summary>
    ''' Writes to bGetRegUserPath rather than gsEvdezaUserLogFile, and shows a dialog on failure.
    ''' </summary>
    Public Sub LogTheMessage_OLDCODE(ByVal sLogMsg As String)
        On Error GoTo ErrHandler

        Dim hFile As Short, strFilePath As String, strMsg As String
        ' Free File Descript.
        hFile = FreeFile()

        If sLogMsg = "" Then Exit Sub

        strFilePath = bGetRegUserPath & EVDEZA_LOG_FILE
        strMsg = "[" & Now & "] - " & sLogMsg
        FileOpen(hFile, strFilePath, OpenMode.Append)
        PrintLine(hFile, strMsg)
        FileClose(hFile)
        Exit Sub


ErrHandler:
        ModUtils.sMsgDlg("Error while writing log message" & sLogMsg)

    End Sub
    ''' <summary>
    ''' Shows SMsg in a message box: nDlgType 0 gives an information icon, 1 critical and 2
    ''' exclamation. Any other value shows nothing.
    ''' </summary>
    Public Sub sMsgDlg(ByVal SMsg As String, Optional ByVal nDlgType As Short = 0)

        If nDlgType = 0 Then
            MsgBox(SMsg, MsgBoxStyle.Information, "Evdeza CALENDAR Outlook Edition")
        ElseIf nDlgType = 1 Then
            MsgBox(SMsg, MsgBoxStyle.Critical, "Evdeza CALENDAR Outlook Edition")
        ElseIf nDlgType = 2 Then
            MsgBox(SMsg, MsgBoxStyle.Exclamation, "Evdeza CALENDAR Outlook Edition")
        End If
    End Sub

    ''' <summary>
    ''' Sets gsEvdezaUserLogFile, empties the two VCF files through sGetICSFile, and appends a
    ''' header with the time and the Outlook version. Returns True on success; on error it logs the
    ''' description and returns False.
    ''' </summary>
    Public Function bIntializeLogFile() As Boolean
        On Error GoTo ErrHandler

        Dim hFile As Short, strFilePath As String
        ' This must come before any LogTheMessage call, since LogTheMessage writes to
        ' gsEvdezaUserLogFile.
        gsEvdezaUserLogFile = sGetLogFile()
        sGetICSFile()

        If gsEvdezaUserLogFile <> "" Then
            ' Free File Descript.
            hFile = FreeFile()
            strFilePath = gsEvdezaUserLogFile
            FileOpen(hFile, strFilePath, OpenMode.Append)
            PrintLine(hFile, "------------------------------------------------------------------------------------------")
            ' Format is called late-bound through CObj on golApp, with DB_DATE_TIME_LOG_SEC_FORMAT
            ' as the pattern.
            PrintLine(hFile, " Evdeza Calendar Outlook Edition (1.1) Log - " & CObj(golApp).Format(Now, DB_DATE_TIME_LOG_SEC_FORMAT))
            PrintLine(hFile, " MS Outlook Version - " & golApp.Version)
            PrintLine(hFile, "------------------------------------------------------------------------------------------")
            PrintLine(hFile, "")
            FileClose(hFile)
        End If
        LogTheMessage("EvdezaContacts.contactModuleAction : Intializing log file successfull")
        bIntializeLogFile = True
        Exit Function

ErrHandler:
        LogTheMessage("EvdezaContacts.contactModuleAction : Intializing log file Failed " & Err.Description)
        bIntializeLogFile = False
    End Function
    ''' <summary>
    ''' Returns gsEvdezaUserFolder plus EVDEZA_LOG_FILE. Both branches give the same path, so the
    ''' file need not exist.
    ''' </summary>
    Public Function sGetLogFile() As String

        If File.Exists(gsEvdezaUserFolder & EVDEZA_LOG_FILE) Then

            sGetLogFile = gsEvdezaUserFolder & EVDEZA_LOG_FILE
        Else

            sGetLogFile = gsEvdezaUserFolder & EVDEZA_LOG_FILE

        End If
    End Function
    ''' <summary>
    ''' CreateText creates or truncates, so after this call the personal VCF and Outlookcontact.vcf
    ''' exist and are empty whether or not they existed before. The return value carries nothing.
    ''' </summary>
    Public Function sGetICSFile() As String

        If File.Exists(gsEvdezaUserFolder & EVDEZA_USER_VCF) Then

            System.IO.File.CreateText(gsEvdezaUserFolder & EVDEZA_USER_VCF).Close()

        Else

            System.IO.File.CreateText(gsEvdezaUserFolder & EVDEZA_USER_VCF).Close()

        End If
        If File.Exists(gsEvdezaUserFolder & OUTLOOK_USER_VCF) Then
            System.IO.File.CreateText(gsEvdezaUserFolder & OUTLOOK_USER_VCF).Close()
        Else
            System.IO.File.CreateText(gsEvdezaUserFolder & OUTLOOK_USER_VCF).Close()
        End If

        sGetICSFile = ""
    End Function
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL string literal; for example, it's
    ''' becomes it''s. isFirstSync uses it for the user id.
    ''' </summary>
    Public Function escape(ByVal value As String) As String
        escape = Replace(value, "'", "''")
    End Function
    ''' <summary>
    ''' Overwrites the org or the personal VCF with EvdezaStr plus a line break. An empty input
    ''' writes nothing, zeroes ZIP and ZIA, and returns False.
    ''' </summary>
    Public Function writeZohocontactStr(ByVal EvdezaStr As String, Optional isOrg As Boolean = False) As Boolean
        On Error GoTo ErrHandler
        LogTheMessage("EvdezaContacts.contactModuleAction : Calling")
        If isOrg Then
            LogTheMessage("EvdezaContacts.contactModuleAction : Org Contacts Sync ")
        Else
            LogTheMessage("EvdezaContacts.contactModuleAction : Personal Contacts Sync")
        End If


        ' Free File Descript.
        If EvdezaStr <> "" Then
            Dim replacedStr As String = Replace(EvdezaStr, vbCrLf, "")
            Dim hFile As Short = FreeFile()
            ' OpenMode.Output replaces any existing content. isOrg selects EVDEZA_USER_ORG_VCF,
            ' otherwise EVDEZA_USER_VCF is used, and PrintLine adds the trailing line break.
            FileOpen(hFile, If(isOrg, gsEvdezaUserFolder & EVDEZA_USER_ORG_VCF, gsEvdezaUserFolder & EVDEZA_USER_VCF), OpenMode.Output)
            PrintLine(hFile, EvdezaStr)
            FileClose(hFile)
            LogTheMessage("EvdezaContacts.contactModuleAction : Completed Writing")
            writeZohocontactStr = True
        Else
            cntJson.Put("ZIP", 0)
            cntJson.Put("ZIA", 0)
            writeZohocontactStr = False
        End If
        Exit Function

ErrHandler:
        ModUtils.sMsgDlg("Error While writing Evdeza Value")
        LogTheMessage("EvdezaContacts.contactModuleAction : Error While writing Evdeza Value " & Err.Description)
        LogTheMessage("EvdezaContacts.contactModuleAction : Error source - writeZohocontactstr : " & Err.Source)

        ' An error still returns True, after a dialog and two log lines.
        writeZohocontactStr = True

    End Function
    ''' <summary>
    ''' Removes the sync working files in fldpath. The log file is recreated empty only when it
    ''' already existed.
    ''' </summary>
    Public Sub cleanupFiles(ByVal fldpath As String)
        If File.Exists(fldpath & EVDEZA_LOG_FILE) Then
            File.Delete(fldpath & EVDEZA_LOG_FILE)

            File.Create(fldpath & EVDEZA_LOG_FILE).Close()
        End If

        ' Uses TotalFiles from the last export. For example, 2 deletes Outlookcontact_1.vcf and
        ' Outlookcontact_2.vcf, and any higher-numbered files are left in place.
        For i As Integer = 0 To ModUtils.TotalFiles - 1
            If File.Exists(fldpath & "\Outlookcontact_" & i + 1 & ".vcf") Then
                File.Delete(fldpath & "\Outlookcontact_" & i + 1 & ".vcf")
            End If
        Next i
        If File.Exists(fldpath & OUTLOOK_USER_VCF) Then
            File.Delete(fldpath & OUTLOOK_USER_VCF)
        End If
        ' The org VCF is deleted only when the personal VCF is absent.
        If File.Exists(fldpath & EVDEZA_USER_VCF) Then
            File.Delete(fldpath & EVDEZA_USER_VCF)
        Else
            If File.Exists(fldpath & EVDEZA_USER_ORG_VCF) Then
                File.Delete(fldpath & EVDEZA_USER_ORG_VCF)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reads DD1 for the current EvdezaUserId from TABLE1 in data\PrfDetails.zip under the startup
    ''' path. "0" gives True and any other value False; when there is no row, the function returns
    ''' its default, False.
    ''' </summary>
    Public Function isFirstSync() As Boolean
        Dim sql As String = "select DD1 from TABLE1 where AA1='" & escape(EvdezaUserId) & "'"

        Dim result As Jayrock.Json.JsonArray = database.readdata(Application.StartupPath & "\data\PrfDetails.zip", sql, True)
        If result.Count > 0 Then

            If String.Equals(CType(result(0), Jayrock.Json.JsonArray)(0).ToString(), "0") Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a JSON error report with the OS, the Outlook version and product code, the add-in
    ''' version from table2, the process bitness, the sync type and the exception text, then posts
    ''' it through HttpReq.urlAccess.
    ''' </summary>
    Public Sub sendError(ex As String, exceptionType As String)
        Dim osversion As String = My.Computer.Info.OSFullName
        ' The sync type comes from isFirstSync, so building a report also queries the profile
        ' database for EvdezaUserId.
        Dim syncType = If(isFirstSync(), "First Sync", "Second Sync")
        Dim versionRows As Jayrock.Json.JsonArray = database.readdata(Application.StartupPath & "\data\PrfDetails.zip", "select bb2 from table2 where aa2='evdeza mail suite plugin'", True)
        Dim versionNo As String

        If versionRows.Count > 0 Then
            Dim versionRow As Jayrock.Json.JsonArray = versionRows(0)
            versionNo = CStr(versionRow(0))

        Else
            versionNo = ""
        End If
        Dim issues = "Exception in Calendar : " & vbCrLf & vbCrLf & "Install path  : " & Application.StartupPath & vbCrLf & vbCrLf & ex
        Dim errorObj As Jayrock.Json.JsonObject = New Jayrock.Json.JsonObject()
        errorObj.Put("OS_version", osversion)
        errorObj.Put("Outlook_version", golApp.Version)
        errorObj.Put("Product_code", golApp.ProductCode)
        errorObj.Put("Version_no", versionNo)
        errorObj.Put("OutlookBitVersion", bitVersion)
        errorObj.Put("Sync_type", syncType)
        errorObj.Put("Issues", issues)
        ' Type "OL" is relabelled Outlook Exception and also shows a dialog; other types are sent
        ' as given.
        If exceptionType.Equals("OL") Then
            errorObj.Put("Issue_type", "Outlook Exception")
            sMsgDlg("Ërror while accessing Outlook data")
        Else
            errorObj.Put("Issue_type", exceptionType)
        End If
        ' CON_URL and gEvdezaTicketId must be set before this call.
        HttpReq.urlAccess(CON_URL & "/outlook/api/private/SendErrorReport?", "errorObj=" & errorObj.ToString & "&authtoken=" & gEvdezaTicketId, True)
    End Sub

End Module
