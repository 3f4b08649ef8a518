' A hidden tray form that drives the plugin: at load it moves itself off screen, prepares the
' calendar helper and a fresh log file, and shows the login form when no login is active. Tray
' icon clicks open either the login form or the sync form. Auto sync is a timer chain. Timer7
' starts a round. Calendar groups are synced one at a time by relaunching a BackgroundWorker from
' its completed handler with the next index. Contacts run a two-pass worker. When the round
' finishes, Timer1 is armed, and it re-arms Timer7 for the next round 30 minutes later.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Public Class trayIcon


    Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Long) As Long


    ''' <summary>
    ''' Passed as the owner arguments to LoginFormNew.Show when Timer2 fires.
    ''' </summary>
    Private CallingForm As System.Windows.Forms.Form
    Private CallingControl As System.Windows.Forms.Control

    Dim Selection As String
    ''' <summary>
    ''' Set from the module flags on each Timer7 tick. The calendar completion handler reads
    ''' conAutoSync to decide whether it or the contacts handler arms Timer1.
    ''' </summary>
    Private calAutoSync As Boolean
    Private conAutoSync As Boolean
    ''' <summary>
    ''' Reads the GuidAttribute of the application's assembly and rewrites it in the standard
    ''' hyphenated form. Indexing with (0) throws if the assembly carries no such attribute.
    ''' </summary>
    Public myguid As String = New Guid(CType(My.Application.GetType().Assembly.GetCustomAttributes(GetType(System.Runtime.InteropServices.GuidAttribute), False)(0), System.Runtime.InteropServices.GuidAttribute).Value).ToString()

    ''' <summary>
    ''' gsEvdezaInitialLogFile must be set before the first InitialLog call, because InitialLog
    ''' appends to that path.
    ''' </summary>
    Private Sub trayIcon_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try

            ' The string is converted to -1000, which pushes the form above the screen so only the
            ' tray icon shows.
            Me.Top = "-1000"
            calendarObject = initiateCalendar()
            gsEvdezaInitialLogFile = getIntitalLogFile()

            Call InitialLog("Pelvivo.icon : trayiconloaded")
            setServer()
            ' The literal text "null" in the Modules value means nothing is configured, so the
            ' tray icon is hidden and no login is offered.
            Dim modules = RegistryEntry.GetRegValue("Modules")
            Dim firstsync = ReadRegEntry("IsFirstSync") ' GetRegValue would start the wizard a second time
            Call InitialLog("Pelvivo.icon : first sync " & firstsync)
            If modules = "null" Then
                NotifyIcon1.Visible = False
                Call InitialLog("Pelvivo.icon : upath null")
            Else

                If zohologin = False Then
                    LoginFormNew.Show()

                End If
            End If
        Catch comEx As COMException
            ' Only these two COM messages close the form. Any other COMException, and any other
            ' exception, is swallowed, and load simply stops at the failing step.
            If comEx.Message.Contains("Could not load file or assembly") Then
                sMsgDlg("Microsoft Office Package missing. Please contact your Adminstrator.", MsgBoxStyle.OkOnly)
                NotifyIcon1.Dispose()
                Me.Close()
            ElseIf comEx.Message.Contains("The RPC server is unavailable.") Then
                sMsgDlg("Kindly open Microsoft Outlook to start sync.", MsgBoxStyle.OkOnly)
                NotifyIcon1.Dispose()
                Me.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' StartsWith makes this a case-sensitive prefix match, so "OUT" would also report true for a
    ''' running OUTLOOK.
    ''' </summary>
    Public Function IsProcessRunning(ByVal name As String) As Boolean


        'here we're going to get a list of all running processes on
        'the computer

        For Each clsProcess As Process In Process.GetProcesses()


            'now we're going to see if any of the running processes
            'match the currently running processes. Be sure to not
            'add the .exe to the name you provide, i.e: NOTEPAD,
            'not NOTEPAD.EXE
            If clsProcess.ProcessName.StartsWith(name) Then

                'process found so return true
                Return True
            End If
        Next
        'process not found, return false
        Return False
    End Function

    ''' <summary>
    ''' Returns another process with the same name and the same executable path. It only does so
    ''' when the executing assembly is that executable itself; otherwise, or when no twin is found,
    ''' it returns Nothing.
    ''' </summary>
    Public Function checkInstance() As Process
        Dim currentProcess As Process = Process.GetCurrentProcess
        For Each otherProcess As Process In Process.GetProcessesByName(currentProcess.ProcessName)

            'Ignore the current process
            If otherProcess.Id <> currentProcess.Id And currentProcess.MainModule.FileName = otherProcess.MainModule.FileName Then
                If (System.Reflection.Assembly.GetExecutingAssembly.Location = currentProcess.MainModule.FileName) Then
                    Return otherProcess
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub LoginToolStripMenuItem_MouseDown(sender As Object, e As MouseEventArgs)

        LoginFormNew.ShowDialog()

    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs)

        SendReq.getLogout()
        Me.Dispose()
    End Sub

    Private Sub LoginToolStripMenuItem1_Click(sender As Object, e As EventArgs)



    End Sub

    Private Sub ExitToolStripMenuItem1_Click(sender As Object, e As EventArgs)


        NotifyIcon1.Dispose()
        Me.Close()
    End Sub

    Private Sub ShowToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub LogoutToolStripMenuItem1_Mouseup(sender As Object, e As EventArgs)
        setting = True


    End Sub

    ''' <summary>
    ''' Left click while either worker is busy only shows a message. Otherwise it stops all three
    ''' timers, which pauses the auto-sync schedule, and picks the form by whether an auth token
    ''' exists. On a left click NotifyIcon1_MouseUp also runs.
    ''' </summary>
    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick

        If e.Button = Windows.Forms.MouseButtons.Left Then
            If CalendarAutoSyncWorker.IsBusy Or ContactsAutoSyncWorker.IsBusy Then
                MsgBox("Sync going on please wait")
            Else
                Timer2.Enabled = False
                Timer1.Enabled = False
                Timer7.Enabled = False
                If (String.IsNullOrEmpty(evdezaAuthToken)) Then
                    LoginFormNew.Show()
                Else

                    SyncForm.Show()
                End If
            End If


        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ContextMenuStrip2.Show()
        End If

    End Sub

    ''' <summary>
    ''' Unlike the click handlers, this chooses the form from the zohologin flag and does not check
    ''' whether a sync is running.
    ''' </summary>
    Private Sub NotifyIcon1_MouseUp(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseUp


        If e.Button = Windows.Forms.MouseButtons.Left Then


            ShowSyncOrLogin()

        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then

            ContextMenuStrip2.Show()
        End If

    End Sub

    Sub ShowSyncOrLogin()
        If (zohologin = True) Then
            SyncForm.Show()
        Else
            LoginFormNew.Show()
        End If
    End Sub
    Private Sub LoginToolStripMenuItem1_MouseUp(sender As Object, e As MouseEventArgs)


    End Sub
    ''' <summary>
    ''' Logs out when logged in; otherwise it offers the login form instead.
    ''' </summary>
    Private Sub SignoutToolStripMenuItem_MouseUp(sender As Object, e As MouseEventArgs)

        If (zohologin = True) Then
            SendReq.getLogout()
        Else
            LoginFormNew.Show()
            Dim logoutState = zohologout
        End If


    End Sub


    Private Sub ExitToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click

        ' Referring to a default form instance would create it, so OpenForms is checked first to
        ' close only forms that are actually open.
        If (Application.OpenForms().OfType(Of LoginFormNew).Any) Then
            LoginFormNew.Close()
        End If

        If (Application.OpenForms().OfType(Of SyncForm).Any) Then
            SyncForm.Close()
        End If
        NotifyIcon1.Dispose()
        Me.Close()

    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        'only executes when docked
        Timer2.Enabled = False
        Call InitialLog("Pelvivo.icon : timer enabled ")
        LoginFormNew.Show(CallingForm, CallingControl, Me)


    End Sub

    ''' <summary>
    ''' Appends one "[local time] - message" line, UTF-8 encoded, to gsEvdezaInitialLogFile; Append
    ''' mode creates the file if it is missing. An empty message writes nothing. Any failure,
    ''' including an unset path, jumps to ErrHndlr, which hands the exception to sendError tagged
    ''' "FILE".
    ''' </summary>
    Public Function InitialLog(sLogMsg As String, Optional logInt As Integer = 0)

        Dim MsgObj As Object
        Dim sLogFileMsg As String
        Dim oStream As FileStream
        On Error GoTo ErrHndlr
        ' logInt counts attempts. At 105 a dialog is shown and the count drops to 100, then the
        ' increment makes it 101. For example, 3 becomes 4, and 105 becomes 101.
        If Not logInt = 0 Then
            If logInt = 105 Then
                sMsgDlg("Error while writting Log file for the message" + sLogMsg, MsgBoxStyle.OkOnly)
                logInt = 100
            End If
            logInt = logInt + 1
        Else
        End If
        If sLogMsg = "" Then
            Exit Function
        End If

        sLogFileMsg = "[" & Now.ToLocalTime & "] - " & sLogMsg & vbCrLf
        Dim logBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(sLogFileMsg)

        oStream = File.Open(gsEvdezaInitialLogFile, FileMode.Append)
        oStream.Write(logBytes, 0, logBytes.Length)
        oStream.Close()
        Exit Function

