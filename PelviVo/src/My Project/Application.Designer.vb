Namespace My
    ' Startup form of the tray program: the borderless, off-screen form that holds the tray icon.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.PelviVo.trayIcon
        End Sub
    End Class
End Namespace
