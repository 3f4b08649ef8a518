' Test helper shared by the test projects: runs the Evdeza service stand-in in the test process, on a fresh
' copy of its sample data, on the port that PelviVo/src/server.txt names.
Imports System.IO

Public Module TestServer
    Public Const Port As Integer = 8443
    Public DataFile As String
    Private started As Boolean

    Public Sub Ensure()
        If started Then Return
        Dim certDir As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".evdeza-cert")
        Dim stubDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "EvdezaServer")
        If Not File.Exists(Path.Combine(certDir, "server.pfx")) Then
            Process.Start("bash", """" & Path.Combine(stubDir, "start.sh") & """ --cert-only").WaitForExit()
        End If
        DataFile = Path.GetTempFileName()
        File.Copy(Path.Combine(stubDir, "sample-data.json"), DataFile, True)
        EvdezaServer.Server.Start(Port, DataFile, Path.Combine(certDir, "server.pfx"), File.ReadAllText(Path.Combine(certDir, "server.pass")).Trim())
        started = True
    End Sub
End Module
