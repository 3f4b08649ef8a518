' Stand-in for Redemption (RDO), written from the project's callers; not the real Redemption. Profiles come from the Outlook stand-in's store.
Namespace Redemption
    Public Class RedemptionLoader
        Public Shared Function new_RDOSession() As Object
            Return New RDOSession
        End Function
    End Class

    Public Class RDOSession
        Public Property MAPIOBJECT As Object
        ' The one profile of the store (OUTLOOK_STORE); a missing store throws the Outlook stand-in's COMException.
        Public ReadOnly Property Profiles As List(Of String)
            Get
                Return New List(Of String) From {New Microsoft.Office.Interop.Outlook.Application().Session.CurrentProfileName}
            End Get
        End Property
    End Class
End Namespace
