' Runs SQL against a SQLite file through System.Data.SQLite and returns the rows as Jayrock
' JsonArrays. readdata opens a new connection per call and runs one statement with ExecuteReader.
' Each row becomes an inner JsonArray of column values in select order. Inserts and updates return
' no rows, so they give an empty outer array.
Imports Jayrock.Json

Module database
    Declare Sub sqlite3_open Lib "SQLite3VB.dll" (ByVal FileName As String, ByRef handle As Integer)
    Declare Sub sqlite3_close Lib "SQLite3VB.dll" (ByVal DB_Handle As Integer)
    Declare Function sqlite3_last_insert_rowid Lib "SQLite3VB.dll" (ByVal DB_Handle As Integer) As Integer
    Declare Function sqlite3_changes Lib "SQLite3VB.dll" (ByVal DB_Handle As Integer) As Integer
    Declare Function sqlite_get_table Lib "SQLite3VB.dll" (ByVal DB_Handle As Integer, ByVal SQLString As String, ByRef errStr As String) As Object
    Declare Function sqlite_libversion Lib "SQLite3VB.dll" () As String
    Declare Function number_of_rows_from_last_call Lib "SQLite3VB.dll" () As Integer
    Function readdata(ByVal upath As String, ByVal qry As String, Optional ByVal rtn As Boolean = True) As Object

        ' The dialog is never shown; its FileName only carries upath into the connection string.
        Dim o As OpenFileDialog = New OpenFileDialog
        Dim cn As System.Data.SQLite.SQLiteConnection = New System.Data.SQLite.SQLiteConnection
        Dim cmd As System.Data.SQLite.SQLiteCommand = New System.Data.SQLite.SQLiteCommand
        Dim r As System.Data.SQLite.SQLiteDataReader

        Dim mainarray As JsonArray = New JsonArray
        Dim subarray As JsonArray = New JsonArray

        Try
            o.filename = upath
            cn.ConnectionString = "Data Source=" & o.FileName & ";"
            cn.Open()
            cmd = cn.CreateCommand
            cmd.CommandText = qry
            r = cmd.ExecuteReader

            Dim j As Integer
            Dim n As Integer = r.FieldCount

            ' subarray is reused as the row buffer and cleared after each row is wrapped, so
            ' values from one row do not carry into the next.
            Do While r.Read

                For j = 0 To n - 1
                    subarray.Put(r.Item(j))
                Next
                mainarray.Put(New JsonArray(subarray))
                subarray.Clear()
            Loop

            Return mainarray
        Catch ex As System.Data.SQLite.SQLiteException
            LogTheMessage("EvdezaContacts.contactDB : Error while updating table desc " & Err.Description, 0)
            LogTheMessage("EvdezaContacts.contactDB : Error while updating table source " & Err.Source, 0)
            LogTheMessage("EvdezaContacts.contactDB : Error while updating table ERL " & Err.Erl, 0)
        Finally
            ' Finally runs on every path, including the Return above, and releases the reader,
            ' command and connection.
            If r IsNot Nothing Then r.Close()
            cmd.Dispose()
            cn.Dispose()
            o.dispose()
        End Try

        o.dispose()
    End Function
End Module
