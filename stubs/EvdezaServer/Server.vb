' Stand-in for the Evdeza web service (HTTPS on localhost), written from the client's requests in maps/server.md; not the real service.
Public Class Request
    Public Method, Path, Query, Body, Host As String
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Params As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Bytes As Byte()  ' set by a handler for a binary reply (its returned string is then unused)

    ' Decoded parameter from the query or the form body; "" when absent.
    Public Function P(ByVal name As String) As String
        Return If(Params.ContainsKey(name), Params(name), "")
    End Function

    ' Undecoded value: the text after name= up to the last endMark (or the end), from the body, else the query (§2 rule 3).
    Public Function Raw(ByVal name As String, Optional ByVal endMark As String = "&authtoken=") As String
        For Each s As String In {Body, Query}
            Dim m As Match = Regex.Match(s, "(^|&)" & Regex.Escape(name) & "=")
            If m.Success Then
                s = s.Substring(m.Index + m.Length)
                Dim j As Integer = s.LastIndexOf(endMark)
                Return If(j >= 0, s.Substring(0, j), s)
            End If
        Next
        Return Nothing
    End Function

    Public Sub AddParams(ByVal s As String)
        For Each pair As String In s.Split("&"c)
            If pair = "" Then Continue For
            Dim i As Integer = pair.IndexOf("="c)
            Params(Dec(If(i < 0, pair, pair.Substring(0, i)))) = If(i < 0, "", Dec(pair.Substring(i + 1)))
        Next
    End Sub

    Private Shared Function Dec(ByVal s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+", " "))
    End Function
End Class

Public Module Server
    Public Routes As New Dictionary(Of String, Func(Of Request, String))(StringComparer.OrdinalIgnoreCase)
    Private Listeners As New List(Of TcpListener)
    Private Cert As X509Certificate2

    Public Sub Main(ByVal args As String())
        If args.Length < 3 Then
            Console.WriteLine("usage: EvdezaServer PORT DATAFILE PFXFILE [PFXPASSWORD]")
            Return
        End If
        Start(CInt(args(0)), args(1), args(2), If(args.Length > 3, args(3), ""))
        Console.WriteLine("Evdeza server on https://localhost:" & args(0) & " data " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start(ByVal port As Integer, ByVal dataFile As String, ByVal pfxFile As String, ByVal pfxPassword As String)
        Store.Load(dataFile)
        Cert = New X509Certificate2(pfxFile, pfxPassword)
        Routes.Clear()
        Auth.Register() : Calendar.Register() : Contacts.Register() : Tasks.Register() : Notes.Register() : Wms.Register()
        For Each a As IPAddress In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Dim l As New TcpListener(a, port)
            Try
                l.Start()
            Catch ex As SocketException
                If a Is IPAddress.Loopback Then Throw
                Continue For  ' no IPv6 here
            End Try
            Listeners.Add(l)
            Dim t As New Thread(Sub() AcceptLoop(l))
            t.IsBackground = True
            t.Start()
        Next
    End Sub

    Public Sub [Stop]()
        For Each l As TcpListener In Listeners
            l.Stop()
        Next
        Listeners.Clear()
    End Sub

    Private Sub AcceptLoop(ByVal l As TcpListener)
        Try
            While True
                Dim c As TcpClient = l.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(c))
                t.IsBackground = True
                t.Start()
            End While
        Catch ex As Exception  ' listener stopped
        End Try
    End Sub

    Private Sub Serve(ByVal c As TcpClient)
        Try
            Using ssl As New SslStream(c.GetStream(), False)
                ssl.AuthenticateAsServer(Cert, False, SslProtocols.Tls12 Or SslProtocols.Tls11 Or SslProtocols.Tls, False)
                Dim req As New Request()
                Dim parts As String() = ReadLine(ssl).Split(" "c)
                req.Method = parts(0)
                Dim target As String = parts(1)
                Dim q As Integer = target.IndexOf("?"c)
                req.Path = If(q < 0, target, target.Substring(0, q))
                req.Query = If(q < 0, "", target.Substring(q + 1))
                Dim line As String = ReadLine(ssl)
                While line <> ""
                    Dim i As Integer = line.IndexOf(":"c)
                    If i > 0 Then req.Headers(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
                    line = ReadLine(ssl)
                End While
                req.Host = If(req.Headers.ContainsKey("Host"), req.Headers("Host"), "localhost")
                Dim len As Integer = If(req.Headers.ContainsKey("Content-Length"), CInt(req.Headers("Content-Length")), 0)
                If len > 0 AndAlso req.Headers.ContainsKey("Expect") AndAlso req.Headers("Expect").ToLower() = "100-continue" Then
                    Send(ssl, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                End If
                Dim buf(len - 1) As Byte
                Dim got As Integer = 0
                While got < len
                    Dim n As Integer = ssl.Read(buf, got, len - got)
                    If n <= 0 Then Exit While
                    got += n
                End While
                req.Body = Encoding.UTF8.GetString(buf, 0, got)
                req.AddParams(req.Query)
                If req.Headers.ContainsKey("Content-Type") AndAlso req.Headers("Content-Type").Contains("x-www-form-urlencoded") Then req.AddParams(req.Body)
                Dim status As String = "200 OK"
                Dim reply As String = ""
                If Routes.ContainsKey(req.Path) Then
                    SyncLock Store.Lock
                        reply = Routes(req.Path)(req)
                    End SyncLock
                Else
                    status = "404 Not Found"
                End If
                Dim body As Byte() = If(req.Bytes, Encoding.UTF8.GetBytes(If(reply, "")))
                Console.WriteLine(req.Method & " " & req.Path & " -> " & status & ", " & body.Length & " bytes")
                Send(ssl, "HTTP/1.1 " & status & vbCrLf & "Content-Type: " & If(req.Bytes Is Nothing, "text/plain; charset=utf-8", "application/octet-stream") & vbCrLf &
                     "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                ssl.Write(body)
                ssl.Flush()
            End Using
        Catch ex As Exception
            Console.WriteLine("connection error: " & ex.Message)
        Finally
            c.Close()
        End Try
    End Sub

    Private Function ReadLine(ByVal s As Stream) As String
        Dim bytes As New List(Of Byte)
        Dim b As Integer = s.ReadByte()
        While b >= 0 AndAlso b <> 10
            If b <> 13 Then bytes.Add(CByte(b))
            b = s.ReadByte()
        End While
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Sub Send(ByVal s As Stream, ByVal text As String)
        Dim b As Byte() = Encoding.ASCII.GetBytes(text)
        s.Write(b, 0, b.Length)
        s.Flush()
    End Sub

    ' The signed-in user of the request's token, or Nothing (the handler then answers "Session Invalid").
    Public Function UserOf(ByVal req As Request, Optional ByVal tokenParam As String = "authtoken") As JObject
        Dim uid As JToken = Store.Obj("sessions")(req.P(tokenParam))
        Return If(uid Is Nothing, Nothing, Store.Find("users", "uid", uid.ToString()))
    End Function
End Module
