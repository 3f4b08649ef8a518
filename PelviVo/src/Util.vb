' Shared helpers and global state for a tray application that syncs Outlook calendar, task and
' note data with remote web services and checks mail account details. Module-level fields hold the
' session: user id, auth token, service hosts that setServer reads from server.txt, and the
' Outlook Application object. Every helper here reads or writes these fields, so setServer,
' sign-in and createOutlookApp must run before calls that build URLs or touch Outlook. Requests go
' through urlAccess, which hands an error body to processErrorStream, where an INVALID_AUTHTOKEN
' line regenerates the token and repeats the request. Settings live in a database file reached
' through database.readdata with quote-doubled SQL, and most failures are logged by InitialLog,
' reported by sendError, and end with logout and closing the tray form.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Collections.ObjectModel
Imports dorvaNor
Imports CyneTra
Imports CalendarPart
Imports System.IO
Imports Jayrock.Json
Imports Microsoft.Win32
Imports Microsoft.Office.Interop
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Drawing.Image
Imports System.Xml

''' <summary>
''' All members are Shared by being in a Module, so each field below is one process-wide value
''' visible to every form and class in the project.
''' </summary>
Public Module Util

    'Constants
    Public Const REG_PATH As String = "Software\EvdezaCALENDAR\GE\OutlookEdition"
    Public Const R_KEY_USER_PATH As String = "userdatapath"
    ''' <summary>
    ''' Path suffixes that start with a backslash; they are concatenated straight onto a folder path
    ''' such as gsEvdezaUserFolder, which carries no trailing separator.
    ''' </summary>
    Public Const EVDEZA_USER_XML As String = "\test.xml"
    Public Const EVDEZA_LOG_FILE As String = "\zohoplugin.log"
    Public Const EVDEZA_USER_DATA As String = "\data.zip"
    Public Const gsEvdezaAddinVersion As String = "1.1"
    Public Const DB_DATE_TIME_SEC_FORMAT As String = "YYYY-MM-DD HH:MM:SS"
    Public Const DB_DATE_TIME_LOG_SEC_FORMAT As String = "DDD MMM DD HH:MM:SS YYYY"
    Public Const DB_DATE_TIME_LOG_FORMAT As String = "YYYY-MM-DD HH:MM:SS"

    ''' <summary>
    ''' Win32 Sleep from kernel32, taking a delay in milliseconds and blocking the calling thread.
    ''' </summary>
    Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Long)
    Public gblnNewExpl As Boolean
    Public gsLoginSuccess As Boolean
    Public gsLogoutSuccess As Boolean
    Public OlFolderName As String
    Public OlFolderid As String
    Public EvdezaFolder As String
    Public EvdezaFldrId As String
    Public sUserId As String
    Public EvdezaUserId As String
    Public EvdezaUserName As String
    Public Zpassword As String
    Public ZUID As String
    Public Mig As String
    Public allDay As Boolean
    ''' <summary>
    ''' VB Collection shared across the application; nothing in this module adds to it or reads from
    ''' it.
    ''' </summary>
    Public gcolExplWrap As New Collection
    Public gsEvdezaUserLogFile As String
    Public gsEvdezaInitialLogFile As String
    Public upEveStr As String
    Public upTskStr As String
    'Check whether the Outlook is installed on this machine
    Public isOlExist As Boolean = False
    Public gsEvdezaUserFolder As String
    Public gEvdezaTicketId As String
    ''' <summary>
    ''' Appended as "&amp;authtoken=" to every service request here. processErrorStream relies on
    ''' that exact marker to swap in a new token, and sendErrorMail clears the field when the
    ''' session is reported invalid.
    ''' </summary>
    Public evdezaAuthToken As String
    Public evdezaAuthTokenCreTime As String
    Public CAL_SERVER As String
    Public CAL_URL As String
    Public BIZ_URL As String
    Public CON_URL As String
    Public WMS_URL As String
    Public MAL_URL As String
    Public IMAP_URL As String
    Public SMTP_URL As String
    Public IAM_URL As String


    'Objects Declaration
    Public idArr As New JsonArray
    ''' <summary>
    ''' Passed to the CalendarMain constructor by initiateCalendar.
    ''' </summary>
    Public arr As New JsonObject
    Public OutlookApp As Outlook.Application
    Public wms As New WMSInteg
    Public calendarObject As CalendarMain
    ''' <summary>
    ''' tableUpdateAfterSignin always sets these two flags to opposite values: login True with
    ''' logout False after a good folder check, the reverse otherwise.
    ''' </summary>
    Public zohologin As Boolean = False
    Public zohologout As Boolean = True
    Public isProfileDeleted As Boolean = False
    Public anotherProfile As Boolean = False
    Public calboo As Boolean = True
    Public conboo As Boolean = True
    Public ntsboo As Boolean = True
    Public tskboo As Boolean = True
    Public mailboo As Boolean = True
    Public mailNoti As Boolean = True
    Public calNoti As Boolean = True
    Public upeveCnt As Boolean = False
    Public uptskCnt As Boolean = False
    Public SCHM_URL As String = "https://"

    '**********************************Initiate Calendar Start************************************
    Public Function initiateCalendar()
        Return New CalendarPart.CalendarMain(arr)
    End Function
    '************************************Initiate Calendar End**************************************

    '******************************Global variables declaration***************************************
    Public wmsReadBool As Boolean = False
    Public wmsbool As Boolean = False
    ''' <summary>
    ''' Read once when the module is first touched; every data, image and server.txt path below is
    ''' built from it.
    ''' </summary>
    Public StPath As String = Application.StartupPath
    ''' <summary>
    ''' Path.Combine plus a trailing separator, so a file name can be appended directly, e.g. StPath
    ''' "C:\App" gives "C:\App\images\Images\login-close.png" in Notes_Sync_Function.
    ''' </summary>
    Public img_loc As String = Path.Combine(StPath, "images", "Images") & Path.DirectorySeparatorChar
    Public img_ins_loc As String = Path.Combine(StPath, "images", "install") & Path.DirectorySeparatorChar

    Public setting As Boolean = True
    Public notific As Boolean
    ''' <summary>
    ''' Sent as oldVersion by checkUpdate and as Version_no in sendError; Decimal 3 formats as "3".
    ''' </summary>
    Public PLUGINVERSION As Decimal = 3
    Public gstrProgID As String
    Public prfcheck As Boolean
    Public gsSyncModule As String
    ''' <summary>
    ''' Reflects the running process, not the OS: a 32-bit process on 64-bit Windows reports "32".
    ''' </summary>
    Public bitVersion As String = If(Environment.Is64BitProcess, "64", "32")
    ''' <summary>
    ''' Task_Sync_Function sets 1 when it starts, 2 when the stored profile matched and the sync
    ''' ran, and 3 when the profile did not match.
    ''' </summary>
    Public calSync As Integer
    Public conSync As Integer
    '******************************Global variables declaration***************************************
    Public urlError As Boolean
    Public MailProcess As Boolean = False
    Public isImap As String
    Public evdezaMail As String
    Public accountId As String
    Public profile As String
    Public newUpdateAvailability As Boolean = False

    'get user folder, creating it when it is missing
    Public Function sGetEvdezaUserFldr() As String
        Dim userFolder As String
        ' Every call rewrites IsFirstSync: "2" when the user folder already exists, "1" when it
        ' has to be created. With an empty EvdezaUserId the folder is the data folder itself.
        If Directory.Exists(StPath & "\data\" & EvdezaUserId) Then
            userFolder = StPath & "\data\" & EvdezaUserId
            RegistryEntry.AddRegEntry("IsFirstSync", "2")
        Else
            If Not Directory.Exists(StPath & "\data") Then
                Directory.CreateDirectory(Application.StartupPath & "\data")
            End If
            Directory.CreateDirectory(StPath & "\data\" & EvdezaUserId)
            RegistryEntry.AddRegEntry("IsFirstSync", "1")
            userFolder = StPath & "\data\" & EvdezaUserId
        End If
        Return userFolder
    End Function

    ''' <summary>
    ''' Returns everything before the last backslash, e.g. "C:\a\b\file.txt" gives "C:\a\b". With no
    ''' backslash InStrRev returns 0, Mid gets a length of -1 and throws ArgumentException.
    ''' </summary>
    Public Function getparntFldr(ByVal str As String) As String
        Dim sPath As String = str
        Dim pos As Integer = InStrRev(sPath, "\")
        Return Mid(sPath, 1, pos - 1)
    End Function

    ''' <summary>
    ''' Type 0 shows an information box, 1 critical and 2 exclamation, all titled "PelviVo"; any
    ''' other type shows nothing and returns the default MsgBoxResult value.
    ''' </summary>
    Public Function sMsgDlg(ByVal SMsg As String, Optional ByVal nDlgType As Integer = 0) As MsgBoxResult
        Dim result As MsgBoxResult
        If nDlgType = 0 Then
            result = MsgBox(SMsg, MsgBoxStyle.Information, "PelviVo")
        ElseIf nDlgType = 1 Then
            result = MsgBox(SMsg, MsgBoxStyle.Critical, "PelviVo")
        ElseIf nDlgType = 2 Then
            result = MsgBox(SMsg, MsgBoxStyle.Exclamation, "PelviVo")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Order matters: the user folder must be stored in gsEvdezaUserFolder before sGetLogFile
    ''' builds the log path from it. An empty id skips all steps, and the returned value is False on
    ''' every path that completes because bRet is never set.
    ''' </summary>
    Public Function bIntializeLogFile(ByVal szohoid As String) As Boolean
        Dim bRet As Boolean
        Try
            If szohoid <> "" Then
                gsEvdezaUserFolder = sGetEvdezaUserFldr()
                DBConfiguration.DBMainFunction()
                gsEvdezaUserLogFile = sGetLogFile()
                bIntializeLogFile = bRet
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Both branches do the same thing: File.Create truncates an existing log or makes a new one
    ''' (1024 is the write buffer size, not a file size), so each call leaves an empty log and
    ''' returns its path.
    ''' </summary>
    Public Function sGetLogFile() As String
        If File.Exists(gsEvdezaUserFolder & EVDEZA_LOG_FILE) Then
            File.Create(gsEvdezaUserFolder & EVDEZA_LOG_FILE, 1024).Close()
            sGetLogFile = gsEvdezaUserFolder & EVDEZA_LOG_FILE
        Else
            File.Create(gsEvdezaUserFolder & EVDEZA_LOG_FILE, 1024).Close()
            sGetLogFile = gsEvdezaUserFolder & EVDEZA_LOG_FILE
        End If
    End Function

    ''' <summary>
    ''' Stores the module string in CC1 of the current user's TABLE1 row. Quotes are doubled to keep
    ''' the SQL literal closed, e.g. O'Neil becomes O''Neil. No Return is given, so the result is
    ''' False.
    ''' </summary>
    Public Function updateModules(ByVal md As String) As Boolean
        Dim settingsFile As String = StPath & "\data\PrfDetails.zip"
        Dim updateStmt As String = "Update TABLE1 set CC1='" & Replace(md, "'", "''") & "' where AA1='" & Replace(EvdezaUserId, "'", "''") & "'"
        Dim query As JsonArray = database.readdata(settingsFile, updateStmt, True)
    End Function

    ''' <summary>
    ''' Returns the text after the first colon: "CAL_URL:host" gives "host" and "a:b:c" gives "b:c".
    ''' With no colon InStr returns 0, so the whole string comes back; Len(str) as the length just
    ''' reaches the end.
    ''' </summary>
    Public Function getICSValue(ByVal str As String) As String
        Return Mid(str, InStr(str, ":") + 1, Len(str))
    End Function

    ''' <summary>
    ''' Reads the first eight characters as yyyyMMdd, rebuilds them as yyyy-MM-dd for CDate, then
    ''' formats the date with the current culture. Fewer than eight digits or a non-date throws
    ''' InvalidCastException.
    ''' </summary>
    Public Function getICSDate(ByVal str As String) As String
        Return CStr(CDate(Mid(str, 1, 4) & "-" & Mid(str, 5, 2) & "-" & Mid(str, 7, 2)))
    End Function

    ''' <summary>
    ''' The key is opened writable although it is only read. A missing key gives "0", but a missing
    ''' value under an existing key gives "" because CStr(Nothing) is empty.
    ''' </summary>
    Public Function ReadRegEntry(ByVal val As String) As String
        Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\PelviVo", True)
        Dim sValue As String
        If regKey Is Nothing Then
            sValue = "0"
        Else
            sValue = CStr(regKey.GetValue(val))
            regKey.Close()
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Non-empty content is sent as a form POST, and empty or Nothing content as a GET. gets is
    ''' only passed on to processErrorStream for the retry. A WebException with a response body goes
    ''' to processErrorStream; without one the result is "". Other exception types propagate to the
    ''' caller.
    ''' </summary>
    Public Function urlAccess(ByVal url As String, ByVal content As String, Optional ByVal gets As Boolean = False) As String
        Dim responseText As String = ""
        Dim headers As New WebHeaderCollection
        headers.Add("From", "Outlook")
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            Dim response As HttpWebResponse
            If StrComp(content, "") > 0 Then
                request.Headers = headers
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                Dim data As Byte() = Encoding.UTF8.GetBytes(content)
                request.ContentLength = data.Length
                Dim reqStream As Stream = request.GetRequestStream()
                reqStream.Write(data, 0, data.Length)
                reqStream.Close()
            Else
                request.Headers = headers
                request.Method = "GET"
                request.ContentType = "text/plain"
            End If
            ' 300000 ms is a five-minute limit for the whole request.
            request.Timeout = 300000
            request.UserAgent = "PelviVo"
            response = CType(request.GetResponse(), HttpWebResponse)
            responseText = New StreamReader(response.GetResponseStream()).ReadToEnd()
            response.Close()
            response = Nothing
            request = Nothing
        Catch ex As WebException
            Dim sErrMsg As String = "Error Message " & ex.Message & vbCrLf & "Error status " & CStr(ex.Status) & vbCrLf & "Error source " & ex.Source & vbCrLf & "Error stacktrace " & ex.StackTrace
            ' ex.Response is Nothing when no HTTP reply arrived, such as on DNS or connection
            ' failure, so the body is read only when it exists.
            Dim errResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
            If errResponse IsNot Nothing Then
                responseText = processErrorStream(New StreamReader(errResponse.GetResponseStream()), url, content, gets)
                errResponse.Close()
            End If
            InitialLog("Pelvivo.util : URL exception  " & ex.ToString())
            InitialLog("Pelvivo.util : URL exception  " & ex.StackTrace)
            InitialLog("Pelvivo.util : URL exception  " & ex.Source)
        End Try
        Return responseText
    End Function

    ''' <summary>
    ''' Posts the raw XML as the body without setting a content type. KeepAlive is False, so the
    ''' connection is not reused. On WebException the result is Nothing, not "", so callers must
    ''' allow for both.
    ''' </summary>
    Public Function uploadFileURL(ByVal url As String, ByVal olxml As String) As String
        Dim responseText As String = Nothing
        Try
            Dim headers As New WebHeaderCollection
            headers.Add("From", "Outlook")
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.Headers = headers
            request.KeepAlive = False
            Dim postData As String = olxml
            Dim data As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim dataStream As Stream = request.GetRequestStream()
            dataStream.Write(data, 0, data.Length)
            dataStream.Close()
            Dim response As WebResponse = request.GetResponse()
            dataStream = response.GetResponseStream()
            Dim reader As New StreamReader(dataStream)
            responseText = reader.ReadToEnd()
            reader.Close()
            response.Close()
        Catch ex As WebException
            Dim sErrMsg As String = "Error Message " & ex.Message & vbCrLf & "Error status " & CStr(ex.Status) & vbCrLf & "Error source " & ex.Source & vbCrLf & "Error stacktrace " & ex.StackTrace
        End Try
        Return responseText
    End Function

    ''' <summary>
    ''' Each line is tested against the key names in this order, and the first name found anywhere
    ''' in the line wins. Lines matching no key are ignored, a later line for the same key
    ''' overwrites an earlier one, and a missing server.txt throws FileNotFoundException.
    ''' </summary>
    Public Sub setServer()
        Dim reader As StreamReader = File.OpenText(StPath & "/server.txt")
        While Not reader.EndOfStream
            Dim line As String = reader.ReadLine()
            If InStr(line, "CAL_URL") <> 0 Then
                CAL_URL = getICSValue(line)
            ElseIf InStr(line, "BIZ_URL") <> 0 Then
                BIZ_URL = getICSValue(line)
            ElseIf InStr(line, "CON_URL") <> 0 Then
                CON_URL = getICSValue(line)
            ElseIf InStr(line, "WMS_URL") <> 0 Then
                WMS_URL = getICSValue(line)
            ElseIf InStr(line, "MAL_URL") <> 0 Then
                MAL_URL = getICSValue(line)
            ElseIf InStr(line, "IMAP_URL") <> 0 Then
                IMAP_URL = getICSValue(line)
            ElseIf InStr(line, "SMTP_URL") <> 0 Then
                SMTP_URL = getICSValue(line)
            ElseIf InStr(line, "IAM_URL") <> 0 Then
                IAM_URL = getICSValue(line)
            End If
        End While
        reader.Close()
    End Sub

    ''' <summary>
    ''' Assigns value to target through ByRef and returns it, so an assignment can be used inside an
    ''' expression such as a While condition.
    ''' </summary>
    Public Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    Public Sub mailfetch()
        Dim fetcher As New OutlookFetch
        InitialLog("MAIL MESSAGE - ")
        fetcher.Initialize_handler()
    End Sub

    ''' <summary>
    ''' Worked example: a reply of a:true,b:"m",c:9 sets isImap "true", evdezaMail "m", accountId
    ''' "9" and returns True. An empty reply splits into one part with no colon and returns False.
    ''' </summary>
    Public Function properMailcheck() As Boolean
        ' The reply is split on commas, then each part on colons. Part 0 sets isImap, part 1 sets
        ' the mail address with quotes removed, and every later part overwrites accountId, so the
        ' last one wins. A part without a colon, as in an error reply, returns False.
        Dim details As String() = urlAccess(SCHM_URL & "z" & MAL_URL & "/mail/MailAPI?", "action=getEvdezaAccountDetails&authtoken=" & evdezaAuthToken, True).Split(","c)
        Dim pair As String()
        For i As Integer = 0 To details.Length - 1
            pair = details(i).Split(":"c)
            If UBound(pair) < 1 Then Return False
            If i = 0 Then
                isImap = pair(1)
            ElseIf i = 1 Then
                evdezaMail = pair(1).Replace("""", "")
            Else
                accountId = pair(1)
            End If
        Next
        ' String.Compare here is ordinal-style and case-sensitive, so "True" or " true" from the
        ' reply gives False.
        If String.Compare(isImap, "true") = 0 Then
            properMailcheck = True
        Else
            properMailcheck = False
        End If
    End Function

    ''' <summary>
    ''' Reads the Outlook profile name stored as BB1 for the current user.
    ''' </summary>
    Public Function getProfile() As String
        Dim settingsFile As String = StPath & "\data\PrfDetails.zip"
        Dim sProfile As String
        Dim selectStmt As String = "Select BB1 from TABLE1 where AA1='" & Replace(EvdezaUserId, "'", "''") & "'"
        Dim query As JsonArray = database.readdata(settingsFile, selectStmt, True)
        If query.Count > 0 Then
            sProfile = CType(query(0), JsonArray)(0).ToString()
        Else
            ' No row yields a single space, not "". The sync routines test the result with
            ' IsNullOrEmpty, so a missing row passes that test and then fails the profile
            ' comparison instead.
            sProfile = " "
        End If
        Return sProfile
    End Function

    ''' <summary>
    ''' Builds an object whose "APP" and "GRP" keys hold the parsed app and group calendar lists,
    ''' each added only when its reply was usable. Any exception logs, logs out and closes the tray
    ''' form, and the function then returns Nothing.
    ''' </summary>
    Public Function ShowCalendarList() As JsonObject
        Dim strfolder As String
        Dim appCalendars As IDictionary = Nothing
        Dim groupCalendars As IDictionary = Nothing
        Try
            strfolder = sGetEvdezaUserFldr()
            Dim appAvailable As Boolean = False
            Dim groupAvailable As Boolean = False
            ' createOutlookApp catches its own errors, so a failure there appears here only when
            ' the following Outlook or calendar calls throw.
            Call createOutlookApp()
            OutlookApp.GetNamespace("MAPI")
            Dim appCalStr As String = calendarObject.getAppCalList(OutlookApp, evdezaAuthToken, strfolder, SCHM_URL & CAL_URL, ZUID).ToString()
            Dim groupCalStr As String = calendarObject.getGroupCalList().ToString()
            Dim calList As New JsonObject
            If Not String.Equals(groupCalStr, "GROUP_NOT_AVAILABLE") And Not String.Equals("0", groupCalStr) Then
                groupAvailable = True
                groupCalendars = Jayrock.Json.Conversion.JsonConvert.Import(groupCalStr.ToString())
            Else
                groupAvailable = False
            End If
            ' When neither list is available the object is empty.
            If Not String.Equals(appCalStr, "ERROR_OCCURED_OR_APP_NOT_AVAILABLE") And Not String.Equals("0", appCalStr) Then
                appAvailable = True
                appCalendars = Jayrock.Json.Conversion.JsonConvert.Import(appCalStr.ToString())
            ElseIf String.Equals(appCalStr, "TEMPORARILY_UNAVAILABLE") Or String.Equals("0", appCalStr) Then
                appAvailable = False
            End If
            If appAvailable Then
                calList.Put("APP", appCalendars)
            End If
            If groupAvailable Then
                calList.Put("GRP", groupCalendars)
            End If
            ShowCalendarList = calList
        Catch ex As Exception
            ' This particular COM error number is treated as Outlook having been closed and gets
            ' the user message; every other error is only logged.
            If String.Equals("-2147352567", Err.Number.ToString()) Then
                InitialLog("Pelvivo.util : err number " & CStr(Err.Number))
                InitialLog("Pelvivo.util : err source " & Err.Source)
                InitialLog("Pelvivo.util : err Description " & Err.Description)
                InitialLog("Pelvivo.util : err tye " & CStr(Err.GetHashCode()))
                InitialLog("Pelvivo.util : err " & Err.ToString())
                MsgBox("You have closed outlook. Please open outlook to start sync.")
            Else
                InitialLog("Pelvivo.util : error occured while show calendars " & Err.Source)
                InitialLog("Pelvivo.util : error occured while show calendars " & CStr(Err.Number))
            End If
            SendReq.getLogout()
            closePlugin()
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing in all cases; callers can't tell from the result whether the rebuild
    ''' happened.
    ''' </summary>
    Public Function reInstallDB(ByVal prfName As String)
        Dim userFolder As String = Application.StartupPath & "\data\" & EvdezaUserId
        Try
            ' Deleting the folder makes sGetEvdezaUserFldr recreate it, which sets IsFirstSync
            ' to "1" and rebuilds the database and log. If the delete throws, for example because
            ' the folder is missing, nothing is recreated and the error is only logged.
            Directory.Delete(userFolder, True)
            bIntializeLogFile(EvdezaUserId)
        Catch ex As Exception
            InitialLog("Pelvivo.util : REINSTALL DB" & ex.Source)
            InitialLog("Pelvivo.util : REINSTALL DB" & ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Appends a timestamped UTF-8 line to gsEvdezaInitialLogFile; FileMode.Append creates the file
    ''' if missing. logInt is ByVal, so the 105 check and the increments only change this call's
    ''' copy.
    ''' </summary>
    Public Function InitialLog(ByVal sLogMsg As String, Optional ByVal logInt As Integer = 0)
        On Error GoTo ErrorHandler
        If logInt <> 0 Then
            If logInt = 105 Then
                sMsgDlg("Error while writting Log file for the message" & sLogMsg)
                logInt = 100
            End If
            logInt = logInt + 1
        End If
        ' An empty message writes nothing, but the function still returns normally.
        If sLogMsg <> "" Then
            Dim sLine As String = "[" & CStr(Now.ToLocalTime()) & "] - " & sLogMsg & vbCrLf
            Dim logStream As FileStream = File.Open(gsEvdezaInitialLogFile, FileMode.Append)
            Dim logBytes As Byte() = Encoding.UTF8.GetBytes(sLine)
            logStream.Write(logBytes, 0, logBytes.Length)
            logStream.Close()
        End If
        GoTo Finish
' Any failure, including an unset or unwritable log path, shows the administrator prompt and sends
' a "FILE" error report through sendError, which then closes the tray form.
ErrorHandler:
        MsgBox("Kindly run exe as administrator")
        sendError(Err.GetException(), "FILE")
Finish:
        Return vbNull
    End Function

    ''' <summary>
    ''' True only when the stored DD1 value is exactly "0". Any other value, or no row for the user,
    ''' gives False.
    ''' </summary>
    Public Function isFirstSync() As Boolean
        Dim selectStmt As String = "select DD1 from TABLE1 where AA1='" & Replace(EvdezaUserId, "'", "''") & "'"
        Dim query As JsonArray = database.readdata(Application.StartupPath & "\data\PrfDetails.zip", selectStmt, True)
        If query.Count > 0 Then
            If String.Equals(CType(query(0), JsonArray)(0).ToString(), "0") Then
                isFirstSync = True
            Else
                isFirstSync = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes DD1 = '1', so isFirstSync returns False afterwards for this user.
    ''' </summary>
    Public Function updateFirstSync()
        Dim updateStmt As String = "Update TABLE1 set DD1='1' where AA1='" & Replace(EvdezaUserId, "'", "''") & "'"
        database.readdata(Application.StartupPath & "\data\PrfDetails.zip", updateStmt, False)
    End Function

    ''' <summary>
    ''' The reply is first passed through database.ReplaceSlashn before the checks. Both the
    ''' "Session Invalid" reply and the server's generic error page clear the token and login flag
    ''' and ask the user to log in again.
    ''' </summary>
    Public Sub sendErrorMail(ByVal cont As String)
        On Error GoTo ErrorHandler
        Dim sResponse As String = urlAccess(SCHM_URL & CAL_URL & "/outlook/api/private/SendMailError?", "bcont=" & cont & "&authtoken=" & evdezaAuthToken, True)
        sResponse = database.ReplaceSlashn(sResponse)
        InitialLog("Pelvivo.util : Error mail sent " & sResponse)
        If sResponse = "Session Invalid" Then
            evdezaAuthToken = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again")
        ElseIf InStr(sResponse, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
            evdezaAuthToken = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again")
        End If
        GoTo Finish
ErrorHandler:
        InitialLog("Pelvivo.util : sendNotification :" & Err.Description)
' Reached on both the normal and the error path, so the "sent" line is logged after a failure as
' well.
Finish:
        InitialLog("Pelvivo.util : sendNotification : sent")
    End Sub

    ''' <summary>
    ''' Shows the network message and sets urlError; the function returns Nothing.
    ''' </summary>
    Public Function urlException(ByVal e As WebException) As String
        MsgBox("Some Url Error has been occured. This may due to the following problem:" & vbCrLf & vbCrLf & "1.Network down. " & vbCrLf & "2.Access Error. ", MsgBoxStyle.Critical)
        urlError = True
    End Function

    'if auth present to show calendar - mig and edit profile. if not present generate auth token, create outlookinfo
    Public Function isAuthPresent(userId, password) As String
        Dim settingsFile As String
        settingsFile = StPath & "\data\PrfDetails.zip"
        database.checkAuthTable()

        'Get User Details
        Try
            Dim strUserDetailsResponse As String
            strUserDetailsResponse = SendReq.getUserDetails(userId, password)

            InitialLog("get uid " + strUserDetailsResponse)
            ' Contains is case-sensitive, so only this exact casing is taken as a bad login.
            If strUserDetailsResponse.Contains("Invalid user") Then
                sMsgDlg("You seem to have entered an invalid username or password. Please try again.")
                LoginFormNew.TextUName.Text = ""
                LoginFormNew.TextUpass.Text = ""
                LoginFormNew.ErrLable.Visible = True

                LoginFormNew.Enabled = True
                LoginFormNew.TextUName.Enabled = True
                LoginFormNew.TextUpass.Enabled = True
                LoginFormNew.Cursor = Cursors.Default
                Exit Function
            End If

            'generate authtoken

            SendReq.generateAuthToken(userId, password, "false")

            ' check if outlook is present
            Call createOutlookApp()

            If isOlExist = True Then

                ' The current profile name is kept in the module-level profile field for later
                ' code.
                profile = OutlookApp.GetNamespace("MAPI").CurrentProfileName
                Dim def As String = OutlookApp.DefaultProfileName

                Return tableUpdateAfterSignin()
            Else
                Return "false"
            End If


        Catch ex As Exception
            InitialLog("Pelvivo.util : Exception " + ex.Source + vbCr + vbLf)
            InitialLog("Pelvivo.util : Exception " + ex.StackTrace + vbCr + vbLf)
            InitialLog("Pelvivo.util : Exception " + ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Needs OutlookApp set, because updateOutlookInfo reads its version first. Both branches
    ''' decide on SendReq.getFldr; the only difference is that a user with no TABLE3 row gets one
    ''' inserted when the check succeeds.
    ''' </summary>
    Public Function tableUpdateAfterSignin() As String
        Dim settingsFile As String
        settingsFile = StPath & "\data\PrfDetails.zip"

        updateOutlookInfo()

        Dim authStmt As String = "select * from TABLE3 where BB3='" + Replace(ZUID.TrimEnd, "'", "''") + "'"
        Dim queryLastauth As JsonArray = database.readdata(settingsFile, authStmt, True)
        Dim UserInsert As String
        ' Sets gsEvdezaUserFolder and recreates the user log before any later file use.
        bIntializeLogFile(EvdezaUserId)
        If queryLastauth.Count = 0 Then
            If SendReq.getFldr(evdezaAuthToken) = True Then

                UserInsert = "insert into TABLE3 values('" + Replace(EvdezaUserName, "'", "''") + "','" + Replace(ZUID, "'", "''") + "','','')"
                database.readdata(settingsFile, UserInsert, False)
                zohologout = False
                zohologin = True
                Return "NewAuth"
            Else
                zohologout = True
                zohologin = False
                Return "AuthExpired"

            End If
        Else

            ' evdezaUserfldr is present
            If SendReq.getFldr(evdezaAuthToken) = True Then
                zohologout = False
                zohologin = True
                Return "NewAuth"
            Else
                zohologout = True
                zohologin = False
                Return "AuthExpired"

            End If
        End If

    End Function
    '*******************CALSYNCFUNCTION*****************
    Public Function processErrorStream(ByVal errStream As StreamReader, ByVal url As String, ByVal content As String, ByVal gets As Boolean) As String

        Dim resp As String = ""
        While Not errStream.EndOfStream
            ' Only a line exactly equal to INVALID_AUTHTOKEN triggers a new token and a retry.
            ' Other lines are read and dropped, and when no retry runs the result is "", so
            ' urlAccess returns "" for such error responses as for a failed connection.
            If String.Equals(errStream.ReadLine(), "INVALID_AUTHTOKEN") Then
                If regenerateAuthToken() = "NewAuth" Then

                    ' content must contain "&authtoken=", or IndexOf gives -1 and Remove throws.
                    ' Everything from that marker on is cut, so "action=x&authtoken=OLD&y=1"
                    ' becomes "action=x&authtoken=NEW" and y is dropped.
                    Dim newContent As String = content.Remove(content.IndexOf("&authtoken="))
                    newContent = newContent & "&authtoken=" & evdezaAuthToken

                    ' The loop keeps reading after a retry, so a second INVALID_AUTHTOKEN line
                    ' starts another regeneration and retry, and the later reply replaces resp.
                    resp = urlAccess(url, newContent, gets)
                Else
                    ' The failure log reads the next line of the stream, which also consumes it,
                    ' so that line is never compared.
                    InitialLog("Pelvivo.util : Error " & errStream.ReadLine)
                End If

            End If

        End While
        Return resp

    End Function
    ''' <summary>
    ''' Reuses the stored user name and password; callers treat only a "NewAuth" result as success.
    ''' </summary>
    Public Function regenerateAuthToken() As String

        Return SendReq.generateAuthToken(EvdezaUserName, Zpassword, "true")
    End Function

    ''' <summary>
    ''' Writes one log line per installed time zone with its id and display name; the function
    ''' returns Nothing.
    ''' </summary>
    Public Function getSysTime() As String

        Dim cinfos As ReadOnlyCollection(Of TimeZoneInfo) = TimeZoneInfo.GetSystemTimeZones()
        For Each cinfo As TimeZoneInfo In cinfos
            InitialLog("Pelvivo.util : System Time " & cinfo.Id & " --- " & cinfo.DisplayName & vbCr & vbLf)
        Next
    End Function

    ''' <summary>
    ''' The notify icon is disposed before the form closes so the icon is removed from the tray
    ''' along with it.
    ''' </summary>
    Public Sub closePlugin()
        trayIcon.NotifyIcon1.Dispose()
        trayIcon.Close()
    End Sub
    'Creates An Outlook App Object
    Public Function createOutlookApp()
        Try
            Dim prcs() As Process = Process.GetProcessesByName("OUTLOOK")
            If prcs.Count > 0 Then
                OutlookApp = CreateObject("Outlook.Application")
            Else
                OutlookApp = CreateObject("Outlook.Application")
            End If

            Dim cal As Outlook.Folder = OutlookApp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
            isOlExist = True

        Catch ex As Exception
            isOlExist = False
            sMsgDlg("Please open Microsoft Outlook and try again.")
            Call sendError(ex, "OL")

            InitialLog("Pelvivo.util : Exception in creating outlook app " + ex.StackTrace)
            InitialLog("Pelvivo.util : Exception in creating outlook app " + ex.Source)
            InitialLog("Pelvivo.util : Exception in creating outlook app " + ex.Message)
            SendReq.getLogout()

        End Try


    End Function


    ''' <summary>
    ''' The sync runs only when a stored profile exists and matches Outlook's current profile name
    ''' exactly, case included; otherwise the user is told which profile to select and is logged
    ''' out.
    ''' </summary>
    Public Sub Task_Sync_Function()
        Dim taskSyncLog As New Jayrock.Json.JsonObject
        Try
            Dim strfolder As String
            strfolder = sGetEvdezaUserFldr()
            Dim taskSync As New dorvaNor.taskTimeConvertion

            Call createOutlookApp()


            '*****************************************************************************
            InitialLog("Pelvivo.util : TASK PROCESS MESSAGE : Started ")

            Dim ns As Outlook.NameSpace
            ns = OutlookApp.GetNamespace("MAPI")
            Dim folder As Outlook.Folder
            folder = ns.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)

            calSync = 1
            ' And does not short-circuit, so getProfile queries the database twice here, and a
            ' third time in the mismatch message.
            If Not String.IsNullOrEmpty(getProfile()) And String.Compare(ns.CurrentProfileName, getProfile) = 0 Then
                calSync = 2
                taskSyncLog = taskSync.tasktriggerfn(OutlookApp, evdezaAuthToken, strfolder, SCHM_URL & BIZ_URL)
                InitialLog("Pelvivo.util : TASK PROCESS MESSAGE : Completed")
            Else
                calSync = 3
                sMsgDlg("You have already synced  with " + getProfile() + " profile in outlook. Please select that profile in outlook to do sync")
                SendReq.getLogout()
                trayIcon.NotifyIcon1.Dispose()
            End If

        Catch ex As Exception
            ' taskSyncLog is replaced only when tasktriggerfn returns, so if the exception came
            ' from that call the object is still empty, and If() uses the default whenever the MSG
            ' entry is Nothing.
            If ex.Message.Contains("The RPC server is unavailable.") Then
                If String.Equals(If(taskSyncLog("MSG"), "OUTLOOK_CLOSED").ToString, "OUTLOOK_CLOSED") Then
                    MsgBox("Kindly open Microsoft Outlook to start sync.")
                    trayIcon.Close()
                End If
            Else
                If String.Equals(If(taskSyncLog("MSG"), "").ToString, "URL_EXCEPTION") Then
                    trayIcon.Close()
                Else
                    InitialLog("Pelvivo.util : some error occured while sync. kindly wait " + ex.Message)
                    InitialLog("Pelvivo.util : some error occured while sync. kindly wait " + ex.StackTrace)
                    InitialLog("Pelvivo.util : some error occured while sync. kindly wait " + ex.ToString)
                End If


            End If
            ' Every caught exception ends the session and closes the tray form, whichever message
            ' was shown.
            SendReq.getLogout()
            closePlugin()
        End Try

    End Sub
    Public Sub Notes_Sync_Function()
        Dim notesSyncLog As New Jayrock.Json.JsonObject

        ' Outside the Try, so a failure creating the user folder propagates to the caller instead
        ' of being shown in a dialog.
        Dim strfolder = sGetEvdezaUserFldr()

        Dim moduleArr As String()
        Dim settingsArr As String
        settingsArr = RegistryEntry.getModules()
        moduleArr = Split(settingsArr, ",")

        InitialLog("Pelvivo.util : NOTES PROCESS MESSAGE : Function Called ")
        Try

            ' The fourth comma-separated module flag must read 1 to sync notes. Fewer than four
            ' entries or a non-numeric value throws, and the catch below shows that error.
            If CDbl(moduleArr(3)) = 1 Then
                InitialLog("Pelvivo.util : NOTES PROCESS MESSAGE : Started ")

                Dim objNotesSync As New CyneTra.notesTimeConvertion

                Call createOutlookApp()


                Dim ns As Outlook.NameSpace
                ns = OutlookApp.GetNamespace("MAPI")

                ' Same profile rule as Task_Sync_Function, but a mismatch here skips silently with
                ' no message or logout.
                If Not String.IsNullOrEmpty(getProfile()) And String.Compare(ns.CurrentProfileName, getProfile()) = 0 Then

                    Dim notesResult As JsonObject = objNotesSync.notestriggerfn(OutlookApp, evdezaAuthToken, strfolder, SCHM_URL & BIZ_URL)
                    If notesResult.Count > 0 Then
                        InitialLog("Pelvivo.util : TASK PROCESS MESSAGE : Completed ")

                    End If
                End If

            End If
            ' Reached whether or not notes were enabled; if the image file is missing, FromFile
            ' throws and the catch shows the error.
            Dim mailImage As Image = Image.FromFile(img_loc & "login-close.png")


        Catch ex As Exception
            ' Each exception produces two dialogs, the short message and then the full text with
            ' stack trace.
            sMsgDlg(ex.Message)
            sMsgDlg(ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the server's checkVersion reply parsed as JSON, e.g. sending
    ''' "oldVersion=3&amp;bitversion=64&amp;authtoken=...". When the parse throws, for instance on
    ''' the "" urlAccess gives after a failed request, the error is logged and Nothing is returned.
    ''' </summary>
    Public Function checkUpdate(Optional ByVal autoUpd As Boolean = False) As JsonObject
        Dim versionObj As New JsonObject
        Dim updateObj As New JsonObject
        Dim resultObj As New JsonObject
        Try
            checkUpdate = Jayrock.Json.Conversion.JsonConvert.Import(urlAccess(SCHM_URL + CAL_URL + "/outlook/api/private/json/checkVersion?", "oldVersion=" + PLUGINVERSION.ToString + "&bitversion=" + bitVersion + "&authtoken=" + evdezaAuthToken, True))
        Catch ex As Exception
            InitialLog("Pelvivo.util : Error in check update " + ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds a JSON report of OS name, stored Outlook version and product code, plugin version,
    ''' bitness, sync type and exception text, shows a dialog for the error kind, posts the report
    ''' and closes the tray form.
    ''' </summary>
    Public Sub sendError(ByVal ex As Exception, ByVal exceptionType As String)

        Dim os As String = My.Computer.Info.OSFullName
        Dim syncType As String
        If isFirstSync() Then
            syncType = "First Sync"
        Else
            syncType = "Second Sync"
        End If
        Dim olDetails As String = "Exception in Login form" & vbCrLf & vbCrLf & "Install path  : " & Application.StartupPath & vbCrLf & vbCrLf + ex.ToString

        Dim query As JsonArray
        Dim strText As String
        Dim ol_version As String
        Dim ol_productCode As String
        ' EE2 is the "version,productCode" pair written by updateOutlookInfo. Regex.Split always
        ' yields at least one part, so the stored value needs a comma for parts(1) to exist.
        query = database.readdata(Application.StartupPath & "\data\PrfDetails.zip", "select EE2 from table2", True)
        If query.Count > 0 Then

            strText = CStr(CType(query(0), JsonArray)(0))
            Dim parts As String() = Regex.Split(strText, ",")
            If parts.Count > 0 Then
                ol_version = parts(0)
                ol_productCode = parts(1)

            Else
                ol_version = ""
                ol_productCode = ""
            End If

        Else

            ol_version = ""
            ol_productCode = ""

        End If

        'Forming the arguments 
        Dim errorObj As New JsonObject
        errorObj.Put("OS_version", os)
        errorObj.Put("Outlook_version", ol_version)
        errorObj.Put("Product_code", ol_productCode)
        errorObj.Put("Version_no", PLUGINVERSION)
        errorObj.Put("OutlookBitVersion", bitVersion)
        errorObj.Put("Sync_type", syncType)
        errorObj.Put("Issues", olDetails)
        ' Only "OL" counts as an Outlook error; any other type string is reported as a file error.
        If exceptionType.Equals("OL") Then
            errorObj.Put("Issue_type", "Outlook Exception")
            sMsgDlg("Error while accessing Outlook data")
        Else
            errorObj.Put("Issue_type", "File Exception")
            sMsgDlg("Error : Unable to read/write file in " + Application.StartupPath)
        End If

        Dim response As String = urlAccess(SCHM_URL + CAL_URL + "/outlook/api/private/SendErrorReport?", "errorObj=" + errorObj.ToString + "&authtoken=" & evdezaAuthToken, True)
        trayIcon.Close()


    End Sub
    'stores the Outlook version and product code
    Public Sub updateOutlookInfo()

        Dim strText As String
        Dim version As String = OutlookApp.Version.ToString
        Dim ol_productCode As String = OutlookApp.ProductCode
        strText = version + "," + ol_productCode
        Dim updateSttmt As String = "update table2 set EE2='" + Replace(strText, "'", "''") + "'"
        database.readdata(Application.StartupPath & "\data\PrfDetails.zip", updateSttmt, True)

    End Sub
End Module
