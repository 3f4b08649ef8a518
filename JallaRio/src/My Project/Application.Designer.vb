Namespace My
    ' Startup form of the wizard: the Welcome Screen.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.JallaRio.Form1
        End Sub
    End Class
End Namespace
