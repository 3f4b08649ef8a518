' Module-selection form: on load it locks CheckBox1 on when Util.MigrateBool is set and hides
' several controls. The cancel and finish picture boxes swap their background images from
' Util.img_loc on hover, press and leave, and act on mouse-up. Finishing creates the registry
' entry and encodes the six check boxes as a comma-separated flag string. It stores that string
' with sync, calendar, Outlook and migration values from Util, then starts the sync executable
' from Util.StPath and exits. Cancelling exits without writing anything.
Imports Microsoft.Win32

Public Class Modules

    Private Sub Modules_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' When MigrateBool is true, CheckBox1 is forced on and cannot be cleared, so its slot is
        ' always 1 in the saved string.
        If Util.MigrateBool Then
            CheckBox1.Checked = True
            CheckBox1.Enabled = False
        End If
        ' Hidden boxes keep their designer Checked state and are still read when finishing.
        CheckBox3.Hide()
        CheckBox4.Hide()
        Migration.Hide()
        SyncTime.Hide()
        CheckOL.Hide()

    End Sub

    Private Sub CancelBtn_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CancelBtn.MouseDown
        ' Each event loads the image from disk again, so a missing file under img_loc throws here.
        CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(Util.img_loc & "cancel-selected.png")
    End Sub

    Private Sub CancelBtn_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.MouseHover
        CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(Util.img_loc & "cancel-hover.png")
    End Sub

    Private Sub CancelBtn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.MouseLeave
        CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(Util.img_loc & "cancel-default.png")
    End Sub

    Private Sub CancelBtn_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CancelBtn.MouseUp
        ' Nothing is written to the registry on this path.
        Me.Close()
        Application.Exit()
    End Sub

    Private Sub PictureBox2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseDown
        PictureBox2.BackgroundImage = System.Drawing.Image.FromFile(Util.img_loc & "finish-selected.png")
    End Sub

    Private Sub PictureBox2_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseHover
        PictureBox2.BackgroundImage = System.Drawing.Image.FromFile(Util.img_loc & "finish-hover.png")
    End Sub

    Private Sub PictureBox2_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseLeave
        PictureBox2.BackgroundImage = System.Drawing.Image.FromFile(Util.img_loc & "finish-default.png")
    End Sub

    Private Sub PictureBox2_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseUp
        ' This runs before the selection check, so it happens even when the message box is shown
        ' instead.
        RegistryEntry.CreateRegEntry()
        ' CheckBox1 to CheckBox5 map to slots 0 to 4 and CheckBox6 to slot 5; unchecked slots stay
        ' at the Integer default of 0.
        Dim idx(5) As Integer
        Dim Modulesstring As String
        Dim checked As Boolean = False
        ReDim idx(5)

        If CheckBox6.Checked = True Then
            idx(5) = 1
            checked = True
        End If

        If CheckBox1.Checked = True Then
            idx(0) = 1
            checked = True
        End If
        If CheckBox2.Checked = True Then
            idx(1) = 1
            checked = True
        End If
        If CheckBox3.Checked = True Then
            idx(2) = 1
            checked = True
        End If

        If CheckBox4.Checked = True Then
            idx(3) = 1
            checked = True
        End If
        ' This sets its slot but not the checked flag, so selecting only CheckBox5 still leads to
        ' the prompt.
        If CheckBox5.Checked = True Then
            idx(4) = 1
        End If

        If checked = True Then
            ' Example: with CheckBox1 and CheckBox6 checked, the string is "1,0,0,0,0,1".
            Modulesstring = idx(0) & "," & idx(1) & "," & idx(2) & "," & idx(3) & "," & idx(4) & "," & idx(5)
            RegistryEntry.AddRegEntry("Modules", Modulesstring)
            ' Each value is stored as the text form produced by CStr.
            RegistryEntry.AddRegEntry("SyncTime", CStr(Util.getsynctime))
            RegistryEntry.AddRegEntry("EvdezaCalendar", CStr(Util.evdezaCalendar))
            RegistryEntry.AddRegEntry("Outlook", CStr(Util.outlookInstalled))
            RegistryEntry.AddRegEntry("Migration", CStr(Util.migrationAnswer))

            Me.Close()
            Process.Start(IO.Path.Combine(Util.StPath, "Evdeza_Mail_Suite_Sync.exe")) ' a backslash path gives Mono the wrong folder to load its libraries from
            Application.Exit()
        Else
            MsgBox("Please Select Atleast One Module")
        End If
    End Sub

    Private Sub PictureBox2_Click(sender As Object, e As EventArgs) Handles PictureBox2.Click

    End Sub

    Private Sub CheckBox5_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox5.CheckedChanged
    End Sub

    Private Sub CheckBox6_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox6.CheckedChanged
    End Sub
    End Class
