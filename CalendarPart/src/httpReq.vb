' Sends calendar and account requests to the server at CAL_SERVER and turns their plain-text or
' JSON replies into results and module-wide state. Most calls build a form body ending in
' "&authtoken=" plus the ticket and post it through urlAccess. On an HTTP error, urlAccess reads
' the error body in processErrorStream, which may refresh the ticket through generateAuthToken or
' wait and retry. Callers strip line breaks with ReplaceSlashn and treat "Session Invalid" or the
' server's error page as an expired session, clearing gEvdezaTicketId and gsLoginSuccess. Login
' runs getAuthentication, which calls getFldr to fill the default folder globals before the ticket
' is kept, and event downloads leave their replies in oXMLGetEventHttp, oXMLGetGroupEventHttp and
' oXMLGetAppEventHttp for later steps such as writeGroupEvdezaStr.
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Path
Imports Jayrock.Json
Imports Redemption
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net
Imports System.Collections.Generic
''' <summary>
''' Every member reads or writes shared module-level globals, chiefly gEvdezaTicketId and
''' gsLoginSuccess. Once a session error clears gEvdezaTicketId, later calls send an empty authtoken
''' until a new login stores one.
''' </summary>
Module HttpReq
    ''' <summary>
    ''' Posts isMillis with the given value and returns the reply. On "Session Invalid" or the error
    ''' page it clears the session, shows the expiry message and returns Nothing, because no other
    ''' path sets a value. The ByRef argument is only read.
    ''' </summary>
    Public Function getServerTime(Optional ByRef time As String = "") As String 'Update for cal
        Try
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/systemTime?", "isMillis=" & time & "&authtoken=" & gEvdezaTicketId, True)
            res = ReplaceSlashn(res)
            res = res.TrimEnd
            ' The session test compares the whole reply, so "Session Invalid" surrounded by other
            ' text falls through to the error-page test and then to Return.
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Return res
                End If
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calURLReq : Error in evdeza servertime url " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : Error in evdeza servertime url " & ex.ToString, 0)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Logs in with the user name and password, both URL-encoded, and reports one of four strings:
    ''' "Invalid", "Version", "Ticket" or "Connection". Only "Ticket" leaves a usable session, and
    ''' only after getFldr has fetched the user's own folders with the new ticket. An exception is
    ''' rethrown from the catch block, so the "Connection" assigned there never reaches a caller.
    ''' </summary>
    Public Function getAuthentication(ByVal zUserId As String, ByVal zpassword As Object) As String
        Try
            Dim Tkt As String
            Dim res As String = urlAccess(CAL_SERVER & "/olAuth.do?", "uName=" & HttpUtility.UrlEncode(zUserId) & "&pWord=" & HttpUtility.UrlEncode(CStr(zpassword)) & "&version=11" & "&olVersion=" & golApp.Version, True)
            res = ReplaceSlashn(res)
            ' Unlike the other calls, a session error here sets gsLogoutSuccess to False and shows
            ' no message. The result "Invalid" is held in the function name and returned when the
            ' block ends.
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLogoutSuccess = False
                getAuthentication = "Invalid"
                gsLoginSuccess = False
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    Return "Invalid"
                Else
                    If res = "version" Then
                        Return "Version"
                    Else
                        ' A ticket reply has the form authtoken=T,U,M. After the prefix is
                        ' removed, "authtoken=abc,42,1" splits into Tkt "abc", EvdezaUID "42" and
                        ' Mig "1". Fewer than three comma fields throws IndexOutOfRangeException,
                        ' which the catch logs and rethrows.
                        If InStr(res, "authtoken=") <> 0 Then
                            res = Replace(res, "authtoken=", "")
                            Dim sAuthInfo() As String = Split(res, ",")
                            Tkt = sAuthInfo(0)
                            EvdezaUID = sAuthInfo(1)
                            Mig = sAuthInfo(2)
                            ' The literal text null in the first field means no ticket was issued.
                            If Tkt = "null" Then
                                Return "Invalid"
                            Else
                                ' gEvdezaTicketId is assigned only after getFldr succeeds with the
                                ' ticket passed directly, so a failed folder lookup leaves the
                                ' global as it was.
                                If getFldr(Tkt) Then
                                    gEvdezaTicketId = Tkt
                                    Return "Ticket"
                                Else
                                    Return "Invalid"
                                End If
                            End If
                        Else
                            ' Any other reply, including "Exception in url" from urlAccess, is
                            ' reported as a connection problem.
                            Return "Connection"
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            getAuthentication = "Connection"
            LogTheMessage("EvdezaCalendar.calURLReq : Error in get authentication " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Fetches the user's own folders (getFldr=myFldr) with the given ticket. Returns True when the
    ''' JSON reply holds at least one entry; the reply is an object keyed by folder id whose values
    ''' carry CALNAME and ZUID.
    ''' </summary>
    Public Function getFldr(ByRef Tkt) As Boolean
        Dim gEvdezaFldrList As New Jayrock.Json.JsonArray
        Dim resp As Boolean = False
        Try
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/allCalendar?", "mode=new&getFldr=myFldr&authtoken=" & Trim(Tkt), True)
            res = ReplaceSlashn(res)
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Return False
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                    Return False
                Else

                    ' A reply that is not a JSON object makes the import or cast throw, which is
                    ' logged and rethrown rather than returned as False.
                    Dim dic As IDictionary = CType(Jayrock.Json.Conversion.JsonConvert.Import(res), IDictionary)
                    If dic.Count > 0 Then
                        ' Each entry overwrites EvdezaFolder, EvdezaFldrId and EvdezaUserId, so
                        ' with several folders the globals hold whichever entry the dictionary
                        ' enumerates last. Example: keys "11" and "12" leave EvdezaFldrId at the
                        ' later of the two in enumeration order.
                        Dim enumerator As IEnumerator = dic.Keys.GetEnumerator
                        While (enumerator.MoveNext)
                            Dim Key As Object = enumerator.Current
                            Dim calEntry As JsonObject = CType(dic(Key), JsonObject)
                            EvdezaFolder = calEntry("CALNAME").ToString()
                            EvdezaFldrId = Key.ToString
                            EvdezaUserId = calEntry("ZUID").ToString()
                        End While
                        resp = True
                    End If

                End If
            End If
        Catch ex As Exception
            resp = False
            LogTheMessage("EvdezaCalendar.calURLReq : Error in getting evdeza calendar " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
        ' An empty object {} leaves resp False, which getAuthentication turns into "Invalid".
        Return resp
    End Function
    ''' <summary>
    ''' Sends a calendar name, URL-encoded, and an id, sent as is, to editCalendar. Returns the
    ''' reply with line breaks removed, or Nothing after a session error.
    ''' </summary>
    Public Function CreateEvdezaCalendar(ByVal cName As String, ByVal ZcalId As String) As String
        Try
            cName = HttpUtility.UrlEncode(cName)
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/editCalendar?", "calName=" & cName & "&calId=" & ZcalId & "&authtoken=" & gEvdezaTicketId, True)
            res = ReplaceSlashn(res)
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Return res
                End If
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calURLReq : Error in CreateEvdezaCalendar :" & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Makes the same request as getFldr but with getFldr=allFldr and the global ticket. The JSON
    ''' is returned raw for the caller to parse.
    ''' </summary>
    Public Function getallFldr() As String
        LogTheMessage("EvdezaCalendar.calURLReq : Getting Evdeza Folders ....", 0)
        Try
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/allCalendar?", "mode=new&getFldr=allFldr&authtoken=" & gEvdezaTicketId, True)

            res = ReplaceSlashn(res)

            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Return res
                End If
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calURLReq : Error in getting evdeza calendar list " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Asks whether a calendar id exists on the server and returns the raw reply, or Nothing after
    ''' a session error. Trailing whitespace on the id is dropped before it goes into the form body.
    ''' </summary>
    Public Function IsCalChk(ByVal calId As String) As String
        Try
            calId = calId.TrimEnd
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/checkCalAvailability?", "calid=" & calId & "&authtoken=" & gEvdezaTicketId, True)
            res = ReplaceSlashn(res)
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Return res
                End If
            End If
        Catch ex As Exception
            IsCalChk = "false"
            LogTheMessage("EvdezaCalendar.calURLReq : Error in is cal check in evdeza " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes a calendar by calId and returns the raw reply, or Nothing after a session error.
    ''' Deletion by calkey is done in DelEvdezaGroupCalAPI.
    ''' </summary>
    Public Function DelEvdezaCalAPI(ByVal calId As String) As String
        Try
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/deleteCalendar?", "calId=" & calId & "&authtoken=" & gEvdezaTicketId, True)
            res = ReplaceSlashn(res)
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Return res
                End If
            End If
        Catch ex As Exception
            DelEvdezaCalAPI = "false"
            LogTheMessage("EvdezaCalendar.calURLReq : Error in deleting outlook calendar in evdeza DelEvdezaCalAPI " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Downloads changed events for the selected calendars since TmpEvdezaSyncTime. The reply is
    ''' left in oXMLGetEventHttp, not returned, and the calId argument is replaced by the list built
    ''' from the database.
    ''' </summary>
    Public Sub getEvents(ByVal UserId As String, ByVal calId As String, ByVal TktId As String)
        ' The incoming calId is discarded at once, so only the lists built below reach the
        ' request.
        calId = ""
        Dim i, alllistcount As Integer
        Dim qry As String
        Dim EvdezaSelFldr As String = ""
        Dim RetData As Jayrock.Json.JsonArray
        Dim dbFile As String = gsEvdezaUserFolder & "\" & "data.zip"

        Try
            ' When ChkFirst is False, every BB1 from TABLE1 rows with CC1='OUTLOOK' is joined with
            ' commas into calId, which is later sent as dcalid. Example: rows "a" and "b" give
            ' "a,b".
            If ChkFirst = False Then
                qry = "select BB1 from TABLE1 where CC1='OUTLOOK'"
                RetData = Database.ReadData(dbFile, qry, True)
                alllistcount = (RetData.Count())
                'Folder and Event created new in Evdeza and after syncing desk in Outlook
                If alllistcount > 0 Then
                    calId = ""
                    For i = 0 To alllistcount - 1
                        Dim oChildJson As JsonArray = RetData(i)
                        If i = 0 Then
                            calId = oChildJson(0)
                        Else
                            calId = calId & "," & oChildJson(0)
                        End If
                    Next
                End If
            End If

            'Folder created new in Evdeza

            qry = "select CC7 from TABLE7 where CC7 not LIKE '%_GRP' and CC7 not LIKE '%_APP'"
            ' Rows whose CC7 ends in GRP or APP preceded by any single character are left out,
            ' since _ is a LIKE wildcard.
            RetData = (Database.ReadData(dbFile, qry, True))

            alllistcount = (RetData.Count())

            ' Ids already in calId are skipped, so a folder goes into calid or dcalid but not
            ' both. Example: calId "a,b" and TABLE7 rows a, c and d give EvdezaSelFldr "c,d".
            If alllistcount > 0 Then
                Dim outlookId As String = ""
                For i = 0 To alllistcount - 1
                    Dim oChildJson As JsonArray = RetData(i)
                    outlookId = oChildJson(0)
                    If calId <> "" Then
                        ' Only an id that is a whole entry of calId counts as present and is skipped.
                        If ("," & calId & ",").Contains("," & outlookId & ",") = False Then
                            If EvdezaSelFldr = "" Then
                                EvdezaSelFldr = outlookId
                            Else
                                EvdezaSelFldr = EvdezaSelFldr & "," & outlookId
                            End If
                        End If
                    Else
                        ' With calId empty every row is kept, and i = 0 decides that the first id
                        ' gets no leading comma.
                        If i = 0 Then
                            EvdezaSelFldr = outlookId
                        Else
                            EvdezaSelFldr = EvdezaSelFldr & "," & outlookId
                        End If
                    End If
                Next
            End If

            ' The default folder set by getFldr is appended last, so with no rows EvdezaSelFldr is
            ' just EvdezaFldrId. Continuing the example, "c,d" becomes "c,d,f" when EvdezaFldrId
            ' is "f".
            If EvdezaSelFldr <> "" Then
                EvdezaSelFldr = EvdezaSelFldr & "," & EvdezaFldrId
            Else
                EvdezaSelFldr = EvdezaFldrId
            End If
            EvdezaSelFldr = EvdezaSelFldr.TrimEnd()
            ' The global itself is trimmed in place, so later readers of TmpEvdezaSyncTime see the
            ' trimmed value too.
            TmpEvdezaSyncTime = TmpEvdezaSyncTime.TrimEnd()

            ' dcalid is sent only when calId is non-empty. The request uses the TktId argument
            ' rather than gEvdezaTicketId, although a ticket refresh in processErrorStream
            ' substitutes the global on retry. The reply is not checked for session errors here.
            If calId <> "" Then
                oXMLGetEventHttp = urlAccess(CAL_SERVER & "/outlook/api/private/json/icsCalEvents?", "calid=" & EvdezaSelFldr & "&dcalid=" & calId & "&modtime=" & TmpEvdezaSyncTime & "&sIndex=0&authtoken=" & TktId, True)
            Else
                oXMLGetEventHttp = urlAccess(CAL_SERVER & "/outlook/api/private/json/icsCalEvents?", "calid=" & EvdezaSelFldr & "&modtime=" & TmpEvdezaSyncTime & "&sIndex=0&authtoken=" & TktId, True)
            End If

        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calURLReq : error while getting evnets from evdeza " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Uploads event XML as the request body to addCalEvent, with calid and ticket in the query
    ''' string. The reply is stored in oXMLPutEventHttp and returned, and upload failures arrive as
    ''' WebExceptions rethrown from uploadFileURL.
    ''' </summary>
    Public Function AddToEvdezaNew(ByVal Olxml As String, ByVal TktId As String, ByVal OlFldrId As String, Optional isGroup As Boolean = False) As String
        Try
            oXMLPutEventHttp = uploadFileURL(CAL_SERVER & "/outlook/api/private/addCalEvent?", "calid=" & OlFldrId & "&authtoken=" & TktId, Olxml)
            Return oXMLPutEventHttp
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calURLReq : error in add to evdeza new " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
    End Function
    Public Function AddGroupEventsToEvdezaNew(ByVal Olxml As String, ByVal TktId As String, ByVal OlFldrId As String)
        Try
            ' Group events are addressed by calkey, while AddToEvdezaNew uses calid. Errors are
            ' logged and rethrown, as there.
            oXMLPutEventHttp = uploadFileURL(CAL_SERVER & "/outlook/api/private/addCalEvent?", "calkey=" & OlFldrId & "&authtoken=" & TktId, Olxml)
            Return oXMLPutEventHttp
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calURLReq : Error in adding group events to evdeza " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Deletes events by id list, then removes from TABLE2 every row whose BB2 matches an id the
    ''' server sends back. The list must end with one separator, which is cut off first: "e1,e2,"
    ''' becomes "e1,e2". An empty string throws ArgumentOutOfRangeException before the Try, so
    ''' nothing is logged.
    ''' </summary>
    Public Sub delEvdeza(ByVal EvdezaId As String)
        EvdezaId = EvdezaId.Remove(EvdezaId.Length() - 1)
        LogTheMessage("EvdezaCalendar.calURLReq : delzoho called", 0)
        Try
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/deleteMultiEvents?", "eId=" & EvdezaId & "&authtoken=" & gEvdezaTicketId, True)
            res = ReplaceSlashn(res)
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Dim gsEvdezaDbFile As Object
                    Dim Rmqry As Object
                    gsEvdezaDbFile = gsEvdezaUserFolder & "\" & "data.zip"
                    ' The reply is taken as comma-separated ids; each is trimmed and its single
                    ' quotes doubled before going into the SQL text. Database.ReadData also runs
                    ' the delete statement.
                    Dim EvdezaIdList() As String = res.Split(",")
                    For k As Integer = 0 To EvdezaIdList.Length() - 1
                        Rmqry = "delete from TABLE2 where BB2='" & Replace(Trim(EvdezaIdList(k).TrimEnd), "'", "''") & "'"
                        Dim RemovedData As Jayrock.Json.JsonArray = Database.ReadData(gsEvdezaDbFile, Rmqry, True)
                    Next
                End If
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calURLReq : Error in delete events in evdeza " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Posts event XML to icsAdd and returns True for any reply that is not a session error.
    ''' Exceptions go to checkErrorMsg instead of being rethrown, and the function then returns its
    ''' default False.
    ''' </summary>
    Public Function ReAdd2Evdeza(ByVal Olxml As String, ByVal TktId As String, ByVal OlFldrId As String) As Boolean
        Try
            Dim shtml As String = uploadFileURL(CAL_SERVER & "/outlook/api/private/json/icsAdd?", "mode=new&authtoken=" & TktId, Olxml)
            shtml = ReplaceSlashn(shtml)
            If shtml = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Return False
            Else
                If InStr(shtml, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                    Return False
                Else
                    ReAdd2Evdeza = True
                End If
            End If
        Catch ex As Exception
            LogTheMessage("EvdezaCalendar.calURLReq : Error in delete re-adding to evdeza " & ex.StackTrace, 0)
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
            checkErrorMsg(ex)
        End Try
    End Function
    ''' <summary>
    ''' Pulls events deleted on the server since EvdezaSyncTime and removes their Outlook
    ''' counterparts through getOutlookId and DelOL. It returns True even when the user is not
    ''' logged in, since the request is skipped and control reaches the Return; only an exception
    ''' yields False.
    ''' </summary>
    Public Function EvdezaDelSync() As Boolean
        Dim exstr As String
        Dim plist() As String
        Dim i As Short
        Dim OutlookId As String

        Dim TotalCnt As Integer = 0
        Try
            If gsLoginSuccess = True Then
                LogTheMessage("EvdezaCalendar.calURLReq : Deleting Event in Outlook ...", 0)

                EvdezaSyncTime = EvdezaSyncTime.TrimEnd()
                Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/deletedEvents?", "modTime=" & EvdezaSyncTime & "&authtoken=" & gEvdezaTicketId, True)
                res = ReplaceSlashn(res)
                ' Only an exact "Session Invalid" counts as expired here; any other reply, error
                ' page included, is split and looked up as ids.
                If res = "Session Invalid" Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    exstr = ReplaceSlashn(res)
                    ' Appending ";" makes the last element of the split always empty. Example:
                    ' "x;y" becomes "x;y;", so getOutlookId receives "x", "y" and "".
                    exstr = exstr & ";"
                    If IsDBNull(exstr) = False Then
                        plist = Split(exstr, ";")
                        For i = 0 To UBound(plist)
                            OutlookId = getOutlookId(plist(i))
                            TotalCnt = TotalCnt + 1
                            ' An id for which getOutlookId returns "0" is skipped; any other value
                            ' is passed to DelOL.
                            If OutlookId <> "0" Then
                                DelOL(OutlookId)
                            End If
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            EvdezaDelSync = False
            LogTheMessage("EvdezaCalendar.calURLReq : Error in evdeza delete sync " & ex.StackTrace, 0)
            ' When olEveDelExp already holds text, it is sent together with this exception in one
            ' report. It is then cleared so the same text is not reported twice.
            If Not String.IsNullOrEmpty(olEveDelExp) Then
                olEveDelExp = olEveDelExp & vbCrLf & vbCrLf & ex.ToString
                sendError(olEveDelExp, "Delete Evdeza events in MS Outlook")
                olEveDelExp = ""
            Else
                sendError(ex.ToString, "Delete Evdeza events in MS Outlook")
            End If
            LogTheMessage("EvdezaCalendar.calURLReq : " & ex.ToString, 0)
        End Try
    End Function

    ''' <summary>
    ''' Posts content as a UTF-8 form body when it is non-empty, otherwise sends a GET, and returns
    ''' the reply with trailing whitespace removed. The gets flag only travels along to retries and
    ''' does not choose the method. Each request carries a From: Outlook header, a fixed user agent
    ''' and a timeout of 600000 ms, ten minutes.
    ''' </summary>
    Public Function urlAccess(ByVal url As String, ByVal content As String, Optional ByVal gets As Boolean = False) As String
        Dim sContent As String

        Dim myNameValueCollection As New WebHeaderCollection()

        myNameValueCollection.Add("From", "Outlook")
        Try

            Dim httpRequest As HttpWebRequest = CType(HttpWebRequest.Create(url), HttpWebRequest)

            ' StrComp returns 1 for any non-empty text compared with "", so every call that has
            ' parameters takes this branch.
            If StrComp(content, "") > 0 Then
                httpRequest.Headers = myNameValueCollection
                httpRequest.Method = "POST"
                httpRequest.ContentType = "application/x-www-form-urlencoded"
                Dim requestBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(content)
                httpRequest.ContentLength = requestBytes.Length
                Dim requestStream As System.IO.Stream = httpRequest.GetRequestStream
                requestStream.Write(requestBytes, 0, requestBytes.Length)
                requestStream.Close()

            Else
                httpRequest.Headers = myNameValueCollection
                httpRequest.Method = "GET"
                httpRequest.ContentType = "text/plain"
            End If

            httpRequest.Timeout = 600000
            httpRequest.UserAgent = "PelviVo"
            Dim httpresponse As HttpWebResponse = CType(httpRequest.GetResponse, HttpWebResponse)


            Dim responseStream As New System.IO.StreamReader(httpresponse.GetResponseStream, System.Text.Encoding.UTF8)

            sContent = responseStream.ReadToEnd()
            sContent = sContent.TrimEnd()
            httpresponse.Close()
            httpresponse = Nothing
            httpRequest = Nothing

            Return sContent

        Catch webexp As WebException
            LogTheMessage("EvdezaContacts.contactURLReq : " + webexp.ToString, 0)
            Dim errResp As HttpWebResponse = CType(webexp.Response, HttpWebResponse)
            Dim errStream As New System.IO.StreamReader(errResp.GetResponseStream)

            Dim errMessage As String = processErrorStream(errStream, url, content, gets, webexp)

            Return errMessage

        End Try

    End Function

    ''' <summary>
    ''' Reads the whole error body and picks one of three outcomes: refresh the ticket and repeat
    ''' the request, sleep and repeat it, or return "Exception in url". Retries go back through
    ''' urlAccess, so each repeated failure nests a further call.
    ''' </summary>
    Public Function processErrorStream(ByVal errStream As System.IO.StreamReader, ByVal url As String, ByVal content As String, ByVal gets As Boolean, ByVal webexp As WebException) As String
        Dim errData As String = errStream.ReadToEnd()
        errData = errData.TrimEnd()
        errData = errData.TrimStart()
        LogTheMessage("EvdezaCalendar.calURLReq : Error stream " & errStream.ReadLine(), 0)
        If errData.Contains("INVALID_AUTHTOKEN") Then
            If regenerateAuthToken() = "NewAuth" Then
                ' The new body keeps everything before "&authtoken=" and appends the fresh ticket,
                ' so the token must be the last parameter: "calid=5&authtoken=OLD" becomes
                ' "calid=5&authtoken=NEW". A body without "&authtoken=" makes IndexOf return -1,
                ' and Remove then throws.
                Dim lastVar As String = content.Remove(content.IndexOf("&authtoken="))
                lastVar = lastVar + "&authtoken=" + gEvdezaTicketId
                Return urlAccess(url, lastVar, gets)
            Else
                ' If urlException returns, no value is set on this path, and the caller receives
                ' Nothing.
                urlException(webexp)
            End If
        ElseIf errData.Contains("REQUEST_TIMEOUT") Then
            LogTheMessage("EvdezaCalendar.calURLReq : Thread sleep enabled ", 0)
            ' Blocks the calling thread for 300000 ms, five minutes, before sending the identical
            ' request again.
            Threading.Thread.Sleep(300000)
            Return urlAccess(url, content, gets)
        Else
            Return "Exception in url"
        End If
    End Function
    ''' <summary>
    ''' Logs in again with the stored evdezaUserName and zPassword in mode "true".
    ''' processErrorStream repeats the request only when this returns "NewAuth".
    ''' </summary>
    Public Function regenerateAuthToken() As String
        Return generateAuthToken(evdezaUserName, zPassword, "true")
    End Function
    ''' <summary>
    ''' Requests a ticket from getAuthToken and reads response.result from the JSON reply. An
    ''' AUTHTOKEN entry replaces gEvdezaTicketId and EvdezaUserId and yields "NewAuth", or "Invalid"
    ''' when the token is the text null. An ERROR entry shows a message and calls killPlugin, and
    ''' since that path sets no value, the result is Nothing.
    ''' </summary>
    Public Function generateAuthToken(ByVal zUserId As String, ByVal zpassword As String, ByVal isNew As String) As String
        sUserId = zUserId
        Try
            Dim AuthUrl As String = CAL_SERVER & "/api/auth/private/json/getAuthToken?"
            Dim namevalue As New System.Text.StringBuilder
            namevalue.Append("uName=" + HttpUtility.UrlEncode(zUserId))
            namevalue.Append("&pWord=" + HttpUtility.UrlEncode(zpassword))
            namevalue.Append("&mode=" + isNew)
            ' CR LF pairs are removed before the JSON is imported. A reply without response or
            ' result ends in an exception that is not a WebException, so it leaves this function
            ' uncaught.
            Dim jsonObj As JsonObject = CType(Jayrock.Json.Conversion.JsonConvert.Import(Replace(urlAccess(AuthUrl, namevalue.ToString), vbCrLf, "")), JsonObject)
            Dim resJson As JsonObject = CType(CType(jsonObj("response"), JsonObject)("result"), JsonObject)

            If resJson.Contains("ERROR") Then
                Dim resError As String = resJson("ERROR").ToString()
                ' Only INVALID_CREDENTIALS clears gEvdezaTicketId; the other errors keep it while
                ' their message is shown.
                If String.Equals(resError, "INVALID_CREDENTIALS") Then
                    gEvdezaTicketId = ""
                    sMsgDlg("You seem to have entered an invalid username or password", 0)
                    killPlugin()
                ElseIf String.Equals(resError, "INVALID_PASSWORD") Then
                    sMsgDlg("You seem to have entered an invalid username or password", 0)
                    killPlugin()
                ElseIf String.Equals(resError, "IP_NOT_ALLOWED") Then
                    sMsgDlg("You are not authorized to login from this IP, please contact your administrator for more information.", 0)
                    killPlugin()
                ElseIf String.Equals(resError, "USER_NOT_ACTIVE") Then
                    sMsgDlg("Your account seems to be inactive, can you please check with your administrator. ", 0)
                    killPlugin()
                ElseIf String.Equals(resError, "ACCOUNT_REGISTRATION_NOT_CONFIRMED") Then
                    sMsgDlg("Your account registration is not completed, can you please re-check with your account settings.", 0)
                    killPlugin()
                ElseIf String.Equals(resError, "INVALID_API_AUTHTOKEN_SCOPE") Then
                    ' Both buttons end in killPlugin. OK first opens the getAuthToken address with
                    ' Process.Start, while the EXCEEDED_MAXIMUM_ALLOWED_AUTHTOKENS case below
                    ' opens the sessions page under IAM_SERVER_URL.
                    If MessageBox.Show("Exceeded maximum number of session. Please clear your existing session, click ok ", "caption", MessageBoxButtons.OKCancel, MessageBoxIcon.Error) = System.Windows.Forms.DialogResult.OK Then
                        Process.Start(AuthUrl)
                        killPlugin()
                    Else
                        killPlugin()
                    End If
                ElseIf String.Equals(resError, "EXCEEDED_MAXIMUM_ALLOWED_AUTHTOKENS") Then
                    AuthUrl = IAM_SERVER_URL & "/u/h#sessions/userauthtoken"
                    If MessageBox.Show("Exceeded maximum number of session. Please clear your existing session, click ok ", "caption", MessageBoxButtons.OKCancel, MessageBoxIcon.Error) = System.Windows.Forms.DialogResult.OK Then
                        Process.Start(AuthUrl)
                        killPlugin()
                    Else
                        killPlugin()
                    End If
                ElseIf String.Equals(resError, "REMOTE_SERVER_ERROR") Or String.Equals(resError, "Session Invalid") Then
                    sMsgDlg("Unexpected Error, please try after som time or contact your administrator.", 0)
                    killPlugin()
                End If
            ElseIf resJson.Contains("AUTHTOKEN") Then
                gEvdezaTicketId = resJson("AUTHTOKEN").ToString()
                EvdezaUserId = resJson("UID").ToString()
                If gEvdezaTicketId = "null" Then
                    Return "Invalid"
                Else
                    Return "NewAuth"
                End If
            End If


        Catch exp As WebException

            ' expBool and expObj are set by uploadFileURL. The WebException is rethrown only when
            ' an earlier upload recorded a TIMEOUT; otherwise "URL exception" is returned.
            If expBool Then
                If (expObj.Contains("Exception") And expObj("Exception").ToString.Equals("TIMEOUT")) Then
                    Throw exp
                Else
                    Return "URL exception"
                End If
            Else
                Return "URL exception"
            End If

        End Try
    End Function
    ''' <summary>
    ''' Exits the process with code 0 only when three things hold: another running process has the
    ''' same name and main executable, and this assembly's file is that executable. In any other
    ''' case it returns, and the caller carries on.
    ''' </summary>
    Public Sub killPlugin()
        Dim current As Process = Process.GetCurrentProcess()

        Dim processes As Process() = Process.GetProcessesByName(current.ProcessName)

        For Each otherProcess As Process In processes
            If (otherProcess.Id <> current.Id) And (current.MainModule.FileName = otherProcess.MainModule.FileName) AndAlso (System.Reflection.Assembly.GetExecutingAssembly().Location = current.MainModule.FileName) Then
                Environment.[Exit](0)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Posts cont to SendMailError with the current ticket. Errors jump to Err_SendNotification,
    ''' which falls through into Exit_SendNotification, so "sent" is logged on both paths and
    ''' nothing is thrown to the caller.
    ''' </summary>
    Public Sub sendErrorMail(ByVal cont As String)
        On Error GoTo Err_SendNotification
        Dim res As String = ""
        res = urlAccess(CAL_SERVER & "/outlook/api/private/SendMailError?", "bcont=" & cont & "&authtoken=" & gEvdezaTicketId, True)
        res = ReplaceSlashn(res)
        LogTheMessage("EvdezaCalendar.calURLReq : Error mail sent " + res, 0)
        If res = "Session Invalid" Then
            gEvdezaTicketId = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
        Else
            If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            End If
        End If
        GoTo Exit_SendNotification
Err_SendNotification:
        LogTheMessage("EvdezaCalendar.calURLReq : sendNotification :" & Err.Description, 0)
Exit_SendNotification:
        LogTheMessage("EvdezaCalendar.calURLReq : sendNotification : sent", 0)
    End Sub

    ''' <summary>
    ''' Posts olxml as a UTF-8 body with no content type to url followed directly by content, so
    ''' content must already be a query string such as "calid=5&amp;authtoken=T". The reply is read
    ''' to the end and returned without trimming. KeepAlive is off, so the connection is not reused.
    ''' </summary>
    Public Function uploadFileURL(ByVal url As String, ByVal content As String, ByVal olxml As String) As String
        Dim myNameValueCollection As New WebHeaderCollection()

        myNameValueCollection.Add("From", "Outlook")

        Dim siteUrl As String = url
        Try
            Dim httpRequest As HttpWebRequest
            httpRequest = CType(WebRequest.Create(url & content), HttpWebRequest)
            httpRequest.Method = "POST"
            httpRequest.Headers = myNameValueCollection
            httpRequest.KeepAlive = False

            Dim my_xml As String = olxml
            Dim my_bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(my_xml)
            Dim stream As System.IO.Stream = httpRequest.GetRequestStream
            stream.Write(my_bytes, 0, my_bytes.Length)
            stream.Close()

            Dim respfd As WebResponse = httpRequest.GetResponse()
            stream = respfd.GetResponseStream()

            Dim reader As New System.IO.StreamReader(stream)
            uploadFileURL = reader.ReadToEnd()
            reader.Close()
            respfd.Close()
        Catch exp As WebException
            Dim errString As String = "ZUID = " + EvdezaUID + vbNewLine + " URL " + siteUrl
            Dim errResp As HttpWebResponse = CType(exp.Response, HttpWebResponse)
            Dim errStream As New System.IO.StreamReader(errResp.GetResponseStream)

            Dim errData As String = errStream.ReadToEnd().TrimEnd().TrimStart()

            ' These flags let generateAuthToken rethrow later instead of returning "URL
            ' exception": expBool is always set, and expObj gets its Exception and URL entries
            ' only for REQUEST_TIMEOUT. A successful upload does not reset them.
            expBool = True
            If errData.Contains("REQUEST_TIMEOUT") Then
                expObj.Put("Exception", "TIMEOUT")
                expObj.Put("URL", url)
                Throw exp
            End If
            ' Any other upload error is mailed and rethrown, so no caller takes it for a reply.
            sendErrorMail(errString)
            Throw exp
        End Try
    End Function


    ''' <summary>
    ''' Removes CR LF pairs from res and returns the result; res is ByRef, so the caller's variable
    ''' changes too. A lone CR or LF stays: "ok" &amp; vbCrLf becomes "ok", but "a" &amp; vbLf &amp;
    ''' "b" is unchanged.
    ''' </summary>
    Public Function ReplaceSlashn(ByRef res As String) As String
        res = Replace(res, vbNewLine, "")
        res = Replace(res, vbCrLf, "")
        ReplaceSlashn = res
    End Function

    ''' <summary>
    ''' Checks a group calendar by sending only the part before the first underscore as calkey, so
    ''' "k1_GRP" becomes "k1". The error-page test here omits the trailing &lt;/td&gt;, so it
    ''' matches that message anywhere in the reply. Returns the raw reply, or Nothing after a
    ''' session error.
    ''' </summary>
    Public Function IsGroupCalChk(ByVal calKeyId As String)
        Dim arrStr() As String = calKeyId.Split("_")    'In Groups appointment calkeyId looks like <key>_GRP

        Try
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/checkCalAvailability?", "calkey=" & arrStr(0) & "&authtoken=" & gEvdezaTicketId, True)
            res = ReplaceSlashn(res)
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Return res
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes a calendar by calkey and returns the raw reply. Unlike IsGroupCalChk, the argument
    ''' is not split at underscores before use.
    ''' </summary>
    Public Function DelEvdezaGroupCalAPI(ByVal calId As String) As String


        Try
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/deleteCalendar?", "calkey=" & calId & "&authtoken=" & gEvdezaTicketId, True)
            res = ReplaceSlashn(res)
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Return res
                End If
            End If
        Catch ex As Exception
            DelEvdezaGroupCalAPI = "false"
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Fetches group or app events and leaves the reply in oXMLGetGroupEventHttp or
    ''' oXMLGetAppEventHttp for writeGroupEvdezaStr; nothing is returned. An empty lastModifiedTime
    ''' sends modtime=0.
    ''' </summary>
    Public Function GetGroupEvents(ByVal GroupCalId As String, ByVal lastModifiedTime As String, Optional isapp As Boolean = False)
        Try
            If Not isapp Then
                ' The group id for the URL path comes from evdezaGroupKeyList, keyed by the part
                ' before the first underscore, while calkey still carries the full id. For
                ' "k1_GRP" the lookup key is "k1".
                Dim arrGrp() As String = GroupCalId.Split("_")
                Dim zGroupId As String = evdezaGroupKeyList(arrGrp(0))
                If Not String.IsNullOrEmpty(lastModifiedTime) Then
                    oXMLGetGroupEventHttp = urlAccess(CAL_SERVER & "/outlook/api/private/group/" & zGroupId & "/events?", "calkey=" & GroupCalId & "&modtime=" & lastModifiedTime & "&sIndex=0&authtoken=" & gEvdezaTicketId, True)
                Else
                    oXMLGetGroupEventHttp = urlAccess(CAL_SERVER & "/outlook/api/private/group/" & zGroupId & "/events?", "calkey=" & GroupCalId & "&modtime=0&sIndex=0&authtoken=" & gEvdezaTicketId, True)
                End If
            Else
                If Not String.IsNullOrEmpty(lastModifiedTime) Then
                    oXMLGetAppEventHttp = urlAccess(CAL_SERVER & "/outlook/api/private/getAppEvents?", "calkey=" & GroupCalId & "&modtime=" & lastModifiedTime & "&sIndex=0&authtoken=" & gEvdezaTicketId, True)
                Else
                    oXMLGetAppEventHttp = urlAccess(CAL_SERVER & "/outlook/api/private/getAppEvents?", "calkey=" & GroupCalId & "&modtime=0&sIndex=0&authtoken=" & gEvdezaTicketId, True)
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes the downloaded group or app event text to EvdezaGroupCalendar.ics or
    ''' EvdezaAppcalendar.ics in the user folder and returns True. Any error shows a message, is
    ''' logged, and leaves the default False as the result.
    ''' </summary>
    Public Function writeGroupEvdezaStr(Optional isApp As Boolean = False) As Boolean
        On Error GoTo Err_zohostr
        LogTheMessage("EvdezaCalendar.calURLReq : Started Writing Group Events", 0)
        Dim path As String
        If Not isApp Then
            path = gsEvdezaUserFolder & "\EvdezaGroupCalendar.ics"
            ' FileMode.OpenOrCreate does not truncate, so the file is emptied first. Without this,
            ' a shorter download would leave the tail of the old file after the new text.
            If System.IO.File.Exists(path) Then
                System.IO.File.WriteAllText(path, "")
            End If
            Using fs As FileStream = New FileStream(path, FileMode.OpenOrCreate)
                ' A StreamWriter with Encoding.UTF8 writes a byte order mark before the text when
                ' it starts at the beginning of the stream.
                Using tw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.UTF8)
                    tw.Write(oXMLGetGroupEventHttp)
                End Using
            End Using
        Else
            path = gsEvdezaUserFolder & "\EvdezaAppcalendar.ics"
            If System.IO.File.Exists(path) Then
                System.IO.File.WriteAllText(path, "")
            End If
            Using fs As FileStream = New FileStream(path, FileMode.OpenOrCreate)
                Using tw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.UTF8)
                    tw.Write(oXMLGetAppEventHttp)
                End Using
            End Using
        End If
        LogTheMessage("EvdezaCalendar.calURLReq : Completed Writing", 0)
        Return True
        GoTo Exit_zohostr
Err_zohostr:
        sMsgDlg("Error While writing Evdeza Value", 0)
        LogTheMessage("EvdezaCalendar.calURLReq : Error While writing Evdeza Value " & Err.Description, 0)
Exit_zohostr:
    End Function

    ''' <summary>
    ''' Deletes events from a group calendar by calkey, then removes the ids echoed by the server
    ''' from TABLE2 locally.
    ''' </summary>
    Public Sub delGroupEventsInEvdeza(ByVal delEventlist As String, ByVal delFolderId As String)
        ' The same trailing-separator rule as delEvdeza applies, and an empty list throws here.
        delEventlist = delEventlist.Remove(delEventlist.Length() - 1)
        ' Only the part of delFolderId before the first underscore is sent as calkey, as in
        ' IsGroupCalChk.
        Dim arrStr() As String = delFolderId.Split("_")

        Try
            Dim res As String = urlAccess(CAL_SERVER & "/outlook/api/private/json/deleteMultiEvents?", "calkey=" & arrStr(0) & "&eId=" & delEventlist & "&authtoken=" & gEvdezaTicketId, True)
            res = ReplaceSlashn(res)
            LogTheMessage("EvdezaCalendar.calURLReq : deleted ids list " & delEventlist, 0)
            If res = "Session Invalid" Then
                gEvdezaTicketId = ""
                gsLoginSuccess = False
                sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
            Else
                If InStr(res, "Sorry we are unable to process your request. Please try again later.</td>") <> 0 Then
                    gEvdezaTicketId = ""
                    gsLoginSuccess = False
                    sMsgDlg("Your Session is Expired , Kindly Login Again", 0)
                Else
                    Dim gsEvdezaDbFile As Object
                    Dim Rmqry As Object
                    gsEvdezaDbFile = gsEvdezaUserFolder & "\" & "data.zip"
                    Dim EvdezaIdList() As String = res.Split(",")
                    For k As Integer = 0 To EvdezaIdList.Length() - 1
                        ' Group events are matched on DD2, whereas delEvdeza matches BB2.
                        Rmqry = "delete from TABLE2 where DD2='" & Replace(Trim(EvdezaIdList(k).TrimEnd), "'", "''") & "'"
                        Dim RemovedData As Jayrock.Json.JsonArray = Database.ReadData(gsEvdezaDbFile, Rmqry, True)
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the deleted-events reply for one calendar key since lastModificationTime, or since 0
    ''' when that is empty. Only a reply containing a colon is returned; any other reply, or a user
    ''' who is not logged in, yields Nothing. Example: "a:b" is returned, while "none" gives
    ''' Nothing.
    ''' </summary>
    Public Function getDeletedIdsFromEvdeza(ByVal zohoid As String, ByVal lastModificationTime As String) As String
        Try
            Dim delRes As String
            Dim strGrp() As String = zohoid.Split("_")
            'work for both groups and calendar
            If gsLoginSuccess = True Then
                If Not String.IsNullOrEmpty(lastModificationTime) Then
                    delRes = urlAccess(CAL_SERVER & "/outlook/api/private/json/deletedEvents?", "calkey=" & strGrp(0) & "&modTime=" & lastModificationTime & "&authtoken=" & gEvdezaTicketId, True)
                Else
                    delRes = urlAccess(CAL_SERVER & "/outlook/api/private/json/deletedEvents?", "calkey=" & strGrp(0) & "&modTime=0&authtoken=" & gEvdezaTicketId, True)

                End If
                If delRes.Split(":").Length > 1 Then
                    Return delRes
                End If
            End If
        Catch ex As Exception
            getDeletedIdsFromEvdeza = False
            Throw ex
        End Try
    End Function
End Module
