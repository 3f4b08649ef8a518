' Helpers for values under HKEY_CURRENT_USER\Software: writing, creating and deleting use the
' PelviVo subkey, while GetRegValue reads a different subkey. Each returns vbNull, a VariantType
' constant, not a result.
Imports Microsoft.Win32
Module RegistryEntry
    Function AddRegEntry(ByVal valueName As String, ByVal val As String)
        ' Running first makes sure the subkey exists, so OpenSubKey below returns a key instead of
        ' Nothing.
        CreateRegEntry()
        Dim regKey As RegistryKey
        regKey = Registry.CurrentUser.OpenSubKey("Software\PelviVo", True)
        regKey.SetValue(valueName, val)
        regKey.Close()
        Return vbNull
    End Function
    Function CreateRegEntry()
        Dim regKey As RegistryKey
        regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
        regKey.CreateSubKey("PelviVo")
        regKey.Close()
        Return vbNull
    End Function
    Function DeleteRegEntry()
        Dim regKey As RegistryKey
        regKey = Registry.CurrentUser.OpenSubKey("Software", True)
        ' throwOnMissing is True, so this raises an exception when the subkey is absent.
        regKey.DeleteSubKey("PelviVo", True)
        regKey.Close()
        Return vbNull
    End Function
    Function GetRegValue(ByVal valueName As String)
        ' Returns "" if the key is absent, "0" if the value is absent, and "null" if opening
        ' throws.
        Dim path As String = "null"
        Try
            Dim Key As RegistryKey
            Key = Registry.CurrentUser.OpenSubKey("Software\EvdezaCalendar\GE\OutlookEdition", True)
            If (IsNothing(Key)) Then
                path = ""
            Else
                path = Key.GetValue(valueName, "0")
            End If
            Return path
        Catch ex As Exception
            Return path
        End Try

    End Function
End Module
