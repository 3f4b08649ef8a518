''' <summary>
''' Moves the form far off-screen to the left as soon as it loads.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Left = -10000

    End Sub
End Class
