Imports System
Imports System.IO
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Xml.XPath

Imports System.Web
Imports System.Windows.Forms
Imports Microsoft.Office.Interop

Public Module DBConfiguration

    ''' <summary>
    ''' Exceptions from any branch or from ProfileCheck are rethrown to the caller, so a failure
    ''' here stops the startup sequence that called it.
    ''' </summary>
    Public Function DBMainFunction()
        Try
            Call InitialLog("Pelvivo.SPACEConfig : starting db config", 0)
            Dim isPrf As Boolean = isPRFdbpresent()
            Call InitialLog("Pelvivo.SPACEConfig : is prf db present " & isPrf, 0)
            Dim userDbpath As String
            If isPrf Then
                Dim count As Integer = database.tableCount(Application.StartupPath & "\data\PrfDetails.zip")

                ' Only a table count of exactly four or exactly one does work here; any other
                ' count skips straight to ProfileCheck.
                If count = 4 Then
                    ' The Boolean from checkPluginVersion is not used; only its query runs.
                    If isMember() Then
                        Call InitialLog("Pelvivo.SPACEConfig : DB initiation sucess", 0)
                        checkPluginVersion()
                    End If


                    ' True only when the user's data.zip exists and holds exactly 24 tables;
                    ' AlterTableinUDB gets an empty string here rather than a user id.
                    If isUserDBCreated() Then
                        Call InitialLog("Pelvivo.SPACEConfig : EX-CON USER DB MIG-1", 0)
                        database.AlterTableinUDB("")

                    Else


                        ' String.Compare is case-sensitive, so only the exact text "True" selects
                        ' migration. A stored path longer than two characters is migrated; a
                        ' shorter or empty one falls back to creating fresh tables.
                        If String.Compare(RegistryEntry.GetRegValue("Migration"), "True") = 0 Then
                            userDbpath = RegistryEntry.GetCalRegValue("userdatapath")
                            If userDbpath.Length > 2 Then
                                Call InitialLog("Pelvivo.SPACEConfig : MIGRATE OLD USERDB", 0)
                                database.MigrateTable(userDbpath)
                            Else
                                Call InitialLog("Pelvivo.SPACEConfig : NEW USER PRF DB CREATED ", 0)
                                database.createTable()
                            End If
                        Else
                            Call InitialLog("Pelvivo.SPACEConfig : NEW USER PRF DB CREATED ", 0)
                            database.createTable()
                        End If
                    End If
                ElseIf count = 1 Then
                    Dim enqueryStr As String = "select AA1 from TABLE1;"
                    database.AlterTableinPRFDB()
                    Dim dataAttay As JsonArray = database.readdata(Application.StartupPath & "\data\PrfDetails.zip", enqueryStr, True)
                    If dataAttay.Count > 0 Then
                        For i As Integer = 0 To dataAttay.Count - 1
                            Dim row As JsonArray = dataAttay(i)
                            Call InitialLog("Pelvivo.SPACEConfig : EX-USER DB UPDATION", 0)
                            database.AlterTableinUDB(row(0).ToString())
                        Next
                    End If
                End If

            Else
                ' Without a profile database, migration runs only when the stored path is longer
                ' than two characters; otherwise nothing is created on this path.
                If String.Compare(RegistryEntry.GetRegValue("Migration"), "True") = 0 Then
                    userDbpath = RegistryEntry.GetCalRegValue("userdatapath")
                    If userDbpath.Length > 2 Then
                        Call InitialLog("Pelvivo.SPACEConfig : OL-2007 USERDB MIG", 0)
                        database.MigrateTable(userDbpath)
                    End If

                Else
                    ' Existence is checked under StartupPath\data\<user id>, while the new file is
                    ' created under gsEvdezaUserFolder.
                    If Not System.IO.File.Exists(Application.StartupPath & "\data\" & EvdezaUserId & "\data.zip") Then
                        ' File.Create returns an open stream; Close releases that handle before
                        ' createTable runs.
                        System.IO.File.Create(gsEvdezaUserFolder & "\data.zip", 1024).Close()
                        Call InitialLog("Pelvivo.SPACEConfig : NEW USER DB CREATION", 0)
                        database.createTable()
                    Else
                        Call InitialLog("Pelvivo.SPACEConfig : EX-CON USER DB MIG-2", 0)
                        database.AlterTableinUDB("")
                    End If
                End If

            End If
            ' Runs after whichever branch completed, binding the user to the current Outlook
            ' profile.
            ProfileCheck()
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns prfcheck only when the method reaches its end. The deleted-profile and
    ''' profile-in-use paths leave through Exit Try, so the function keeps its default False. Errors
    ''' are logged and rethrown.
    ''' </summary>
    Public Function ProfileCheck() As Boolean
        Dim queryStr As String
        Dim profileName As String
        Dim storedPrfName As String

        ' Written as the third column of a new TABLE1 row, as a single comma-separated text value
        ' with eight flags.
        Dim enableSyncItems As String = "1,1,1,1,0,1,0,0"
        Dim profilepath As String = StPath & "\data\PrfDetails.zip"
        Call InitialLog("Pelvivo.SPACEConfig : profile calling ", 0)
        Try
            'To get the Profile name of the EvdezaUserID from the MultiProfile table
            Dim dataArray As JsonArray
            ' TrimEnd with an empty character array removes trailing white space from the user id
            ' before matching column AA1.
            queryStr = "Select * from TABLE1 where AA1='" & SqlValue(EvdezaUserId.TrimEnd(New Char() {})) & "'"
            dataArray = database.readdata(profilepath, queryStr, True)
            'If already profile for user is present
            If dataArray.Count = 1 Then
                storedPrfName = CType(dataArray(0), JsonArray)(1).ToString()
                Dim objNS As Outlook.NameSpace = OutlookApp.GetNamespace("MAPI")
                If IsProfilePresentinOutlook(storedPrfName, objNS.CurrentProfileName) Then
                    Dim imapFolder As Outlook.Folder = objNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
                    ' prfcheck is True only when the stored name exactly matches the profile
                    ' Outlook is running under now.
                    If String.Compare(storedPrfName, objNS.CurrentProfileName) = 0 Then
                        prfcheck = True
                    Else
                        prfcheck = False
                    End If

                Else
                    ' The stored profile no longer exists in Outlook, so the user is told, the
                    ' login form and tray are closed, and the method returns False.
                    isProfileDeleted = True
                    Call sMsgDlg("You have deleted the " & storedPrfName & " profile in outlook. Please Reinstall the pelvivo.", 0)
                    If Application.OpenForms().OfType(Of LoginFormNew).Any Then
                        LoginFormNew.Close()
                    End If
                    trayIcon.Close()
                    Dim exitCode As Integer = Environment.ExitCode
                    prfcheck = False
                    Exit Try
                End If
            Else
                'To check ifthis profile is used other user
                queryStr = "select * from TABLE1 where BB1='" & SqlValue(profile) & "' and AA1<>'" & SqlValue(EvdezaUserId.TrimEnd(New Char() {})) & "'"
                ' Looks for a TABLE1 row holding the same profile under a different user id. Any
                ' match means the profile is taken, so the user is logged out and the method
                ' returns False.
                Dim dtdata As JsonArray = database.readdata(profilepath, queryStr, True)
                If dtdata.Count > 0 Then
                    sMsgDlg("Another user has been using this profile. Kindly select another profile in outlook to start sync.", 0)
                    getLogout()
                    anotherProfile = True
                    prfcheck = False
                    Exit Try
                Else
                    'insert the EvdezaUserId and ProfileName as new entry in the MultiProfile Table if not present
                    queryStr = "insert into TABLE1 values('" & SqlValue(EvdezaUserId) & "','" & SqlValue(profile) & "','" & enableSyncItems & "','0','')"
                    ' readdata with False runs the insert as a statement. The new row holds the
                    ' user id, profile, sync flags, '0' and an empty string.
                    database.readdata(profilepath, queryStr, False)
                    prfcheck = True
                End If
            End If
            ' TABLE2 holds plugin version rows. If it is empty, one row is inserted; otherwise the
            ' stored version is checked.
            queryStr = "select * from TABLE2;"
            dataArray = database.readdata(profilepath, queryStr, True)
            If dataArray.Count > 0 Then
                If Not checkPluginVersion() Then
                End If
            Else
                ' The Outlook version and product code are joined with a comma into the fifth
                ' column.
                Dim verstr As String = OutlookApp.Version & "," & OutlookApp.ProductCode
                queryStr = "Insert into TABLE2 values('" & "evdeza mail suite plugin" & "','" & PLUGINVERSION.ToString & "','False','" & bitVersion & "','" & verstr & "')"
                database.readdata(profilepath, queryStr, False)
            End If
            ProfileCheck = prfcheck

        Catch ex As Exception
            ' Failures are recognised by substrings of the exception message, so other message
            ' texts only reach the log lines below before being rethrown.
            If ex.Message.Contains("Could not load file or assembly") Then
                sMsgDlg("Microsoft Office Package missing. Please contact your Adminstrator.", 0)
                Call trayIcon.NotifyIcon1.Dispose()
                trayIcon.Close()
            ElseIf ex.Message.Contains("The RPC server is unavailable.") Then
                sMsgDlg("Kindly open Microsoft Outlook to start sync.", 0)
                trayIcon.Close()
            End If
            InitialLog("Pelvivo.SPACEConfig : " + ex.Message, 0)
            InitialLog("Pelvivo.SPACEConfig : " + ex.StackTrace, 0)
            InitialLog("Pelvivo.SPACEConfig : " + ex.Source, 0)
            InitialLog("Pelvivo.SPACEConfig : " + ex.GetBaseException.StackTrace, 0)
            Throw ex
        End Try
    End Function

    Public Function isPRFdbpresent() As Boolean

        If System.IO.File.Exists(Application.StartupPath & "\data\PrfDetails.zip") Then
            isPRFdbpresent = True
        Else
            isPRFdbpresent = False
        End If
    End Function
    ''' <summary>
    ''' Counts the TABLE1 rows for the user id; True only when the count cell equals 1, and False
    ''' for zero rows, no result or any other count.
    ''' </summary>
    Public Function isMember() As Boolean
        Dim profilepath As String = StPath & "\data\PrfDetails.zip"
        Dim dtdata As JsonArray
        Dim enqueryStr As String
        enqueryStr = "Select count(*) from TABLE1 where AA1='" & SqlValue(EvdezaUserId) & "'"
        dtdata = database.readdata(profilepath, enqueryStr, True)
        If dtdata.Count > 0 Then
            If CType(dtdata(0), JsonArray)(0) = 1 Then
                isMember = True
            Else
                isMember = False
            End If
        Else
            isMember = False
        End If

    End Function

    ''' <summary>
    ''' Returns False without opening anything when data.zip is missing.
    ''' </summary>
    Public Function isUserDBCreated() As Boolean
        If Not File.Exists(Application.StartupPath & "\data\" & EvdezaUserId & "\data.zip") Then
            isUserDBCreated = False
        Else
            Dim tblCount = CStr(database.tableCount(Application.StartupPath & "\data\" & EvdezaUserId & "\data.zip"))
            If (tblCount = 24) Then
                isUserDBCreated = True
            Else
                isUserDBCreated = False
            End If
        End If
    End Function

    Public Function insertPRF()

    End Function
    ''' <summary>
    ''' Selects BB2 rows equal to PLUGINVERSION. With no rows the function returns its default
    ''' False; otherwise the result depends on the first cell equalling 1.1.
    ''' </summary>
    Public Function checkPluginVersion() As Boolean
        Dim profilepath As String = Application.StartupPath & "\data\PrfDetails.zip"
        Dim dtdata As JsonArray
        Dim enqueryStr As String

        enqueryStr = "Select BB2 from TABLE2 where BB2='" & PLUGINVERSION & "';"
        dtdata = database.readdata(profilepath, enqueryStr, True)
        If CStr(dtdata.Count) > 0 Then
            If CType(dtdata(0), JsonArray)(0) = 1.1 Then
                checkPluginVersion = True
            Else
                checkPluginVersion = False
            End If
        End If


    End Function


    ''' <summary>
    ''' Returns True when any MAPI profile name exactly and case-sensitively equals prfNameFromDB.
    ''' When there are no profiles, the user is told, the windows are closed, and the default False
    ''' comes back.
    ''' </summary>
    Public Function IsProfilePresentinOutlook(ByVal prfNameFromDB As String, ByVal currentprofilename As String) As Boolean
        Dim profileExist As Boolean = False
        Dim objSession As Object
        Dim objProfiles As Object
        Dim profile As String
        Try
            objSession = Redemption.RedemptionLoader.new_RDOSession

            objProfiles = objSession.Profiles

            ' Giving the RDO session the running Outlook session's MAPIOBJECT makes Profiles read
            ' through that existing logon.
            objSession.MAPIOBJECT = OutlookApp.Session.MAPIOBJECT
            objProfiles = objSession.Profiles
            InitialLog("Pelvivo.SPACEConfig : profile check ", 0)
            If objProfiles.Count = 0 Then
                MsgBox("Kindly configure the outlook to start sync.")
                If Application.OpenForms().OfType(Of LoginFormNew).Any Then
                    LoginFormNew.Close()
                End If
                trayIcon.Close()
            Else
                ' The loop does not stop at a match; profileExist only moves from False to True.
                For Each profile In objProfiles
                    If String.Compare(prfNameFromDB, profile) = 0 Then
                        profileExist = True
                    End If


                Next
                Return profileExist


            End If

        Catch ex As Exception
            InitialLog("Pelvivo.SPACEConfig : " & Date.Now & "  Excetption in creating profile obj " & ex.Message + vbCrLf, 0)
            InitialLog("Pelvivo.SPACEConfig : Excetption in creating profile obj " & ex.StackTrace + vbCrLf, 0)
            InitialLog("Pelvivo.SPACEConfig : Excetption in creating profile obj " & ex.Source + vbCrLf, 0)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' The update has no WHERE clause, so every TABLE2 row gets the new BB2 value.
    ''' </summary>
    Public Sub updateVersion(ByVal verStr As String)
        Dim queryStr As String
        Dim enqueryStr As String
        Dim profilepath As String = StPath & "\data\PrfDetails.zip"

        queryStr = "Update table2 set BB2='" & SqlValue(verStr) & "'"
        database.readdata(profilepath, queryStr, False)

    End Sub

    ''' <summary>
    ''' Doubles each single quote so it stays inside a SQL string literal; for example, it's becomes
    ''' it''s.
    ''' </summary>
    Private Function SqlValue(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
End Module
