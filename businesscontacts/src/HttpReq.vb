' Talks to the contacts sync service over HTTP, reading the shared base address CON_URL and the
' token gEvdezaTicketId1, which must be set before any call. getEvdezaVCF pages through changed
' contacts and isOrg entries, gathers them into two shared strings and hands them on for local
' processing. Add2Zohocon uploads a body through uploadFileURL, and delZohocon sends the ids of
' locally flagged deletions. urlAccess logs errors instead of throwing and returns an empty
' string, which the paging loops read as the end of the data.
Option Compare Text
Imports System.Net
Imports System.IO
Imports System.Text
Imports Jayrock.Json

Module HttpReq

    ''' <summary>
    ''' Runs two paging loops, one for people and one with isOrg=true, and each stops at the first
    ''' empty response. A zohotime of -1 or 0 sends updated_time=-1, and any other value is sent
    ''' unchanged. Exceptions are logged, and the result is "yes" in every case.
    ''' </summary>
    Public Function getEvdezaVCF(ByVal UserId As String, ByVal zohotime As String, ByVal TktId As String) As String

        Try
            LogTheMessage("EvdezaContacts.contactURLReq : Getting evdeza datas " + zohotime, 0)

            Dim oXMLGet As String
            Dim oOrgXMLGet As String
            Dim bret As Boolean
            Dim borgret As Boolean


            bret = True
            borgret = True

            oXMLGetEventHttp = ""
            oXMLOrgGetEventHttp = ""
            Dim sIndex As Integer = 0
            Dim noOfResults As Integer = 1000
            Dim sIndex1 As Integer = 0
            Dim orgNoOfResults As Integer = 1000

            If zohotime = "-1" Or zohotime = "0" Then

                Do While bret
                    LogTheMessage("Get vcf files with range with time -1", 0)
                    oXMLGet = urlAccess(CON_URL + "/syncapi/contacts?", "updated_time=-1" + "&startIndex=" + sIndex.ToString() + "&noOfResults=" + noOfResults.ToString() + "&format=2" + "&authtoken=" + gEvdezaTicketId1, True)
                    ' Trace of the paging values: the first request sends startIndex 0 and
                    ' noOfResults 1000, then 1001 and 2000, then 2001 and 3000.
                    sIndex = noOfResults + 1
                    noOfResults = noOfResults + 1000

                    LogTheMessage("sIndex " + sIndex.ToString(), 0)
                    LogTheMessage("no of results " + noOfResults.ToString(), 0)

                    ' urlAccess returns an empty string on any request error, so a failure also
                    ' stops paging and keeps the pages already gathered.
                    If String.IsNullOrEmpty(oXMLGet) Then
                        LogTheMessage("empty break ", 0)
                        bret = False
                    Else

                        LogTheMessage("start loop again", 0)
                        ' Each page is prefixed with CRLF. These shared strings are emptied at the
                        ' start of each download, so earlier runs' cards are not applied again.
                        oXMLGetEventHttp = oXMLGetEventHttp + vbCrLf + oXMLGet
                        oXMLGet = ""
                    End If
                Loop

                Do While (borgret)
                    LogTheMessage("Get org vcf files with range with time -1", 0)
                    oOrgXMLGet = urlAccess(CON_URL + "/syncapi/contacts?", "updated_time=-1" + "&startIndex=" + sIndex1.ToString() + "&isOrg=true&noOfResults=" + orgNoOfResults.ToString() + "&format=2" + "&authtoken=" + gEvdezaTicketId1, True)
                    ' The isOrg loop has its own counters, so it starts at startIndex 0 however
                    ' far the people loop went.
                    sIndex1 = orgNoOfResults + 1
                    orgNoOfResults = orgNoOfResults + 1000

                    LogTheMessage("sIndex " + sIndex1.ToString(), 0)
                    LogTheMessage("no of results " + orgNoOfResults.ToString(), 0)

                    If String.IsNullOrEmpty(oOrgXMLGet) Then
                        LogTheMessage("empty break Org", 0)
                        borgret = False
                    Else

                        LogTheMessage("start loop again Org", 0)
                        oXMLOrgGetEventHttp = oXMLOrgGetEventHttp + vbCrLf + oOrgXMLGet
                        oOrgXMLGet = ""
                    End If
                Loop
            Else
                Do While bret
                    LogTheMessage("Get vcf files with range with time", 0)
                    oXMLGet = urlAccess(CON_URL + "/syncapi/contacts?", "updated_time=" + zohotime + "&startIndex=" + sIndex.ToString() + "&noOfResults=" + noOfResults.ToString() + "&format=2" + "&authtoken=" + gEvdezaTicketId1, True)
                    sIndex = noOfResults + 1
                    noOfResults = noOfResults + 1000

                    LogTheMessage("sIndex " + sIndex.ToString(), 0)
                    LogTheMessage("no of results " + noOfResults.ToString(), 0)

                    If String.IsNullOrEmpty(oXMLGet) Then
                        LogTheMessage("empty break ", 0)
                        bret = False
                    Else

                        LogTheMessage("start loop again", 0)
                        oXMLGetEventHttp = oXMLGetEventHttp + vbCrLf + oXMLGet
                        oXMLGet = ""
                    End If
                Loop

                Do While (borgret)
                    LogTheMessage("Get org vcf files with range with time", 0)
                    oOrgXMLGet = urlAccess(CON_URL + "/syncapi/contacts?", "updated_time=" + zohotime + "&startIndex=" + sIndex1.ToString() + "&isOrg=true&noOfResults=" + orgNoOfResults.ToString() + "&format=2" + "&authtoken=" + gEvdezaTicketId1, True)
                    sIndex1 = orgNoOfResults + 1
                    orgNoOfResults = orgNoOfResults + 1000

                    LogTheMessage("sIndex " + sIndex1.ToString(), 0)
                    LogTheMessage("no of results " + orgNoOfResults.ToString(), 0)

                    If String.IsNullOrEmpty(oOrgXMLGet) Then
                        LogTheMessage("empty break Org", 0)
                        borgret = False
                    Else

                        LogTheMessage("start loop again Org", 0)
                        oXMLOrgGetEventHttp = oXMLOrgGetEventHttp + vbCrLf + oOrgXMLGet
                        oOrgXMLGet = ""
                    End If
                Loop
            End If

            ' The people string is written with False and the isOrg string with True, and only the
            ' people string goes on to CompleteContactTask.
            writeZohocontactStr(oXMLGetEventHttp, False)
            writeZohocontactStr(oXMLOrgGetEventHttp, True)

            LogTheMessage("EvdezaContacts.contactURLReq : CompleteContactTask Started", 0)
            Contacts.CompleteContactTask(oXMLGetEventHttp)
            LogTheMessage("EvdezaContacts.contactURLReq : CompleteContactTask Ended", 0)

        Catch ex As Exception
            LogTheMessage(ex.Message, 0)
        End Try

        Return "yes"

    End Function

    ''' <summary>
    ''' Posts Olxml as the body, with format and token in the query string, and passes the reply to
    ''' Contacts.contactresponsetask. On a caught exception it logs the message, stack trace and
    ''' source, then ends without a Return, which yields the Boolean default False.
    ''' </summary>
    Public Function Add2Zohocon(ByVal Olxml As String, ByVal TktId As String) As Boolean

        Try
            Dim oVcfRetXml As String
            oVcfRetXml = uploadFileURL(CON_URL + "/syncapi/contact/add?", "format=2" + "&authtoken=" + gEvdezaTicketId1, Olxml)
            Contacts.contactresponsetask(oVcfRetXml)
            Return True

        Catch ex As Exception
            LogTheMessage("EvdezaContacts.contactURLReq : Error while adding " + ex.Message, 0)
            LogTheMessage("EvdezaContacts.contactURLReq : Error while adding " + ex.StackTrace, 0)
            LogTheMessage("EvdezaContacts.contactURLReq : Error while adding " + ex.Source, 0)
        End Try
    End Function
    ''' <summary>
    ''' Collects the EntityID of every conMapping row flagged 'D' in data.zip and sends them as one
    ''' comma-separated list; for example, ids 11, 12 and 13 become contactIds=11,12,13. Returns
    ''' True whether or not anything was sent.
    ''' </summary>
    Public Function delZohocon(ByVal ticketid As String) As Boolean

        Dim contactIds As String = ""

        If System.IO.File.Exists(bGetRegUserPath & "\data.zip") And bGetRegUserPath <> "" Then
            Dim datazip As Object = bGetRegUserPath & "\data.zip"
            Dim query As Object = "select EntityID from conMapping where FLAG='D'"
            Dim rsArray As JsonArray = DirectCast(database.readdata(datazip, query, True), JsonArray)
            Dim rowcount As Integer = rsArray.Count

            LogTheMessage("EvdezaContacts.contactURLReq : No of Items to delete in evdeza : " + rowcount.ToString(), 0)
            If rowcount > 0 Then
                For i As Int16 = 0 To rowcount - 1 Step 1
                    Dim row As JsonArray = DirectCast(rsArray(i), JsonArray)
                    ' The first id gets no leading comma, so commas appear only between ids.
                    If i = 0 Then
                        contactIds = contactIds + row(0)

                    Else
                        contactIds = contactIds & ("," + row(0))


                    End If

                Next

                Dim url As String = CON_URL + "/syncapi/contact/delete?"
                Dim content As String = "authtoken=" + gEvdezaTicketId1 + "&contactIds=" + contactIds

                ' Flagged rows are removed locally only on a SUCCESS reply in any letter case. Any
                ' other reply, including the empty string from a failed request, leaves them
                ' flagged, so they are sent again on the next call.
                If StrComp(urlAccess(url, content, True), "SUCCESS", CompareMethod.Text) = 0 Then
                    query = "delete from conMapping where FLAG='D'"
                    rsArray = database.readdata(datazip, query, True)
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Keeps the server's current time in the shared updatezohocontacttime and returns it; the
    ''' value is empty if the request failed.
    ''' </summary>
    Public Function getzohocontactservertiming() As String
        updatezohocontacttime = urlAccess(CON_URL + "/syncapi/getcurrenttime?", "authtoken=" + gEvdezaTicketId1, True)
        Return updatezohocontacttime
    End Function
    ''' <summary>
    ''' Sends a form-encoded POST when content is non-empty and a plain GET of the bare url
    ''' otherwise, and returns the whole reply body.
    ''' </summary>
    Public Function urlAccess(ByVal url As String, ByVal content As String, Optional ByVal gets As Boolean = False) As String

        Dim responseTxt As String = ""
        Dim wh As WebHeaderCollection = New WebHeaderCollection()
        wh.Add("From", "Outlook")

        Try
            Dim Req As HttpWebRequest = HttpWebRequest.Create(url)
            Dim resp As HttpWebResponse

            ' StrComp against the empty string is positive only for non-empty content; Nothing
            ' compares equal to empty, so it leads to a GET.
            If StrComp(content, "", CompareMethod.Text) > 0 Then
                ' Assigning the collection replaces the request's headers with just the From
                ' header.
                Req.Headers() = wh
                Req.Method = "POST"
                Req.ContentType = "application/x-www-form-urlencoded"
                Dim data As Byte() = Encoding.UTF8.GetBytes(content)
                Req.ContentLength = data.Length

                Dim stm As Stream = Req.GetRequestStream()

                stm.Write(data, 0, data.Length)
                stm.Close()
            Else
                Req.Headers() = wh
                Req.Method = "GET"
                Req.ContentType = "text/plain"
            End If

            ' Timeout is in milliseconds, so 600000 allows ten minutes.
            Req.Timeout = 600000
            Req.UserAgent = "PelviVo"
            resp = Req.GetResponse()

            Dim stream As StreamReader = New StreamReader(resp.GetResponseStream())
            responseTxt = stream.ReadToEnd
            resp.Close()
            resp = Nothing
            Req = Nothing

        Catch ex As Exception
            LogTheMessage("Error in urlaccess : " + ex.ToString(), 0)

        End Try
        Return responseTxt
    End Function

    ''' <summary>
    ''' Unlike urlAccess, appends content to the url as the query string and posts olxml as the
    ''' UTF-8 body, with a 300000 ms (five-minute) timeout and no keep-alive. On an exception it
    ''' logs and returns Nothing, because responseTxt is never assigned.
    ''' </summary>
    Public Function uploadFileURL(ByVal url As String, ByVal content As String, ByVal olxml As String) As String
        Dim responseTxt As String
        Dim wh As WebHeaderCollection = New WebHeaderCollection()
        wh.Add("From", "Outlook")

        Try
            Dim Req As HttpWebRequest = HttpWebRequest.Create(url + content)
            Dim resp As WebResponse
            Req.Method = "POST"
            Req.Headers() = wh
            Req.KeepAlive = False
            Req.Timeout = 300000

            Dim data As Byte() = Encoding.UTF8.GetBytes(olxml)
            Dim stm As Stream = Req.GetRequestStream()
            stm.Write(data, 0, data.Length)
            stm.Close()

            resp = Req.GetResponse()
            stm = resp.GetResponseStream()

            Dim stmr As StreamReader = New StreamReader(stm)
            responseTxt = stmr.ReadToEnd()
            stmr.Close()
            resp.Close()

        Catch ex As Exception
            LogTheMessage("EvdezaContacts.contactURLReq : Upload File URL " + ex.ToString(), 0)
            LogTheMessage("EvdezaContacts.contactURLReq : Upload File URL " + ex.Source, 0)
            LogTheMessage("EvdezaContacts.contactURLReq : Upload File URL " + ex.Message, 0)
        End Try

        Return responseTxt
    End Function

End Module
