''' <summary>
''' The remote MariaDB of App.config and a temporary local SQLite file for each test.
''' </summary>
Public Class TestDb
    Public Shared Function Remote() As DbExecutor
        Dim db As New DbExecutor(DbExecutor.DbTypeEnum.Mysql, UtsDb.RemoteConnString)
        db.Open()
        Return db
    End Function

    Public Shared Function NewLocalConnString() As String
        Return $"Data Source={Path.GetTempFileName()}"
    End Function

    Public Shared Function Local(connString As String) As DbExecutor
        Dim db As New DbExecutor(DbExecutor.DbTypeEnum.Sqlite, connString)
        db.Open()
        Return db
    End Function

    Public Shared Function Scalar(db As DbExecutor, sql As String) As String
        Return $"{db.ExecuteScalar(sql)}"
    End Function
End Class
