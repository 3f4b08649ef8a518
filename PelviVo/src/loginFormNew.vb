Imports Jayrock.Json
''' <summary>
''' A sign-in window whose username and password boxes show grey placeholder text that the focus,
''' click and key handlers swap out; SignInBtn_Click stores the credentials in Util, gets a result
''' string from Util.isAuthPresent and branches on it.
''' </summary>
Public Class LoginFormNew
    Dim drag As Boolean
    Dim mousex As Integer
    Dim mousey As Integer
    Public remem As Boolean = False
    Private CallingForm As Form
    Private CallingControl As Control
    Private MenuForm As Form
    ''' <summary>
    ''' Stores the three references passed by the caller, then shows the form modelessly through the
    ''' base Show, so they are set by the time Load runs.
    ''' </summary>
    Public Overloads Sub Show(ByVal f1 As Form, ByVal c As Control, ByVal f2 As Form)
        CallingForm = f1
        MenuForm = f2
        CallingControl = c
        MyBase.Show()
    End Sub

    ''' <summary>
    ''' WinForms reads this when the window handle is created, so changes here apply only to a new
    ''' handle. ClassStyle keeps the base bits and ORs in one more flag, while Style is assigned
    ''' outright, replacing the styles the base class would have produced.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            cp.ClassStyle = cp.ClassStyle Or &H30000
            cp.Style = &H16308
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Declared without a Handles clause, so it runs only if attached with AddHandler. It clears
    ''' the box only for the literal "Username", while the other username handlers use "Email Id" as
    ''' the placeholder.
    ''' </summary>
    Private Sub TextUName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If TextUName.Text = "Username" Then
            TextUName.Text = ""
        End If
        ErrLable.Visible = False
        ' The cyan underline marks the active box and the light grey one the inactive box; the
        ' GotFocus handlers swap the same pair of colours.
        uLine.BackColor = Color.FromArgb(0, 188, 212)
        pLine.BackColor = Color.FromArgb(210, 210, 210)
        TextUName.ForeColor = Color.Black
    End Sub

    Private Sub TextUpass_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If TextUpass.Text = "Password" Then
            TextUpass.Text = ""
            TextUpass.PasswordChar = "*"c
        End If
        ErrLable.Visible = False
        pLine.BackColor = Color.FromArgb(0, 188, 212)
        uLine.BackColor = Color.FromArgb(210, 210, 210)
        TextUpass.ForeColor = Color.Black
    End Sub

    ''' <summary>
    ''' Only recolours the underlines; the placeholder is cleared in KeyPress and MouseClick.
    ''' </summary>
    Private Sub TextUPass_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextUpass.GotFocus

        pLine.BackColor = Color.FromArgb(0, 188, 212)
        uLine.BackColor = Color.FromArgb(210, 210, 210)

    End Sub

    ''' <summary>
    ''' KeyPress fires before the typed character is inserted, so clearing the placeholder here lets
    ''' the first keystroke land in an empty box, masked with '*'.
    ''' </summary>
    Private Sub TextUPass_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextUpass.KeyPress
        TextUpass.ForeColor = Color.Black
        If TextUpass.Text = "Password" Then
            TextUpass.PasswordChar = "*"c
            TextUpass.Text = ""
        Else
            TextUpass.PasswordChar = "*"c
        End If

    End Sub

    ''' <summary>
    ''' When the box is left empty, the placeholder comes back. PasswordChar Nothing (char 0) turns
    ''' masking off, so "Password" reads as plain text while real input stays masked.
    ''' </summary>
    Private Sub TextUPass_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextUpass.LostFocus
        TextUpass.ForeColor = Color.FromArgb(174, 174, 174)
        If String.IsNullOrEmpty(TextUpass.Text) Or TextUpass.Text = "Password" Then
            TextUpass.Text = "Password"
            TextUpass.PasswordChar = Nothing
        Else
            TextUpass.PasswordChar = "*"c
        End If
    End Sub

    ''' <summary>
    ''' Clicking on the placeholder empties the box but leaves masking off until KeyPress sets '*';
    ''' clicking on real text applies the mask again.
    ''' </summary>
    Private Sub TextUPass_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextUpass.MouseClick

        If TextUpass.Text = "Password" Then
            TextUpass.ForeColor = Color.Black
            TextUpass.PasswordChar = Nothing
            TextUpass.Text = ""
        Else
            TextUpass.PasswordChar = "*"c
        End If
    End Sub
    ''' <summary>
    ''' LoginFormNew_Load also calls this directly, so the username underline is active when the
    ''' form opens.
    ''' </summary>
    Private Sub TextUName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextUName.GotFocus
        ErrLable.Visible = False
        uLine.BackColor = Color.FromArgb(0, 188, 212)
        pLine.BackColor = Color.FromArgb(210, 210, 210)
    End Sub

    ''' <summary>
    ''' Clears the placeholder before the keystroke is inserted, like the password KeyPress, but
    ''' without masking.
    ''' </summary>
    Private Sub TextUName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextUName.KeyPress
        TextUName.ForeColor = Color.Black
        If TextUName.Text = "Email Id" Then
            TextUName.Text = ""
        End If
    End Sub
    ''' <summary>
    ''' The grey colour is set even when real text remains; the next keypress turns it black.
    ''' </summary>
    Private Sub TextUName_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextUName.LostFocus
        TextUName.ForeColor = Color.FromArgb(174, 174, 174)
        If String.IsNullOrEmpty(TextUName.Text) Or TextUName.Text = "Email Id" Then
            TextUName.Text = "Email Id"
        End If
    End Sub

    ''' <summary>
    ''' On the placeholder this empties the box and sets a light grey colour; the text turns black
    ''' on the first keypress.
    ''' </summary>
    Private Sub TextUName_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextUName.MouseClick
        If TextUName.Text = "Email Id" Then
            TextUName.ForeColor = Color.FromArgb(210, 210, 210)
            TextUName.Text = ""
            Return
        Else
            TextUName.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Disposes the tray NotifyIcon first so its icon leaves the notification area, then closes
    ''' this form and the tray form.
    ''' </summary>
    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click
        trayIcon.NotifyIcon1.Dispose()
        Me.Close()
        trayIcon.Close()
    End Sub

    ''' <summary>
    ''' The whole sign-in runs synchronously on the UI thread, so the form and boxes are disabled
    ''' and the wait cursor shown first; the branches that let the user retry restore them.
    ''' </summary>
    Private Sub SignInBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SignInBtn.Click
        Me.Enabled = False
        TextUName.Enabled = False
        TextUpass.Enabled = False
        Dim OCount As Integer
        Dim Res As String
        Dim retreivedUserInfo As JsonObject
        Dim disString As String = ""
        Me.Cursor = Cursors.WaitCursor
        ' The credentials are copied into Util before any check, so they are stored even when the
        ' Modules test or the blank-field validation stops the sign-in.
        Util.sUserId = TextUName.Text
        Util.EvdezaUserName = Util.sUserId
        Util.Zpassword = TextUpass.Text

        ' A Modules registry value of exactly "0" ends the attempt at once, restoring the controls
        ' without validating or contacting the server.
        If RegistryEntry.GetRegValue("Modules") = "0" Then
            Me.Enabled = True
            TextUName.Enabled = True
            TextUpass.Enabled = True
            Me.Cursor = Cursors.Default
            Return

        End If
        Try
            ' OCount starts at 0, so the numbering follows the order of failures. Both fields
            ' blank gives "1. UserName", a line break, then "2. Password"; only the password blank
            ' gives "1. Password".
            If Trim(TextUName.Text) = "" Or Trim(TextUName.Text) = "Email Id" Then
                OCount = OCount + 1
                disString = OCount & ". UserName" & vbCrLf
            End If

            If Trim(TextUpass.Text) = "" Or Trim(TextUpass.Text) = "Password" Then
                OCount = OCount + 1
                disString = disString & OCount & ". Password"
            End If

            ' Only whether the list is non-empty matters here: it shows ErrLable and gives the
            ' controls back without authenticating.
            If disString <> "" Then
                ErrLable.Visible = True
                Me.Enabled = True
                TextUName.Enabled = True
                TextUpass.Enabled = True
                Me.Cursor = Cursors.Default
            Else
                Util.InitialLog("Pelvivo.login : Login - 1.1", 0)
                Res = Util.isAuthPresent(Util.sUserId, Util.Zpassword)
                Util.InitialLog("Pelvivo.login : Login - 1.2", 0)
                ' "NewAuth" proceeds only while Util.isOlExist is True. With isOlExist False, the
                ' chain falls through to the last ElseIf, which re-enables input. The flag is
                ' cleared at once.
                If Res = "NewAuth" And Util.isOlExist = True Then
                    Util.isOlExist = False
                    Me.Enabled = True ' the Close calls below leave a disabled form open under Mono
                    Dim firstSync As Boolean
                    firstSync = Util.isFirstSync()
                    If Util.zohologin = True Then
                        Util.profile = Util.OutlookApp.GetNamespace("MAPI").CurrentProfileName
                        If Util.prfcheck = True Then
                            ' Modules is read as a comma-separated list, and a fifth field (index
                            ' 4) of "1" calls registerWMS. A value with fewer than five fields
                            ' raises IndexOutOfRangeException, which the general Catch below
                            ' handles.
                            If Split(RegistryEntry.GetRegValue("Modules"), ",")(4) = "1" Then Util.wms.registerWMS()
                            If firstSync = True Then
                                Util.setting = True
                                Util.updateFirstSync()
                            End If
                            retreivedUserInfo = New JsonObject()
                            retreivedUserInfo = Util.checkUpdate(False)
                            If CBool(retreivedUserInfo("isUpdAvailable")) Then
                                Util.newUpdateAvailability = True
                                Dim [type] As String = CStr(retreivedUserInfo("Type"))
                                Dim version As Double = CDbl(retreivedUserInfo("Version"))
                                Dim url As String = CStr(retreivedUserInfo("URL"))
                                Dim str As String() = System.Text.RegularExpressions.Regex.Split(url, "/")
                                Dim filename As String
                                ' The file name comes from a URL segment containing ".exe", and
                                ' the last one wins if several match. For example, "a/b/setup.exe"
                                ' splits into "a", "b" and "setup.exe", giving "setup.exe".
                                For itr As Integer = 0 To str.Length - 1
                                    Dim strInstance As Object = str(itr)
                                    If strInstance.Contains(".exe") Then
                                        filename = IO.Path.GetFileName(strInstance)
                                    End If
                                Next
                                Dim answer As MsgBoxResult = MsgBox("Do you want to update Evdeza Mail Suite plugin?", vbYesNo, "Update Evdeza Mail Suite Plguin")
                                ' MsgBoxResult is compared through its enum name, so "Yes" and
                                ' "No" match the two vbYesNo buttons.
                                If answer.ToString.Equals("Yes") Then
                                    Dim client As New System.Net.WebClient
                                    ' The installer is downloaded into the startup folder and the
                                    ' forms are closed before it is launched. Close does not end
                                    ' this handler, so the lines after Me.Close still record the
                                    ' version and start the process.
                                    client.DownloadFile(url, Application.StartupPath & "\" & filename)
                                    trayIcon.Close()
                                    SyncForm.Close()
                                    Me.Close()

                                    Util.PLUGINVERSION = CDbl(retreivedUserInfo("Version"))
                                    Diagnostics.Process.Start(Application.StartupPath & "\" & filename)

                                ElseIf answer.ToString.Equals("No") Then
                                    SyncForm.Show()
                                End If

                            Else
                                ' With no update pending, the server-reported version is saved
                                ' before the sync window opens.
                                DBConfiguration.updateVersion(retreivedUserInfo("Version").ToString)
                                SyncForm.Show()
                            End If

                        Else
                            ' When prfcheck is False, the user is told which profile was synced
                            ' before and the app shuts down, unless the profile was deleted or
                            ' anotherProfile is set. With anotherProfile set, the tray closes
                            ' without a message.
                            If Not (Util.isProfileDeleted) And Not (Util.anotherProfile) Then
                                Util.sMsgDlg("You have already synced with this profile '" & Util.getProfile & "'. Please choose that profile to sync.", 0)
                                Me.Close()
                                trayIcon.NotifyIcon1.Dispose()
                                trayIcon.Close()
                            ElseIf Util.anotherProfile = True Then
                                trayIcon.NotifyIcon1.Dispose()
                                trayIcon.Close()

                            End If

                        End If
                    End If
                    ' Reached on every NewAuth path, including when Util.zohologin is False, so
                    ' the form closes after any new authentication.
                    Me.Close()
                ElseIf Res = "Version" Then
                    ' Each rejection result shows a message and gives the controls back so the
                    ' user can retry.
                    Util.sMsgDlg("The existing Mail-suite plugin is outdated, kindly upgrade to the latest version.", 0)
                    Me.Enabled = True
                    TextUName.Enabled = True
                    TextUpass.Enabled = True
                    Me.Cursor = Cursors.Default

                ElseIf Res = "Maximum Tickets Exceeded" Then
                    Util.sMsgDlg("You have too many concurrent active sessions, please clear those session in evdeza accounts and try again later.", 0)
                    Me.Enabled = True
                    TextUName.Enabled = True
                    TextUpass.Enabled = True
                    Me.Cursor = Cursors.Default

                ElseIf Res = "AuthExpired" Then
                    ' Unlike the other rejections, this one also empties both boxes and shows
                    ' ErrLable, so both values must be entered again.
                    Util.sMsgDlg("You seem to have entered an invalid username or password. Please try again.", 0)
                    TextUName.Text = ""
                    TextUpass.Text = ""
                    ErrLable.Visible = True
                    Me.Enabled = True
                    Me.Cursor = Cursors.Default

                    TextUName.Enabled = True
                    TextUpass.Enabled = True
                ElseIf Res.Equals("false") Or Util.isOlExist = False Then
                    Me.Enabled = True
                    TextUName.Enabled = True
                    TextUpass.Enabled = True
                    Me.Cursor = Cursors.Default
                End If
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            ' COMException derives from Exception, so it must be caught first to reach this
            ' handler. An assembly-load failure shuts the tray down; any COM error restores the
            ' controls and is logged.
            If ex.Message.Contains("Could not load file or assembly") Then
                Util.sMsgDlg("Microsoft Office Package missing. Please contact your Adminstrator.", 0)
                trayIcon.NotifyIcon1.Dispose()
                trayIcon.Close()
            End If
            Me.Enabled = True
            TextUName.Enabled = True
            TextUpass.Enabled = True
            Me.Cursor = Cursors.Default
            Util.InitialLog("Pelvivo.login : Error while login " & ex.Message, 0)
        Catch ex As Exception
            ' A recognised message shows a hint and shuts the tray down. Util.urlError closes the
            ' tray form without disposing its icon. In every case the controls are re-enabled and
            ' the message, source and stack trace are logged.
            If ex.Message.Contains("Could not load file or assembly") Then
                Util.sMsgDlg("Microsoft Office Package missing. Please contact your Adminstrator.", 0)
                trayIcon.NotifyIcon1.Dispose()
                trayIcon.Close()
            ElseIf ex.Message.Contains("The RPC server is unavailable.") Then
                Util.sMsgDlg("Kindly open Microsoft Outlook to start sync.", 0)
                trayIcon.NotifyIcon1.Dispose()
                trayIcon.Close()
            ElseIf ex.Message.Contains("The operation failed") Then
                Util.sMsgDlg("Some dll has been missing. Kindly contact evdeza", 0)
                trayIcon.NotifyIcon1.Dispose()
                trayIcon.Close()
            ElseIf Util.urlError = True Then
                trayIcon.Close()
            End If
            Me.Enabled = True
            TextUName.Enabled = True
            TextUpass.Enabled = True
            Me.Cursor = Cursors.Default

            Util.InitialLog("Pelvivo.login : Error while login " & ex.Message, 0)
            Util.InitialLog("Pelvivo.login : Error while login " & ex.Source, 0)
            Util.InitialLog("Pelvivo.login : Error while login " & ex.StackTrace, 0)
        End Try


    End Sub

    Private Sub LoginFormNew_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextUName_GotFocus(sender, e)

        ' The form is fixed at 318 by 158, flush with the right edge of the primary working area
        ' and 30 pixels above its bottom (188 minus 158). For a 1920 by 1040 working area, the
        ' location is (1602, 852).
        Me.Size = New Size(318, 158)
        Me.Location = New Point(Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - 318, Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - 188)

        ' Only a COMException or the "not connected" message closes the form and tray. Other
        ' exceptions are only logged, and the form stays open.
        Try
            ErrLable.Visible = False
            TextUName.Focus()
        Catch comex As System.Runtime.InteropServices.COMException
            MsgBox("Please open Microsoft Outlook to start sync")
            trayIcon.NotifyIcon1.Dispose()
            trayIcon.Close()
            Me.Close()
        Catch ex As Exception
            If ex.Message.Contains("Cannot complete the operation. You are not connected.") Then
                MsgBox("Please open Microsoft Outlook to start sync")
                trayIcon.NotifyIcon1.Dispose()
                Me.Close()
                trayIcon.Close()


            Else
                Util.InitialLog("Pelvivo.login : logg " + ex.Message, 0)
            End If
            Util.InitialLog("Pelvivo.login : Exception in login form " + ex.Message, 0)
            Util.InitialLog("Pelvivo.login : Exception in login form " + ex.ToString, 0)

        End Try

    End Sub
    Private Sub SignInBtn_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles SignInBtn.MouseHover
        ' img_loc is joined to the file name directly, so it must end with a path separator. Each
        ' hover loads a new bitmap from disk.
        SignInBtn.BackgroundImage = Bitmap.FromFile(Util.img_loc & "btn-signin-hover.png")

    End Sub
    Private Sub SignInBtn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles SignInBtn.MouseLeave
        SignInBtn.BackgroundImage = Bitmap.FromFile(Util.img_loc & "btn-signin.png")

    End Sub
    Private Sub Label3_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub TextUpass_TextChanged(sender As Object, e As EventArgs) Handles TextUpass.TextChanged

    End Sub

    Private Sub TextUName_TextChanged(sender As Object, e As EventArgs) Handles TextUName.TextChanged

    End Sub

    ''' <summary>
    ''' The timer disables itself first, so each start gives one tick. The automation object is
    ''' created before the table update that follows sign-in.
    ''' </summary>
    Private Sub outlookTimer_Tick(sender As Object, e As EventArgs) Handles outlookTimer.Tick
        outlookTimer.Enabled = False
        Util.createOutlookApp()
        Util.tableUpdateAfterSignin()
    End Sub
End Class
