' Stand-in for the Evdeza service's tasks endpoints (maps/server.md); not the real service.
Public Module Tasks
    Public Sub Register()
    End Sub
End Module
