' Stand-in for the UTS_Core library: settings, table models, the service task base and the
' status enums that AUTS_DataService calls. Settings come from the program's appSettings.

Namespace UTSModule

    Public Class UtsDb
        Public Shared Property LocalDbType As DbExecutor.DbTypeEnum = [Enum].Parse(GetType(DbExecutor.DbTypeEnum), Setting("LocalDbType", "Sqlite"))
        Public Shared Property LocalConnString As String = Setting("LocalConnString")
        Public Shared Property RemoteDbType As DbExecutor.DbTypeEnum = [Enum].Parse(GetType(DbExecutor.DbTypeEnum), Setting("RemoteDbType", "Mysql"))
        Public Shared Property RemoteConnString As String = Setting("RemoteConnString")
        Public Shared Property RemotePublicDb As String = Setting("RemotePublicDb")
        Public Shared Property RemotePrivateDb As String = Setting("RemotePrivateDb")

        Friend Shared Function Setting(name As String, Optional def As String = "") As String
            Return If(ConfigurationManager.AppSettings(name), def)
        End Function
    End Class

    Public Class UtsRegistry
        Public Shared Property DataServiceIndex As Integer = CInt(UtsDb.Setting("DataServiceIndex", "0"))
        Public Shared Property UpdateServiceName As String = UtsDb.Setting("UpdateServiceName")
        Public Shared Property UpdateServiceVersion As String = UtsDb.Setting("UpdateServiceVersion")
        Public Shared Property BarnchNet As String = UtsDb.Setting("BarnchNet")
        Public Shared Property Roles As String = UtsDb.Setting("Roles")
    End Class

End Namespace

Namespace UTSModule.Service

    ''' <summary>
    ''' Base of the service's tasks; serializable by XmlSerializer.
    ''' </summary>
    Public MustInherit Class ServiceTask
        Public Enum ServiceTaskTypeEnum
            SyncTask
            FileTask
            dbSync
            watchFile
        End Enum

        Public Enum ServiceTaskStatusEnum
            Running
            Stoped
        End Enum

        Public Property TaskName As String
        Public Property TaskType As ServiceTaskTypeEnum
        Public Property TaskStatus As ServiceTaskStatusEnum

        Public MustOverride Sub Start()
        Public MustOverride Sub [Stop]()
        Public MustOverride Sub Restart()
        Public MustOverride Sub SetParams(params As Dictionary(Of String, String))
        Public MustOverride Function GetParams() As Dictionary(Of String, String)
    End Class

End Namespace

Namespace UTSModule.DbTableModel.LocalPrivate
    ''' <summary>
    ''' The local queue of SQL waiting for upload.
    ''' </summary>
    Public Class CacheTable
        Public Shared ReadOnly TableName As String = "CacheTable"

        Public Enum ColNamesEnum
            ID
            SqlText
            Uploaded
        End Enum

        Public Shared Function CreateTableString() As String
            Return $"CREATE TABLE IF NOT EXISTS `{TableName}` (`ID` INTEGER PRIMARY KEY AUTOINCREMENT, `SqlText` TEXT NOT NULL, `Uploaded` INTEGER NOT NULL DEFAULT 0)"
        End Function
    End Class
End Namespace

Namespace UTSModule.DbTableModel.Customer
    Public Class SyncListTable
        Public Shared ReadOnly TableName As String = "SyncList"

        Public Enum ColNamesEnum
            TableName
            RevisionID
            SyncType
            LastSyncTime
        End Enum

        Public Shared Function CreateTableString(dbType As DbExecutor.DbTypeEnum) As String
            Return $"CREATE TABLE IF NOT EXISTS `{TableName}` (`TableName` VARCHAR(64) NOT NULL PRIMARY KEY, `RevisionID` VARCHAR(32), `SyncType` VARCHAR(8), `LastSyncTime` VARCHAR(20))"
        End Function
    End Class

    Public Class TestLogTable
        Public Shared Function TableName(projectIndex As Integer, stationIndex As Integer) As String
            Return $"TestLog_{projectIndex}_{stationIndex}"
        End Function
    End Class
End Namespace

Namespace UTSModule.DbTableModel.Manage
    Public Class SyncListTable
        Public Shared ReadOnly TableName As String = "SyncList"
    End Class

    Public Class DataServiceListTable
        Public Shared ReadOnly TableName As String = "DataServiceList"

        Public Enum ColNames
            sIndex
            ver
            cache
            db_pc
            neiborhood
            errMsg
        End Enum
    End Class
End Namespace

Namespace UTSModule.Test.StatusMonitor
    Public Class ComportStatusMonitor
        Public Enum ComPortConnectStatusEnum
            Closed
        End Enum
    End Class

    Public Class TestCommandStatusMonitor
        Public Enum TestCommandStatusEnum
            [Stop]
        End Enum
    End Class
End Namespace

Namespace Security
    Public Class Aes128
        Public Shared ReadOnly ServerAesKey As String = "AUTS_DataService"

        ''' <summary>
        ''' AES-128 with the key's first 16 UTF-8 bytes; the random IV leads the Base64 output.
        ''' </summary>
        Public Shared Function EncryptStr(text As String, key As String) As String
            Using aes = System.Security.Cryptography.Aes.Create()
                Dim keyBytes(15) As Byte
                Dim src = System.Text.Encoding.UTF8.GetBytes(key)
                Array.Copy(src, keyBytes, Math.Min(16, src.Length))
                aes.Key = keyBytes
                Dim plain = System.Text.Encoding.UTF8.GetBytes(If(text, ""))
                Dim cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
            End Using
        End Function
    End Class
End Namespace
