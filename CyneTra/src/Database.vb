' SQLite access of the notes sync, in the argument order CyneTra's callers use: (query, rtn, path).
Module Database
    ''' <summary>
    ''' Rows of the query on the user's data.zip (a SQLite file), each row a JsonArray of its column values;
    ''' statements without rows give an empty list; an SQLite error is logged and raised again. values fill @p0, @p1, ...
    ''' </summary>
    Public Function ReadData(ByVal qry As String, ByVal rtn As Boolean, ByVal upath As String, ParamArray values() As Object) As JsonArray
        Try
            Using conn As New SQLiteConnection("Data Source=" & upath & ";"), cmd As SQLiteCommand = conn.CreateCommand()
                conn.Open()
                cmd.CommandText = qry
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Dim rows As New JsonArray
                Using reader = cmd.ExecuteReader()
                    While reader.Read
                        Dim row As New JsonArray
                        For i = 0 To reader.FieldCount - 1
                            row.Put(reader(i))
                        Next
                        rows.Put(row)
                    End While
                End Using
                ReadData = rows
            End Using
        Catch ex As SQLiteException
            LogTheMessage("Error in ReadData " & ex.Message & " : " & qry)
            Throw
        End Try
    End Function
End Module
