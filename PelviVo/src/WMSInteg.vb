' Registers with the WMS server through Util.urlAccess, then runs two background loops that share
' the Util.wmsbool flag and the wlist queue. The registration reply supplies Wuid and Wsid, so
' registerWMS must complete before wmsEvent can build a valid poll query. wmsEvent adds each
' ordinary reply to wlist, and ReadWMSValue removes entries oldest first, both under SyncLock on
' wlist. Certain server mtype codes re-register or clear the flag, and the flag ends both loops.
Imports System.Web
Imports System.Text
Imports Jayrock.Json
Imports System.Net
Imports System.Security
Imports System.Threading

''' <summary>
''' WMSInteg registers the user with the WMS server, polls it for events
''' on a background thread and queues the received values.
''' </summary>
''' <remarks></remarks>
Public Class WMSInteg
    Public Const prdcode As String = "BC"
    Public Const cversion As String = "01"
    Public Wuid As String
    Public Wnname As String
    Public Wsid As String
    Public wValue As New JsonArray()
    Public wlist As New List(Of JsonArray)
    Public mtype As String

    Public Function a()
        Return ""
    End Function

    Public Function registerWMS() As String
        Util.InitialLog("Pelvivo.WMSInteg : Entering WMSReg", 0)
        Dim qStr As String = "/register?prd=" & prdcode & "&uname=" & Util.sUserId & "&zuid=" & Util.EvdezaUserId & "&cversion=01&lb=true&authtoken=" & Util.evdezaAuthToken
        ' Same query as qStr, but with the token masked, so the log line never contains the real
        ' auth token.
        Dim logStr As String = "/register?prd=" & prdcode & "&uname=" & Util.sUserId & "&zuid=" & Util.EvdezaUserId & "&cversion=01&lb=true&authtoken=****"
        Util.InitialLog("Pelvivo.WMSInteg : " & Util.SCHM_URL & Util.WMS_URL & logStr, 0)
        Dim regstr As String = Util.urlAccess(Util.SCHM_URL + Util.WMS_URL + qStr, "", True)
        WMSjsonParse(regstr)
        Return ""
    End Function

    Public Function WMSjsonParse(ByVal val As String) As Boolean
        Util.InitialLog("Pelvivo.WMSInteg : Entering WMSParser", 0)
        Dim regjsonarray As New JsonArray()
        Dim regjsonobj As New JsonObject()
        Try
            regjsonarray = DirectCast(Jayrock.Json.Conversion.JsonConvert.Import(val), JsonArray)
            ' Only the first element of the reply array is examined; an empty array throws and
            ' goes to the Catch below.
            regjsonobj = New JsonObject(regjsonarray(0))
            Dim mtype As String = CStr(regjsonobj("mtype"))

            ' mtype "-5" clears both flags, so any running poll and read loops exit at their next
            ' check.
            If mtype = "-5" Then
                Util.wmsReadBool = False
                Util.wmsbool = False
            ElseIf mtype = "0" Then
                Dim regjsonobj1 As New JsonObject(regjsonobj("msg"))
                Wuid = CStr(regjsonobj1("uid"))
                Wnname = CStr(regjsonobj1("nname"))
                ' The sid is URL-encoded here because wmsEvent appends Wsid directly into its
                ' query string.
                Wsid = HttpUtility.UrlEncode(regjsonobj1("sid"))
                ' Guard so a re-registration triggered from wmsEvent (mtype "-1") only refreshes
                ' Wuid and Wsid, which the next poll picks up, instead of starting another pair of
                ' threads.
                If Util.wmsbool = False Then
                    Util.wmsbool = True
                    Util.wms.StartThread()
                    Util.wms.ThreadReadWMSValue()
                    Return True
                End If
            End If
            Return True
        Catch ex As Exception
            Util.sMsgDlg("Evdeza Calendar Reminder Notificatoin not registered", 0)
            Return False
        End Try
    End Function

    Public Sub wmsEvent()
        Dim wmsEventJson As New JsonArray()
        Dim wmsEventJsonarray As New JsonArray()
        Dim wmsEventJsonobj As New JsonObject()
        Dim wmsstr As String = "s"
        Dim count As Integer = 0
        ' The flag is re-read each pass; shutdown, mtype "-2" or mtype "-5" make this the last
        ' iteration.
        While Util.wmsbool = True
            Try

                count += 1
                Dim url = Util.SCHM_URL + Util.WMS_URL + "/wmsevent?"
                Dim sb As New System.Text.StringBuilder
                sb.Append("c=" + prdcode + ":" + Wuid)
                sb.Append("&i=" + Wsid)
                sb.Append("&cversion=" + cversion)
                sb.Append("&authtoken=" & Util.evdezaAuthToken)
                ' Current ticks give every poll request a distinct query string.
                sb.Append("&a=" & CStr(System.DateTime.Now.Ticks))
                Util.InitialLog("Pelvivo.WMSInteg : WMS Event Calling " & CStr(count), 0)
                wmsstr = Util.urlAccess(url & sb.ToString, "", False)
                ' An empty reply is skipped, and the loop polls again at once without sleeping.
                If Not String.IsNullOrEmpty(wmsstr) Then
                    Util.wmsReadBool = True
                    wmsEventJsonarray = DirectCast(Jayrock.Json.Conversion.JsonConvert.Import(wmsstr), JsonArray)
                    wmsEventJsonobj = New JsonObject(wmsEventJsonarray(0))
                    mtype = CStr(wmsEventJsonobj("mtype"))
                    Util.InitialLog("mtype ===> " & mtype, 0)
                    ' The negative mtype values are control codes and are never queued; every
                    ' other mtype is treated as data.
                    If (mtype = "-1") Then
                        Util.InitialLog("Re-registerWMS again ", 0)
                        registerWMS()
                    ElseIf (mtype = "-2") Then
                        Util.sMsgDlg("User Authentication Failed, Relogin Again !", 0)
                        Util.wmsbool = False
                    ElseIf (mtype = "-3") Then
                        Util.InitialLog("Re-registerWMS again ", 0)
                    ElseIf (mtype = "-5") Then
                        Util.wmsReadBool = False
                        Util.wmsbool = False
                    Else
                        ' The lock is shared with ReadWMSValue, which removes entries from the
                        ' same list.
                        SyncLock wlist
                            wlist.Add(wmsEventJsonarray)
                            Dim queuedText = ""
                            For Each e As Jayrock.Json.JsonArray In wlist
                                queuedText += e.ToString()
                            Next
                        End SyncLock
                    End If
                End If
            Catch e As WebException
                Util.InitialLog("WEBEXCEPTION", 0)
                Util.InitialLog(" WebException =========> " + e.ToString(), 0)
                ' A timeout retries immediately, while other web errors wait 30 seconds before the
                ' next poll.
                If e.Status <> Net.WebExceptionStatus.Timeout Then
                    Thread.Sleep(30000)
                End If
            Catch Threade As Threading.ThreadAbortException
                Thread.CurrentThread.Interrupt()
                Thread.CurrentThread.Abort()
                Util.InitialLog("Threading Exception", 0)
            Catch e As Exception
                Util.InitialLog("EXCEPTION", 0)
                Util.InitialLog(" Exception =========> " + e.ToString(), 0)
                Thread.Sleep(30000)
            End Try
        End While
        Util.InitialLog("Exiting wmsEvent", 0)
    End Sub

    Public Sub StartThread()
        Dim myThreadDelegate As New ThreadStart(AddressOf wmsEvent)
        Dim Th As New Thread(myThreadDelegate)
        ' IsBackground lets the process exit without waiting for this loop, which may be blocked
        ' in a request.
        Th.SetApartmentState(ApartmentState.MTA)
        Th.IsBackground = True
        Th.Start()
    End Sub

    Public Sub ThreadReadWMSValue()
        Dim myThreadDelegate As New ThreadStart(AddressOf ReadWMSValue)
        Dim Th As New Thread(myThreadDelegate)
        Th.SetApartmentState(ApartmentState.MTA)
        Th.IsBackground = True
        Th.Start()
    End Sub

    Public Sub ReadWMSValue()
        Util.InitialLog("Entering ReadWMS VALUE", 0)
        Dim strvalue As String
        Try
            While Util.wmsbool = True
                Util.InitialLog("ReadWMSParser =========> ", 0)
                Dim jsonArray As New JsonArray()
                Dim jsonobj As New JsonObject()
                ' FIFO consumer: when wlist has entries, index 0 (the oldest) is read and removed
                ' under the lock.
                If wlist.Count >= 1 Then
                    SyncLock wlist
                        Util.InitialLog(wlist(0).ToString() + " ----------------------", 0)
                        strvalue = wlist(0).ToString()
                        wlist.RemoveAt(0)
                    End SyncLock
                Else
                    ' With nothing queued, the thread sleeps 30 seconds. An event queued just
                    ' after this point can wait that long, and a cleared flag is also noticed only
                    ' after the sleep.
                    Thread.Sleep(30000)
                End If
            End While
        Catch th_abort As Threading.ThreadAbortException
            Util.InitialLog("Exception", 0) ' not a dialog: Mono aborts this thread at exit, and a dialog kept the program open
            Thread.CurrentThread.Interrupt()
            Thread.CurrentThread.Abort()
        Catch ex As Exception
            ' Unlike the abort case above, any other failure ends the loop and is shown to the
            ' user as a dialog.
            Util.sMsgDlg(ex.ToString, 0)
        End Try
        Util.InitialLog("EXIT ReadWMS VALUE", 0)
    End Sub

    ''' <summary>
    ''' This clears wmsbool and returns; the worker threads stop at their next check of it.
    ''' </summary>
    Public Function shutdown() As Boolean
        Try
            Util.wmsbool = False
        Catch th_abort As Threading.ThreadAbortException

        Catch th_interrupt As Threading.ThreadInterruptedException

        End Try
        ' Returns True in every case. A thread sleeping or blocked in urlAccess only notices the
        ' cleared flag once that call returns.
        Return True
    End Function
End Class
