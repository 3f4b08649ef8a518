' Starts an Outlook send/receive on the session's first sync object and tracks whether it is
' running through a shared flag. Initialize_handler has Util create the Outlook application, binds
' that sync object to the WithEvents field so the handlers below receive its events, then starts
' it. SyncStart sets Util.MailProcess to True and SyncEnd sets it back to False, so other code can
' read the flag to tell whether mail sync is in progress. Failures are logged as three lines:
' source, stack trace and message.
Imports Microsoft.Office.Interop
Imports db = System.Data.SQLite
Imports Redemption
Imports System.Security.Cryptography

Public Class OutlookFetch
    Public WithEvents mySync As Outlook.SyncObject
    Public Sub Initialize_handler()
        Util.createOutlookApp()
        Try

            ' SyncObjects is a 1-based Outlook collection, so Item(1) is the first send/receive
            ' group; it is assigned to mySync before Start so the SyncStart event is already wired
            ' when it fires.
            mySync = Util.OutlookApp.Session.SyncObjects.Item(1)
            Call Util.InitialLog("MAIL MESSAGE - " & "Outlook Application created", 0)
            mySync.Start()
        Catch ex As Exception
            Call Util.InitialLog("MAIL MESSAGE ERROR Source while creating Outlook App - " & ex.Source, 0)
            Call Util.InitialLog("MAIL MESSAGE ERROR StackTrace while creating Outlook App - " & ex.StackTrace, 0)
            Call Util.InitialLog("MAIL MESSAGE ERROR Message while creating Outlook App - " & ex.Message, 0)
        End Try
    End Sub

    
    Private Sub mySync_Progress(ByVal State As Outlook.OlSyncState, ByVal Description As String, ByVal Value As Integer, ByVal Max As Integer) Handles mySync.Progress
    End Sub

    Private Sub mySync_SyncEnd() Handles mySync.SyncEnd
        Try
            Util.MailProcess = False
            Call Util.InitialLog("MAIL MESSAGE - Process Ended", 0)
        Catch exp As Exception
            Call Util.InitialLog("MAIL MESSAGE ERROR Source - " & exp.Source, 0)
            Call Util.InitialLog("MAIL MESSAGE ERROR StackTrace - " & exp.StackTrace, 0)
            Call Util.InitialLog("MAIL MESSAGE ERROR Message - " & exp.Message, 0)
        End Try
    End Sub

    Private Sub mySync_SyncStart() Handles mySync.SyncStart
        Try
            Util.MailProcess = True
            Call Util.InitialLog("MAIL MESSAGE - Process Start", 0)
        Catch exp As Exception
            Call Util.InitialLog("MAIL MESSAGE ERROR Source - " & exp.Source, 0)
            Call Util.InitialLog("MAIL MESSAGE ERROR StackTrace - " & exp.StackTrace, 0)
            Call Util.InitialLog("MAIL MESSAGE ERROR Message - " & exp.Message, 0)
        End Try
    End Sub

End Class