ErrHndlr:
        sendError(Err.GetException(), "FILE")
    End Function


    ''' <summary>
    ''' Both branches call File.Create, which truncates an existing file, so every start begins with
    ''' an empty log at the startup folder path. On an access error the app closes and the function
    ''' returns Nothing. Other errors are swallowed and also leave Nothing.
    ''' </summary>
    Function getIntitalLogFile() As String
        Try
            If File.Exists(Application.StartupPath & "\zohoplugin.log") Then

                File.Create(Application.StartupPath & "\zohoplugin.log", 1024).Close()
                getIntitalLogFile = Application.StartupPath & "\zohoplugin.log"
            Else

                'IF LOG FILE IS NOT PRESENT CREATE A NEW FILE AND APPEND

                File.Create(Application.StartupPath & "\zohoplugin.log", 1024).Close()
                getIntitalLogFile = Application.StartupPath & "\zohoplugin.log"
            End If

        Catch ex As System.UnauthorizedAccessException
            MsgBox("Please run exe as administrator")
            NotifyIcon1.Dispose()
            Me.Close()
            If (Application.OpenForms().OfType(Of LoginFormNew).Any) Then
                LoginFormNew.Close()
            End If
        Catch ex As Exception
        End Try
    End Function

    Private Sub ToolStripMenuItem1_MouseDown(sender As Object, e As MouseEventArgs)


    End Sub


    ''' <summary>
    ''' Runs one auto-sync round and disables itself so the round is not restarted until Timer1
    ''' re-arms it.
    ''' </summary>
    Private Sub Timer7_Tick(sender As Object, e As EventArgs) Handles Timer7.Tick
        Call InitialLog("Pelvivo.icon : --------------------------------------------------------------------------------------------")

        Call InitialLog("Pelvivo.icon :                                     Auto Sync Started                                          ")

        Timer7.Enabled = False
        ' Flags are comma-separated "1"/"0" entries: index 0 calendar, 1 contacts, 2 tasks, 5
        ' mail. At least six entries are needed or indexing throws. For example, "1,0,1,0,0,1"
        ' runs calendar, tasks and mail, but not contacts.
        Dim selectedModules = Split(RegistryEntry.getModules(), ",")
        calAutoSync = selectedModules(0) = "1"
        conAutoSync = selectedModules(1) = "1"

        ' Tasks, notes and mail run only when no worker is busy and calendar or contacts is
        ' selected. Notes run on every such round, whatever its flag.
        If CalendarAutoSyncWorker.IsBusy = False And ContactsAutoSyncWorker.IsBusy = False Then
            If calAutoSync = True Or conAutoSync = True Then

                If (calAutoSync = True) Then
                    Call InitialLog("Pelvivo.icon : ------------------------------------------------------------------------------")

                    Call InitialLog("Pelvivo.icon :                       CALENDAR AUTO-SYNC : Started")
                    Call InitialLog("Pelvivo.icon : ------------------------------------------------------------------------------")

                    Dim otherGrpJSON As Jayrock.Json.JsonObject = New Jayrock.Json.JsonObject()

                    otherGrpJSON = calendarObject.getGroupsInDB()
                    ' A result holding a "STATUS" key is not a group list. Otherwise every key
                    ' becomes an entry of idArr, which the calendar worker walks by index. When
                    ' nothing is collected, idArr keeps its previous contents.
                    If (Not otherGrpJSON.Contains("STATUS")) Then
                        If (otherGrpJSON.Count > 0) Then
                            Dim groupKeys = CType(otherGrpJSON, IDictionary).Keys.GetEnumerator()
                            idArr = New Jayrock.Json.JsonArray()
                            While groupKeys.MoveNext()
                                Dim ind As Object = groupKeys.Current
                                Dim groupValue = otherGrpJSON(ind.ToString())
                                idArr.Put(ind.ToString())

                            End While
                        End If

                    End If
                    ' Starts the group chain at index 0.
                    calendarSyncWorker(0)
                Else

                End If

                If (conAutoSync = True) Then
                    Call InitialLog("Pelvivo.icon : ------------------------------------------------------------------------------")

                    Call InitialLog("Pelvivo.icon :                       CONTACT AUTO-SYNC : Started")
                    Call InitialLog("Pelvivo.icon : ------------------------------------------------------------------------------")
                    contactSyncWorker()

                Else

                End If
                If selectedModules(2) = "1" Then Task_Sync_Function()
                Notes_Sync_Function()
                If selectedModules(5) = "1" Then mailfetch()

            End If
        End If

    End Sub

    ''' <summary>
    ''' e.Argument is the index into idArr. Reaching idArr's length means every group is done, so
    ''' the run is marked cancelled, which the completed handler treats as the end. With three
    ''' groups, indices 0, 1 and 2 sync, and index 3 ends the chain.
    ''' </summary>
    Private Sub CalendarAutoSyncWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles CalendarAutoSyncWorker.DoWork


        Dim bw As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)


        Dim arg = e.Argument
        Dim GrpMessage As String = ""

        If (arg = idArr.Length()) Then
            e.Cancel = True
            Me.CalendarAutoSyncWorker.CancelAsync()
            Return

        End If

            Dim accName As String = idArr.GetValue(arg)
            Dim calSplit() As String = System.Text.RegularExpressions.Regex.Split(accName, "_")


        Dim GroupAvail As Jayrock.Json.JsonObject = calendarObject.GroupCalendarAvailability(accName)
            ' GrpEventSync decides whether the group is synced. Otherwise the other two flags only
            ' choose which missing side is logged.
            If (CBool(GroupAvail("GrpEventSync"))) Then
                Dim eventSync As Jayrock.Json.JsonObject = New Jayrock.Json.JsonObject()
                eventSync = calendarObject.GroupEventSync(accName.ToString())
                If (eventSync("RESULT").ToString.Equals("SUCCESS")) Then
                    Call InitialLog("Pelvivo.icon : Sync completed ")
                Else
                    Call InitialLog("Pelvivo.icon : Sync Failes ")
                End If

            Else
                If (GroupAvail("GrpInOutlook") = False And GroupAvail("GrpInEvdeza") = False) Then
                    Call InitialLog("Pelvivo.icon : Calendar deleted from Outlook and Evdeza ")
                ElseIf (GroupAvail("GrpInOutlook") = False) Then
                    Call InitialLog("Pelvivo.icon : Calendar deleted from Outlook")
                ElseIf (GroupAvail("GrpInEvdeza") = False) Then
                    Call InitialLog("Pelvivo.icon : Calendar not available in Evdeza")
                End If
            End If

        ' The result carries the index, the group name and GrpMessage, which stays empty here. The
        ' completed handler reads only position 0 to compute the next index.
        Dim res As New Jayrock.Json.JsonArray()
        res.Put(arg)
        res.Put(accName)
        res.Put(GrpMessage)
        e.Result = res
        bw.ReportProgress(100)

    End Sub

    ''' <summary>
    ''' The default calendar sync runs synchronously on the calling thread before every worker
    ''' launch, including the final launch that only cancels. With three groups, mainfun therefore
    ''' runs four times.
    ''' </summary>
    Sub calendarSyncWorker(ByVal i As Integer)

        If Not CalendarAutoSyncWorker.IsBusy Then
            Call InitialLog("Pelvivo.icon : ----------------- Default Calendar Sync started --------------------------")
            calendarObject.mainfun()
            Call InitialLog("Pelvivo.icon : ----------------- Default Calendar Sync completed ------------------------")
            CalendarAutoSyncWorker.RunWorkerAsync(i)
        End If

    End Sub

    ''' <summary>
    ''' Always starts with argument 0. The completed handler later relaunches with "1" to finish the
    ''' chain.
    ''' </summary>
    Sub contactSyncWorker()
        If Not ContactsAutoSyncWorker.IsBusy Then

            ContactsAutoSyncWorker.RunWorkerAsync(0)

        End If

    End Sub

    ''' <summary>
    ''' Inside this handler the worker already reports not busy, so calendarSyncWorker can relaunch
    ''' it with the next index.
    ''' </summary>
    Private Sub CalendarAutoSyncWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles CalendarAutoSyncWorker.RunWorkerCompleted
        If (e.Cancelled) Then
            Call InitialLog("Pelvivo.icon :                       CALENDAR AUTO-SYNC : Completed ")
            ' When contacts are part of the round, the contacts completion handler arms Timer1
            ' instead, so the schedule is armed once. Timer1 is set to 18000 ms, which is 18
            ' seconds.
            If (conAutoSync = False) Then
                Timer1.Enabled = True
                Timer1.Interval = 18000
            End If

            Return
        ElseIf e.Error IsNot Nothing Then
            Call InitialLog("Pelvivo.icon :                       CALENDAR AUTO-SYNC : Error " & e.Error.ToString())
            Return
        Else
            Dim res As Jayrock.Json.JsonArray = e.Result
            Dim arg As Integer = res.Item(0) + 1
            calendarSyncWorker(arg)
        End If

    End Sub

    Private Sub ContactsAutoSyncWorker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles ContactsAutoSyncWorker.DoWork


        Dim bw As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)


        Dim contactJSON As New Jayrock.Json.JsonObject()

        ' The second pass, with argument "1", does no work and only cancels, which lets the
        ' completed handler take its Cancelled branch.
        If (e.Argument = "1") Then
            e.Cancel = True
            Me.ContactsAutoSyncWorker.CancelAsync()
            Return

        End If
        Try

            Dim evdezaUserFolderName = sGetEvdezaUserFldr()
            Dim bc As New businesscontacts.MainClass

            createOutlookApp()

            Dim ns As Microsoft.Office.Interop.Outlook.NameSpace = OutlookApp.GetNamespace("MAPI")
            Dim inboxFolder As Microsoft.Office.Interop.Outlook.Folder = ns.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            ' calSync records the outcome: 1 once started, 2 when a stored profile exists and
            ' matches Outlook's current profile and contacts are synced, and 3 when the profiles
            ' differ, in which case the user is logged out.
            calSync = 1
            If Not String.IsNullOrEmpty(getProfile()) And (String.Compare(ns.CurrentProfileName, getProfile()) = 0) Then
                calSync = 2
                contactJSON = bc.businesscontactsync(OutlookApp, evdezaAuthToken, "1", evdezaUserFolderName, SCHM_URL & CON_URL, EvdezaUserId)

            Else
                calSync = 3
                sMsgDlg("You have already synced with " + getProfile() + " profile in outlook. Please select that profile in outlook to do sync", MsgBoxStyle.OkOnly)
                SendReq.getLogout()
            End If
            bw.ReportProgress(100)

        Catch ex As Exception

            If (ex.Message.Contains("The RPC server is unavailable.")) Then


                ' A missing MSG value falls back to "OUTLOOK_CLOSED", so the prompt appears unless
                ' the contact result holds some other message.
                If (String.Equals(If(contactJSON("MSG"), "OUTLOOK_CLOSED").ToString(), "OUTLOOK_CLOSED")) Then
                    MsgBox("Kindly open Microsoft Outlook to start sync.")
                End If
            Else
                Call InitialLog("Pelvivo.icon : some error occured while sync. kindly wait " + ex.Message)
                Call InitialLog("Pelvivo.icon : some error occured while sync. kindly wait " + ex.StackTrace)
                Call InitialLog("Pelvivo.icon : some error occured while sync. kindly wait " + ex.ToString)

            End If

            ' Every failure in the contact pass ends with logout and closePlugin, whatever the
            ' message.
            SendReq.getLogout()
            closePlugin()

        End Try

    End Sub

    ''' <summary>
    ''' A successful first pass relaunches with "1". That pass cancels at once, so the Cancelled
    ''' branch arms Timer1 18 seconds out. An error returns without arming Timer1.
    ''' </summary>
    Private Sub ContactsAutoSyncWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ContactsAutoSyncWorker.RunWorkerCompleted
        If (e.Cancelled) Then

            Call InitialLog("Pelvivo.icon :                       CONTACT AUTO-SYNC : Completed ")
            Timer1.Enabled = True
            Timer1.Interval = 18000
            Return
        ElseIf e.Error IsNot Nothing Then
            Call InitialLog("Pelvivo.icon :                            CONTACT AUTO-SYNC : Error " & e.Error.ToString())
            Return
        End If
        ContactsAutoSyncWorker.RunWorkerAsync("1")

    End Sub

    ''' <summary>
    ''' Behaves like NotifyIcon1_MouseClick, differing only in the busy message text.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Dim syncFormVisible As Boolean
        syncFormVisible = SyncForm.Visible
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If CalendarAutoSyncWorker.IsBusy Or ContactsAutoSyncWorker.IsBusy Then
                MsgBox("Auto-Sync going on please wait")
            Else
                Timer1.Enabled = False
                Timer7.Enabled = False
                Timer2.Enabled = False
                If (String.IsNullOrEmpty(evdezaAuthToken)) Then
                    LoginFormNew.Show()
                Else
                    SyncForm.Show()
                End If
            End If


        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ContextMenuStrip2.Show()
        End If
    End Sub

    ''' <summary>
    ''' Fires 18 seconds after a round completes. It stops itself and arms Timer7 at 1800000 ms,
    ''' which is 1800 seconds or 30 minutes, matching the logged message.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        Call InitialLog("Pelvivo.icon :                                 Auto Sync Ended                                              ")
        Call InitialLog("Pelvivo.icon : -------------------------------------------------------------------------------------------- ")
        Call InitialLog("Pelvivo.icon : Next Sync will starts after 30 minutes")
        Timer1.Enabled = False

        Timer7.Enabled = True
        Timer7.Interval = 1800000
    End Sub
End Class
