' Stand-in for the Evdeza service's wms endpoints (maps/server.md); not the real service.
Public Module Wms
    Public Sub Register()
    End Sub
End Module
