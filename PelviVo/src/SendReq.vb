' Wraps the HTTP calls the add-in makes to the remote calendar, task, note and contact services,
' plus one helper that ends the process and a certificate policy class. Login functions post the
' credentials as a form body and store the returned ticket or token, user id and login flags in
' module-level globals. Later calls send that token as the authtoken field, so a login must
' succeed first. Replies come back as plain strings from urlAccess, with line breaks stripped.
' Each function either matches fixed substrings or parses the reply as JSON with Jayrock, and sets
' shared flags or strings that other code reads.
Imports System.Xml
Imports System.Web
Imports System.Diagnostics
Imports Redemption
Imports System.Text
Imports System.Collections
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Cryptography
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Module SendReq
    ''' <summary>
    ''' Maps the server's plain-text login reply to a status string: "Invalid", "Version", "Password
    ''' Expired", "Maximum Tickets Exceeded", "Connection" or "Ticket". A reply of "Ticket=T1,42,x"
    ''' splits into ticket "T1", ZUID "42" and Mig "x". The ticket is kept only if getFldr accepts
    ''' it.
    ''' </summary>
    Public Function getAuthentication(ByVal zUserId As String, ByVal zpassword As String) As String
        Dim sReqUrl As String
        Dim sRes As String
        Dim strTicket As String
        Dim BoolResult As String
        Dim strget As String
        Dim strpost As New StringBuilder
        Dim spacepos As Integer
        Dim uname As String
        Dim downca As Boolean
        uname = ""
        ' Stored globally before the request, so it is set even when the login fails.
        sUserId = zUserId
        Try

            sReqUrl = SCHM_URL & CAL_URL & "/olAuth.do?"

            strget = ""
            strpost.Append("uName=" & HttpUtility.UrlEncode(zUserId))
            strpost.Append("&pWord=" & HttpUtility.UrlEncode(zpassword))
            strpost.Append("&version=11")
            strpost.Append("&olVersion=10.5")
            strpost.Append("&mode=new")
            ' Line breaks are removed so the exact-match comparisons below see the bare status
            ' word.
            sRes = Replace(urlAccess(sReqUrl, strpost.ToString, False), vbCrLf, "")
            If sRes = "Session Invalid" Then
                gEvdezaTicketId = ""
                Return "Invalid"
            ElseIf (InStr(sRes, "Sorry we are unable to process your request. Please try again later.</td>") <> 0) Then
                Return "Invalid"
            ElseIf sRes = "version" Then
                Return "Version"
            ElseIf sRes = "Password Expired" Then
                Return "Password Expired"
            ElseIf sRes = "Maximum Tickets Exceeded" Then
                Return "Maximum Tickets Exceeded"
            ElseIf InStr(sRes, "Ticket=") <> 0 Then
                sRes = Replace(sRes, "Ticket=", "")
                Dim items As String()
                ' A ticket reply with fewer than three comma-separated parts throws here, and the
                ' Catch below rethrows it to the caller.
                items = Split(sRes, ",")
                strTicket = items(0)
                ZUID = items(1)
                Mig = items(2)

                If strTicket = "null" Then
                    zohologout = True
                    zohologin = False
                    Return "Invalid"
                Else
                    ' The new ticket is tried as an authtoken on the folder call. gEvdezaTicketId
                    ' and the login flags change only if that call succeeds.
                    If getFldr(strTicket) Then
                        gEvdezaTicketId = strTicket
                        ' The result is set by assigning to the function name, so "Ticket" is
                        ' returned when control falls out of the If chain.
                        getAuthentication = "Ticket"
                        zohologout = False
                        zohologin = True
                    Else
                        zohologout = True
                        zohologin = False
                        Return "Invalid"
                    End If
                End If
            Else
                Return "Connection"
            End If

        Catch exp As Exception

            getAuthentication = "EXCEED_LIMIT"
            ' The exception is rethrown, so the caller gets the exception rather than a return
            ' value.
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Posts the credentials in authtoken mode and reads the JSON object at response.result. An
    ''' "error" key gives "Invalid user". A "UID" key stores the id in EvdezaUserId and returns it.
    ''' A "Version" other than "11" first asks the user whether to upgrade.
    ''' </summary>
    Public Function getUserDetails(ByVal uname As String, ByVal password As String)
        Dim strget As String
        Dim strpost As New StringBuilder
        Dim sRes As String
        Dim EvdezaUid As String
        Dim spacepos As Integer
        Dim zLogin As Boolean
        Dim res As JsonObject = Nothing


        Dim surl As String = SCHM_URL & CAL_URL & "/olAuth.do?"
        InitialLog("Pelvivo.SREQ : Login - 1.1", 0)
        strget = ""
        strpost.Append("uName=" & HttpUtility.UrlEncode(uname))
        strpost.Append("&pWord=" & HttpUtility.UrlEncode(password))

        strpost.Append("&version=11")
        strpost.Append("&olVersion=10.5")
        strpost.Append("&mode=authtoken")


        ' A reply that is not JSON, or that lacks the response or result keys, throws here because
        ' there is no Try in this function.
        res = JsonConvert.Import(Replace(urlAccess(surl, strpost.ToString, False), vbCrLf, ""))("response")("result")


        If res.Contains("error") Then
            Return "Invalid user"
        ElseIf res.Contains("UID") Then
            EvdezaUserId = res("UID").ToString()
            If res.Contains("Version") Then
                If Not res("Version").ToString().Equals("11") Then
                    Dim st As String = MsgBox("Updated version available. If you want to download click next if not click ok", MsgBoxStyle.OkCancel, "Upgrade plugin")
                    If (st = vbCancel) Then
                        Return EvdezaUserId
                    ElseIf (st = vbOK) Then


                        ' On OK the help page opens and the tray icon closes, and the function
                        ' ends without an explicit return value.
                        System.Diagnostics.Process.Start("https://help.example/calendar/help/user-guide/synchronize.html#MOLK")
                        TrayIcon.Close()
                    End If

                Else
                    Return EvdezaUserId
                End If
            Else
                Return EvdezaUserId
            End If
        End If

    End Function
    ''' <summary>
    ''' Asks the JSON token endpoint for an auth token. isNew is sent unencoded as the mode field.
    ''' An ERROR key leads to a message and either re-enabling the login form or ending the process.
    ''' An AUTHTOKEN key stores the token and user id and returns "NewAuth", or returns "Invalid"
    ''' when the token is the string "null".
    ''' </summary>
    Public Function generateAuthToken(ByVal zUserId As String, ByVal zpassword As String, ByVal isNew As String) As String

        Dim sReqUrl As String
        Dim sRes As String

        Dim strget As String
        Dim strpost As New StringBuilder
        Dim spacepos As Integer
        Dim uname As String
        uname = ""
        sUserId = zUserId
        Try

            sReqUrl = SCHM_URL + CAL_URL + "/api/auth/private/json/getAuthToken?"

            strget = ""
            strpost.Append("uName=" & HttpUtility.UrlEncode(zUserId))
            strpost.Append("&pWord=" & HttpUtility.UrlEncode(zpassword))
            strpost.Append("&mode=" & isNew)

            Dim res = JsonConvert.Import(Replace(urlAccess(sReqUrl, strpost.ToString, False), vbCrLf, ""))("response")("result")

            If res.Contains("ERROR") Then
                Dim error_ = res("ERROR").ToString()
                ' The two credential errors leave the process running and re-enable the login form
                ' so the user can retry. All the other handled codes call killPlugin, which exits.
                If String.Equals(error_, "INVALID_CREDENTIALS") Then
                    gEvdezaTicketId = ""
                    sMsgDlg("You seem to have entered an invalid username or password. Please try again.", 0)
                    LoginFormNew.Enabled = True
                    LoginFormNew.Cursor = Cursors.Default
                    LoginFormNew.TextUName.Enabled = True
                    LoginFormNew.TextUpass.Enabled = True

                ElseIf String.Equals(error_, "INVALID_PASSWORD") Then
                    gEvdezaTicketId = ""
                    sMsgDlg("You seem to have entered an invalid username or password. Please try again.", 0)
                    LoginFormNew.Cursor = Cursors.Default
                    LoginFormNew.Enabled = True
                    LoginFormNew.TextUName.Enabled = True
                    LoginFormNew.TextUpass.Enabled = True


                ElseIf String.Equals(error_, "IP_NOT_ALLOWED") Then
                    sMsgDlg("You are not authorized to login from this IP, please contact your administrator for more information.", 0)
                    killPlugin()

                ElseIf String.Equals(error_, "USER_NOT_ACTIVE") Then
                    sMsgDlg("Your account seems to be inactive, can you please check with your administrator. ", 0)
                    killPlugin()

                ElseIf String.Equals(error_, "ACCOUNT_REGISTRATION_NOT_CONFIRMED") Then
                    sMsgDlg("Your account registration is not completed, can you please re-check with your account settings.", 0)
                    killPlugin()

                ElseIf String.Equals(error_, "INVALID_API_AUTHTOKEN_SCOPE") Then
                    sMsgDlg("Your session is invalid, can you please try again or contact your administrator.", 0)
                    killPlugin()

                ElseIf String.Equals(error_, "EXCEEDED_MAXIMUM_ALLOWED_AUTHTOKENS") Then
                    Dim url As String
                    url = SCHM_URL + IAM_URL + "/u/h#sessions/userauthtoken"
                    ' Both dialog buttons lead to killPlugin, so this branch always ends the
                    ' process.
                    If MessageBox.Show("Exceeded maximum number of session. Please clear your existing session, click ok ", "caption", MessageBoxButtons.OKCancel, _
                       MessageBoxIcon.Error) = System.Windows.Forms.DialogResult.OK Then
                        killPlugin()
                    Else
                        killPlugin()
                    End If


                ElseIf String.Equals(error_, "REMOTE_SERVER_ERROR") Or String.Equals(error_, "Session Invalid") Then
                    sMsgDlg("Unexpected Error, please try after sometime or contact your administrator.", 0)
                    killPlugin()


                End If

            ElseIf res.Contains("AUTHTOKEN") Then
                evdezaAuthToken = res("AUTHTOKEN").ToString()
                ' ZUID and EvdezaUserId are both taken from the same UID field.
                ZUID = res("UID").ToString()
                EvdezaUserId = res("UID").ToString()


                If evdezaAuthToken = "null" Then
                    zohologout = True
                    zohologin = False
                    Return "Invalid"
                Else
                    Return "NewAuth"
                End If


            End If


        Catch exp As Exception
            ' Unlike getAuthentication, the exception is logged and not rethrown, so the caller
            ' receives "EXCEED_LIMIT".
            generateAuthToken = "EXCEED_LIMIT"
            InitialLog("Pelvivo.SREQ : EXCEption while creatiung auth token " + exp.StackTrace + vbCrLf, 0)
            InitialLog("Pelvivo.SREQ : EXCEption while creatiung auth token  " + exp.Source + vbCrLf, 0)
            InitialLog("Pelvivo.SREQ : EXCEption while creatiung auth token  " + exp.Message + vbCrLf, 0)
        End Try


    End Function
    ''' <summary>
    ''' Requests the user's calendar list with the given ticket or token. Success is judged by
    ''' whether the reply parses as a JSON object. The session-expired replies clear evdezaAuthToken
    ''' and gsLoginSuccess and show a message.
    ''' </summary>
    Public Function getFldr(ByVal sessionId As String) As Boolean
        Dim b As New JsonArray
        Dim getfolders As Boolean = False
        Dim syncapi As Boolean
        ' This local shadows the module-level SCHM_URL, so the full endpoint URL is built from the
        ' Util members.
        Dim SCHM_URL As String
        SCHM_URL = Util.SCHM_URL + Util.CAL_URL + "/outlook/api/private/json/allCalendar?"
        Dim strget, strres As String
        Dim strpost As New StringBuilder
        strpost.Append("getFldr=myFldr")
        strpost.Append("&mode=new")
        strpost.Append("&authtoken=" & Trim(sessionId))
        strres = urlAccess(SCHM_URL, strpost.ToString, False)
        Try
            ' Returns True only for a folder reply that parses; "Session Invalid", the HTML error,
            ' an empty reply and the Catch return False.
            If Not String.IsNullOrEmpty(strres) Then
                If strres = "Session Invalid" Then

                    evdezaAuthToken = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)

                ElseIf (InStr(strres, "Sorry we are unable to process your request. Please try again later.</td>") <> 0) Then

                    evdezaAuthToken = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)


                Else

                    Dim dic As IDictionary
                    dic = JsonConvert.Import(strres)
                    If dic.Count > 0 Then
                        Dim de As IEnumerator = dic.Keys.GetEnumerator
                        ' Each entry overwrites EvdezaFolder, EvdezaFldrId and EvdezaUserId, so
                        ' the values left are those of the last key the dictionary enumerates. The
                        ' key is the folder id, and CALNAME and ZUID come from its value object.
                        While de.MoveNext
                            Dim key As Object = de.Current
                            Dim values As JsonObject = dic(key)
                            EvdezaFolder = values("CALNAME").ToString.TrimEnd()
                            EvdezaFldrId = key.ToString
                            EvdezaUserId = values("ZUID").ToString().TrimEnd()
                        End While
                    End If
                    ' Set even when the parsed object has no entries, so an empty JSON object
                    ' still counts as success.
                    getfolders = True

                End If
            End If
            Return getfolders
        Catch ex As Exception

            InitialLog("Pelvivo.SREQ : GET folder exception  " + ex.Source, 0)
            InitialLog("Pelvivo.SREQ : GET folder exception  " + ex.StackTrace, 0)
            InitialLog("Pelvivo.SREQ : GET folder exception  " + ex.Message, 0)
        End Try
    End Function
    ''' <summary>
    ''' Builds the whole request into the URL and posts an empty body. Only the day, month, year,
    ''' hour and minute of each date are sent, so seconds are dropped. The event counts as added
    ''' when the reply contains the text "eventId".
    ''' </summary>
    Public Function addEvent(ByVal tit As String, ByVal st As Date, ByVal et As Date, ByVal all As Boolean) As Boolean
        Dim d As Date = st

        Dim enddate As Date = et

        Dim xmlResponse, event_id As String
        Dim strpost As New StringBuilder(SCHM_URL + CAL_URL + "/api/private/json/addEvent?")
        strpost.Append("all=" & Int(all))
        strpost.Append("&sum=" & HttpUtility.UrlEncode(tit))
        strpost.Append("&sday=" & d.Day)
        strpost.Append("&smonth=" & d.Month)
        strpost.Append("&syear=" & d.Year)
        strpost.Append("&shour=" & d.Hour)
        strpost.Append("&smin=" & d.Minute)
        strpost.Append("&eday=" & enddate.Day)
        strpost.Append("&emonth=" & enddate.Month)
        strpost.Append("&eyear=" & enddate.Year)
        strpost.Append("&ehour=" & enddate.Hour)
        strpost.Append("&emin=" & enddate.Minute)
        ' The token is appended without URL encoding, unlike the title.
        strpost.Append("&authtoken=" & evdezaAuthToken)
        xmlResponse = urlAccess(strpost.ToString, "", False)
        If InStr(xmlResponse, "eventId") > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' st and et are sent exactly as given, so callers must pass them in the format the task
    ''' service expects. The task counts as added when the reply contains "success".
    ''' </summary>
    Public Function addTaskApi(ByVal tit As String, ByVal st As String, ByVal et As String) As Boolean
        Dim xmlResponse As String
        Dim strpost As New StringBuilder
        Dim BIZ_URL As String
        BIZ_URL = SCHM_URL & Util.BIZ_URL & "/api/task/addSimpleTask?"
        strpost.Append("title=" & HttpUtility.UrlEncode(tit))
        strpost.Append("&startdate=" & st)
        strpost.Append("&duedate=" & et)
        strpost.Append("&authtoken=" & evdezaAuthToken)
        xmlResponse = urlAccess(BIZ_URL.ToString, strpost.ToString, False)

        If InStr(xmlResponse, "success") > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Adds a note with a fixed GREEN colour and General category. Any error jumps to the exp
    ''' label, which shows a message and returns False.
    ''' </summary>
    Public Function addNotesApi(ByVal desc As String) As Boolean
        On Error GoTo exp
        Dim strpost As New StringBuilder
        Dim BIZ_URL As String
        BIZ_URL = SCHM_URL & Util.BIZ_URL & "/api/note/addNotes?"
        strpost.Append("mode=addNotes")
        strpost.Append("&desc=" & HttpUtility.UrlEncode(desc))
        strpost.Append("&color=GREEN")
        strpost.Append("&cat=General")
        strpost.Append("&authtoken=" & evdezaAuthToken)
        Dim xmlResponse As String
        xmlResponse = urlAccess(BIZ_URL.ToString, strpost.ToString, False)
        ' Any reply containing the character pair "00" anywhere is treated as success.
        If InStr(xmlResponse, "00") > 0 Then
            Return True
        Else
            Return False
        End If
        ' Keeps the normal path from falling into the error handler below.
        Exit Function
exp:
        sMsgDlg("Error While Adding Notes" & Err.Description, 0)
    End Function
    ''' <summary>
    ''' Uploads the contact XML to the contact sync endpoint. It returns "true" whatever
    ''' uploadFileURL does, so only an exception signals a failure.
    ''' </summary>
    Public Function addConApi(ByVal Olxml As String) As String
        Dim xmlResponse As String
        Dim strpost As New StringBuilder(SCHM_URL & CON_URL & "/syncapi/contact/add?")
        strpost.Append("format=1")
        strpost.Append("&authtoken=" & evdezaAuthToken)
        uploadFileURL(strpost.ToString, Olxml)
        addConApi = "true"
    End Function
    ''' <summary>
    ''' Clears the token and closes any open SyncForm before looking at the reply. The return value
    ''' is zohologout: False after "Session Invalid", True after "Success", and unchanged from its
    ''' earlier value for any other reply.
    ''' </summary>
    Public Function getLogout() As Boolean
        Dim xmlResponse As String
        Dim strpost As New StringBuilder
        Dim CAL_URL As String
        Dim sArr As String
        ' A local CAL_URL shadows the module-level one, so Util.CAL_URL is named explicitly.
        CAL_URL = SCHM_URL & Util.CAL_URL + "/outlook/api/private/json/logout?"
        strpost.Append("&authtoken=" & evdezaAuthToken)
        xmlResponse = urlAccess(CAL_URL.ToString, strpost.ToString, False)
        xmlResponse = Replace(xmlResponse, vbCrLf, "")

        ' If coalesces a Nothing reply to an empty string so TrimEnd and Equals do not fail.
        xmlResponse = If(xmlResponse, "").TrimEnd()

        evdezaAuthToken = ""
        If Application.OpenForms().OfType(Of SyncForm).Any Then
            SyncForm.Close()

        End If


        If xmlResponse = "Session Invalid" Then
            zohologin = False
            zohologout = False
            evdezaAuthToken = ""
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)


        ElseIf xmlResponse.Equals("Success") Then
            zohologin = False
            zohologout = True
            evdezaAuthToken = ""

        End If
        getLogout = zohologout
    End Function
    ''' <summary>
    ''' Stores the raw pending-events reply in upEveStr, with line breaks stripped. With str "true"
    ''' and a reply other than "null", the reply must be well-formed XML or LoadXml throws.
    ''' Otherwise upeveCnt records whether the reply was anything other than "null". Callers read
    ''' these globals rather than the return value.
    ''' </summary>
    Public Function getUpcomingEvent(Optional ByVal str As String = "") As Boolean
        Dim xmlResponse As String
        Dim strpost As New StringBuilder
        Dim CAL_URL As String
        Dim xmlDoc As XmlDocument
        CAL_URL = SCHM_URL & Util.CAL_URL & "/outlook/api/private/pendingEvents?"

        strpost.Append("&authtoken=" & evdezaAuthToken)

        upEveStr = Replace(urlAccess(CAL_URL.ToString, strpost.ToString, False), vbCrLf, "")
        If str = "true" Then
            If Not upEveStr = "null" Then
                xmlDoc = New XmlDocument
                xmlDoc.LoadXml(upEveStr)
                Dim root As XmlElement = xmlDoc.DocumentElement
            End If
        Else
            If (Not upEveStr = "null") Then
                upeveCnt = True
            Else
                upeveCnt = False
            End If
        End If
    End Function
    ''' <summary>
    ''' Fetches today's tasks and sets uptskCnt when the JSON array has at least one entry. The raw
    ''' reply stays in upTskStr.
    ''' </summary>
    Public Function getUpComingTask() As Boolean
        Dim xmlResponse As String
        Dim strpost As New StringBuilder
        Dim sDate As Date = Now
        Dim todayDate As String
        ' The date is built as day/month/year with two-digit day and month. Day 5 of month 3 gives
        ' "05/03/" followed by the four-digit year.
        todayDate = Format(sDate, "dd") + "/" + Format(sDate, "MM") + "/" + Format(sDate, "yyyy")
        Dim TASK_URL As String
        Dim cbo_Index As Integer = 0
        Dim TASK_TYPE As String
        Dim taskarr As JsonArray

        TASK_URL = SCHM_URL & Util.BIZ_URL & "/api/task/getTasks?"
        strpost.Append("&authtoken=" & evdezaAuthToken)
        strpost.Append("&startdate=" & todayDate)
        strpost.Append("&duedate=" & todayDate)
        strpost.Append("&sortOder=asc")
        upTskStr = Replace(urlAccess(TASK_URL, strpost.ToString, False), vbCrLf, "")
        ' A reply that is not a JSON array fails the conversion to JsonArray and throws, because
        ' this function has no Try.
        taskarr = JsonConvert.Import(upTskStr)
        If taskarr.Count >= 1 Then
            uptskCnt = True
        Else
            uptskCnt = False
        End If
        getUpComingTask = uptskCnt
    End Function
    ''' <summary>
    ''' Walks the processes that share the current process's name. The Id comparison can only match
    ''' the current process itself, so reaching it exits the application with code 0.
    ''' </summary>
    Sub killPlugin()
        Dim k As Process = Process.GetCurrentProcess()
        For Each p As Process In Process.GetProcessesByName(k.ProcessName)
            If (p.Id = k.Id And k.MainModule.FileName = p.MainModule.FileName) Then
                Environment.[Exit](0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Certificate policy that accepts a server certificate only when certificateProblem is zero,
    ''' meaning no problem was reported for the connection.
    ''' </summary>
    Public Class MyPolicy
        Implements ICertificatePolicy
        Public Function CheckValidationResult(ByVal srvPoint As ServicePoint, ByVal cert As X509Certificate, ByVal request As WebRequest, ByVal certificateProblem As Integer) As Boolean Implements System.Net.ICertificatePolicy.CheckValidationResult
            Return certificateProblem = 0
        End Function
    End Class

End Module
