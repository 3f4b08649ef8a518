''' <summary>
''' Wizard step that asks a two-way question through RadioButton1 and RadioButton2 and passes the
''' result on through the shared Util fields. The Cancel and Next picture boxes act as image
''' buttons: mouse down, hover and leave each load a fresh background image from the img_loc folder,
''' so those files must exist at run time. Cancel's mouse-up ends the application, and Next's
''' mouse-up stores the answer and shows the Modules form.
''' </summary>
Public Class Migration

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub CancelBtn_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CancelBtn.MouseDown
        ' Image.FromFile throws FileNotFoundException if the file is missing, so a lost image
        ' asset surfaces as an exception in this handler.
        Me.CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "cancel-selected.png")
    End Sub

    Private Sub CancelBtn_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.MouseHover
        Me.CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "cancel-hover.png")
    End Sub
    Private Sub CancelBtn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.MouseLeave
        Me.CancelBtn.BackgroundImage = System.Drawing.Image.FromFile(img_loc & "cancel-default.png")
    End Sub

    Private Sub CancelBtn_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CancelBtn.MouseUp
        ' Close alone would only dismiss this form; Application.Exit then closes all open forms
        ' and ends the message loop, so cancelling here abandons the whole wizard.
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
    ''' <summary>
    ''' Nothing happens if neither option is checked. Both branches set MigrateBool, so it records
    ''' that the question was answered, while migrationAnswer holds the Yes or No answer.
    ''' </summary>
    Private Sub PictureBox2_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseUp
        If (RadioButton1.Checked = True) Then
            migrationAnswer = True
            MigrateBool = True
            ' Migration stays visible here; the SyncTime Next handler is what hides it.
            Modules.Show()
        ElseIf (RadioButton2.Checked = True) Then
            migrationAnswer = False
            MigrateBool = True
            Modules.Show()
        End If
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click

    End Sub
End Class
