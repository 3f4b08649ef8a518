Public Class CheckOL


    Private Sub CheckOL_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Keeps the form out of view by placing it above the screen's top edge.
        Me.Top = "-1000"
    End Sub
End Class
