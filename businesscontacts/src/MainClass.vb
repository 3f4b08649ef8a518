' Starts a contact sync run against an Outlook instance. businesscontactsync prepares the user
' folder, fills the module-level settings that the request and database helpers read, and then
' runs DoProcess. userProfile ties a sync user to one Outlook profile and reads golApp, so
' businesscontactsync must run first.
Imports Jayrock.Json
Public Class MainClass
    Public Function businesscontactsync(ByVal app As Microsoft.Office.Interop.Outlook.Application, ByVal ticketid As String, ByVal win As Int16, ByVal EvdezaUserFolder As String, ByVal URL As String, ByVal zohouserid As String) As JsonObject
        Dim resp As JsonObject
        resp = New JsonObject()

        golApp = app

        Try
            ' Both image folders are created only when missing, so repeated runs reuse them.
            If Not System.IO.Directory.Exists(EvdezaUserFolder & "\OutlookContactImages") Then
                System.IO.Directory.CreateDirectory(EvdezaUserFolder & "\OutlookContactImages")
            End If
            If Not System.IO.Directory.Exists(EvdezaUserFolder & "\EvdezaContactImages") Then
                System.IO.Directory.CreateDirectory(EvdezaUserFolder & "\EvdezaContactImages")
            End If

            ' Every request helper in HttpReq reads CON_URL and gEvdezaTicketId1, so both are
            ' set before DoProcess runs.
            CON_URL = URL

            bGetRegUserPath = EvdezaUserFolder

            gsEvdezaUserFolder = EvdezaUserFolder
            cleanupFiles(gsEvdezaUserFolder)

            ' The log file path is set before the first LogTheMessage call below.
            gsEvdezaUserLogFile = sGetLogFile()

            gEvdezaTicketId1 = ticketid
            gEvdezaTicketId = ticketid
            EvdezaUserId = zohouserid

            LogTheMessage("EvdezaContacts.Main : Getting Outlook Fldr", 0)
            olcontactFldr = OutlookConLib.getOutlookconFldr()

            winningvalue = win
            resp = DoProcess()

        Catch ex As Exception
            ' A message naming the unavailable RPC server is reported as OUTLOOK_CLOSED and any
            ' other as OUTLOOK_ERROR; the exception is then rethrown.
            resp.Put("MSG", If(ex.Message.Contains("The RPC server is unavailable."), "OUTLOOK_CLOSED", "OUTLOOK_ERROR"))
            Throw ex
        End Try

        Return resp
    End Function

    ''' <summary>
    ''' Looks up the profile stored for this user in TABLE20. With no row, the current profile is
    ''' inserted; otherwise the stored one goes to ModUtils.Profile, with a warning if it differs
    ''' case-sensitively from the current one. Quotes are doubled to fit SQL literals, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function userProfile(ByVal EvdezaUserFolder As String, ByVal EvdezaUserId As String) As Object

        Dim datazip As String = EvdezaUserFolder & EVDEZA_USER_DATA
        Dim query As String = "select BB20 from TABLE20 where AA20='" + Replace(EvdezaUserId, "'", "''") + "'"
        Dim rsArray As JsonArray = DirectCast(database.readdata(datazip, query, True), JsonArray)
        Dim rowcount As Integer = rsArray.Count
        Dim Profile As String = golApp.GetNamespace("MAPI").CurrentProfileName
        If rowcount = 0 Then
            query = "insert into TABLE20 values('" + Replace(EvdezaUserId, "'", "''") + "','" + Replace(Profile, "'", "''") + "')"
            database.readdata(datazip, query, True)
        Else
            ModUtils.Profile = DirectCast(rsArray(0), JsonArray)(0).ToString()
            If String.Compare(ModUtils.Profile, Profile) <> 0 Then
                sMsgDlg("You have chosen wrong profile.You have already synched with '" + ModUtils.Profile + "'", 0)
            End If
        End If
    End Function

End Class
