' Stand-in for the UTS_Core library: the local test record helpers that JsonFileListen calls.
' Project and station indexes come from the local copies of the private database's
' ProjectList and StationList, which the sync brings down.

Namespace UTSModule.DbConnect

    Public Class DbConnector

        Private Shared Function SearchIndex(db As DbExecutor, sql As String, what As String, ParamArray values() As Object) As Integer
            Using cmd = db.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To values.Length - 1
                    Dim p = cmd.CreateParameter()
                    p.ParameterName = $"@p{i}"
                    p.Value = values(i)
                    cmd.Parameters.Add(p)
                Next
                Dim o = cmd.ExecuteScalar()
                If o Is Nothing OrElse IsDBNull(o) Then
                    Throw New Exception($"{what} not found!")
                End If
                Return CInt(o)
            End Using
        End Function

        Public Shared Function SearchProjectIndex(db As DbExecutor, projectName As String) As Integer
            Return SearchIndex(db, "SELECT `ID` FROM `ProjectList` WHERE `ProjectName` = @p0", $"Project {projectName}", projectName)
        End Function

        Public Shared Function SearchStationIndex(db As DbExecutor, projectIndex As Integer, stationName As String) As Integer
            Return SearchIndex(db, "SELECT `ID` FROM `StationList` WHERE `ProjectID` = @p0 AND `StationName` = @p1", $"Station {stationName}", projectIndex, stationName)
        End Function

        Public Shared Sub UtsCreateTestLogTableToLocal(db As DbExecutor, table As String)
            db.ExecuteNonQuery($"CREATE TABLE IF NOT EXISTS `{table}` (`ID` INTEGER PRIMARY KEY AUTOINCREMENT)")
        End Sub

        ''' <summary>
        ''' Adds the columns that the local table lacks and inserts the row. With upload, queues in the
        ''' cache table the SQL that makes the same table, columns and row in dbName on the remote side.
        ''' </summary>
        Public Shared Sub UtsInsertToLocal(db As DbExecutor, dbName As String, table As String, values As Dictionary(Of String, String), upload As Boolean)
            Dim queue As New List(Of String)
            Dim cols = db.ExecuteDataTable($"SELECT * FROM `{table}` LIMIT 0").Columns
            For Each key In values.Keys
                If Not cols.Contains(key) Then
                    db.ExecuteNonQuery($"ALTER TABLE `{table}` ADD COLUMN `{key}` TEXT")
                    If queue.Count = 0 Then
                        queue.Add($"CREATE TABLE IF NOT EXISTS `{dbName}`.`{table}` (`ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY)")
                    End If
                    queue.Add($"ALTER TABLE `{dbName}`.`{table}` ADD COLUMN `{key}` TEXT")
                End If
            Next
            db.ExecuteNonQuery(db.CmdHelper.Insert(table, values))
            If Not upload Then Return

            Dim literals = values.Values.Select(Function(v) If(v Is Nothing, "NULL", $"'{MySqlHelper.EscapeString(v)}'"))
            queue.Add($"INSERT INTO `{dbName}`.`{table}` (`{String.Join("`,`", values.Keys)}`) VALUES ({String.Join(",", literals)})")
            db.ExecuteNonQuery(CacheTable.CreateTableString())
            For Each statement As String In queue
                Dim row As New Dictionary(Of String, String) From {{CacheTable.ColNamesEnum.SqlText.ToString, statement}}
                db.ExecuteNonQuery(db.CmdHelper.Insert(CacheTable.TableName, row))
            Next
        End Sub

    End Class

End Namespace
