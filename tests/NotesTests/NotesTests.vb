' Notes sync (issue 9): the job through notestriggerfn as PelviVo's Util.Notes_Sync_Function calls it, against the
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
    Shared Function Both() As String
        Dim ol As String = String.Join(" ", {NotesFolder()}.Concat(NotesFolder().Folders.Cast(Of MAPIFolder)).Select(Function(f) f.Name & ":" & String.Join(",", f.Items.Cast(Of NoteItem).Select(Function(n) n.Body).OrderBy(Function(b) b, StringComparer.Ordinal))))
        SyncLock EvdezaServer.Store.Lock
            Return ol & " | " & String.Join(" ", EvdezaServer.Store.List("notes").OfType(Of JObject).Where(Function(n) CStr(n("uid")) = "10001").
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
End Class
