Option Compare Text

Imports Jayrock.Json

''' <summary>
''' The steps DoProcess and HttpReq run around the download, the upload and the stored times. All
''' of them work on conMapping and servertiminings in the user's data.zip.
''' </summary>
Module Contacts

    ''' <summary>
    ''' Runs one statement on the user's data.zip with its values as parameters, in order of the
    ''' ? marks, and returns the number of rows it changed.
    ''' </summary>
    Private Function exec(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using cn As New System.Data.SQLite.SQLiteConnection("Data Source=" & bGetRegUserPath & EVDEZA_USER_DATA & ";")
            cn.Open()
            Dim cmd As System.Data.SQLite.SQLiteCommand = cn.CreateCommand()
            cmd.CommandText = sql
            For Each v As Object In values
                cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter With {.Value = v})
            Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Flags 'D' every conMapping row whose Outlook contact is gone or lies in "Deleted Items", so
    ''' that delZohocon deletes it on the service. A closed Outlook throws before any row is flagged.
    ''' </summary>
    Public Sub MakingDBFlagDelete()
        Dim ns As Microsoft.Office.Interop.Outlook.NameSpace = golApp.GetNamespace("MAPI")
        For Each row As JsonArray In database.readdata(bGetRegUserPath & EVDEZA_USER_DATA, "select EntryID from conMapping", True)
            Dim gone As Boolean
            Try
                gone = CType(ns.GetItemFromID(row(0)).Parent, Microsoft.Office.Interop.Outlook.Folder).Name = "Deleted Items"
            Catch ex As Exception
                gone = True
            End Try
            If gone Then exec("update conMapping set FLAG='D' where EntryID=?", row(0))
        Next
    End Sub

    ''' <summary>
    ''' Keeps one row: the Outlook cutoff (to the second) and the service time of this sync, which
    ''' the next DoProcess reads.
    ''' </summary>
    Public Sub servertimingsupdate(ByVal outlookTime As DateTime, ByVal serverTime As String)
        exec("delete from servertiminings")
        exec("insert into servertiminings values(?,?)", outlookTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), serverTime)
    End Sub

    ''' <summary>
    ''' Imports the service's cards that getEvdezaVCF wrote out: the personal file first, then the
    ''' organisation file, whose pass adds to the personal counts.
    ''' </summary>
    Public Sub CompleteContactTask(ByVal personVcards As String)
        If personVcards <> "" Then VCFParser.FileVCFParser(False)
        If oXMLOrgGetEventHttp <> "" Then VCFParser.FileVCFParser(True)
    End Sub

    ''' <summary>
    ''' The add reply names the service id of each uploaded card as "EntryID#contactId", joined by
    ''' ";" (for example "00A1#100004;00B2#100005"). Each pair is kept in conMapping with FLAG 'S',
    ''' so the contact's next upload carries X-ZCONTACT-ID, and counted in OIA.
    ''' </summary>
    Public Sub contactresponsetask(ByVal response As String)
        For Each pair As String In Split(response, ";")
            Dim ids() As String = Split(pair, "#")
            If ids.Length <> 2 Then Continue For
            If exec("update conMapping set EntityID=?, FLAG='S' where EntryID=?", ids(1), ids(0)) = 0 Then
                exec("insert into conMapping values(?,?,'S','outlook')", ids(0), ids(1))
            End If
            cntJson.Put("OIA", cntJson("OIA") + 1)
        Next
    End Sub

    ''' <summary>
    ''' kind 1 fills the home address and 2 the business address from an ADR value laid out as the
    ''' export writes it, ";street;;city;state;zip;country" (a \n in the street is a line break).
    ''' kind 3 keeps the first part of an ORG value as the company name.
    ''' </summary>
    Public Sub addresssplitup(ByVal item As Microsoft.Office.Interop.Outlook.ContactItem, ByVal value As String, ByVal kind As Integer)
        Dim parts() As String = Split(value & ";;;;;;", ";")
        If kind = 3 Then
            item.CompanyName = parts(0)
            Exit Sub
        End If
        Dim names() As String = {"", "Street", "", "City", "State", "PostalCode", "Country"}
        For i As Integer = 1 To 6
            If names(i) <> "" Then CallByName(item, If(kind = 1, "HomeAddress", "BusinessAddress") & names(i), CallType.Let, parts(i).Replace("\n", vbCrLf))
        Next
    End Sub

End Module
