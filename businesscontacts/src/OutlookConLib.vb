''' <summary>
''' Builds comma-terminated "EntryID#Name," strings that identify Outlook folders. getOutlookconFldr
''' reads the default Contacts folder through the shared golApp, stores its name and id in
''' OlFolderName and OlFolderid, and on failure reports through sendError before rethrowing. FindCon
''' walks a Folders collection depth-first with 1-based indexes, writing each folder before its
''' subfolders.
''' </summary>
Module OutlookConLib

    Public Function getOutlookconFldr() As String
        LogTheMessage("EvdezaContacts.contactOutlookLib : getting outlook folder ")
        Dim OlApp As Microsoft.Office.Interop.Outlook.Application
        Try
            Dim Con As Microsoft.Office.Interop.Outlook.MAPIFolder

            OlApp = golApp
            Con = OlApp.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)
            OlFolderName = Con.Name
            OlFolderid = Con.EntryID
            getOutlookconFldr = Con.EntryID & "#" & Con.Name & ","

        Catch ex As Exception
            sendError(ex.ToString(), "Getting Contacts default folder from MS Outlook")
            Throw ex
        End Try
    End Function

    Public Function FindCon(ByVal Fldr As Microsoft.Office.Interop.Outlook.Folders) As String
        Dim s As Short
        Dim myString As String = ""

        For s = 1 To Fldr.Count
            myString = myString & Fldr(s).EntryID & "#" & Fldr(s).Name & ","

            If Fldr(s).Folders.Count > 0 Then
                myString = myString & FindCon(Fldr(s).Folders)
            End If

        Next
        FindCon = myString

    End Function

End Module
