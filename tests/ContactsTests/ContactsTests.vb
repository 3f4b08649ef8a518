' Contacts sync (businesscontacts) through MainClass.businesscontactsync as PelviVo calls it, against the service stand-in,
' and the rules it rests on: the ADR split, the mapping kept from the add reply, the delete flags.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions

''' <summary>
''' Each test builds its own temporary user folder through Setup; the tests share the OUTLOOK_STORE
''' environment variable and the ModUtils fields that every Setup call overwrites.
''' </summary>
Public Class ContactsTests
    ''' <summary>
    ''' The base address that Post puts in front of each path and that the sync calls receive as
    ''' their service address.
    ''' </summary>
    Const Url As String = "https://localhost:8443"

    ' A fresh Outlook store (OUTLOOK_STORE) and user folder whose data.zip holds the contacts tables as PelviVo's database.createTable makes them.
    Shared Function Setup(ByRef folder As String) As Application
        ' A GUID in "N" format (32 hex digits, no dashes) keeps each call's folder apart, so no
        ' test sees another test's database or store file.
        Dim tmp As String = Path.Combine(Path.GetTempPath(), "contacts-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tmp)
        ' The store starts with no folders, and OUTLOOK_STORE points the Outlook objects of these
        ' tests at it.
        File.WriteAllText(Path.Combine(tmp, "store.json"), "{""Profile"":""Outlook"",""Version"":""16.0"",""ProductCode"":""{P}"",""Folders"":[]}")
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", Path.Combine(tmp, "store.json"))
        ' Opening a connection creates data.zip as a SQLite database despite its name; create
        ' statements return no rows, so the result of Sql is ignored here.
        Sql(Path.Combine(tmp, "data.zip"), "create table conMapping(EntryID VARCHAR(70),EntityID VARCHAR(70),FLAG VARCHAR(70),Source VARCHAR(70))",
            "create table servertiminings(outlooktime VARCHAR(70),zohotime VARCHAR(70))", "create table TABLE20(AA20 VARCHAR(70) , BB20 VARCHAR(70))")
        ' Handed back ByRef so that one call gives the caller both the folder and the Application.
        folder = tmp
        ' The code under test reads the user folder and the Application from these shared fields,
        ' so they must be set before any call into it.
        businesscontacts.ModUtils.bGetRegUserPath = tmp
        Dim app As New Application()
        businesscontacts.ModUtils.golApp = app
        Return app
    End Function

    ' Runs statements; the rows of the last one, columns joined by "|".
    Shared Function Sql(db As String, ParamArray statements() As String) As List(Of String)
        Dim rows As New List(Of String)
        Using cn As New SQLiteConnection("Data Source=" & db & ";")
            cn.Open()
            For Each s As String In statements
                ' Cleared for each statement, so only the rows of the last statement are returned.
                rows.Clear()
                ' ExecuteReader also runs create and insert statements; Read then yields nothing
                ' for them.
                Using r = New SQLiteCommand(s, cn).ExecuteReader()
                    While r.Read()
                        ' The row ('E1','5','S','evdeza') becomes "E1|5|S|evdeza". A NULL column
                        ' would make CStr throw, because it cannot convert DBNull.
                        rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) CStr(r(i)))))
                    End While
                End Using
            Next
        End Using
        Return rows
    End Function

    ''' <summary>
    ''' UploadString sends a POST and throws a WebException on an error status; the vCard uploads
    ''' pass form False and so send no form content type.
    ''' </summary>
    Shared Function Post(path As String, body As String, Optional form As Boolean = True) As String
        Using wc As New Net.WebClient()
            If form Then wc.Headers(Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return wc.UploadString(Url & path, body)
        End Using
    End Function

    Shared Function Card(ParamArray lines() As String) As String
        ' For example, Card("FN:Carl") gives "BEGIN:VCARD", "FN:Carl" and "END:VCARD" joined by
        ' CRLF.
        Return "BEGIN:VCARD" & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf & "END:VCARD"
    End Function

    Shared Function Contacts(app As Application) As List(Of ContactItem)
        ' The folder is queried again on every call, so callers get current items; Cast throws if
        ' the folder holds an item that is not a contact.
        Return app.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Items.Cast(Of ContactItem).ToList()
    End Function

    ''' <summary>
    ''' Runs three syncs: a first one that joins both sides, a second after an edit and a delete on
    ''' each side, and a third with nothing to do.
    ''' </summary>
    <Fact>
    Public Sub SyncCarriesContactsEditsAndDeletesBothWays()
        ' The server must be running before the first request.
        TestServer.Ensure()
        ' The token is read from the JSON reply with a regex, so it must consist of word
        ' characters.
        Dim token As String = Regex.Match(Post("/api/auth/private/json/getAuthToken", "uName=alice@example.test&pWord=alice-pass"), """AUTHTOKEN"":""(\w+)""").Groups(1).Value
        Dim folder As String = Nothing, app As Application = Setup(folder)
        Dim pic As String = Path.Combine(folder, "pic.jpg")
        ' An 8×8 blank bitmap saved as JPEG gives a real image file for AddPicture and for the
        ' PHOTO property of the uploaded card.
        Using b As New Drawing.Bitmap(8, 8)
            b.Save(pic, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim items As Items = app.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Items
        Dim ann As ContactItem = items.Add("IPM.Contact")
        ann.FirstName = "Ann" : ann.LastName = "Lee" : ann.Birthday = #3/7/1990# : ann.AddPicture(pic)
        ' Ann has both a home and a work address, so the sync must produce two ADR lines with
        ' different TYPE values.
        ann.HomeAddressStreet = "1 Home St" : ann.HomeAddressCity = "Springfield" : ann.HomeAddressState = "IL" : ann.HomeAddressPostalCode = "62701" : ann.HomeAddressCountry = "USA"
        ann.BusinessAddressStreet = "2 Work Ave" : ann.BusinessAddressCity = "Chicago" : ann.BusinessAddressState = "IL" : ann.BusinessAddressPostalCode = "60601" : ann.BusinessAddressCountry = "USA"
        ann.Save()
        Dim bob As ContactItem = items.Add("IPM.Contact")
        bob.FirstName = "Bob" : bob.LastName = "Ray" : bob.Email1Address = "bob@example.test"
        bob.Save()
        ' Two contacts made on the service (from another client).
        Dim add As String = "/syncapi/contact/add?format=2&authtoken=" & token
        ' The add reply is split on "#", and the second piece is kept as the service's contact id;
        ' this id is used later to edit Carl.
        Dim carl As String = Post(add, Card("X-ZCLIENT-ID:web1", "N:Diaz;Carl;;", "FN:Carl", "ADR;TYPE=HOME:;9 Rue;;Paris;;75001;France", "PHOTO;TYPE=JPEG;ENCODING=B:" & Convert.ToBase64String(File.ReadAllBytes(pic))), False).Split("#"c)(1)
        Dim dana As String = Post(add, Card("X-ZCLIENT-ID:web2", "N:Fox;Dana;;", "FN:Dana", "TEL;TYPE=CELL:555"), False).Split("#"c)(1)
        ' Lists all of the service's cards as one string, so the assertions can search it for
        ' lines.
        Dim server = Function() Post("/syncapi/contacts?", "updated_time=-1&startIndex=0&noOfResults=1000&format=2&authtoken=" & token)
        ' A new MainClass is made for each sync; its result is looked up below by the keys "OIP"
        ' and "ZIP".
        Dim sync = Function() New businesscontacts.MainClass().businesscontactsync(app, token, "1", folder, Url, "10001")

        sync()
        ' After the first sync, Outlook holds its own two contacts and the two made on the
        ' service.
        Assert.Equal({"Ann", "Bob", "Carl", "Dana"}, Contacts(app).Select(Function(c) c.FirstName).OrderBy(Function(n) n))
        Dim c1 As ContactItem = Contacts(app).First(Function(c) c.FirstName = "Carl")
        ' ";9 Rue;;Paris;;75001;France" split on ";" gives the street from field 1, the city from
        ' field 3, an empty state from field 4, the postal code from field 5 and the country from
        ' field 6.
        Assert.Equal({"Diaz", "9 Rue", "Paris", "75001", "France"}, {c1.LastName, c1.HomeAddressStreet, c1.HomeAddressCity, c1.HomeAddressPostalCode, c1.HomeAddressCountry})
        Assert.True(c1.HasPicture)
        Dim cards As String = server()
        ' The expected BDAY value has an unpadded month and day.
        For Each line As String In {"ADR;TYPE=HOME:;1 Home St;;Springfield;IL;62701;USA", "ADR;TYPE=WORK:;2 Work Ave;;Chicago;IL;60601;USA", "BDAY:1990-3-7", "PHOTO;", "EMAIL;TYPE=INTERNET:bob@example.test"}
            Assert.Contains(line, cards)
        Next
        ' Each of the four contacts gets exactly one mapping row with FLAG 'S'.
        Assert.Equal(4, Sql(folder & "/data.zip", "select * from conMapping where FLAG='S'").Count)

        ' An edit and a delete on each side, a little later than the sync.
        Threading.Thread.Sleep(2100)
        ' Fetched again, because the earlier item objects come from an older query.
        ann = Contacts(app).First(Function(c) c.FirstName = "Ann")
        ann.JobTitle = "Chief" : ann.Save()
        Contacts(app).First(Function(c) c.FirstName = "Bob").Delete()
        ' Posting to add again with X-ZCONTACT-ID set to Carl's id edits that contact on the
        ' service instead of creating a new one.
        Post(add, Card("X-ZCLIENT-ID:web1", "X-ZCONTACT-ID:" & carl, "N:Diaz;Carl;;", "TITLE:Boss"), False)
        Assert.Equal("SUCCESS", Post("/syncapi/contact/delete?", "authtoken=" & token & "&contactIds=" & dana))

        sync()
        Assert.Equal({"Ann", "Carl"}, Contacts(app).Select(Function(c) c.FirstName).OrderBy(Function(n) n))
        Assert.Equal("Boss", Contacts(app).First(Function(c) c.FirstName = "Carl").JobTitle)
        cards = server()
        ' Exactly one match shows that Ann's edit replaced her card and did not add a second one.
        Assert.Equal(1, Regex.Matches(cards, "FN:Ann").Count)
        Assert.Contains("TITLE:Chief", cards)
        Assert.DoesNotContain("Bob", cards)
        Assert.DoesNotContain("Dana", cards)

        ' A sync with no changes changes nothing on either side.
        Dim store As String = File.ReadAllText(Environment.GetEnvironmentVariable("OUTLOOK_STORE"))
        Dim result = sync()
        Assert.Equal(store, File.ReadAllText(Environment.GetEnvironmentVariable("OUTLOOK_STORE")))
        Assert.Equal(cards, server())
        ' Both counters must be 0 when nothing changed on either side.
        Assert.Equal({0, 0}, {CInt(result("OIP")), CInt(result("ZIP"))})
    End Sub

    ' A closed Outlook ends the call with the RPC error that PelviVo's "Kindly open Microsoft Outlook" path tests for.
    <Fact>
    Public Sub ClosedOutlookEndsOnTheRpcError()
        ' The PrfDetails.zip tables go in the data folder beside the test executable; "if not
        ' exists" lets repeated runs reuse them.
        Dim data As String = Path.Combine(Windows.Forms.Application.StartupPath, "data")
        Directory.CreateDirectory(data)
        Sql(Path.Combine(data, "PrfDetails.zip"), "create table if not exists TABLE1(AA1 VARCHAR(70),BB1 VARCHAR(70),CC1 VARCHAR(70),DD1 VARCHAR(70),EE1 VARCHAR(70))",
            "create table if not exists TABLE2(AA2 VARCHAR(70),BB2 VARCHAR(70),CC2 VARCHAR(70),DD2 VARCHAR(70),EE2 VARCHAR(70))")
        Dim folder As String = Nothing, app As Application = Setup(folder)
        ' closed.json is never written, so the sync finds no store file.
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", Path.Combine(folder, "closed.json"))
        ' ThrowsAny accepts any exception type; only the message is checked below.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New businesscontacts.MainClass().businesscontactsync(app, "t", "1", folder, Url, "10001"))
        Assert.Contains("The RPC server is unavailable.", ex.Message)
    End Sub

    <Fact>
    Public Sub AddressSplitFillsHomeWorkAndCompany()
        ' The ContactItem is never saved; only its fields are read back.
        Dim c As New ContactItem()
        ' The third argument picks the target: 1 for home, 2 for business, 3 for company. VB does
        ' not treat "\n" as an escape, so these are two literal characters, and the expected
        ' street shows that addresssplitup turns them into CRLF.
        businesscontacts.Contacts.addresssplitup(c, ";1 Main St\nFloor 2;;Springfield;IL;62701;USA", 1)
        ' With only the city field filled, the other business fields read back as "".
        businesscontacts.Contacts.addresssplitup(c, ";;;Paris", 2)
        businesscontacts.Contacts.addresssplitup(c, "Acme;;", 3)
        Assert.Equal({"1 Main St" & vbCrLf & "Floor 2", "Springfield", "IL", "62701", "USA"}, {c.HomeAddressStreet, c.HomeAddressCity, c.HomeAddressState, c.HomeAddressPostalCode, c.HomeAddressCountry})
        Assert.Equal({"", "Paris", "", "", ""}, {c.BusinessAddressStreet, c.BusinessAddressCity, c.BusinessAddressState, c.BusinessAddressPostalCode, c.BusinessAddressCountry})
        Assert.Equal("Acme", c.CompanyName)
    End Sub

    ' Each "EntryID#contactId" of the add reply is kept with FLAG 'S' (clearing the export's 'M'); a failed upload (Nothing) keeps nothing.
    <Fact>
    Public Sub AddReplyKeepsTheServiceIds()
        Dim folder As String = Nothing
        Setup(folder)
        ' An existing row (FLAG 'M', Source 'evdeza') keeps its Source and becomes 'S', while E2
        ' gets a new row whose Source is 'outlook'.
        Sql(folder & "/data.zip", "insert into conMapping values('E1','5','M','evdeza')")
        businesscontacts.Contacts.contactresponsetask("E1#5;E2#7")
        businesscontacts.Contacts.contactresponsetask(Nothing)
        Assert.Equal({"E1|5|S|evdeza", "E2|7|S|outlook"}, Sql(folder & "/data.zip", "select * from conMapping order by EntryID"))
    End Sub

    ' Rows whose Outlook contact is in Deleted Items or gone are flagged 'D'; the others keep their flag.
    <Fact>
    Public Sub DeletedOrMissingContactsAreFlaggedForDeletion()
        Dim folder As String = Nothing, app As Application = Setup(folder)
        Dim items As Items = app.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Items
        Dim kept As ContactItem = items.Add("IPM.Contact"), binned As ContactItem = items.Add("IPM.Contact")
        ' binned is saved first so that it has an EntryID, and is then deleted into Deleted Items.
        kept.Save() : binned.Save() : binned.Delete()
        ' The EntryID 'GONE' matches no Outlook item.
        Sql(folder & "/data.zip", "insert into conMapping values('" & kept.EntryID & "','1','S','outlook'),('" & binned.EntryID & "','2','S','outlook'),('GONE','3','M','evdeza')")
        businesscontacts.Contacts.MakingDBFlagDelete()
        Assert.Equal({"1|S", "2|D", "3|D"}, Sql(folder & "/data.zip", "select EntityID, FLAG from conMapping order by EntityID"))
    End Sub

    ' userProfile keeps the Outlook profile of the first call in TABLE20; a later call with the same profile passes without a warning.
    <Fact>
    Public Sub UserProfileIsKeptOnFirstCall()
        Dim folder As String = Nothing
        Setup(folder)
        Dim main As New businesscontacts.MainClass()
        main.userProfile(folder, "10001")
        main.userProfile(folder, "10001")
        ' "Outlook" is the Profile value in the store.json that Setup wrote; the second call adds
        ' no row.
        Assert.Equal({"10001|Outlook"}, Sql(folder & "/data.zip", "select * from TABLE20"))
    End Sub

    ' The service's cards as the parser reads them: only X-DELETED:TRUE deletes, each card starts undeleted (so a deleted card
    ' this client never had touches neither the next mapped card nor a new one), and an empty BDAY keeps the contact's birthday.
    <Fact>
    Public Sub ParsedCardsDeleteOnlyWhenMarkedAndKeepBirthdays()
        Dim folder As String = Nothing, app As Application = Setup(folder)
        businesscontacts.ModUtils.gsEvdezaUserFolder = folder
        businesscontacts.ModUtils.oXMLOrgGetEventHttp = ""
        Dim items As Items = app.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Items
        Dim ann As ContactItem = items.Add("IPM.Contact"), bob As ContactItem = items.Add("IPM.Contact")
        ann.FirstName = "Ann" : ann.Save() : bob.FirstName = "Bob" : bob.Save()
        Sql(folder & "/data.zip", "insert into conMapping values('" & ann.EntryID & "','1','S','evdeza'),('" & bob.EntryID & "','2','S','evdeza')")
        ' The cards file holds four cards: 9 (deleted, never mapped), 1 (mapped to Ann), 2 (mapped
        ' to Bob, empty BDAY) and 3 (new).
        File.WriteAllText(Path.Combine(folder, "Zohocontact.vcf"), String.Join(vbCrLf, Card("X-ZCONTACT-ID:9", "X-DELETED:TRUE"),
            Card("X-ZCONTACT-ID:1", "X-DELETED:FALSE", "BDAY:1990-3-7", "TITLE:Boss"), Card("X-ZCONTACT-ID:2", "BDAY:", "TITLE:Chief"), Card("X-ZCONTACT-ID:3", "N:Lee;Cy;;")))
        businesscontacts.Contacts.CompleteContactTask("cards")
        ' 4501 is the year Outlook reports for an unset date. Bob had no birthday before his empty
        ' BDAY, and Cy, who is new, has none.
        Assert.Equal({"Ann|Boss|1990", "Bob|Chief|4501", "Cy||4501"}, Contacts(app).Select(Function(c) c.FirstName & "|" & c.JobTitle & "|" & c.Birthday.Year).OrderBy(Function(n) n))
        ' Rows 1 and 2, plus a new row for card 3; card 9 adds no row.
        Assert.Equal(3, Sql(folder & "/data.zip", "select * from conMapping").Count)
    End Sub

    ' getzohoId("0") gives the number of TABLE2 rows; chkConf shifts TABLE4's stored Outlook time by TABLE3's offset (seconds) and
    ' answers "False" when that is later than the service's time, "Check" when not, "Nothing" for an id without a TABLE4 row.
    <Fact>
    Public Sub MappingCountAndConflictCheck()
        Dim folder As String = Nothing
        Setup(folder)
        businesscontacts.ModUtils.gsEvdezaUserFolder = folder
        Sql(folder & "/data.zip", "create table TABLE2(AA2 VARCHAR(70),BB2 VARCHAR(70),CC2 VARCHAR(70),DD2 VARCHAR(70),EE2 VARCHAR(70))",
            "create table TABLE3(AA3 INTEGER PRIMARY KEY AUTOINCREMENT , BB3 VARCHAR(70),CC3 VARCHAR(70),DD3 VARCHAR(20))",
            "create table TABLE4(AA4 VARCHAR(70) , BB4 VARCHAR(70) ,CC4 VARCHAR(70),PRIMARY KEY (AA4 , BB4))",
            "insert into TABLE2 values('o1','e1','f','u','OUTLOOK'),('o2','e2','f','u','OUTLOOK'),('o3','e3','f','u','OUTLOOK')",
            "insert into TABLE3 values(1,'','','3600')", "insert into TABLE4 values('o1','e1','2024-01-01 10:00:00')")
        ' TABLE2 holds three rows, so the answer is "3".
        Assert.Equal("3", businesscontacts.ContactsUtil.getzohoId("0"))
        ' "Nothing" comes back as a string, not as a null reference.
        Assert.Equal({"False", "Check", "Nothing"}, {businesscontacts.ContactsUtil.chkConf("o1", "e1", "2024-01-01 10:30:00"),
            businesscontacts.ContactsUtil.chkConf("o1", "e1", "2024-01-01 11:30:00"), businesscontacts.ContactsUtil.chkConf("o9", "e9", "2024-01-01 10:30:00")})
    End Sub

    ''' <summary>
    ''' readlink from libc returns the number of bytes written, or -1 on failure.
    ''' </summary>
    Declare Function readlink Lib "libc" (path As String, buf As Byte(), size As Integer) As Integer

    ' readdata leaves no file handle open on the database it read.
    <Fact>
    Public Sub ReaddataClosesTheDatabase()
        Dim folder As String = Nothing
        Setup(folder)
        ' Three reads, so a handle left open by each call would show up in the check below.
        For i As Integer = 1 To 3
            businesscontacts.database.readdata(folder & "/data.zip", "select * from conMapping")
        Next
        Dim buf(4095) As Byte
        ' Each entry in /proc/self/fd is a link to an open file. readlink does not null-terminate
        ' its output, so only the returned count is decoded; Math.Max turns -1 into an empty
        ' string. Any target under folder is a handle still open on the database.
        Assert.Empty(Directory.GetFiles("/proc/self/fd").Where(Function(fd) Text.Encoding.UTF8.GetString(buf, 0, Math.Max(0, readlink(fd, buf, buf.Length))).StartsWith(folder)))
    End Sub
End Class
