' Stand-in for the Evdeza service's contacts endpoints (maps/server.md §5, K1-K5), written from the client's requests; not the real service.
' Data "contacts": [{"id","uid","created","modified","deleted" (0 = live),"photo" (base64),"lines":[the card's own vCard lines]}],
' times in ms since 1970 from the clock /syncapi/getcurrenttime answers. The error report (K6) is Auth's SendErrorReport.
Public Module Contacts
    Public Sub Register()
        Routes("/syncapi/contacts") = AddressOf Changed
        Routes("/syncapi/contact/add") = AddressOf Add
        Routes("/syncapi/contact/delete") = AddressOf Delete
        Routes("/syncapi/getcurrenttime") = Function(r) If(UserOf(r) Is Nothing, "Session Invalid", CStr(Millis()))
        Routes("/syncapi/contact/photo") = AddressOf Photo
    End Sub

    ' K1: the cards changed after updated_time (-1 = every live contact), 1-based inclusive [startIndex, noOfResults], joined by CRLF;
    ' "" past the end. A contact deleted since then comes as X-DELETED only if it existed at that time (the client has it). No organisation contacts.
    Private Function Changed(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        If req.P("isOrg") = "true" Then Return ""
        Dim since As Long = CLng(Val(req.P("updated_time")))
        Dim cards As List(Of JObject) = Mine("contacts", CStr(u("uid"))).Where(Function(c) If(CLng(c("deleted")) = 0, since = -1 OrElse CLng(c("modified")) > since,
            since <> -1 AndAlso CLng(c("deleted")) > since AndAlso CLng(c("created")) <= since)).ToList()
        Dim first As Integer = Math.Max(CInt(Val(req.P("startIndex"))), 1)
        Dim count As Integer = Math.Min(CInt(Val(req.P("noOfResults"))), cards.Count) - first + 1
        Return String.Join(vbCrLf, cards.Skip(first - 1).Take(Math.Max(count, 0)).Select(AddressOf Card))
    End Function

    ' X-ZCONTACT-ID first, as the client's parser needs; a photo is named by a PHOTO; line that the client fetches through K5.
    Private Function Card(ByVal c As JObject) As String
        Dim lines As New List(Of String) From {"BEGIN:VCARD", "X-ZCONTACT-ID:" & CStr(c("id")), "VERSION:3.0"}
        If CLng(c("deleted")) <> 0 Then
            lines.Add("X-DELETED:TRUE")
        Else
            lines.AddRange(c("lines").Select(Function(l) CStr(l)))
            If CStr(c("photo")) <> "" Then lines.Add("PHOTO;VALUE=URI:/syncapi/contact/photo?contactId=" & CStr(c("id")))
        End If
        lines.Add("END:VCARD")
        Return String.Join(vbCrLf, lines)
    End Function

    ' K2 (raw vCards, format=2): a card with the X-ZCONTACT-ID of a live contact replaces it, any other card is added.
    ' Reply: "X-ZCLIENT-ID#contactId" for each card, joined by ";" (the calendar's "UID#eventId;" answer).
    Private Function Add(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim reply As New List(Of String), lines As New List(Of String), clientId As String = "", id As String = "", photo As String = Nothing
        For Each l As String In req.Body.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim v As String = l.Substring(l.IndexOf(":"c) + 1)
            If l.StartsWith("BEGIN:VCARD") Then
                lines = New List(Of String) : clientId = "" : id = "" : photo = Nothing
            ElseIf l.StartsWith("X-ZCLIENT-ID:") Then
                clientId = v
            ElseIf l.StartsWith("X-ZCONTACT-ID:") Then
                id = v
            ElseIf l.StartsWith("PHOTO") Then
                photo = If(l.StartsWith("PHOTO;"), v.TrimEnd(";"c), "")  ' PHOTO:NULL removes it
            ElseIf l.StartsWith("ORG:") Then
                lines.Add("ORG:" & v.Split(";"c)(0))
            ElseIf l.StartsWith("END:VCARD") Then
                reply.Add(clientId & "#" & Upsert(u, id, lines, photo))
            ElseIf Not l.StartsWith("VERSION:") Then
                lines.Add(l)
            End If
        Next
        Store.Save()
        Return String.Join(";", reply)
    End Function

    Private Function Upsert(ByVal u As JObject, ByVal id As String, ByVal lines As List(Of String), ByVal photo As String) As String
        Dim c As JObject = Mine("contacts", CStr(u("uid"))).FirstOrDefault(Function(x) CStr(x("id")) = id AndAlso CLng(x("deleted")) = 0)
        If c Is Nothing Then
            c = New JObject(New JProperty("id", Store.NewId()), New JProperty("uid", CStr(u("uid"))), New JProperty("created", Millis()), New JProperty("deleted", 0), New JProperty("photo", ""))
            Store.List("contacts").Add(c)
        End If
        c("modified") = Millis()
        c("lines") = New JArray(lines)
        If photo IsNot Nothing Then c("photo") = photo
        Return CStr(c("id"))
    End Function

    ' K3: contactIds "id,id" (organisation ids carry "ORG-"); the contacts are kept as deleted for K1.
    Private Function Delete(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        For Each id As String In req.P("contactIds").Replace("ORG-", "").Split(","c)
            Dim c As JObject = Mine("contacts", CStr(u("uid"))).FirstOrDefault(Function(x) CStr(x("id")) = id AndAlso CLng(x("deleted")) = 0)
            If c IsNot Nothing Then c("deleted") = Millis()
        Next
        Store.Save()
        Return "SUCCESS"
    End Function

    ' K5: the stored picture's bytes (empty when none).
    Private Function Photo(ByVal req As Request) As String
        Dim u As JObject = UserOf(req)
        If u Is Nothing Then Return "Session Invalid"
        Dim c As JObject = Mine("contacts", CStr(u("uid"))).FirstOrDefault(Function(x) CStr(x("id")) = req.P("contactId"))
        If c IsNot Nothing AndAlso CStr(c("photo")) <> "" Then req.Bytes = Convert.FromBase64String(CStr(c("photo")))
        Return ""
    End Function
End Module
