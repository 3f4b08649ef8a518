' Notes sync: the job through notestriggerfn as PelviVo's Util.Notes_Sync_Function calls it, against the
' service stand-in.
Public Class NotesTests
    Const Url As String = "https://localhost:8443/notes/SyncoutlookNotes?"

    ' A service request as the client makes it, parameters in the query.
    Shared Function Post(query As String, Optional body As String = "") As String
        Using c As New WebClient
            Return c.UploadString(Url & query, body)
        End Using
    End Function

    Shared Function Ticket(uid As String) As String
        TestServer.Ensure()
        Dim t As String = Guid.NewGuid().ToString("N")
        SyncLock EvdezaServer.Store.Lock
            If EvdezaServer.Store.Find("users", "uid", uid) Is Nothing Then EvdezaServer.Store.List("users").Add(New JObject From {{"email", uid & "@example.test"}, {"uid", uid}})
            EvdezaServer.Store.Obj("sessions")(t) = uid
        End SyncLock
        Return t
    End Function

    Shared Function Vnote(id As String, cateId As String, text As String) As String
        Return "BEGIN:VJOURNAL" & vbCrLf & "BEGIN:VNOTE" & vbCrLf & "NOTEID:" & id & vbCrLf & "DESCRIPTION:" & text & vbCrLf & "CATEGORYID:" & cateId & vbCrLf & "END:VNOTE" & vbCrLf & "END:VJOURNAL"
    End Function

    ' The user folder with the notes tables of PelviVo's database.createTable (same SQL).
    Shared Function NewUserFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "notes-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Using conn As New SQLiteConnection("Data Source=" & Path.Combine(folder, "data.zip") & ";")
            conn.Open()
            For Each sql As String In {"create table TABLE5(AA5 INTEGER PRIMARY KEY AUTOINCREMENT ,BB5 VARCHAR(30), CC5 VARCHAR(30))", "insert into TABLE5 values(2,0,0)",
                    "create table TABLE10(AA10 VARCHAR(70),BB10 VARCHAR(70),CC10 VARCHAR(70),DD10 VARCHAR(10),EE10 VARCHAR(50))", "create table TABLE11(AA11 VARCHAR(70),BB11 VARCHAR(70))",
                    "create table TABLE12(AA12 VARCHAR(70),BB12 VARCHAR(70),CC12 VARCHAR(70),DD12 VARCHAR(70),EE12 VARCHAR(70))",
                    "create table TABLE13(AA13 VARCHAR(70) , BB13 VARCHAR(70) ,CC13 VARCHAR(70),PRIMARY KEY (AA13 , BB13))", "create table TABLE16(AA16 VARCHAR(70), BB16 VARCHAR(70),CC16 VARCHAR(70))"}
                Using cmd As New SQLiteCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return folder
    End Function

    ' One sync as Util.Notes_Sync_Function makes it; a MsgBox on the way fails the test instead of hanging it.
    Shared Sub Sync(t As String, folder As String)
        Dim run = Threading.Tasks.Task.Run(Sub() Call New CyneTra.notesTimeConvertion().notestriggerfn(New Application, t, folder, "https://localhost:8443"))
        Assert.True(run.Wait(60000), "notes sync did not finish (a dialog?)")
    End Sub

    Shared Function NotesFolder() As MAPIFolder
        Return New Application().GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderNotes)
    End Function

    ' Outlook's notes per folder and the service's notes per category, as text.
    Shared Function Both(Optional uid As String = "10001") As String
        Dim ol As String = String.Join(" ", {NotesFolder()}.Concat(NotesFolder().Folders.Cast(Of MAPIFolder)).Select(Function(f) f.Name & ":" & String.Join(",", f.Items.Cast(Of NoteItem).Select(Function(n) n.Body).OrderBy(Function(b) b, StringComparer.Ordinal))))
        SyncLock EvdezaServer.Store.Lock
            Return ol & " | " & String.Join(" ", EvdezaServer.Store.List("notes").OfType(Of JObject).Where(Function(n) CStr(n("uid")) = uid).
                Select(Function(n) CStr(EvdezaServer.Store.Find("noteCategories", "id", CStr(n("cateId")))("name")) & ":" & CStr(n("description"))).OrderBy(Function(s) s, StringComparer.Ordinal))
        End SyncLock
    End Function

    <Fact>
    Public Sub NotesSyncBothWays()
        Dim t As String = Ticket("10001"), folder As String = NewUserFolder()
        Dim store As String = Path.Combine(folder, "outlook.json")
        File.WriteAllText(store, "{""Profile"":""Outlook"",""Folders"":[{""Name"":""Notes"",""Items"":[{""MessageClass"":""IPM.StickyNote"",""Body"":""alpha"",""LastModificationTime"":""2026-01-01T10:00:00""}]," &
            """Folders"":[{""Name"":""Work"",""Items"":[{""MessageClass"":""IPM.StickyNote"",""Body"":""beta, two" & "\r\n" & "lines"",""LastModificationTime"":""2026-01-01T10:00:00""}]}]}]}")
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", store)
        ' Made on the service: a note in the default category and one in a new category Home.
        Dim defId As String = Post("action=getCategories&ticket=" & t).Split("#"c)(0)
        Dim gamma As String = Post("action=addnote&ticket=" & t, Vnote("0", defId, "gamma")).Split("="c)(0)
        Dim delta As String = Post("action=addnote&ticket=" & t, Vnote("0", Post("action=addCate&catname=Home&catzid=0&ticket=" & t), "delta")).Split("="c)(0)

        Sync(t, folder)
        Assert.Equal("Notes:alpha,gamma Work:beta, two" & vbCrLf & "lines Home:delta | Home:delta Work:beta\, two\nlines default:alpha default:gamma", Both())
        Dim before As String = Both()
        Sync(t, folder)
        Assert.Equal(before, Both())

        ' Edits and deletes on both sides; the client keeps its Outlook sync point 2 s past the newest change it saw,
        ' and each sync moves it 2 s further, so the edit comes after that.
        Threading.Thread.Sleep(5000)
        Dim alpha As NoteItem = NotesFolder().Items.Cast(Of NoteItem).First(Function(n) n.Body = "alpha")
        alpha.Body = "alpha2"
        alpha.Save()
        NotesFolder().Folders.Cast(Of MAPIFolder).First(Function(f) f.Name = "Work").Items(1).Delete()
        Post("action=addnote&ticket=" & t, Vnote(gamma, defId, "gamma2"))
        Post("action=delnote&noteId=" & delta & "&ticket=" & t)
        Sync(t, folder)
        Assert.Equal("Notes:alpha2,gamma2 Work: Home: | default:alpha2 default:gamma2", Both())
        before = Both()
        Sync(t, folder)
        Assert.Equal(before, Both())
    End Sub

    ' A user (uid) after an earlier sync: its service categories (name, one note each), mapped in TABLE10 to Outlook folders
    ' that the user has since deleted (they sit in Deleted Items), and the service time of that sync. Returns the ticket.
    Shared Function DeletedFolders(uid As String, folder As String, ParamArray names As String()) As String
        Dim t As String = Ticket(uid)
        Dim store As String = Path.Combine(folder, "outlook.json")
        File.WriteAllText(store, "{""Profile"":""Outlook"",""Folders"":[{""Name"":""Notes""},{""Name"":""Deleted Items"",""Folders"":[" &
            String.Join(",", names.Select(Function(n) "{""Name"":""" & n & """,""EntryID"":""OL-" & n & """}")) & "]}]}")
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", store)
        Using conn As New SQLiteConnection("Data Source=" & Path.Combine(folder, "data.zip") & ";")
            conn.Open()
            For Each n In names
                Dim cat As String = Post("action=addCate&catname=" & n & "&catzid=0&ticket=" & t)
                Post("action=addnote&ticket=" & t, Vnote("0", cat, n.ToLower() & "-note"))
                Call New SQLiteCommand("insert into TABLE10 values('" & n & "','OL-" & n & "','" & cat & "','FALSE','')", conn).ExecuteNonQuery()
            Next
            Call New SQLiteCommand("update TABLE5 set CC5='" & EvdezaServer.Store.Millis() & "' where AA5=2", conn).ExecuteNonQuery()
        End Using
        Return t
    End Function

    ' The folder General, deleted in Outlook, is not deleted on the service unasked: it comes back to Outlook with its note.
    <Fact>
    Public Sub GeneralFolderDeletedInOutlookStaysOnTheService()
        Dim folder As String = NewUserFolder(), t As String = DeletedFolders("10201", folder, "General")
        Sync(t, folder)
        Assert.Equal("Notes: General:general-note | General:general-note", Both("10201"))
    End Sub

    ' Folders deleted in Outlook whose service deletion the user declines come back to Outlook with their notes.
    <Fact>
    Public Sub DeclinedFolderDeletesBringTheirNotesBack()
        Dim folder As String = NewUserFolder(), t As String = DeletedFolders("10202", folder, "Home", "Work")
        Using New DialogAnswer(Windows.Forms.DialogResult.No)
            Sync(t, folder)
        End Using
        Assert.Equal("Notes: Home:home-note Work:work-note | Home:home-note Work:work-note", Both("10202"))
    End Sub

    ' A sync after an unfinished one (longer exchange files left behind), with a folder name holding "&".
    <Fact>
    Public Sub NotesSyncWritesItsFilesAfreshAndKeepsFolderNames()
        Dim t As String = Ticket("10203"), folder As String = NewUserFolder()
        Dim store As String = Path.Combine(folder, "outlook.json")
        File.WriteAllText(store, "{""Profile"":""Outlook"",""Folders"":[{""Name"":""Notes"",""Items"":[{""MessageClass"":""IPM.StickyNote"",""Body"":""rent"",""EntryID"":""OL-rent""}]," &
            """Folders"":[{""Name"":""Bills & Taxes"",""Items"":[{""MessageClass"":""IPM.StickyNote"",""Body"":""taxes""}]}]}]}")
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", store)
        Dim defId As String = Post("action=getCategories&ticket=" & t).Split("#"c)(0)
        Dim pad As String = String.Concat(Enumerable.Repeat("X-PAD:" & New String("x"c, 70) & vbCrLf, 80))
        File.WriteAllText(Path.Combine(folder, "OutlookNotes.ics"), "BEGIN:VJOURNAL" & vbCrLf & pad & "BEGIN:VNOTE" & vbCrLf & "NOTEID:0" & vbCrLf &
            "DESCRIPTION:stale upload" & vbCrLf & "CATEGORYID:0" & vbCrLf & "OUTLOOKID:OL-rent" & vbCrLf & "END:VNOTE" & vbCrLf & "END:VJOURNAL")
        File.WriteAllText(Path.Combine(folder, "EvdezaNotes.ics"), "BEGIN:VJOURNAL" & vbCrLf & pad & Vnote("999999", defId, "stale download").Replace("BEGIN:VJOURNAL" & vbCrLf, ""))
        Sync(t, folder)
        Assert.Equal("Notes:rent Bills & Taxes:taxes | Bills & Taxes:taxes default:rent", Both("10203"))
    End Sub
End Class
