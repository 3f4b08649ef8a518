Imports System.Web
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports Jayrock.Json
Module Database
    ''' <summary>
    ''' Runs qry against the SQLite file at upath and returns every row as a JsonArray of column
    ''' values inside one JsonArray. On an exception it logs, calls checkErrorMsg and returns the
    ''' rows read so far, which may be none, instead of throwing.
    ''' </summary>
    Public Function ReadData(ByVal upath As String, ByVal qry As String, Optional ByVal rtn As Boolean = True) As Object
        Dim outdr As Data.SQLite.SQLiteDataReader = Nothing
        Dim ofdlg As OpenFileDialog = New OpenFileDialog()
        Dim conn As SQLiteConnection = New SQLiteConnection()
        Dim comm As SQLiteCommand = New SQLiteCommand()
        Dim datarow As JsonObject = New JsonObject()
        Dim datatable As JsonArray = New JsonArray()
        Dim columnarr As JsonArray = New JsonArray()
        Try

            ofdlg.FileName = upath
            conn.ConnectionString = "Data Source=" + ofdlg.FileName + ";"
            conn.Open()

            comm = conn.CreateCommand()
            comm.CommandText = qry
            outdr = comm.ExecuteReader()

            Dim i As Integer
            Dim colcnt As Integer = outdr.FieldCount
            Do While outdr.Read()
                For i = 0 To colcnt - 1
                    columnarr.Put(outdr.Item(i))
                Next
                ' columnarr is cleared and reused for the next row, so the stored row is a new
                ' JsonArray built from it.
                datatable.Put(New JsonArray(columnarr))
                columnarr.Clear()
            Loop

            ReadData = datatable
            ' Exit Try leaves the block, but the Finally below still closes the reader and
            ' disposes the command and connection.
            Exit Try
        Catch ex As Exception
            ModUtil.LogTheMessage("EvdezaCalendar.calDB : Exception in readdata " & Err.Description, LogType.GENERAL)
            ModUtil.LogTheMessage("EvdezaCalendar.calDB : Exception in readdata " & Err.Source, LogType.GENERAL)
            ModUtil.LogTheMessage("EvdezaCalendar.calDB : Exception in readdata " & Err.Erl, LogType.GENERAL)
            ModUtil.checkErrorMsg(ex)
        Finally
            If outdr IsNot Nothing Then
                outdr.Close()
            End If
            comm.Dispose()
            conn.Dispose()
            ofdlg.Dispose()
        End Try
        ofdlg.Dispose()
        Return datatable
    End Function

End Module
