' Stores per-user settings under HKCU\Software\PelviVo and reads module flags for the current
' profile from a zipped SQLite store. AddRegEntry makes sure the key exists through CreateRegEntry
' before writing, all under one lock. GetRegValue reads a value and launches the install wizard
' when the key is absent. getModules looks up the profile's row and inserts a default row the
' first time. GetCalRegValue reads a separate calendar key.
Imports Microsoft.Win32
Imports db = System.Data.SQLite
Imports System.IO.Compression
Imports Jayrock.Json


Module RegistryEntry
    ' Auto-sync writes IsFirstSync from the contacts worker and the UI thread at once; under Mono the
    ' two opens of one key share a handle, and one thread's Close makes the other's SetValue throw.
    Private ReadOnly RegLock As New Object
    Public Function AddRegEntry(ByVal mdul As String, ByVal val As String)
        SyncLock RegLock
            ' CreateSubKey opens the key if it already exists, so calling it on every write keeps
            ' the OpenSubKey below from returning Nothing on first use.
            CreateRegEntry()
            Dim regHome = Registry.CurrentUser.OpenSubKey("Software\PelviVo", True)
            regHome.SetValue(mdul, val)
            regHome.Close()
        End SyncLock
        ' vbNull is the VarType constant, not Nothing, and it is what callers receive.
        Return vbNull
    End Function
    Public Function CreateRegEntry()
        Dim regBase = Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
        regBase.CreateSubKey("PelviVo")
        regBase.Close()
        Return vbNull
    End Function
    Public Function DeleteRegEntry()
        Dim regBase = Registry.CurrentUser.OpenSubKey("Software", True)
        ' With True as the second argument, deleting a key that does not exist throws.
        regBase.DeleteSubKey("PelviVo", True)
        regBase.Close()
        Return vbNull
    End Function
    Public Function GetRegValue(ByVal regKey As String) As String
        ' Three results are possible: "null" when the key is missing (after the wizard starts),
        ' "0" when only the value is missing, or the stored string otherwise.
        Dim regValue As String = "null"
        Try
            Dim regHome = Registry.CurrentUser.OpenSubKey("Software\PelviVo", True)
            If regHome Is Nothing Then
                Process.Start(Util.StPath & "\EvbeVik_Install_Wizard.exe")
                Return regValue
            Else
                regValue = regHome.GetValue(regKey, "0")
                Return regValue
            End If
        Catch ex As Exception
            MsgBox("Registry error")
            MsgBox(ex.StackTrace())
            MsgBox(ex.ToString)
        End Try

    End Function

    Public Function getModules() As String
        Dim rgstrystr As String, sql As String, DT As JsonArray
        Dim dbpath As String = Util.StPath & "\data\PrfDetails.zip"
        Dim flds As Integer
        ' Eight comma-separated flags; this string is both stored and returned when the profile
        ' has no row.
        Dim default_module As String = "1,1,1,1,0,1,0,0"
        sql = "Select * from TABLE1 where BB1='" & Replace(Util.profile, "'", "''") & "'"
        DT = database.readdata(dbpath, sql, True)
        flds = DT.Count
        Try
            If flds > 0 Then
                ' Column index 2 holds the module string, matching the third value written by the
                ' insert below.
                rgstrystr = CType(DT(0), JsonArray)(2)
                Return rgstrystr
            Else

                sql = "insert into TABLE1 values('" & Replace(Util.EvdezaUserId, "'", "''") & "','" & Replace(Util.profile, "'", "''") & "','" & default_module & "','0','')"
                database.readdata(dbpath, sql, False)
                Return default_module
            End If
        Catch exp As Exception
            Call Util.sMsgDlg(exp.Message, 0)
            Call Util.sMsgDlg(exp.StackTrace, 0)
            Call Util.sMsgDlg(exp.Source, 0)
            Return rgstrystr = ""
        End Try

    End Function
    Public Function addUserReg(ByVal chk As Boolean, ByVal uname As String, ByVal pass As String)
        If chk = True Then
            AddRegEntry("UserPath", Util.sGetEvdezaUserFldr())
        Else
            AddRegEntry("UserPath", "")
        End If
        Return ""
    End Function

    Public Function GetCalRegValue(ByVal regKey As String) As String
        Dim regHome = Registry.CurrentUser.OpenSubKey("Software\EvdezaCALENDAR\GE\OutlookEdition", True)
        If regHome Is Nothing Then
            ' "-1" marks a missing calendar key, which separates that case from a missing value
            ' ("0").
            Return "-1"
        Else
            Return regHome.GetValue(regKey, "0")
        End If

    End Function
End Module
