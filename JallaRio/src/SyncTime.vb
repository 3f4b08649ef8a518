''' <summary>
''' Wizard step that asks for a sync choice through two radio buttons and stores it in the shared
''' getsynctime field. The Cancel and Next picture boxes swap background images from img_loc on
''' mouse down, hover and leave, and Cancel's mouse-up ends the application. Next's mouse-up hides
''' the Migration form, shows Modules and records the choice.
''' </summary>
Public Class SyncTime
    Private Sub CancelBtn_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CancelBtn.MouseDown
        Me.CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "cancel-selected.png")
    End Sub

    Private Sub CancelBtn_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.MouseHover
        Me.CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "cancel-hover.png")
    End Sub
    Private Sub CancelBtn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.MouseLeave
        Me.CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "cancel-default.png")
    End Sub

    Private Sub CancelBtn_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CancelBtn.MouseUp
        Me.Close()
        Application.Exit()
    End Sub

    Private Sub PictureBox2_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseDown
        Me.PictureBox2.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "next-selected.png")
    End Sub

    Private Sub PictureBox2_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseHover
        Me.PictureBox2.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "next-hover.png")
    End Sub
    Private Sub PictureBox2_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseLeave
        Me.PictureBox2.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "next-default.png")
    End Sub
    Private Sub PictureBox2_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseUp
        ' Because the Migration handler does not hide its own form, Migration stays open until
        ' this step is passed.
        Migration.Hide()
        Modules.Show()
        ' Any state other than RadioButton1 checked, including neither option checked, gives 1, so
        ' unlike the Migration Next handler this one always advances.
        If (RadioButton1.Checked = True) Then
            getsynctime = 0
        Else
            getsynctime = 1
        End If
    End Sub
End Class
