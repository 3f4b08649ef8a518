' Stand-in for the Evdeza service's notes endpoints (maps/server.md); not the real service.
Public Module Notes
    Public Sub Register()
    End Sub
End Module
