' Stand-in for the Evdeza service's wms endpoints (maps/server.md §3.5); not the real service.
Public Module Wms
    Private Queues As New Dictionary(Of String, JArray)  ' uid -> events not yet polled, for users that registered
    Public HoldSeconds As Integer = 60                     ' how long /wmsevent holds a request when nothing happens

    Public Sub Register()
        Routes("/register") = AddressOf Reg
        Routes("/wmsevent") = AddressOf WmsEvent
        ' Events made on the server (quick add, uploads) notify the user's poll; runs after the other areas registered.
        For Each p As String In {"/api/private/json/addEvent", "/outlook/api/private/addCalEvent", "/outlook/api/private/json/icsAdd"}
            If Not Routes.ContainsKey(p) Then Continue For
            Dim f As Func(Of Request, String) = Routes(p)
            Routes(p) = Function(r)
                            Dim reply As String = f(r)
                            Dim u As JObject = UserOf(r)
                            If u IsNot Nothing Then Notify(CStr(u("uid")), "1", "event added")
                            Return reply
                        End Function
        Next
    End Sub

    ' Queues an event for every poll of user uid and wakes the polls (a no-op for users that never registered).
    Public Sub Notify(ByVal uid As String, ByVal mtype As String, Optional ByVal msg As String = "")
        SyncLock Store.Lock
            If Not Queues.ContainsKey(uid) Then Return
            Queues(uid).Add(New JObject(New JProperty("mtype", mtype), New JProperty("msg", msg)))
            Monitor.PulseAll(Store.Lock)
        End SyncLock
    End Sub

    ' W1: [{mtype:"0",msg:{uid,nname,sid}}]; -5 without a session.
    Private Function Reg(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "[{""mtype"":""-5""}]"
        If Not Queues.ContainsKey(CStr(u("uid"))) Then Queues(CStr(u("uid"))) = New JArray()
        Dim msg As New JObject(New JProperty("uid", CStr(u("uid"))), New JProperty("nname", CStr(u("name"))), New JProperty("sid", Guid.NewGuid().ToString("N")))
        Return New JArray(New JObject(New JProperty("mtype", "0"), New JProperty("msg", msg))).ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' W2, long poll: the queued events as soon as there are some, -5 once the session has ended, "" after HoldSeconds.
    Private Function WmsEvent(ByVal req As Request) As String
        Dim until As Date = Now.AddSeconds(HoldSeconds)
        Do
            Dim u As JObject = UserOf(req)
            If u Is Nothing Then Return "[{""mtype"":""-5""}]"
            Dim q As JArray = Nothing
            If Queues.TryGetValue(CStr(u("uid")), q) AndAlso q.Count > 0 Then
                Queues(CStr(u("uid"))) = New JArray()
                Return q.ToString(Newtonsoft.Json.Formatting.None)
            End If
            If Now >= until Then Return ""
            Monitor.Wait(Store.Lock, 1000)  ' releases the lock; wakes on Notify, or each second to see a logout
        Loop
    End Function
End Module
