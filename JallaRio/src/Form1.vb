Public Class Form1
    Function checkOlExists() As Boolean
        outlookInstalled = IsOutlookInstalled()

        Return outlookInstalled
    End Function

    ''' <summary>
    ''' On Error Resume Next leaves outlookApp as Nothing when CreateObject fails, so a machine without
    ''' Outlook returns False.
    ''' </summary>
    Function IsOutlookInstalled() As Boolean
        On Error Resume Next


        Dim outlookApp = CreateObject("Outlook.Application")
        Return outlookApp Is Nothing = False
    End Function

    Private Sub PictureBox2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseDown

        ' Images load from img_loc on every mouse event, so next.jpg and cancel.jpg must exist in
        ' that folder.
        PictureBox2.BackgroundImage = Image.FromFile(img_loc + "next.jpg")
        Label2.Visible = True
    End Sub

    Private Sub PictureBox2_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseHover
        PictureBox2.BackgroundImage = Image.FromFile(img_loc + "next.jpg")
    End Sub

    Private Sub PictureBox2_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseLeave
        PictureBox2.BackgroundImage = Image.FromFile(img_loc + "next.jpg")
    End Sub

    Private Sub PictureBox2_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseUp
        ' Shows the wait notice and hides the welcome lines before the Outlook check runs.
        Label4.Visible = True
        Label5.Visible = True
        Label6.Visible = True
        PictureBox3.Visible = True
        Label1.Visible = False
        Label3.Visible = False

        If (checkOlExists()) Then
            moduleshow()
        Else
            moduleshow()
        End If
        Me.Hide()

    End Sub

    Sub moduleshow()
        Modules.Show()
        SyncTime.Hide()
        CheckOL.Hide()
    End Sub

    Private Sub CancelBtn_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CancelBtn.MouseDown
        CancelBtn.BackgroundImage = Image.FromFile(img_loc + "cancel.jpg")
    End Sub

    Private Sub CancelBtn_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.MouseHover
        CancelBtn.BackgroundImage = Image.FromFile(img_loc + "cancel.jpg")
    End Sub

    Private Sub CancelBtn_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.MouseLeave
        CancelBtn.BackgroundImage = Image.FromFile(img_loc + "cancel.jpg")
    End Sub

    Private Sub CancelBtn_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CancelBtn.MouseUp
        ' Application.Exit also closes the other open wizard forms, ending the program.
        Me.Close()
        Application.Exit()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim syncProcesses() As System.Diagnostics.Process
        ' Only the first matching process is killed; an empty array means none is running and
        ' nothing happens.
        syncProcesses = System.Diagnostics.Process.GetProcessesByName("Evdeza_Mail_Suite_Sync")
        If syncProcesses.Length > 0 Then
            syncProcesses(0).Kill()
        End If
    End Sub

End Class
