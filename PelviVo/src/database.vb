' Keeps two SQLite database files with a .zip extension: one per user under the data folder in a
' subfolder named by EvdezaUserId, and a shared PrfDetails.zip holding profile, auth and timezone
' tables. createTable builds the full user schema, while MigrateTable and AlterTableinUDB bring an
' older or copied user file up to that schema by adding only the tables and columns it lacks,
' found through isTableExist and columnCount. checkAuthTable, AlterTableinPRFDB,
' createProfileDirectory and createAuthTable do the same for the profile file, and insertTimeZone
' fills its TABLE4 from tz.txt. Every read goes through readdata or exeQuery, which open a fresh
' connection per call and return rows as a JsonArray of per-row JsonArrays.
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports System.IO
Imports System.Data.SQLite
Module database

    ''' <summary>
    ''' MigrateTable
    ''' </summary>
    Public Function MigrateTable(ByVal frmPath As String) As Boolean
        ' The OpenFileDialog is never shown; here and in the other methods it only carries the
        ' database path in its FileName property. Any runtime error jumps to ErrCatch, so the
        ' result is whatever MigrateTable held when the error occurred.
        On Error GoTo ErrCatch
        Dim ofdFileName As OpenFileDialog = New OpenFileDialog()
        Dim path As String
        ' A frmPath of "0" means nothing is copied and the user's existing file is migrated in
        ' place; the result is True only if that file already exists.
        If (String.Compare(frmPath, "0") = 0) Then
            InitialLog("Pelvivo.DBSPACE : Adding Extra tables ", 0)
            path = Application.StartupPath + "\data\" + EvdezaUserId + "\data.zip"
            ofdFileName.FileName = path
            MigrateTable = File.Exists(path)
        Else
            InitialLog("Pelvivo.DBSPACE : Database migration ", 0)
            Dim pSplArr As String() = frmPath.Split("\")
            Dim frmid As String = pSplArr.GetValue(pSplArr.Length() - 1)
            If (String.Equals(frmid, EvdezaUserId)) Then
                    path = frmPath + "\data.zip"
                    If (File.Exists(path)) Then
                        ' The copy overwrites any data.zip already in the user folder, so existing
                        ' user data is replaced by the migrated file.
                        File.Copy(path, gsEvdezaUserFolder + "\data.zip", True)
                        ofdFileName.FileName = Application.StartupPath + "\data\" + EvdezaUserId + "\data.zip"
                        MigrateTable = True
                    Else
                        MigrateTable = False
                    End If

            Else
                Dim ffrmPath As String = frmPath
                    path = frmPath + "\" + EvdezaUserId + "\data.zip"
                    If (File.Exists(path)) Then
                        File.Copy(path, gsEvdezaUserFolder + "\data.zip", True)
                        ofdFileName.FileName = Application.StartupPath + "\data\" + EvdezaUserId + "\data.zip"
                        MigrateTable = True
                    Else
                        MigrateTable = False
                    End If
            End If
        End If
        ' Every step below checks first whether the table or columns exist, so running the
        ' migration again on an already migrated file creates nothing twice.
        If MigrateTable = True Then
            Dim conn As SQLiteConnection = New SQLiteConnection()

            conn.ConnectionString = "Data Source=" + ofdFileName.FileName + ";"

            conn.Open()

            Dim cmd As SQLiteCommand = conn.CreateCommand()

            ' Five columns marks the older TABLE7 layout without FF7 and GG7. createTable already
            ' builds seven columns, so this step is skipped for new files. isTableExist reads its
            ' own connection under StPath while cmd writes through conn.
            If (isTableExist("TABLE7").Count() = 1 AndAlso columnCount("TABLE7", ofdFileName.FileName) = 5) Then
                cmd.CommandText = "alter table TABLE7 add column FF7 varchar(50)"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "alter table TABLE7 add column GG7 varchar(50)"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE10").Count() = 0) Then
                cmd.CommandText = "create table TABLE10(AA10 VARCHAR(70),BB10 VARCHAR(70),CC10 VARCHAR(70),DD10 VARCHAR(10),EE10 VARCHAR(50))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE11").Count() = 0) Then
                cmd.CommandText = "create table TABLE11(AA11 VARCHAR(70),BB11 VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE12").Count() = 0) Then
                cmd.CommandText = "create table TABLE12(AA12 VARCHAR(70),BB12 VARCHAR(70),CC12 VARCHAR(70),DD12 VARCHAR(70),EE12 VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE13").Count() = 0) Then
                cmd.CommandText = "create table TABLE13(AA13 VARCHAR(70) , BB13 VARCHAR(70) ,CC13 VARCHAR(70),PRIMARY KEY (AA13 , BB13))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE14").Count() = 0) Then
                cmd.CommandText = "create table TABLE14(AA14 VARCHAR(70),BB14 VARCHAR(70),CC14 VARCHAR(70),DD14 VARCHAR(10),EE14 VARCHAR(50))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE15").Count() = 0) Then
                cmd.CommandText = "create table TABLE15(AA15 VARCHAR(70),BB15 VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE16").Count() = 0) Then
                cmd.CommandText = "create table TABLE16(AA16 VARCHAR(70), BB16 VARCHAR(70),CC16 VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE17").Count() = 0) Then
                cmd.CommandText = "create table TABLE17(AA17 VARCHAR(70),BB17 VARCHAR(70),CC17 VARCHAR(70),DD17 VARCHAR(70),EE17 VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE18").Count() = 0) Then
                cmd.CommandText = "create table TABLE18(AA18 VARCHAR(70) , BB18 VARCHAR(70) ,CC18 VARCHAR(70),PRIMARY KEY (AA18 , BB18))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE19").Count() = 0) Then
                cmd.CommandText = "create table TABLE19(AA19 VARCHAR(70) , BB19 VARCHAR(70),CC19 VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE20").Count() = 0) Then
                cmd.CommandText = "create table TABLE20(AA20 VARCHAR(70) , BB20 VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("TABLE21").Count() = 0) Then
                cmd.CommandText = "create table TABLE21(AA21 VARCHAR(70) , BB21 VARCHAR(70),CC21 VARCHAR(70),DD21 VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("conMapping").Count() = 0) Then
                cmd.CommandText = "create table conMapping(EntryID VARCHAR(70),EntityID VARCHAR(70),FLAG VARCHAR(70),Source VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            If (isTableExist("servertiminings").Count() = 0) Then
                cmd.CommandText = "create table servertiminings(outlooktime VARCHAR(70),zohotime VARCHAR(70))"
                cmd.ExecuteNonQuery()
            End If

            cmd.Dispose()
            ' The connection is closed only on the success path. An error in any statement jumps
            ' straight to ErrCatch and leaves cmd and conn open.
            conn.Close()
            ofdFileName.Dispose()
            InitialLog("Pelvivo.DBSPACE : Database migration done successfully", 0)
        Else
            ' The file exists but MigrateTable is False only when a source folder was given and
            ' had no data.zip, so the current user file is left as it is.
            If File.Exists(Application.StartupPath + "\data\" + EvdezaUserId + "\data.zip") Then

            Else
                ' The second argument is the FileStream buffer size. The empty file is closed at
                ' once so that createTable can open it and build the whole schema.
                File.Create(gsEvdezaUserFolder + "\data.zip", 1024).Close()
                createTable()
            End If

        End If
        ' Needed so the success path does not fall through into the error dialogs below.
        Exit Function
ErrCatch:
        sMsgDlg("Error while create table desc " & Err.Description, 0)
        sMsgDlg("Error while create table source " & Err.Source, 0)
        sMsgDlg("Error while create table ERL " & Err.Erl, 0)
    End Function

    ''' <summary>
    ''' Returns the sqlite_master rows for the named table, so Count() is 1 when the table exists
    ''' and 0 when it does not. Single quotes are doubled so the name stays inside the SQL literal.
    ''' </summary>
    Public Function isTableExist(ByVal tableName As String) As JsonArray
        Return readdata(StPath + "\data\" + EvdezaUserId + "\data.zip", "SELECT * FROM sqlite_master WHERE type='table' AND name='" + Replace(tableName, "'", "''") + "';")
    End Function

    ''' <summary>
    ''' count(*) yields one row holding the number of tables. When no row comes back, the function
    ''' falls off its end and returns 0.
    ''' </summary>
    Public Function tableCount(ByVal dbpath As String) As Integer
        Dim val As JsonArray = readdata(dbpath, "SELECT count(*) FROM sqlite_master where type='table';")
        If val.Count() > 0 Then

            Return val.Item(0).Item(0)
        End If
    End Function

    ''' <summary>
    ''' Builds the four profile tables in PrfDetails.zip and then seeds TABLE4 with timezones. The
    ''' statements have no IF NOT EXISTS, so calling this on a file that already has these tables
    ''' throws on the first create.
    ''' </summary>
    Public Sub createProfileDirectory()
        Dim ofdFileName As OpenFileDialog = New OpenFileDialog()
        ofdFileName.FileName = Application.StartupPath + "\data\PrfDetails.zip"
        Dim conn As SQLiteConnection = New SQLiteConnection()

        conn.ConnectionString = "Data Source=" + ofdFileName.FileName + ";"

        conn.Open()

        Dim cmd As SQLiteCommand = conn.CreateCommand()
        cmd.CommandText = "create table TABLE1(AA1 VARCHAR(70),BB1 VARCHAR(70),CC1 VARCHAR(70),DD1 VARCHAR(70),EE1 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE2(AA2 VARCHAR(70),BB2 VARCHAR(70),CC2 VARCHAR(70),DD2 VARCHAR(70),EE2 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE3(AA3 VARCHAR(70),BB3 VARCHAR(70),CC3 VARCHAR(70),DD3 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE4(AA4 VARCHAR(70),BB4 VARCHAR(70),CC4 VARCHAR(70),DD4 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        conn.Close()

        Call insertTimeZone()
    End Sub

    ''' <summary>
    ''' Builds the complete user schema in a new file. Because no statement uses IF NOT EXISTS,
    ''' running it on a file that already has TABLE1 jumps to ErrCatch, and the remaining tables,
    ''' the seed rows and the install notification are all skipped.
    ''' </summary>
    Public Function createTable() As Boolean
        On Error GoTo ErrCatch
        Dim ofdFileName As OpenFileDialog = New OpenFileDialog
        ' File.Exists is False for a directory path, so CreateDirectory runs each time; it does
        ' nothing when the folder is already there.
        If Not File.Exists(Application.StartupPath + "\data\" + EvdezaUserId) Then
            Directory.CreateDirectory(Application.StartupPath + "\data\" + EvdezaUserId)
        End If
        ofdFileName.FileName = Application.StartupPath + "\data\" + EvdezaUserId + "\data.zip"
        Dim conn As SQLiteConnection = New SQLiteConnection()

        conn.ConnectionString = "Data Source=" + ofdFileName.FileName + ";"

        conn.Open()

        Dim cmd As SQLiteCommand = conn.CreateCommand()

        cmd.CommandText = "create table TABLE1(AA1 VARCHAR(70), BB1 VARCHAR(70), CC1 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE2(AA2 VARCHAR(70),BB2 VARCHAR(70),CC2 VARCHAR(70),DD2 VARCHAR(70),EE2 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        ' AUTOINCREMENT on the integer primary key makes SQLite assign increasing row ids when AA3
        ' is not given.
        cmd.CommandText = "create table TABLE3(AA3 INTEGER PRIMARY KEY AUTOINCREMENT , BB3 VARCHAR(70),CC3 VARCHAR(70),DD3 VARCHAR(20))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE4(AA4 VARCHAR(70) , BB4 VARCHAR(70) ,CC4 VARCHAR(70),PRIMARY KEY (AA4 , BB4))"
        cmd.ExecuteNonQuery()


        cmd.CommandText = "create table TABLE5(AA5 INTEGER PRIMARY KEY AUTOINCREMENT ,BB5 VARCHAR(30), CC5 VARCHAR(30))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE6(AA6 INTEGER PRIMARY KEY AUTOINCREMENT ,BB6 VARCHAR(70),CC6 VARCHAR(70) ,DD6 VARCHAR(70),EE6 VARCHAR(10))"
        cmd.ExecuteNonQuery()

        ' TABLE7 already has FF7 and GG7 here, which is the layout MigrateTable and
        ' AlterTableinUDB add to older files.
        cmd.CommandText = "create table TABLE7(AA7 VARCHAR(70),BB7 VARCHAR(70),CC7 VARCHAR(70),DD7 VARCHAR(10),EE7 VARCHAR(50),FF7 VARCHAR(50),GG7 VARCHAR(50))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE8(AA8 VARCHAR(70) ,BB8 VARCHAR(70),CC8 VARCHAR(70),DD8 VARCHAR(70),EE8 VARCHAR(50))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE9(AA9 VARCHAR(70),BB9 VARCHAR(10))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE10(AA10 VARCHAR(70),BB10 VARCHAR(70),CC10 VARCHAR(70),DD10 VARCHAR(10),EE10 VARCHAR(50))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE11(AA11 VARCHAR(70),BB11 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE12(AA12 VARCHAR(70),BB12 VARCHAR(70),CC12 VARCHAR(70),DD12 VARCHAR(70),EE12 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE13(AA13 VARCHAR(70) , BB13 VARCHAR(70) ,CC13 VARCHAR(70),PRIMARY KEY (AA13 , BB13))"
        cmd.ExecuteNonQuery()


        cmd.CommandText = "create table TABLE14(AA14 VARCHAR(70),BB14 VARCHAR(70),CC14 VARCHAR(70),DD14 VARCHAR(10),EE14 VARCHAR(50))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE15(AA15 VARCHAR(70),BB15 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE16(AA16 VARCHAR(70), BB16 VARCHAR(70),CC16 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE17(AA17 VARCHAR(70),BB17 VARCHAR(70),CC17 VARCHAR(70),DD17 VARCHAR(70),EE17 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE18(AA18 VARCHAR(70) , BB18 VARCHAR(70) ,CC18 VARCHAR(70),PRIMARY KEY (AA18 , BB18))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE19(AA19 VARCHAR(70) , BB19 VARCHAR(70),CC19 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE20(AA20 VARCHAR(70) , BB20 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE21(AA21 VARCHAR(70) , BB21 VARCHAR(70),CC21 VARCHAR(70),DD21 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table conMapping(EntryID VARCHAR(70),EntityID VARCHAR(70),FLAG VARCHAR(70),Source VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table servertiminings(outlooktime VARCHAR(70),zohotime VARCHAR(70))"
        cmd.ExecuteNonQuery()

        ' Seeds TABLE5 with fixed ids 1, 2 and 3 and zeros in both other columns. A second run
        ' would fail on the duplicate primary keys.
        cmd.CommandText = "insert into TABLE5 values(1,0,0)"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "insert into TABLE5 values(2,0,0)"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "insert into TABLE5 values(3,0,0)"
        cmd.ExecuteNonQuery()

        cmd.Dispose()
        conn.Close()
        ofdFileName.Dispose()


        ' The steps from here only report the install. They run after the schema is committed and
        ' closed, so a failure in them does not undo the tables.
        Dim os_version = My.Computer.Info.OSFullName
        Dim process64Bit As String
        If Environment.Is64BitProcess Then
            process64Bit = "64 bit"
        Else
            process64Bit = "32 bit"
        End If

        Dim opsystembit As String
        If Environment.Is64BitOperatingSystem Then
            opsystembit = "64 bit"
        Else
            opsystembit = "32 bit"
        End If

        ' The JSON carries the same facts as the text message and is sent as the mailObj form
        ' field by sendNotification.
        Dim mailObj As New JsonObject
        mailObj.Put("OS_version", os_version)
        mailObj.Put("Outlook_version", OutlookApp.Version)
        mailObj.Put("Product_code", OutlookApp.ProductCode)
        mailObj.Put("Version_no", PLUGINVERSION)
        mailObj.Put("OutlookBitVersion", bitVersion)
        mailObj.Put("Outlook_Installation", "Success")

        ' The message text states the plugin version as a fixed literal, while the JSON uses
        ' PLUGINVERSION.
        sendNotification("Successfully installed Plugin for " + getUserEmail() + vbCrLf + _
                         " Outlook version = " + OutlookApp.Version + ", Outlook ProductCode = " + OutlookApp.ProductCode + vbCrLf + _
                         " Plugin version = 2.0 , Exe bit = " + process64Bit + vbCrLf + _
                         " OS version = " + os_version + " " + opsystembit, mailObj)

        Exit Function
ErrCatch:
        InitialLog("Pelvivo.DBSPACE : Error while create table desc " & Err.Description, 0)
        InitialLog("Pelvivo.DBSPACE : Error while create table source " & Err.Source, 0)
        InitialLog("Pelvivo.DBSPACE : Error while create table ERL " & Err.Erl, 0)
        InitialLog("Pelvivo.DBSPACE : Error message " & Err.GetException.Message, 0)
    End Function

    ''' <summary>
    ''' A user id without "@" is turned into an address by appending a fixed domain, so "jdoe"
    ''' becomes "jdoe@" plus that domain. An id that already contains "@" is returned unchanged.
    ''' </summary>
    Public Function getUserEmail() As String
        Dim staffEmail As String

        If sUserId.IndexOf("@") = -1 Then
            staffEmail = sUserId + "@evdeza.com"
        Else
            staffEmail = sUserId
        End If

        Return staffEmail
    End Function

    ''' <summary>
    ''' Removes every CR LF pair from the response. Because res is ByRef, the caller's variable is
    ''' changed as well as the returned value.
    ''' </summary>
    Function ReplaceSlashn(ByRef res As String) As String
        res = Replace(res, vbCrLf, "")
        res = Replace(res, vbCrLf, "")
        Return res
    End Function

    ''' <summary>
    ''' Posts the JSON and the current auth token as a form body through urlAccess. Two kinds of
    ''' responses are treated as an expired session: the exact text "Session Invalid", and a page
    ''' containing the known error sentence. Either one clears the token and the login flag and asks
    ''' the user to log in again.
    ''' </summary>
    Public Sub sendNotification(ByVal cont As String, ByVal mailObj As JsonObject)
        On Error GoTo ErrCatch
        Dim SendReportMail As String = urlAccess(SCHM_URL + CAL_URL + "/outlook/api/private/SendMail?", "mailObj=" + mailObj.ToString + "&authtoken=" + evdezaAuthToken, True)
        ' Line breaks are removed first so that the exact match against "Session Invalid" is not
        ' defeated by a trailing CR LF.
        SendReportMail = ReplaceSlashn(SendReportMail)
        If SendReportMail = "Session Invalid" Then
            evdezaAuthToken = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)

        ElseIf InStr(SendReportMail, "Sorry we are unable to process your request. Please try again later.</td>") Then
            evdezaAuthToken = ""
            gsLoginSuccess = False
            sMsgDlg("Your Session is Expired , Kindly Login Again", 0)

        End If
        ' Both the normal path and the error path end at Cont, so "sent" is logged even after a
        ' failure.
        GoTo Cont
ErrCatch:
        InitialLog("Pelvivo.DBSPACE : sendNotification :" & Err.Description, 0)
Cont:
        InitialLog("Pelvivo.DBSPACE : sendNotification : sent", 0)
    End Sub

    ''' <summary>
    ''' Runs qry against upath\data.zip. With rtn True it returns the rows as a JsonArray of row
    ''' arrays; with rtn False it discards any rows and returns the string "TRUE". On an
    ''' SQLiteException it logs the error and returns Nothing, so callers must handle three result
    ''' shapes.
    ''' </summary>
    Public Function exeQuery(ByVal qry As String, ByVal rtn As Boolean, ByVal upath As String)
        Dim ofdFileName As OpenFileDialog = New OpenFileDialog()

        Dim path As String = upath + "\data.zip"

        Dim conn As SQLiteConnection = New SQLiteConnection()
        Dim rdr As SQLiteDataReader
        Dim cmd As SQLiteCommand = Nothing
        Dim fcount As Integer
        Dim rowData As JsonArray = New JsonArray()
        Dim dataCol As JsonArray = New JsonArray()
        Try
            ofdFileName.FileName = path
            conn.ConnectionString = "datasource= " + ofdFileName.FileName + ";"

            conn.Open()

            cmd = conn.CreateCommand()

            cmd.CommandText = qry

            rdr = cmd.ExecuteReader()

            fcount = rdr.FieldCount

            If rtn Then
                Dim r As Integer
                While (rdr.Read())
                    For r = 0 To fcount - 1
                        ' Each row is gathered into the shared rowData, copied into a new
                        ' JsonArray, and then cleared. A query returning two rows of three columns
                        ' gives [[a,b,c],[d,e,f]].
                        rowData.Put(rdr(r))
                    Next
                    dataCol.Put(New JsonArray(rowData))
                    rowData.Clear()
                End While

            End If

            rdr.Close()
            cmd.Dispose()
            conn.Close()
            ofdFileName.Dispose()
            If rtn Then
                Return dataCol
            Else
                Return "TRUE"
            End If

        Catch ex As SQLiteException
            InitialLog("Pelvivo.DBSPACE : SQL exception " & ex.Message, 0)
            If ex.InnerException IsNot Nothing Then
                InitialLog("Pelvivo.DBSPACE : SQL exception " & ex.InnerException.ToString, 0)
            End If
            InitialLog("Pelvivo.DBSPACE : SQL exception " & ex.ErrorCode, 0)
            cmd.Dispose()
            conn.Close()
            ofdFileName.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' opens the database at the given path, runs the query and returns the rows as a json array
    ''' </summary>
    Public Function readdata(ByVal upath As String, ByVal qry As String, Optional ByVal rtn As Boolean = True) As Object
        ' Unlike exeQuery, this takes the full file path and always collects rows. Non-SELECT
        ' statements such as the inserts in insertTimeZone also run through ExecuteReader and
        ' return an empty array.
        Dim ofdFileName As OpenFileDialog = New OpenFileDialog()
        Dim conn As SQLiteConnection = New SQLiteConnection()
        Dim cmd As SQLiteCommand = New SQLiteCommand()
        Dim fetchData As JsonObject = New JsonObject()
        Dim rdr As SQLiteDataReader
        Dim fcount As Integer
        Dim rowData As JsonArray = New JsonArray()
        Dim dataCol As JsonArray = New JsonArray()

        Try

            ofdFileName.FileName = upath

            conn.ConnectionString = "Data Source=" + ofdFileName.FileName + ";"

            conn.Open()

            cmd = conn.CreateCommand()

            cmd.CommandText = qry


            rdr = cmd.ExecuteReader()

            fcount = rdr.FieldCount

            While (rdr.Read())
                Dim r As Integer
                For r = 0 To fcount - 1
                    rowData.Put(rdr(r))
                Next
                dataCol.Put(New JsonArray(rowData))
                rowData.Clear()
            End While
            rdr.Close()

            ' On an SQLiteException this assignment is skipped, so the function returns Nothing.
            ' Callers that call Count() on the result, such as isTableExist and columnCount, then
            ' fail in turn.
            readdata = dataCol

        Catch ex As SQLiteException
            InitialLog("Pelvivo.DBSPACE : Error while updating table desc " & Err.Description, 0)
            InitialLog("Pelvivo.DBSPACE : Error while updating table source " & Err.Source, 0)
            InitialLog("Pelvivo.DBSPACE : Error while updating table ERL " & Err.Erl, 0)
        Finally
            ' Finally closes the connection on both paths, so each call opens and releases its own
            ' connection. This lets callers read while another connection to the same file is
            ' open.
            cmd.Dispose()
            conn.Close()
            ofdFileName.Dispose()
        End Try

        ofdFileName.Dispose()
    End Function

    ''' <summary>
    ''' This is the profile-file counterpart of isTableExist. Count() is 1 when the table exists,
    ''' and a name like O'x is sent as 'O''x'.
    ''' </summary>
    Public Function isTableExistInPRFDB(ByVal tname As String)
        Return readdata(StPath + "\data\PrfDetails.zip", "SELECT * FROM sqlite_master WHERE type='table' AND name='" + Replace(tname, "'", "''") + "';")
    End Function

    ''' <summary>
    ''' An empty dbId targets the current user's file, and any other value targets
    ''' data\&lt;dbId&gt;\data.zip. The TABLE7 step applies only to the five-column layout, so a
    ''' second call adds nothing.
    ''' </summary>
    Public Function AlterTableinUDB(Optional ByVal dbId As String = "")
        Dim ofdFileName As OpenFileDialog = New OpenFileDialog()
        Dim conn As SQLiteConnection = New SQLiteConnection()
        If String.Equals(dbId, "") Then
            ofdFileName.FileName = Application.StartupPath + "\data\" + EvdezaUserId + "\data.zip"
        Else
            ofdFileName.FileName = Application.StartupPath + "\data\" + dbId + "\data.zip"
        End If

        conn.ConnectionString = "Data Source=" + ofdFileName.FileName + ";"

        conn.Open()

        Dim cmd As SQLiteCommand = conn.CreateCommand()

        If (columnCount("TABLE7", ofdFileName.FileName) = 5) Then
            cmd.CommandText = "alter table TABLE7 add column FF7 varchar(50)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "alter table TABLE7 add column GG7 varchar(50)"
            cmd.ExecuteNonQuery()
        End If

        If (columnCount("TABLE21", ofdFileName.FileName) = 0) Then
            cmd.CommandText = "create table TABLE21(AA21 VARCHAR(70) , BB21 VARCHAR(70),CC21 VARCHAR(70),DD21 VARCHAR(70))"
            cmd.ExecuteNonQuery()
        End If

        cmd.Dispose()
        conn.Close()
        ofdFileName.Dispose()
    End Function
    ''' <summary>
    ''' checkAuthTable runs first so that the profile file and its TABLE3 and TABLE4 are in place
    ''' before the remaining checks.
    ''' </summary>
    Public Function AlterTableinPRFDB()

        Dim ofdFileName As OpenFileDialog = New OpenFileDialog()

        Dim conn As SQLiteConnection = New SQLiteConnection()
        InitialLog("Pelvivo.DBSPACE : prf table altering ", 0)
        ofdFileName.FileName = Application.StartupPath + "\data\PrfDetails.zip"

        conn.ConnectionString = "Data Source=" + ofdFileName.FileName + ";"

        conn.Open()

        Dim cmd As SQLiteCommand = conn.CreateCommand()
        checkAuthTable()

        If isTableExistInPRFDB("TABLE2").Count() = 0 Then
            cmd.CommandText = "create table TABLE2(AA2 VARCHAR(70),BB2 VARCHAR(70),CC2 VARCHAR(70),DD2 VARCHAR(70),EE2 VARCHAR(70))"
            cmd.ExecuteNonQuery()
        End If

        ' A TABLE1 with fewer than five columns is taken to lack DD1 and EE1. A three-column
        ' AA1–CC1 table ends up with five.
        If isTableExistInPRFDB("TABLE1").Count() = 1 AndAlso columnCount("TABLE1", ofdFileName.FileName) < 5 Then
            cmd.CommandText = "alter table TABLE1 add column DD1 varchar(70)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "alter table TABLE1 add column EE1 varchar(70)"
            cmd.ExecuteNonQuery()
        End If


        cmd.Dispose()
        conn.Close()
        ofdFileName.Dispose()
    End Function

    Public Function getOldDataPath(ByVal arr As String()) As String
        Dim str As String = ""
        Dim c As Integer = arr.Length()
        For i As Integer = 0 To c - 1 Step 1
            If (i = 0) Then
                str = str & arr.GetValue(i)
            Else
                str = str + "\" & arr.GetValue(i)
            End If
        Next
        Return str
    End Function

    Public Function columnCount(ByVal tablename As String, ByVal path As String) As Integer
        Dim sql As String = "pragma table_info('" + Replace(tablename, "'", "''") + "')"
        Dim val As JsonArray = readdata(path, sql)
        If val.Count() > 0 Then
            Return val.Length()
        End If


    End Function

    ''' <summary>
    ''' Creates the profile TABLE3 and TABLE4 and then fills TABLE4 with timezones. Like the other
    ''' create methods, it throws if either table already exists.
    ''' </summary>
    Public Sub createAuthTable()


        Dim ofdFileName As OpenFileDialog = New OpenFileDialog()

        ofdFileName.FileName = Application.StartupPath + "\data\PrfDetails.zip"

        Dim conn As SQLiteConnection = New SQLiteConnection()
        conn.ConnectionString = "Data Source=" + ofdFileName.FileName + ";"

        conn.Open()

        Dim cmd As SQLiteCommand = conn.CreateCommand()

        cmd.CommandText = "create table TABLE3(AA3 VARCHAR(70),BB3 VARCHAR(70),CC3 VARCHAR(70),DD3 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "create table TABLE4(AA4 VARCHAR(70),BB4 VARCHAR(70),CC4 VARCHAR(70),DD4 VARCHAR(70))"
        cmd.ExecuteNonQuery()

        conn.Close()

        Call insertTimeZone()
    End Sub

    ''' <summary>
    ''' Each line of tz.txt must be a JSON array of objects. For each object, the first key and its
    ''' value become one TABLE4 row (value, key, '', ''), so {"K":"V"} inserts ('V','K','','').
    ''' Every insert opens its own connection through readdata.
    ''' </summary>
    Public Sub insertTimeZone()

        Dim reader As StreamReader = File.OpenText(Application.StartupPath + "\tz.txt")

        Dim zoneArr As New JsonArray
        Dim zone As New JsonObject()
        Dim tname As String
        Dim zonename As JsonArray

        While Not reader.EndOfStream
            zoneArr = JsonConvert.Import(reader.ReadLine)

            For Each zone In zoneArr
                zonename = zone.GetNamesArray
                ' Only the first name of each object is used, and any further keys in that object
                ' are ignored.
                tname = zone(CStr(zonename(0)))
                readdata(Application.StartupPath + "\data\PrfDetails.zip", "insert into TABLE4 values('" + Replace(tname, "'", "''") + "','" + Replace(zonename(0).ToString(), "'", "''") + "','','')")

            Next
        End While
        InitialLog("Pelvivo.DBSPACE : Timezones added ", 0)

    End Sub

    Public Function checkAuthTable() As Boolean
        Dim sql As String = "pragma table_info(table3)"
        If File.Exists(Application.StartupPath + "\data\PrfDetails.zip") Then

            Dim sqlCount As JsonArray = readdata(Application.StartupPath + "\data\PrfDetails.zip", sql)
            If (sqlCount.Count = 0) Then
                InitialLog("Pelvivo.DBSPACE : Auth table created ", 0)
                createAuthTable()
            End If
        Else

            If Not Directory.Exists(StPath + "\data") Then
                Directory.CreateDirectory(Application.StartupPath + "\data")
            End If
            createProfileDirectory()
        End If
    End Function

End Module
