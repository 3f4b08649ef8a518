' Stand-in for the Evdeza service's contacts endpoints (maps/server.md); not the real service.
Public Module Contacts
    Public Sub Register()
    End Sub
End Module
