' Stand-in for the UTS_Core library: the database executor and SQL text builders that
' AUTS_DataService calls. The remote side is MySQL (MySql.Data), the local side SQLite
' (Mono.Data.Sqlite).

Namespace Database

    ''' <summary>
    ''' One connection with its own Command; while a transaction is open every command runs in it.
    ''' </summary>
    Public Class DbExecutor
        Implements IDisposable

        Public Enum DbTypeEnum
            Mysql
            Sqlite
        End Enum

        Private ReadOnly _conn As DbConnection
        Private _trans As DbTransaction

        Public Sub New(type As DbTypeEnum, connString As String)
            DatabaseType = type
            If type = DbTypeEnum.Mysql Then
                _conn = New MySqlConnection(connString)
            Else
                _conn = New SqliteConnection(connString)
            End If
            Command = _conn.CreateCommand()
            CmdHelper = New CmdHelper(Me)
        End Sub

        Public ReadOnly Property DatabaseType As DbTypeEnum
        Public ReadOnly Property CmdHelper As CmdHelper

        ''' <summary>
        ''' The executor's own command; Execute* run it.
        ''' </summary>
        Public ReadOnly Property Command As DbCommand

        Public Sub Open()
            _conn.Open()
        End Sub

        Public Sub Close()
            _conn.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
            _conn.Dispose()
        End Sub

        Public Sub BeginTransaction()
            _trans = _conn.BeginTransaction()
            Command.Transaction = _trans
        End Sub

        Public Sub CommitTransaction()
            _trans.Commit()
            _trans = Nothing
            Command.Transaction = Nothing
        End Sub

        Public Sub RollbackTransaction()
            _trans.Rollback()
            _trans = Nothing
            Command.Transaction = Nothing
        End Sub

        ''' <summary>
        ''' A new command on the same connection and transaction.
        ''' </summary>
        Public Function CreateCommand() As DbCommand
            Dim cmd = _conn.CreateCommand()
            cmd.Transaction = _trans
            Return cmd
        End Function

        ''' <summary>
        ''' Runs sql on the executor's own Command, then clears its parameters.
        ''' </summary>
        Private Function Run(Of T)(sql As String, execute As Func(Of DbCommand, T)) As T
            Command.CommandText = sql
            Command.Transaction = _trans
            Try
                Return execute(Command)
            Finally
                Command.Parameters.Clear()
            End Try
        End Function

        Public Function ExecuteNonQuery(sql As String) As Integer
            Return Run(sql, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Function ExecuteScalar(sql As String) As Object
            Return Run(sql, Function(cmd) cmd.ExecuteScalar())
        End Function

        Public Function ExecuteReader(sql As String) As DbDataReader
            Return Run(sql, Function(cmd) cmd.ExecuteReader())
        End Function

        ''' <summary>
        ''' withKey fills with key and schema information (MaxLength, AllowDBNull, AutoIncrement).
        ''' </summary>
        Public Function ExecuteDataTable(sql As String, Optional withKey As Boolean = False) As DataTable
            Return Run(sql, Function(cmd)
                                Dim dt As New DataTable
                                Dim adapter As DbDataAdapter
                                If DatabaseType = DbTypeEnum.Mysql Then
                                    adapter = New MySqlDataAdapter(cmd)
                                Else
                                    adapter = New SqliteDataAdapter(cmd)
                                End If
                                If withKey Then adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                adapter.Fill(dt)
                                Return dt
                            End Function)
        End Function
    End Class

    ''' <summary>
    ''' Builds SQL text for its executor. An empty condition means no WHERE; conditions are used as
    ''' given. Insert, Update and DbUpdate put their values into parameters on the executor's Command.
    ''' </summary>
    Public Class CmdHelper
        Private ReadOnly _db As DbExecutor

        Public Sub New(db As DbExecutor)
            _db = db
        End Sub

        Private Shared Function Where(condition As String) As String
            Return If(String.IsNullOrEmpty(condition), "", $" WHERE {condition}")
        End Function

        Public Function Search(columns As String, table As String, condition As String) As String
            Return $"SELECT {columns} FROM `{table}`{Where(condition)}"
        End Function

        Public Function SearchAll(table As String, condition As String) As String
            Return Search("*", table, condition)
        End Function

        Public Function DbSearchAll(db As String, table As String, condition As String) As String
            Return $"SELECT * FROM `{db}`.`{table}`{Where(condition)}"
        End Function

        Public Function SearchOrder(columns As List(Of String), table As String, order As String) As String
            Return $"SELECT `{String.Join("`,`", columns)}` FROM `{table}` {order}"
        End Function

        Public Function DeleteRows(table As String, condition As String) As String
            Return $"DELETE FROM `{table}`{Where(condition)}"
        End Function

        Public Function DropTable(table As String) As String
            Return $"DROP TABLE IF EXISTS `{table}`"
        End Function

        Public Function InsertParam(table As String, fields As List(Of String)) As String
            Return $"INSERT INTO `{table}` (`{String.Join("`,`", fields)}`) VALUES (@{String.Join(",@", fields)})"
        End Function

        Public Function UpdateParam(table As String, fields As List(Of String), condition As String) As String
            Return $"UPDATE `{table}` SET {String.Join(",", fields.Select(Function(f) $"`{f}`=@{f}"))}{Where(condition)}"
        End Function

        ''' <summary>
        ''' Adds each value as a parameter @v0, @v1 ... and returns their names.
        ''' </summary>
        Private Function AddValues(values As Dictionary(Of String, String)) As List(Of String)
            Dim names As New List(Of String)
            For Each kvp In values
                Dim p = _db.Command.CreateParameter()
                p.ParameterName = $"@v{names.Count}"
                p.Value = If(kvp.Value, CObj(DBNull.Value))
                _db.Command.Parameters.Add(p)
                names.Add(p.ParameterName)
            Next
            Return names
        End Function

        Public Function Insert(table As String, values As Dictionary(Of String, String)) As String
            Dim names = AddValues(values)
            Return $"INSERT INTO `{table}` (`{String.Join("`,`", values.Keys)}`) VALUES ({String.Join(",", names)})"
        End Function

        Public Function Update(table As String, values As Dictionary(Of String, String), condition As String) As String
            Return $"UPDATE `{table}` SET {SetList(values)}{Where(condition)}"
        End Function

        Public Function DbUpdate(db As String, table As String, values As Dictionary(Of String, String), condition As String) As String
            Return $"UPDATE `{db}`.`{table}` SET {SetList(values)}{Where(condition)}"
        End Function

        Private Function SetList(values As Dictionary(Of String, String)) As String
            Dim names = AddValues(values)
            Return String.Join(",", values.Keys.Select(Function(k, i) $"`{k}`={names(i)}"))
        End Function
    End Class

End Namespace

Namespace Database.Sqlite
    Public Class DataParam
        ''' <summary>
        ''' Each name is the SQLite column type written.
        ''' </summary>
        Public Enum DataTypeEnum
            blob
            text
            [boolean]
            datetime
            decimal_
            [double]
            guid
            mediumint
            [integer]
            bigint
            real
            float
            smallint
            unsignedint
            bit64
        End Enum
    End Class
End Namespace
