' The tray program's jobs through its own forms and handlers, and the rules they rest on.
Public Class TrayTests
    Implements IDisposable
    ''' <summary>
    ''' Fixed base name in the temp folder. OutlookStore adds "." plus the profile, and the tests
    ''' point OUTLOOK_STORE at OlStore &amp; ".missing", a file never written, to stand for Outlook
    ''' being closed.
    ''' </summary>
    Shared ReadOnly OlStore As String = Path.Combine(Path.GetTempPath(), "traytests-outlook.json")
    Shared ReadOnly Messages As New List(Of String)  ' texts of the message boxes the code showed; each is closed at once
    ''' <summary>
    ''' Made by the first test's constructor and kept for the whole run. It calls CloseDialogs every
    ''' 300 ms on a thread-pool thread.
    ''' </summary>
    Shared Closer As Threading.Timer
    Const Alice As String = "alice@example.test"

    ''' <summary>
    ''' The program's My.Forms default instances. Once a form has been disposed, reading it again
    ''' (F.SyncForm, F.trayIcon) gives a new form.
    ''' </summary>
    Private Shared ReadOnly Property F As PelviVo.My.MyProject.MyForms
        Get
            Return PelviVo.My.MyProject.Forms
        End Get
    End Property

    ''' <summary>
    ''' xUnit makes a new instance per test, so this setup runs before every test and Dispose after
    ''' it.
    ''' </summary>
    Public Sub New()
        TestServer.Ensure()
        ' Under dotnet test the program's folder (Application.StartupPath) is the test host's: the program's files go there.
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        ' The program's files and every file under images/Images are copied from the build output
        ' to the program folder with the same relative paths. Existing files are left as they are,
        ' so in effect only the first test copies.
        For Each f As String In {"server.txt", "tz.txt", "EvbeVik_Install_Wizard.exe"}.Concat(Directory.GetFiles(Path.Combine(bin, "images", "Images")).Select(Function(x) Path.Combine("images", "Images", Path.GetFileName(x))))
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Application.StartupPath, f)))
            If Not File.Exists(Path.Combine(Application.StartupPath, f)) Then File.Copy(Path.Combine(bin, f), Path.Combine(Application.StartupPath, f))
        Next
        ' Each test starts with an "Outlook" profile store, even if the previous test switched to
        ' another or to the missing one.
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", OutlookStore("Outlook"))
        Environment.CurrentDirectory = Application.StartupPath
        ' The wizard's Modules value. StartWithoutKeyStartsWizard deletes the whole key, and this
        ' recreates it for the next test.
        Registry.CurrentUser.CreateSubKey("Software\PelviVo").SetValue("Modules", "1,1,0,0,0,0")
        ' Removing the data folder makes every sign-in that of a new user, with fresh profile and
        ' user databases.
        If Directory.Exists(Path.Combine(Application.StartupPath, "data")) Then Directory.Delete(Path.Combine(Application.StartupPath, "data"), True)
        ' Tests assert on Messages, so they only see boxes shown since their own start.
        Messages.Clear()
        If Closer Is Nothing Then Closer = New Threading.Timer(AddressOf CloseDialogs, Nothing, 300, 300)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ends the session the test opened so the service's session list does not grow across
        ' tests.
        If PelviVo.Util.evdezaAuthToken <> "" Then PelviVo.SendReq.getLogout()
        ' ToList copies the list first, since disposing a form removes it from OpenForms during
        ' the loop. Disposing every form makes F give fresh instances next test.
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
            frm.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Writes a store file for the given profile and returns its path. Pointing OUTLOOK_STORE at
    ''' another profile's file makes the profile stored at sign-in look deleted from Outlook.
    ''' </summary>
    Shared Function OutlookStore(profile As String) As String
        Dim p As String = OlStore & "." & profile
        File.WriteAllText(p, "{""Profile"":""" & profile & """,""Version"":""16.0.0.0"",""ProductCode"":""{90160000-000F-0000-0000-0000000FF1CE}""}")
        Return p
    End Function

    ''' <summary>
    ''' Runs on a timer thread. The private text field is read there through reflection; recording
    ''' and closing are queued to the form's own thread with BeginInvoke. A box picked up by two
    ''' ticks before its close runs is recorded once, since it is no longer visible the second time.
    ''' </summary>
    Shared Sub CloseDialogs(state As Object)
        Try
            For Each d As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                Dim text As String = CStr(d.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(d))
                d.BeginInvoke(Sub()
                                  If d.Visible Then Messages.Add(text)
                                  d.Close()
                              End Sub)
            Next
        Catch ex As InvalidOperationException  ' the form list changed meanwhile
        End Try
    End Sub

    ''' <summary>
    ''' Calls the control's protected OnClick, so its Click handlers run synchronously on the test
    ''' thread, as for a user click, even when the control is hidden. An exception in a handler
    ''' arrives wrapped in a TargetInvocationException.
    ''' </summary>
    Shared Sub Click(c As Object)
        c.GetType().GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Runs the test thread's message loop until done() is true or the time is up. Worker
    ''' completion events, BeginInvoke calls and form timers run inside DoEvents. Running out of
    ''' time does not fail anything; the caller's next assert decides.
    ''' </summary>
    Shared Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim until As Date = Now.AddSeconds(seconds)
        While Not done() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Shared Function Log() As String
        ' FileShare.ReadWrite lets the log be read while the program has it open for writing.
        ' FileMode.Open throws if nothing has been logged yet.
        Using r As New StreamReader(New FileStream(Path.Combine(Application.StartupPath, "zohoplugin.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd()
        End Using
    End Function

    ' Running processes whose command line names exe (under Mono a program's process name is mono's).
    Shared Function Started(exe As String) As Process()
        ' Matching by a substring of the command line also catches processes that only pass the
        ' name as an argument.
        Return Process.GetProcesses().Where(Function(p) CmdLine(p.Id).Contains(exe)).ToArray()
    End Function

    ' Waits for the downloaded update to be started, ends it and gives its processes.
    Shared Function UpdateSetupStarted() As Process()
        ' Waits up to 20 seconds. The process list is read again afterwards and comes back empty
        ' if nothing started.
        Pump(Function() Started("EvdezaMailSuiteSetup.exe").Any)
        Dim setup = Started("EvdezaMailSuiteSetup.exe")
        For Each p In setup
            p.Kill()
        Next
        Return setup
    End Function

    ''' <summary>
    ''' /proc/&lt;id&gt;/cmdline holds the arguments separated by NUL bytes, which Contains still
    ''' searches through. A process that has ended, or whose file cannot be read, gives "".
    ''' </summary>
    Shared Function CmdLine(id As Integer) As String
        Try
            Return File.ReadAllText("/proc/" & id & "/cmdline")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Shared Function Start() As PelviVo.trayIcon
        ' Showing the tray form runs its start-up; F.trayIcon is then the same form that is
        ' returned.
        F.trayIcon.Show()
        Return F.trayIcon
    End Function

    ' Types into the sign-in window and presses Sign in; the calendar list (SyncForm's Timer2) is left to the calendar tests.
    Shared Function SignIn(user As String, pass As String) As PelviVo.LoginFormNew
        Dim l As PelviVo.LoginFormNew = F.LoginFormNew
        l.Show()
        l.TextUName.Text = user
        l.TextUpass.Text = pass
        ' Sign-in runs inside this call, together with any message box it shows, which Closer
        ' answers.
        Click(l.SignInBtn)
        ' F.SyncForm would make a new form if none were open, so the window is only reached when
        ' sign-in actually opened it.
        If Application.OpenForms.OfType(Of PelviVo.SyncForm).Any Then F.SyncForm.Timer2.Enabled = False
        Return l
    End Function

    <Fact>
    Public Sub StartWithKeyShowsIconAndSignIn()
        Dim t = Start()
        Assert.True(t.NotifyIcon1.Visible)
        ' The tray form is placed above the top of the screen.
        Assert.True(t.Top < 0)
        Assert.True(F.LoginFormNew.Visible)
    End Sub

    <Fact>
    Public Sub StartWithoutKeyStartsWizard()
        Registry.CurrentUser.DeleteSubKeyTree("Software\PelviVo", False)
        Dim t = Start()
        Assert.False(t.NotifyIcon1.Visible)
        Assert.False(Application.OpenForms.OfType(Of PelviVo.LoginFormNew).Any)
        ' Waits up to 10 seconds for the wizard that the constructor copied into the program
        ' folder to be started.
        Pump(Function() Started("EvbeVik_Install_Wizard.exe").Any, 10)
        Dim wizard = Started("EvbeVik_Install_Wizard.exe")
        For Each p In wizard
            p.Kill()
        Next
        ' Exactly one wizard process was started.
        Assert.Single(wizard)
    End Sub

    <Fact>
    Public Sub SignInFlagsEmptyFields()
        Start()
        Dim l = F.LoginFormNew
        ' Pressed with both fields empty.
        Click(l.SignInBtn)
        Assert.True(l.ErrLable.Visible)
        Assert.True(l.Enabled)
    End Sub

    <Fact>
    Public Sub SignInRefusesWrongPassword()
        Start()
        Dim l = SignIn(Alice, "wrong")
        Assert.Contains(Messages, Function(m) m.Contains("invalid username or password"))
        ' After the refusal the form is left ready for another try.
        Assert.True(l.Enabled AndAlso l.TextUName.Enabled AndAlso l.ErrLable.Visible)
        Assert.True(String.IsNullOrEmpty(PelviVo.Util.evdezaAuthToken))
    End Sub

    <Fact>
    Public Sub SignInBuildsDatabasesOpensSyncWindowAndReusesThem()
        Start()
        Dim l = SignIn(Alice, "alice-pass")
        ' A successful sign-in disposes the sign-in window.
        Assert.True(l.IsDisposed)
        Assert.True(File.Exists(Path.Combine(Application.StartupPath, "data", "PrfDetails.zip")))
        ' Alice's uid, 10001, names her user folder.
        Assert.True(File.Exists(Path.Combine(Application.StartupPath, "data", "10001", "data.zip")))
        Assert.True(F.SyncForm.Visible)
        Assert.Contains("NEW USER PRF DB CREATED", Log())
        ' After sign-out, SignIn works on a new sign-in window, because the old one was disposed.
        PelviVo.SendReq.getLogout()
        SignIn(Alice, "alice-pass")
        Assert.True(F.SyncForm.Visible)
        Assert.Contains("EX-CON USER DB MIG-1", Log())           ' the user's data.zip is taken as it is
        Assert.Contains("Pelvivo.SPACEConfig : profile check", Log())  ' the stored profile is looked up through Redemption
    End Sub

    <Fact>
    Public Sub SignInWithOutlookClosedAsksToOpenIt()
        Start()
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", OlStore & ".missing")
        Dim l = SignIn(Alice, "alice-pass")
        Assert.Contains(Messages, Function(m) m.Contains("Please open Microsoft Outlook"))
        Assert.True(l.Enabled)
        Assert.False(Application.OpenForms.OfType(Of PelviVo.SyncForm).Any)
    End Sub

    <Fact>
    Public Sub SettingsTogglesAreStoredPerUserAndShownNextTime()
        Start()
        SignIn(Alice, "alice-pass")
        Dim s = F.SyncForm
        Click(s.setLbl)
        ' Tag holds the toggle's state. It starts on because of the Modules value the constructor
        ' wrote.
        Assert.True(CBool(s.calMDSelect.Tag))
        Click(s.calMDSelect)
        Click(s.conMd)
        ' Turning calendar and contacts off is stored at once, before the window closes.
        Assert.StartsWith("0,0,", PelviVo.RegistryEntry.getModules())
        s.Close()
        ' Closing disposed the window, so this is a new one that has to read the stored settings.
        s = F.SyncForm
        s.Show()
        ' Shown without SignIn, so its Timer2 is stopped here by hand.
        s.Timer2.Enabled = False
        Click(s.setLbl)
        Assert.False(CBool(s.calMDSelect.Tag))
        Assert.False(CBool(s.conMd.Tag))
        Click(s.calMDSelect)
        ' Turning calendar back on changes only the first value.
        Assert.StartsWith("1,0,", PelviVo.RegistryEntry.getModules())
    End Sub

    <Fact>
    Public Sub UpdateTabShowsNoUpdateOrDownloadsAndStartsNewerVersion()
        Start()
        SignIn(Alice, "alice-pass")
        Dim s = F.SyncForm
        Click(s.updateLabel)
        ' With the service's version entry left empty, no update is offered.
        Assert.False(s.updNews.Visible)
        ' The live version object in the service store; edits to it change the service's answer.
        Dim v = EvdezaServer.Store.Obj("version")
        SyncLock EvdezaServer.Store.Lock
            v("version") = "4"
            v("file") = Path.Combine(Application.StartupPath, "EvbeVik_Install_Wizard.exe")  ' a program to start
        End SyncLock
        Click(s.updateLabel)
        ' The label shows the service's version number.
        Assert.Equal("Version 4 available", s.Label13.Text)
        Assert.True(s.updateBtn.Enabled)
        Click(s.updateBtn)
        ' The download is saved as EvdezaMailSuiteSetup.exe in the program folder and started.
        ' Here the downloaded program is the wizard copied by the constructor.
        Dim setup = UpdateSetupStarted()
        ' Empties the version entry again so later tests see no update.
        v.RemoveAll()
        Assert.NotEmpty(setup)
        Assert.True(File.Exists(Path.Combine(Application.StartupPath, "EvdezaMailSuiteSetup.exe")))
        ' The window is disposed once the update is started.
        Assert.True(s.IsDisposed)
    End Sub

    <Fact>
    Public Sub SignOutEndsSessionClosesWindowAndSignInWorksAgain()
        Start()
        SignIn(Alice, "alice-pass")
        Dim token As String = PelviVo.Util.evdezaAuthToken
        Click(F.SyncForm.Signoutbtn)
        ' Signing out removes the session on the service, not just the local token.
        Assert.Null(EvdezaServer.Store.Obj("sessions")(token))
        Assert.False(Application.OpenForms.OfType(Of PelviVo.SyncForm).Any)
        Assert.Equal("", PelviVo.Util.evdezaAuthToken)
        SignIn(Alice, "alice-pass")
        Assert.True(F.SyncForm.Visible)
    End Sub

    <Fact>
    Public Sub ExitFromTrayMenuAndSignInCloseEndTheProgram()
        Dim t = Start()
        Dim l = F.LoginFormNew
        ' Exit from the tray menu ends both the tray form and the sign-in window.
        t.ExitToolStripMenuItem.PerformClick()
        Assert.True(t.IsDisposed AndAlso l.IsDisposed)
        ' The tray form is a new instance, because the old one is disposed.
        t = Start()
        l = F.LoginFormNew
        ' Label1 on the sign-in window ends the program in the same way.
        Click(l.Label1)
        Assert.True(t.IsDisposed AndAlso l.IsDisposed)
    End Sub

    <Fact>
    Public Sub SyncAllRunsMailSendReceiveOnlyWithMailOn()
        Start()
        SignIn(Alice, "alice-pass")
        ' Only the sixth value separates this run, which logs mail send-receive, from the next
        ' run, which logs none.
        PelviVo.Util.updateModules("0,0,0,0,0,1,0,0")
        Click(F.SyncForm.SyncAllbtn)
        Assert.Contains("MAIL MESSAGE - Process Start", Log())
        Assert.Contains("MAIL MESSAGE - Process Ended", Log())
        ' Emptying the log makes the next check see only the second run.
        File.WriteAllText(Path.Combine(Application.StartupPath, "zohoplugin.log"), "")
        PelviVo.Util.updateModules("0,0,0,0,0,0,0,0")
        Click(F.SyncForm.SyncAllbtn)
        Assert.DoesNotContain("MAIL MESSAGE", Log())
        PelviVo.Util.updateModules("0,1,0,0,0,1,0,0")  ' the auto-sync tick runs while calendar or contacts is on
        ' Tick calls the auto-sync handler directly, without waiting for its interval.
        Tick(F.trayIcon, "Timer7")
        Assert.Contains("MAIL MESSAGE - Process Ended", Log())
        ' The contacts worker started by the tick is allowed to finish before the forms are
        ' disposed.
        Pump(Function() Not F.trayIcon.ContactsAutoSyncWorker.IsBusy)
    End Sub

    ''' <summary>
    ''' Calls the trayIcon's private "&lt;timer&gt;_Tick" handler with no sender. The handler runs
    ''' at once on the test thread, and the timer itself is not touched by the call.
    ''' </summary>
    Shared Sub Tick(t As PelviVo.trayIcon, timer As String)
        GetType(PelviVo.trayIcon).GetMethod(timer & "_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(t, {Nothing, EventArgs.Empty})
    End Sub

    ' Auto-sync after the window is closed: Timer7's tick (fired here instead of after 30 minutes) runs the default and the ticked
    ' group calendar and contacts, then Timer1 arms Timer7 again; a second cycle pushes what was added in the group's new folder.
    <Fact>
    Public Sub ClosedWindowAutoSyncRunsCalendarsAndContactsAndArmsNextCycle()
        Dim t = Start()
        SignIn(Alice, "alice-pass")
        Dim s = F.SyncForm
        ' Calendar and contacts on, the two modules auto-sync handles.
        PelviVo.Util.updateModules("1,1,0,0,0,0,0,0")
        ' Fills GrpList as the window's worker would, so that the group's tick box exists.
        s.getAllGroupCalendar()
        Click(s.GrpList.Controls("40001"))                        ' tick "Project Team"
        ' The default calendar of the Outlook session the program signed in with.
        Dim cal = PelviVo.Util.OutlookApp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        AddAppt(cal, "Auto default")
        Dim con As Outlook.ContactItem = PelviVo.Util.OutlookApp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts).Items.Add("IPM.Contact")
        con.FirstName = "Autosync" : con.Save()
        Click(s.Label1)                                           ' close the window
        Assert.False(s.Visible)
        For cycle As Integer = 1 To 2
            ' 1,800,000 ms is 30 minutes. Timer7 is armed both after the window closes and, in the
            ' second cycle, after Timer1's tick.
            Assert.True(t.Timer7.Enabled AndAlso t.Timer7.Interval = 1800000)
            Tick(t, "Timer7")
            ' Both workers are done and Timer1 is enabled, meaning the cycle has finished. Waits
            ' up to 120 seconds.
            Pump(Function() Not t.CalendarAutoSyncWorker.IsBusy AndAlso Not t.ContactsAutoSyncWorker.IsBusy AndAlso t.Timer1.Enabled, 120)
            Assert.True(t.Timer1.Enabled)
            Tick(t, "Timer1")
            ' The first cycle made the group's calendar folder under the default calendar. An
            ' appointment added there only after that must go up in the second cycle.
            If cycle = 1 Then AddAppt(cal.Folders.Cast(Of Outlook.MAPIFolder).First(Function(x) x.Name = "Project Team"), "Auto group")
        Next
        For Each line In {"Auto Sync Started", "CALENDAR AUTO-SYNC : Completed", "CONTACT AUTO-SYNC : Completed", "Auto Sync Ended"}
            Assert.Contains(line, Log())
        Next
        SyncLock EvdezaServer.Store.Lock
            ' The events list's JSON text holds the uploaded iCalendar text, so the summary line
            ' can be found in it.
            Assert.Contains("SUMMARY:Auto default", EvdezaServer.Store.List("events").ToString())
            Assert.Contains("SUMMARY:Auto group", EvdezaServer.Store.List("events").ToString())
            Assert.Contains("FN:Autosync", EvdezaServer.Store.List("contacts").ToString())
        End SyncLock
    End Sub

    ' An appointment made in Outlook after the folder's last sync mark (the last change plus a second).
    Shared Sub AddAppt(f As Outlook.MAPIFolder, subject As String)
        ' The newest modification time in the folder. An empty folder gives Date's default value,
        ' and the wait below then ends at once.
        Dim last As Date = f.Items.Cast(Of Outlook.AppointmentItem).Select(Function(x) x.LastModificationTime).DefaultIfEmpty().Max()
        ' Waits until 2.1 s past that time, up to 10 seconds, so the new appointment is later than
        ' the folder's sync mark.
        Pump(Function() Now > last.AddSeconds(2.1), 10)
        Dim a As Outlook.AppointmentItem = f.Items.Add("IPM.Appointment")
        ' Three days from today at 9:00 for one hour, so it always lies in the future.
        a.Subject = subject : a.Start = Date.Today.AddDays(3).AddHours(9) : a.End = a.Start.AddHours(1) : a.Save()
    End Sub

    <Fact>
    Public Sub NotificationsRegisterAtSignInLogServerEventsAndStopAtSignOut()
        Registry.CurrentUser.CreateSubKey("Software\PelviVo").SetValue("Modules", "1,1,0,0,1,0")  ' the wizard's "Show notification" ticked
        Start()
        SignIn(Alice, "alice-pass")
        ' Waits up to 10 seconds for the notification polling to start after sign-in.
        Pump(Function() Log().Contains("WMS Event Calling"), 10)
        Assert.True(PelviVo.Util.wmsbool)
        Using c As New Net.WebClient()  ' an event made on the server
            ' The service makes an event in Alice's calendar 20001 and then has a notification to
            ' hand out.
            c.UploadString("https://localhost:" & TestServer.Port & "/outlook/api/private/addCalEvent?calid=20001&authtoken=" & PelviVo.Util.evdezaAuthToken,
                           String.Join(vbCrLf, {"BEGIN:VCALENDAR", "BEGIN:VEVENT", "UID:wms-test", "SUMMARY:Lunch", "DTSTART:20270101T120000Z", "DTEND:20270101T130000Z", "END:VEVENT", "END:VCALENDAR"}))
        End Using
        ' An mtype 1 message reaching the log shows that the new event was delivered through
        ' polling.
        Pump(Function() Log().Contains("mtype ===> 1"), 10)
        Assert.Contains("mtype ===> 1", Log())
        Click(F.SyncForm.Signoutbtn)
        ' Sign-out stops the polling; wmsbool going false shows it.
        Pump(Function() Not PelviVo.Util.wmsbool, 10)
        Assert.False(PelviVo.Util.wmsbool)
    End Sub

    <Fact>
    Public Sub GetModulesDefaultsPerProfileAndUpdateModulesStoresPerUser()
        Start()
        ' Makes sure the profile database's tables exist before modules are read.
        PelviVo.database.checkAuthTable()
        PelviVo.Util.EvdezaUserId = "10009"
        PelviVo.Util.profile = "Work"
        ' A user and profile pair with nothing stored gets these defaults.
        Assert.Equal("1,1,1,1,0,1,0,0", PelviVo.RegistryEntry.getModules())
        PelviVo.Util.updateModules("0,1,0,0,1,1,0,0")
        ' The stored value is read back for the same user and profile.
        Assert.Equal("0,1,0,0,1,1,0,0", PelviVo.RegistryEntry.getModules())
        PelviVo.Util.profile = "Home"
        ' Another profile of the same user gets the defaults again, so values are stored per user
        ' and profile.
        Assert.Equal("1,1,1,1,0,1,0,0", PelviVo.RegistryEntry.getModules())
    End Sub

    <Fact>
    Public Sub ProfileCheckStoresNewProfileAndFlagsDeletedOne()
        Start()
        PelviVo.database.checkAuthTable()
        PelviVo.Util.EvdezaUserId = "10001"
        PelviVo.Util.profile = "Outlook"
        PelviVo.Util.OutlookApp = New Microsoft.Office.Interop.Outlook.Application()
        ' The first check stores the profile for this user; the second finds it and passes as
        ' well.
        Assert.True(PelviVo.DBConfiguration.ProfileCheck())
        Assert.True(PelviVo.DBConfiguration.ProfileCheck())
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", OutlookStore("Other"))
        ' Its result is not used; the deleted-profile flag and message are what is checked.
        PelviVo.DBConfiguration.ProfileCheck()
        Assert.True(PelviVo.Util.isProfileDeleted)
        Assert.Contains(Messages, Function(m) m.Contains("deleted the Outlook profile"))
        ' isProfileDeleted is shared program state, so it is reset for later tests.
        PelviVo.Util.isProfileDeleted = False
    End Sub

    <Fact>
    Public Sub SignInRepliesMapToResults()
        Start()
        Assert.Equal("Invalid user", PelviVo.SendReq.getUserDetails(Alice, "wrong"))
        Assert.Equal("10001", PelviVo.SendReq.getUserDetails(Alice, "alice-pass"))
        ' A successful call also sets evdezaAuthToken, which the next line uses.
        Assert.Equal("NewAuth", PelviVo.SendReq.generateAuthToken(Alice, "alice-pass", "false"))
        Assert.True(PelviVo.SendReq.getFldr(PelviVo.Util.evdezaAuthToken))
        Assert.Equal("20001", PelviVo.Util.EvdezaFldrId)
        Assert.True(PelviVo.SendReq.getLogout())
        ' A refused sign-in gives Nothing and shows the message box.
        Assert.Null(PelviVo.SendReq.generateAuthToken(Alice, "wrong", "false"))
        Assert.Contains(Messages, Function(m) m.Contains("invalid username or password"))
    End Sub

    <Fact>
    Public Sub WmsRepliesParse()
        Start()
        Dim w As New PelviVo.WMSInteg
        PelviVo.Util.wmsbool = True  ' polling counts as running: "0" only renews the registration
        ' An mtype "0" reply carries the registration: uid and session id.
        Assert.True(w.WMSjsonParse("[{""mtype"":""0"",""msg"":{""uid"":""10001"",""nname"":""Alice"",""sid"":""a b/c""}}]"))
        Assert.Equal("10001", w.Wuid)
        ' The session id is kept URL-encoded: the space becomes "+" and "/" becomes "%2f".
        Assert.Equal("a+b%2fc", w.Wsid)
        ' mtype -5 is taken as handled (True), but it stops polling.
        Assert.True(w.WMSjsonParse("[{""mtype"":""-5""}]"))
        Assert.False(PelviVo.Util.wmsbool)
        ' A reply that is not JSON fails and shows the "not registered" message.
        Assert.False(w.WMSjsonParse("Session Invalid"))
        Assert.Contains(Messages, Function(m) m.Contains("not registered"))
    End Sub

    ' The database helpers: an older database is brought up to date, once or again; each call runs its
    ' statement once and lets go of the file; a profile is kept to one user.
    Shared Function UserDb(uid As String, ParamArray sql As String()) As String
        ' Unlike the tasks tests' UserDb, nothing is seeded: only the given statements run. Each
        ' goes through the program's own readdata on the database in the user's folder.
        Dim db As String = Path.Combine(Application.StartupPath, "data", uid, "data.zip")
        Directory.CreateDirectory(Path.GetDirectoryName(db))
        For Each q As String In sql
            PelviVo.database.readdata(db, q)
        Next
        Return db
    End Function

    ''' <summary>
    ''' libc's readlink writes the target of a symbolic link into buf without a closing NUL and
    ''' returns its length, or -1 on failure.
    ''' </summary>
    <Runtime.InteropServices.DllImport("libc")>
    Shared Function readlink(path As String, buf As Byte(), size As IntPtr) As IntPtr
    End Function

    ' How many of this process's open files are db.
    Shared Function OpenHandles(db As String) As Integer
        Dim buf(4095) As Byte
        ' Each entry in /proc/self/fd is a link to an open file. Max(0, …) turns a failed readlink
        ' into an empty name, which matches nothing.
        Return Directory.GetFiles("/proc/self/fd").Count(Function(fd) Text.Encoding.UTF8.GetString(buf, 0, Math.Max(0, readlink(fd, buf, New IntPtr(buf.Length)).ToInt32())) = Path.GetFullPath(db))
    End Function

    <Fact>
    Public Sub MigrateTableAddsMissingTablesToTheUsersDatabaseOnEveryRun()
        Start()
        PelviVo.Util.EvdezaUserId = "10007"
        ' An older TABLE7 with five of its columns.
        Dim db = UserDb("10007", "create table TABLE7(AA7,BB7,CC7,DD7,EE7)")
        PelviVo.database.MigrateTable("0")
        ' MigrateTable brought TABLE7 to seven columns in the current user's database.
        Assert.Equal(7, PelviVo.database.columnCount("TABLE7", db))
        Assert.Equal(1, PelviVo.database.isTableExist("TABLE10").Count)
        ' Dropping TABLE10 shows that a later run adds missing tables again.
        PelviVo.database.readdata(db, "drop table TABLE10")
        PelviVo.database.MigrateTable("0")                                     ' TABLE7 has its seven columns now
        Assert.Equal(1, PelviVo.database.isTableExist("TABLE10").Count)
    End Sub

    <Fact>
    Public Sub AlterTablesUpdateTheDatabaseTheyAreGivenAndCanRunAgain()
        Start()
        PelviVo.Util.EvdezaUserId = "10001"
        ' The signed-in user, 10001, already has the full TABLE7 and a one-column TABLE21.
        UserDb("10001", "create table TABLE7(AA7,BB7,CC7,DD7,EE7,FF7,GG7)", "create table TABLE21(AA21)")
        Dim other = UserDb("10007", "create table TABLE7(AA7,BB7,CC7,DD7,EE7)")
        ' Given uid "10007", it must change 10007's database and not that of the signed-in 10001.
        PelviVo.database.AlterTableinUDB("10007")
        Assert.Equal(7, PelviVo.database.columnCount("TABLE7", other))
        ' TABLE21 grows to four columns.
        Assert.Equal(4, PelviVo.database.columnCount("TABLE21", other))
        Dim prf = Path.Combine(Application.StartupPath, "data", "PrfDetails.zip")
        PelviVo.database.readdata(prf, "create table TABLE1(AA1,BB1,CC1)")       ' a one-table profile database
        PelviVo.database.AlterTableinPRFDB()
        ' A second run over the now-current table must work too.
        PelviVo.database.AlterTableinPRFDB()
        ' TABLE1 grows from three to five columns.
        Assert.Equal(5, PelviVo.database.columnCount("TABLE1", prf))
    End Sub

    <Fact>
    Public Sub ExeQueryRunsAStatementOnceAndDatabaseCallsLetGoOfTheFile()
        Start()
        Dim db = UserDb("10007", "create table TABLE9(AA9,BB9)")
        ' With False no result is read, and success comes back as the text "TRUE". The third
        ' argument is the user's folder, not the file.
        Assert.Equal("TRUE", PelviVo.database.exeQuery("insert into TABLE9 values('a','1')", False, Path.GetDirectoryName(db)))
        ' One row: the insert above ran once.
        Assert.Equal(1, PelviVo.database.exeQuery("select * from TABLE9", True, Path.GetDirectoryName(db)).Count)
        Assert.Equal(1, PelviVo.database.readdata(db, "select * from TABLE9").Count)
        ' No file descriptor of this process still points at the database after the three calls.
        Assert.Equal(0, OpenHandles(db))
    End Sub

    <Fact>
    Public Sub ProfileCheckRefusesAnotherUsersProfileAndADeletedOne()
        Start()
        PelviVo.database.checkAuthTable()
        PelviVo.Util.OutlookApp = New Microsoft.Office.Interop.Outlook.Application()
        PelviVo.Util.profile = "Outlook"
        PelviVo.Util.EvdezaUserId = "10001"
        ' The first user to check on this profile becomes its owner.
        Assert.True(PelviVo.DBConfiguration.ProfileCheck())
        PelviVo.Util.EvdezaUserId = "10002"                                    ' another user on the same profile
        Assert.False(PelviVo.DBConfiguration.ProfileCheck())
        ' The flag is taken and reset before the asserts, so a failing assert cannot leave it set
        ' for later tests.
        Dim refused As Boolean = PelviVo.Util.anotherProfile
        PelviVo.Util.anotherProfile = False
        Assert.True(refused AndAlso Not PelviVo.Util.prfcheck)
        Assert.Contains(Messages, Function(m) m.Contains("Another user"))
        PelviVo.Util.EvdezaUserId = "10001"
        ' The owner still passes after the refusal.
        Assert.True(PelviVo.DBConfiguration.ProfileCheck())
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", OutlookStore("Other"))
        Dim result As Boolean = PelviVo.DBConfiguration.ProfileCheck()         ' the stored profile is gone from Outlook
        PelviVo.Util.isProfileDeleted = False
        ' The deleted profile fails, and prfcheck stays false as well.
        Assert.False(result OrElse PelviVo.Util.prfcheck)
    End Sub

    ' Has the service stand-in answer path with f while body runs, then gives it back its own answer (or none).
    Shared Sub Answering(path As String, f As Func(Of EvdezaServer.Request, String), body As Action)
        ' TryGetValue leaves old as Nothing when the path had no handler, and Finally then removes
        ' the route instead of restoring one.
        Dim old As Func(Of EvdezaServer.Request, String) = Nothing
        SyncLock EvdezaServer.Store.Lock
            EvdezaServer.Server.Routes.TryGetValue(path, old)
            EvdezaServer.Server.Routes(path) = f
        End SyncLock
        ' Finally also restores the handler when an assert inside body fails, so later tests do
        ' not get the swapped answer.
        Try
            body()
        Finally
            SyncLock EvdezaServer.Store.Lock
                If old Is Nothing Then EvdezaServer.Server.Routes.Remove(path) Else EvdezaServer.Server.Routes(path) = old
            End SyncLock
        End Try
    End Sub

    ' Quick adds: the event's title reaches the service whole; a refused task or note is no success.
    <Fact>
    Public Sub QuickAddsSendTitleWholeAndReportRefusals()
        Start()
        PelviVo.SendReq.generateAuthToken(Alice, "alice-pass", "false")
        Dim title As String = Nothing
        Answering("/api/private/json/addEvent", Function(r)
                                                    title = r.P("sum")
                                                    Return "{""eventId"":""1""}"
                                                End Function,
                  Sub() Assert.True(PelviVo.SendReq.addEvent("Lunch & learn #2 = fun", Date.Today.AddHours(12), Date.Today.AddHours(13), False)))
        ' "&", "#" and "=" have meaning in a query string; arriving whole shows the title was sent
        ' encoded.
        Assert.Equal("Lunch & learn #2 = fun", title)
        ' A reply holding "error" makes addTaskApi return False.
        Answering("/api/task/addSimpleTask", Function(r) "{""error"":""not added""}", Sub() Assert.False(PelviVo.SendReq.addTaskApi("Call Bob", "01/02/2027", "01/02/2027")))
        Answering("/api/note/addNotes", Function(r) "{""error"":""not added""}", Sub() Assert.False(PelviVo.SendReq.addNotesApi("Buy milk")))
    End Sub

    ' A dead session or an empty reply is no folder lookup; an empty logout reply still signs out.
    <Fact>
    Public Sub FolderLookupRefusesDeadSessionAndEmptyReplyAndLogoutTakesEmptyReply()
        Start()
        ' An unknown token makes the folder lookup fail and shows the expired-session message.
        Assert.False(PelviVo.SendReq.getFldr("no-such-token"))
        Assert.Contains(Messages, Function(m) m.Contains("Session is Expired"))
        PelviVo.SendReq.generateAuthToken(Alice, "alice-pass", "false")
        ' An empty reply also makes the lookup fail.
        Answering("/outlook/api/private/json/allCalendar", Function(r) "", Sub() Assert.False(PelviVo.SendReq.getFldr(PelviVo.Util.evdezaAuthToken)))
        Answering("/outlook/api/private/json/logout", Function(r) "", Sub() PelviVo.SendReq.getLogout())
        ' The token is cleared even though the logout reply was empty.
        Assert.Equal("", PelviVo.Util.evdezaAuthToken)
    End Sub

    ' An error reply reads as "" like a failed connection, and the mail check says no to it instead of throwing.
    <Fact>
    Public Sub ErrorRepliesReadEmptyAndMailCheckSaysNo()
        Start()
        Assert.Equal("", PelviVo.Util.urlAccess("https://localhost:" & TestServer.Port & "/no/such/api?", "a=1&authtoken=x", True))
        Assert.False(PelviVo.Util.properMailcheck())  ' the mail host (z + MAL_URL) is out of reach here
    End Sub

    ' Notifications stop after one dialog when the service keeps refusing the token, and shutdown returns and stops them.
    <Fact>
    Public Sub WmsStopsOnRefusedTokenAndAtShutdown()
        Start()
        Dim w As New PelviVo.WMSInteg
        Dim ended As Boolean
        Answering("/wmsevent", Function(r) "[{""mtype"":""-2""}]", Sub()
                                                                      PelviVo.Util.wmsbool = True
                                                                      ' A background thread does not keep the test process
                                                                      ' alive if polling never ends.
                                                                      Dim poll As New Threading.Thread(AddressOf w.wmsEvent) With {.IsBackground = True}
                                                                      poll.Start()
                                                                      ' True when wmsEvent returns on its own within 10
                                                                      ' seconds.
                                                                      ended = poll.Join(10000)
                                                                      ' If it did not return, clearing the flag and
                                                                      ' waiting 5 seconds more gives it a way to end
                                                                      ' before the asserts.
                                                                      PelviVo.Util.wmsbool = False
                                                                      poll.Join(5000)
                                                                  End Sub)
        Assert.True(ended)
        ' Exactly one refusal message, however many polls were made.
        Assert.Single(Messages.Where(Function(m) m.Contains("User Authentication Failed")))
        PelviVo.Util.wmsbool = True
        Dim returned, sleptAfter As Boolean
        Dim caller As New Threading.Thread(Sub()
                                               Try
                                                   ' shutdown runs on its own thread. The sleep after
                                                   ' it only succeeds if shutdown returned normally and
                                                   ' the thread is still running.
                                                   returned = w.shutdown()
                                                   Threading.Thread.Sleep(1)
                                                   sleptAfter = True
                                               Catch ex As Exception
                                               End Try
                                           End Sub)
        caller.Start()
        caller.Join(5000)
        Assert.True(returned AndAlso sleptAfter)
        ' shutdown cleared wmsbool, which stops polling.
        Assert.False(PelviVo.Util.wmsbool)
    End Sub

    ' A sign-in that cannot go on hands the window back: wizard's Modules value missing, Outlook closing midway, server unreachable.
    <Fact>
    Public Sub SignInThatCannotGoOnLeavesFormUsable()
        Start()
        Dim l = F.LoginFormNew
        ' Usable means the form and both text boxes are enabled and the cursor is back to default.
        Dim usable As Func(Of Boolean) = Function() l.Enabled AndAlso l.TextUName.Enabled AndAlso l.TextUpass.Enabled AndAlso l.Cursor Is Cursors.Default
        ' CreateSubKey opens the existing key. The constructor wrote Modules, so DeleteValue finds
        ' it.
        Registry.CurrentUser.CreateSubKey("Software\PelviVo").DeleteValue("Modules")
        SignIn(Alice, "alice-pass")
        Assert.True(usable())
        ' Restored so the next two attempts get past the modules check.
        Registry.CurrentUser.CreateSubKey("Software\PelviVo").SetValue("Modules", "1,1,0,0,0,0")
        Dim route As String = "/outlook/api/private/json/allCalendar"
        Dim allCal = EvdezaServer.Server.Routes(route)
        EvdezaServer.Server.Routes(route) = Function(r)
                                                Environment.SetEnvironmentVariable("OUTLOOK_STORE", OlStore & ".missing")  ' Outlook closes after the last request
                                                Return allCal(r)
                                            End Function
        Try
            SignIn(Alice, "alice-pass")
        Finally
            EvdezaServer.Server.Routes(route) = allCal
        End Try
        Assert.True(usable())
        ' The Outlook error reached the log together with the sign-in failure.
        Assert.Contains("Error while login The RPC server is unavailable.", Log())
        PelviVo.SendReq.getLogout()
        ' The next sign-in sends its calendar requests to a port with no server.
        PelviVo.Util.CAL_URL = "localhost:1"  ' nothing listens there
        SignIn(Alice, "alice-pass")
        Assert.True(usable())
    End Sub

    ' The update is saved in the program folder, from where it is started, whatever the working directory; a failed download
    ' keeps the window and the button for another try.
    <Fact>
    Public Sub UpdateDownloadsIntoProgramFolderAndFailedDownloadKeepsWindow()
        Start()
        SignIn(Alice, "alice-pass")
        Dim s = F.SyncForm
        Dim saved As String = Path.Combine(Application.StartupPath, "EvdezaMailSuiteSetup.exe")
        ' Deleted first, so its presence at the end shows the second download.
        File.Delete(saved)
        Dim v = EvdezaServer.Store.Obj("version")
        SyncLock EvdezaServer.Store.Lock
            v("version") = "4"
            ' This path does not exist, so the first download fails.
            v("file") = Path.Combine(Application.StartupPath, "missing-update.exe")
        End SyncLock
        Try
            Click(s.updateLabel)
            Click(s.updateBtn)
            ' Waits until the download worker is done and either the window is gone or the button
            ' is back.
            Pump(Function() Not s.updateExe.IsBusy AndAlso (s.IsDisposed OrElse s.updateBtn.Enabled))
            Assert.False(s.IsDisposed)
            ' The update, settings and sync tabs are all usable again after the failure.
            Assert.True(s.updateBtn.Enabled AndAlso s.setLbl.Enabled AndAlso s.syncLbl.Enabled)
            v("file") = Path.Combine(Application.StartupPath, "EvbeVik_Install_Wizard.exe")
            ' With the working directory elsewhere, the download still has to land in the program
            ' folder.
            Environment.CurrentDirectory = Path.GetTempPath()
            Click(s.updateBtn)
            Dim setup = UpdateSetupStarted()
            Assert.NotEmpty(setup)
            Assert.True(File.Exists(saved))
        Finally
            v.RemoveAll()
            Environment.CurrentDirectory = Application.StartupPath
            ' Removes any copy that went to the working directory instead.
            File.Delete(Path.Combine(Path.GetTempPath(), "EvdezaMailSuiteSetup.exe"))
        End Try
    End Sub

    ' The sync window's worker lists the group calendars with controls of the window's own thread, which answer clicks.
    <Fact>
    Public Sub SyncWindowWorkerListsGroupCalendarsOnWindowThread()
        Start()
        SignIn(Alice, "alice-pass")
        Dim s = F.SyncForm
        ' Label7 opens the calendar list, so its controls are shown while the worker fills it.
        Click(s.Label7)                                           ' the calendar list is open while the worker runs
        ' SignIn stopped Timer2; turning it on again starts the window's worker.
        s.Timer2.Enabled = True
        ' Waits up to 60 seconds for Timer2 to stop itself and the worker to finish.
        Pump(Function() Not s.Timer2.Enabled AndAlso Not s.BackgroundWorker2.IsBusy, 60)
        Dim item As Control = s.GrpList.Controls("40001")
        ' The group's control has a handle made on the test thread, which is the window's thread,
        ' so clicks reach it directly.
        Assert.True(item.IsHandleCreated AndAlso Not item.InvokeRequired)
    End Sub

    ' Sync All with the calendar alone, first with no group calendar ticked, then with one: when the worker is done
    ' the window is usable again.
    <Fact>
    Public Sub SyncAllWithCalendarOnlyGivesWindowBack()
        Start()
        SignIn(Alice, "alice-pass")
        Dim s = F.SyncForm
        ' Only the calendar module is on.
        PelviVo.Util.updateModules("1,0,0,0,0,0,0,0")
        s.getAllGroupCalendar()                                   ' as the window's worker does when it opens
        Click(s.syncLbl)
        Click(s.SyncAllbtn)
        ' Waits up to 10 seconds for the sync panel to be enabled again.
        Pump(Function() s.syncPanel.Enabled, 10)
        Assert.True(s.syncPanel.Enabled AndAlso s.setLbl.Enabled)
        Click(s.GrpList.Controls("40001"))                        ' tick "Project Team"
        Click(s.syncLbl)
        Click(s.SyncAllbtn)
        ' The group's status label, found by name anywhere under calLt; Single fails if there is
        ' not exactly one.
        Dim sts As Control = s.calLt.Controls.Find("40001_GRP_sts", True).Single()
        Pump(Function() sts.Text = "Completed" AndAlso Not s.SyncAllBckWorker.IsBusy, 120)
        ' Runs the worker's pending completion events before the final checks.
        Application.DoEvents()
        Assert.Equal("Completed", sts.Text)
        Assert.True(s.syncPanel.Enabled AndAlso s.setLbl.Enabled AndAlso s.setLin.Enabled)
    End Sub

    ' Contacts sync from the window with Outlook closed: asked to open it, then signed out.
    <Fact>
    Public Sub ContactsSyncWithOutlookClosedAsksToOpenItAndSignsOut()
        Start()
        SignIn(Alice, "alice-pass")
        Dim s = F.SyncForm
        Dim token As String = PelviVo.Util.evdezaAuthToken
        ' Outlook counts as closed from here on.
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", OlStore & ".missing")
        ' Label14 starts the contacts sync from the window.
        Click(s.Label14)
        ' Waits up to 30 seconds for the worker to finish and the sign-out to clear the token.
        Pump(Function() Not s.ContactsAutoSyncWorker.IsBusy AndAlso PelviVo.Util.evdezaAuthToken = "", 30)
        Assert.Contains(Messages, Function(m) m.Contains("Kindly open Microsoft Outlook"))
        Assert.Equal("", PelviVo.Util.evdezaAuthToken)
        ' The sign-out also ended the session on the service.
        Assert.Null(EvdezaServer.Store.Obj("sessions")(token))
    End Sub
End Class
