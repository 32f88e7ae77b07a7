' Synchronizes a local database with a remote one in two directions. First it replays SQL
' statements queued in a local cache table on the remote database. Then it pulls the tables listed
' in the remote public and private sync registries into the local database. Each remote registry
' is compared with the local registry by table name and revision, and each new or changed table is
' either rebuilt in full or refreshed incrementally by ID and UpdateTime, with its local registry
' row written in the same local transaction. SyncParam carries the connection settings,
' SyncTableScheme carries one table's plan from comparison to update, and local table DDL is built
' from remote column metadata through a type mapping.
Imports System.Text
Imports UTS_Core.Database
Imports UTS_Core.Database.Sqlite
Imports UTS_Core.UTSModule
Imports UTS_Core.UTSModule.DbTableModel
Imports MySql.Data.MySqlClient

''' <summary>
''' Keeps no state besides Parameters; only the parameterless SyncDatabase reads it, while the other
''' overload works on the executors it is given.
''' </summary>
Public Class DbSynchronizer
    Public Sub New(param As SyncParam)
        Me.Parameters = param
    End Sub

    Public Property Parameters() As SyncParam

    ''' <summary>
    ''' Opens the remote connection before the local one and nests them, so the local executor is
    ''' disposed first; an exception during the sync leaves both Using blocks and disposes the
    ''' executors without reaching the explicit Close calls.
    ''' </summary>
    Public Sub SyncDatabase()
        Using remotedb = New DbExecutor(Me.Parameters.RemoteType, Me.Parameters.RemoteConnString)
            remotedb.Open()
            Using localdb = New DbExecutor(Me.Parameters.LocalType, Me.Parameters.LocalConnString)
                localdb.Open()
                Me.SyncDatabase(localdb, remotedb, Me.Parameters.PublicDb, Me.Parameters.PrivateDb)
                localdb.Close()
            End Using
            remotedb.Close()
        End Using
    End Sub


#Region "SyncDatabase"

    ''' <summary>
    ''' SyncDatabase
    ''' </summary>
    Public Sub SyncDatabase(localDb As DbExecutor, remoteDb As DbExecutor, publicDb As String, privateDb As String)
        ' A missing executor on either side makes the whole sync a silent no-op.
        If remoteDb Is Nothing Then
            Return
        End If
        If localDb Is Nothing Then
            Return
        End If

        '上传缓存数据
        remoteDb.BeginTransaction()
        localDb.BeginTransaction()
        ' The upload runs inside transactions on both sides, and the commits happen only if
        ' UploadCacheData returns; an exception from it propagates to the caller without either
        ' commit and skips the downloads.
        Me.UploadCacheData(remoteDb, localDb)
        remoteDb.CommitTransaction()
        localDb.CommitTransaction()
        ServiceLog.WriteDebugLog("UploadCacheData Successded!")

        '下载公共数据库注册表数据
        Me.DownloadSyncTable(remoteDb, localDb, publicDb, Manage.SyncListTable.TableName)
        ServiceLog.WriteDebugLog("Download Puclic SyncTable Successded!")

        '下载私有数据库注册表数据
        Me.DownloadSyncTable(remoteDb, localDb, privateDb, Customer.SyncListTable.TableName)
        ServiceLog.WriteDebugLog("Download Private SyncTable Successded!")
    End Sub


#Region "UploadCacheData"
    ''' <summary>
    ''' 上传缓存数据
    ''' </summary>
    Private Sub UploadCacheData(remoteDb As DbExecutor, localDb As DbExecutor)
        ' The cache table is created first if absent, so the following SELECT cannot fail on a
        ' fresh local database.
        Me.CreateCacheTableWhenNotExists(localDb)

        '获取所有未上传的数据
        Dim dt As DataTable = Me.SearchCacheData(localDb)
        '上传数据
        Me.UploadCacheData(remoteDb, localDb, dt)

    End Sub

    ''' <summary>
    ''' 创建CacheTable
    ''' </summary>
    Private Sub CreateCacheTableWhenNotExists(localDb As DbExecutor)
        localDb.ExecuteNonQuery(LocalPrivate.CacheTable.CreateTableString())
    End Sub

    ''' <summary>
    ''' 获取未上传的缓存数据
    ''' </summary>
    Private Function SearchCacheData(localDb As DbExecutor) As DataTable
        Dim cache = LocalPrivate.CacheTable.TableName

        Dim propertys = String.Format("{0},{1}",
                                      LocalPrivate.CacheTable.ColNamesEnum.ID,
                                      LocalPrivate.CacheTable.ColNamesEnum.SqlText)
        ' Selects only ID and SqlText of rows whose Uploaded flag is 0, in ascending ID order so
        ' statements replay in the order they were queued, and at most 5000 per run; the rest wait
        ' for the next sync.
        Dim conditional = String.Format("{0} = 0 order by `{1}` Limit 5000",
                                        LocalPrivate.CacheTable.ColNamesEnum.Uploaded,
                                        LocalPrivate.CacheTable.ColNamesEnum.ID)
        Dim sql = localDb.CmdHelper.Search(propertys, cache, conditional)
        Dim dt = localDb.ExecuteDataTable(sql, True)

        Return dt
    End Function

    ''' <summary>
    ''' 上传缓存数据
    ''' </summary>
    Private Sub UploadCacheData(remoteDb As DbExecutor, localDb As DbExecutor, dataTable As DataTable)
        Dim sCacheSN As String
        Dim sCacheSqlText As String

        ServiceLog.WriteDebugLog(String.Format("Begin Upload Cache DataTable [{0}] Rows!", dataTable.Rows.Count))

        ' Each row's statement runs remotely first and its cache row is deleted only afterwards,
        ' so a row disappears only once its statement succeeded or failed with the tolerated
        ' error.
        For Each row As DataRow In dataTable.Rows
            ' row(0) is the ID because SearchCacheData lists ID as the first selected column.
            sCacheSN = row(0).ToString
            sCacheSqlText = row(LocalPrivate.CacheTable.ColNamesEnum.SqlText.ToString).ToString
            '先上传数据
            Try
                remoteDb.ExecuteNonQuery(sCacheSqlText)
            Catch ex As MySqlException
                ServiceLog.WriteErrorLog(String.Format("UploadData Error:{0},ErrorNumber:{1}", ex.Message, ex.Number))
                ' MySQL error 1060 (duplicate column name) is treated as already applied: it is
                ' logged and the code falls through to delete the cache row. Any other MySQL error
                ' stops the loop and leaves this row and later rows cached. Example: for rows 7, 8
                ' and 9, where 8 fails with 1060 and 9 fails with another number, rows 7 and 8 are
                ' deleted and 9 stays.
                Select Case ex.Number
                    Case 1060
                        '重复的列名
                        ServiceLog.WriteInfoLog("DuplicateFieldName,Ignore the error!")
                    Case Else
                        ServiceLog.WriteWarningLog("Unknown,Continue to perform!")
                        Exit For
                End Select
            Catch ex As Exception
                ' Non-MySQL failures are also recorded through ServiceError and end the loop in
                ' the same way, leaving the row cached.
                ServiceLog.WriteErrorLog(String.Format("UploadData Error:{0}", ex.Message))
                ServiceError.RecodeError("DbSync", String.Format("UploadData Error:{0}", ex.Message))
                Exit For
            End Try

            '再删除缓存数据
            Try
                ' A failed delete is rethrown, which aborts the upload and, through SyncDatabase,
                ' skips the commits of both transactions.
                Me.DeleteUploadData(localDb, sCacheSN)
            Catch ex As Exception
                ServiceLog.WriteErrorLog(String.Format("UpdateCacheTable Error:{0}", ex.Message))
                Throw
            End Try
        Next
    End Sub

    Private Sub DeleteUploadData(localDb As DbExecutor, sn As String)
        Dim table = LocalPrivate.CacheTable.TableName
        ' Builds the condition as text with the ID quoted, for example ID = '42', and deletes just
        ' that cache row.
        Dim conditions = String.Format("{0} = '{1}'",
                                        LocalPrivate.CacheTable.ColNamesEnum.ID,
                                        sn)
        localDb.ExecuteNonQuery(localDb.CmdHelper.DeleteRows(table, conditions))
    End Sub

#End Region


#Region "DownloadSyncTable"

    ''' <summary>
    ''' DownloadSyncTable
    ''' </summary>
    Public Sub DownloadSyncTable(remoteDb As DbExecutor, localDb As DbExecutor, dbName As String, tbName As String)
        '获取需要同步的表信息
        Dim tables As List(Of SyncTableScheme) = Me.CompareVersionTable(remoteDb, localDb, dbName, tbName)

        '更新表数据
        Me.UpdateTables(remoteDb, localDb, dbName, tables)
    End Sub

    ''' <summary>
    ''' 获取同步表信息
    ''' </summary>
    Private Function CompareVersionTable(remoteDb As DbExecutor, localDb As DbExecutor, dbName As String, tableName As String) As List(Of SyncTableScheme)
        '获取本地同步注册表
        Me.CreateVersionTableWhenNotExists(localDb)
        ' The local registry is read unfiltered once it is sure to exist; the remote registry is
        ' read from the named database and table, so public and private syncs differ only on the
        ' remote side.
        Dim localVerTab = localDb.ExecuteDataTable(localDb.CmdHelper.SearchAll(Customer.SyncListTable.TableName, ""), True)

        '获取远程同步注册表
        Dim remoteVerTab = remoteDb.ExecuteDataTable(remoteDb.CmdHelper.DbSearchAll(dbName, tableName, ""), True)

        ' Delegates to the overload with the local registry as source and the remote registry as
        ' destination.
        Return Me.CompareVersionTable(localVerTab, remoteVerTab)
    End Function

    Private Sub CreateVersionTableWhenNotExists(localDb As DbExecutor)
        Try
            ' Creation errors are logged and swallowed so the registry read still runs; the DDL is
            ' built for the local executor's database type.
            localDb.ExecuteNonQuery(Customer.SyncListTable.CreateTableString(localDb.DatabaseType))
        Catch ex As Exception
            ServiceLog.WriteErrorLog(String.Format("CreateVersionTableWhenNotExists Error:{0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' For each remote registry row, finds the local row with the same table name and emits a plan
    ''' when the table is new locally or its revision differs; local-only entries are ignored.
    ''' Example: remote lists A rev 3 and B rev 1, local lists A rev 2 and C rev 5; A gets an update
    ''' plan, B a creation plan and C nothing.
    ''' </summary>
    Private Function CompareVersionTable(srcDataTable As DataTable, destDataTable As DataTable) As List(Of SyncTableScheme)
        Dim tables As New List(Of SyncTableScheme)
        Dim sSrcTabName As String
        Dim sDestTabName As String
        Dim bNeedUpdate As Boolean
        ' These carry values from the last match but are read only when bNeedUpdate is True, that
        ' is, after being set for the current remote row.
        Dim sSrcRevisionID As String = String.Empty '文档指出的版本号
        Dim sSrcLastSyncTime As String = String.Empty
        Dim sDestRevisionID As String
        Dim scheme As SyncTableScheme

        For iDest As Integer = 0 To destDataTable.Rows.Count - 1 Step 1
            '获取同步方案
            sDestTabName = String.Format("{0}", destDataTable.Rows(iDest)(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.TableName)))
            bNeedUpdate = False

            For iSrc As Integer = 0 To srcDataTable.Rows.Count - 1 Step 1
                sSrcTabName = String.Format("{0}", srcDataTable.Rows(iSrc)(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.TableName)))

                ' Names match ignoring case, and the first matching local row wins.
                If String.Compare(sDestTabName, sSrcTabName, True) = 0 Then
                    sSrcRevisionID = String.Format("{0}", srcDataTable.Rows(iSrc)(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.RevisionID)))
                    sSrcLastSyncTime = String.Format("{0}", srcDataTable.Rows(iSrc)(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.LastSyncTime)))
                    bNeedUpdate = True
                    Exit For
                End If
            Next

            If bNeedUpdate Then
                sDestRevisionID = String.Format("{0}", destDataTable.Rows(iDest)(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.RevisionID)))
                ' Revisions are compared as strings ignoring case, so they are only equal or
                ' different, never ordered; any difference triggers an update, even when the local
                ' value is the higher one.
                If String.Compare(sSrcRevisionID, sDestRevisionID, True) = 0 Then
                    '版本相同，无需更新
                Else
                    '需要更新表数据
                    scheme = New SyncTableScheme()
                    scheme.TableName = sDestTabName
                    scheme.SyncType = String.Format("{0}", destDataTable.Rows(iDest)(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.SyncType)))
                    ' The plan keeps the local last-sync time for the incremental fetch and the
                    ' remote revision to record once the update is done.
                    scheme.LastSyncTime = sSrcLastSyncTime
                    scheme.RevisionID = sDestRevisionID
                    scheme.IsExistsTable = True
                    tables.Add(scheme)
                End If
            Else
                '表不存在，需要更新表数据
                scheme = New SyncTableScheme()
                scheme.TableName = sDestTabName
                scheme.SyncType = String.Format("{0}", destDataTable.Rows(iDest)(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.SyncType)))
                ' A table new to the local side gets a fixed early sync time, so an incremental
                ' sync fetches every row with a later UpdateTime.
                scheme.LastSyncTime = "2000-01-01 00:00:00"
                scheme.RevisionID = String.Format("{0}", destDataTable.Rows(iDest)(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.RevisionID)))
                scheme.IsExistsTable = False
                tables.Add(scheme)
            End If
        Next

        Return tables
    End Function

#End Region


#Region "UpdateTables"

    ''' <summary>
    ''' 更新表到本地数据库
    ''' </summary>
    Private Sub UpdateTables(remoteDb As DbExecutor, localDb As DbExecutor, dbName As String, tables As List(Of SyncTableScheme))
        Dim remoteNow As DateTime
        Try
            ' The remote clock is read once before any table, because the stored sync time is
            ' later compared with remote UpdateTime values and both must come from one clock. If
            ' it cannot be read, nothing is downloaded for this registry.
            remoteNow = CDate(remoteDb.ExecuteScalar("select current_timestamp()"))
        Catch ex As Exception
            ServiceLog.WriteErrorLog(String.Format("Get DB System Time Error:{0}", ex.Message))
            Return
        End Try

        For Each table In tables
            ' Uses the same format as the default time in CompareVersionTable.
            table.NowSyncTime = remoteNow.ToString("yyyy-MM-dd HH:mm:ss")
            '更新表数据
            localDb.BeginTransaction()
            ' Each table gets its own local transaction covering its data and its registry row. A
            ' failure rolls back just that table and the loop moves on, so the registry keeps the
            ' old revision and the table is retried on the next sync.
            Try
                ' "all" and any unrecognised SyncType rebuild the table; only "new" takes the
                ' incremental path.
                If String.Compare(table.SyncType, "all", True) = 0 Then
                    UpdateTableForAll(remoteDb, localDb, dbName, table)
                Else
                    If String.Compare(table.SyncType, "new", True) = 0 Then
                        UpdateTableForNew(remoteDb, localDb, dbName, table)
                    Else
                        UpdateTableForAll(remoteDb, localDb, dbName, table)
                    End If
                End If
                Me.UpdateVersionTable(localDb, table)
                localDb.CommitTransaction()
            Catch ex As Exception
                ServiceLog.WriteErrorLog(String.Format("UpdateTable {0} Error:{1}", table.TableName, ex.Message))
                localDb.RollbackTransaction()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' 最新数据更新
    ''' </summary>
    Private Sub UpdateTableForNew(remoteDb As DbExecutor, localDb As DbExecutor, dbName As String, table As SyncTableScheme)
        ' iMaxID separates inserts from updates; it stays 0 for a newly created table, so every
        ' fetched row is inserted.
        Dim iMaxID As Integer = 0

        If Not table.IsExistsTable Then
            '表不存在，需要创建表
            Dim dt = remoteDb.ExecuteDataTable(remoteDb.CmdHelper.DbSearchAll(dbName, table.TableName, "1 = 0"), True)
            ' The "1 = 0" condition returns no rows, only the remote column layout used to build
            ' the DDL.
            Dim sql As String = CreateTableStringByDataTable(table.TableName, dt)
            localDb.ExecuteNonQuery(sql)
        Else
            '获取表的ID号
            Dim sql = localDb.CmdHelper.SearchOrder(New List(Of String) From {"ID"}, table.TableName, "ORDER BY [ID] DESC LIMIT 1")
            ' Reads the highest local ID; an empty table gives no value, and iMaxID stays 0
            ' because CInt(Nothing) is also 0.
            Dim o As Object = localDb.ExecuteScalar(sql)
            If Not IsDBNull(o) Then
                iMaxID = CInt(o)
            End If
        End If

        ' Fetches remote rows changed after the last sync time, compared as a quoted string
        ' against UpdateTime; the remote table must have ID and UpdateTime columns.
        Using reader = remoteDb.ExecuteReader(remoteDb.CmdHelper.DbSearchAll(dbName, table.TableName, String.Format("`UpdateTime` > '{0}'", table.LastSyncTime)))
            While reader.Read()
                ' Example: with a local max ID of 120 and changed remote rows 118 and 125, row 118
                ' is updated in place and row 125 is inserted. Rows deleted remotely are not
                ' removed locally.
                If CInt(reader("ID")) > iMaxID Then
                    '新数据
                    Me.InsertDataByDataReader(localDb, table.TableName, reader)
                Else
                    Me.UpdateDataByDataReader(localDb, table.TableName, reader)
                End If
            End While
            reader.Close()
        End Using
    End Sub

    ''' <summary>
    ''' 所有目的数据表数据更新
    ''' </summary>
    Private Sub UpdateTableForAll(remoteDb As DbExecutor, localDb As DbExecutor, dbName As String, table As SyncTableScheme)
        ' Full rebuild: an existing local table is dropped, recreated from remote metadata and
        ' refilled with every remote row, one insert per row.
        If table.IsExistsTable Then
            '表已经存在，需要删除表
            localDb.ExecuteNonQuery(localDb.CmdHelper.DropTable(table.TableName))
        End If

        '获取远程表的 DataTable信息，用于创建表结构
        Dim dt = remoteDb.ExecuteDataTable(remoteDb.CmdHelper.DbSearchAll(dbName, table.TableName, "1 = 0"), True)
        Dim sql As String = CreateTableStringByDataTable(table.TableName, dt)

        localDb.ExecuteNonQuery(sql)

        '读取remotedb表的所有数据到localdb的表
        Using reader = remoteDb.ExecuteReader(remoteDb.CmdHelper.DbSearchAll(dbName, table.TableName, ""))
            While reader.Read()
                Me.InsertDataByDataReader(localDb, table.TableName, reader)
            End While
            reader.Close()
        End Using
    End Sub

    Private Sub UpdateDataByDataReader(localDb As DbExecutor, tableName As String, dbReader As Common.DbDataReader)
        Dim fields As New List(Of String)
        Using command = localDb.CreateCommand
            For iCol As Integer = 0 To dbReader.FieldCount - 1 Step 1
                fields.Add(dbReader.GetName(iCol))
                Dim p = command.CreateParameter()
                ' DbType.Object leaves the typing to the value read from the reader.
                p.DbType = DbType.Object
                p.ParameterName = String.Format("@{0}", dbReader.GetName(iCol))
                p.Value = dbReader(iCol)
                command.Parameters.Add(p)
            Next
            command.CommandText = localDb.CmdHelper.UpdateParam(tableName, fields, String.Format("`ID` = {0}", dbReader("ID")))
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Binds parameters the same way as UpdateDataByDataReader but builds an insert that lists
    ''' every column, including ID, so local IDs match remote ones.
    ''' </summary>
    Private Sub InsertDataByDataReader(localDb As DbExecutor, tableName As String, dbReader As Common.DbDataReader)
        Dim fields As New List(Of String)
        Using command = localDb.CreateCommand
            For iCol As Integer = 0 To dbReader.FieldCount - 1 Step 1
                fields.Add(dbReader.GetName(iCol))
                Dim p = command.CreateParameter()
                p.DbType = DbType.Object
                p.ParameterName = String.Format("@{0}", dbReader.GetName(iCol))
                p.Value = dbReader(iCol)
                command.Parameters.Add(p)
            Next
            command.CommandText = localDb.CmdHelper.InsertParam(tableName, fields)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reuses localDb.Command for every row; its parameters and the column dictionary are cleared
    ''' after each insert so the next row binds afresh.
    ''' </summary>
    Private Sub InsertDataByDataTable(localDb As DbExecutor, tableName As String, dataTable As DataTable)
        Dim dic As New Dictionary(Of String, String)
        Dim sql As String

        For Each row As DataRow In dataTable.Rows
            For Each col As DataColumn In dataTable.Columns
                dic.Add(col.ColumnName, "@" & col.ColumnName)
                Dim p = localDb.Command.CreateParameter()
                p.DbType = DbType.Object
                p.ParameterName = String.Format("@{0}", col.ColumnName)
                p.Value = row(col.ColumnName)
                localDb.Command.Parameters.Add(p)
            Next

            sql = localDb.CmdHelper.Insert(tableName, dic)
            localDb.ExecuteNonQuery(sql)

            localDb.Command.Parameters.Clear()
            dic.Clear()
        Next

    End Sub


    ''' <summary>
    ''' 更新表版本到本地注册表
    ''' </summary>
    Private Sub UpdateVersionTable(localDb As DbExecutor, table As SyncTableScheme)
        Dim tabName As String = Customer.SyncListTable.TableName
        Dim sql As String
        Dim dicSets As Dictionary(Of String, String)
        Dim dicVals As Dictionary(Of String, String)
        Dim condContent As String

        ' IsExistsTable chooses between updating the existing registry row, matched by table name,
        ' and inserting a new row with the name, revision, sync type and this sync's time.
        If table.IsExistsTable Then
            '更新
            dicSets = New Dictionary(Of String, String)
            dicSets.Add(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.RevisionID), table.RevisionID)
            dicSets.Add(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.LastSyncTime), table.NowSyncTime)

            condContent = String.Format("{0} = '{1}'", Customer.SyncListTable.ColNamesEnum.TableName, table.TableName)
            sql = localDb.CmdHelper.Update(tabName, dicSets, condContent)
        Else
            '插入
            dicVals = New Dictionary(Of String, String)
            dicVals.Add(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.TableName), table.TableName)
            dicVals.Add(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.RevisionID), table.RevisionID)
            dicVals.Add(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.SyncType), table.SyncType)
            dicVals.Add(String.Format("{0}", Customer.SyncListTable.ColNamesEnum.LastSyncTime), table.NowSyncTime)

            sql = localDb.CmdHelper.Insert(tabName, dicVals)
        End If

        Try
            localDb.ExecuteNonQuery(sql)
        Catch ex As Exception
            ServiceLog.WriteErrorLog(String.Format("UpdateVersionTable Error:{0}", ex.Message))
            ' Rethrown so that UpdateTables rolls back the table's data together with the failed
            ' registry write.
            Throw
        End Try
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Holds the connection settings for both sides plus the remote database names that contain the
    ''' public and private sync registries.
    ''' </summary>
    Public Structure SyncParam
        Public PublicDb As String
        Public PrivateDb As String

        Public RemoteType As DbExecutor.DbTypeEnum
        Public RemoteConnString As String

        Public LocalType As DbExecutor.DbTypeEnum
        Public LocalConnString As String
    End Structure

    ''' <summary>
    ''' IsExistsTable is True when the local registry already lists the table, which selects the
    ''' drop or update paths and a registry UPDATE; RevisionID comes from the remote side and
    ''' LastSyncTime from the local one.
    ''' </summary>
    Public Structure SyncTableScheme
        ''' <summary>
        ''' 表名称
        ''' </summary>
        Public TableName As String

        ''' <summary>
        ''' 同步方式（All,New）（偏向于服务器端）
        ''' </summary>
        Public SyncType As String

        ''' <summary>
        ''' 表是否存在
        ''' </summary>
        Public IsExistsTable As Boolean

        ''' <summary>
        ''' 表版本号（偏向于服务器端）
        ''' </summary>
        Public RevisionID As String

        ''' <summary>
        ''' 最后同步时间（偏向于本地客户端）
        ''' </summary>
        Public LastSyncTime As String

        ''' <summary>
        ''' 本次同步时间（偏向于本地客户端）
        ''' </summary>
        Public NowSyncTime As String
    End Structure


    ''' <summary>
    ''' Member names match .NET type names as given by Type.Name, which
    ''' ConvertSystemTypeToSqliteType compares through ToString; the brackets only escape VB
    ''' keywords and do not change that text.
    ''' </summary>
    Public Enum SystemTypeEnum
        AnsiString
        AnsiStringFixedLength
        Binary
        [Boolean]
        [Byte]
        [DateTime]
        [Decimal]
        [Double]
        Guid
        Int16
        Int32
        Int64
        [SByte]
        [Single]
        [String]
        TimeSpan
        UInt16
        UInt32
        UInt64
    End Enum

    ''' <summary>
    ''' Maps a .NET type name such as "Int32" to the SQLite type name given by a
    ''' DataParam.DataTypeEnum member name. Matching is exact and case-sensitive, and an unlisted
    ''' name throws with the name in the message, which aborts that table's update.
    ''' </summary>
    Public Shared Function ConvertSystemTypeToSqliteType(dataType As String) As String
        Select Case dataType
            Case SystemTypeEnum.AnsiString.ToString
                Return DataParam.DataTypeEnum.blob.ToString
            Case SystemTypeEnum.AnsiStringFixedLength.ToString
                Return DataParam.DataTypeEnum.text.ToString
            Case SystemTypeEnum.Binary.ToString, SystemTypeEnum.Byte.ToString
                Return DataParam.DataTypeEnum.blob.ToString
            Case SystemTypeEnum.Boolean.ToString
                Return DataParam.DataTypeEnum.boolean.ToString
            Case SystemTypeEnum.DateTime.ToString
                Return DataParam.DataTypeEnum.datetime.ToString
            Case SystemTypeEnum.Decimal.ToString
                Return DataParam.DataTypeEnum.decimal_.ToString
            Case SystemTypeEnum.Double.ToString
                Return DataParam.DataTypeEnum.double.ToString
            Case SystemTypeEnum.Guid.ToString
                Return DataParam.DataTypeEnum.guid.ToString
            Case SystemTypeEnum.Int16.ToString
                Return DataParam.DataTypeEnum.mediumint.ToString
            Case SystemTypeEnum.Int32.ToString
                Return DataParam.DataTypeEnum.integer.ToString
            Case SystemTypeEnum.Int64.ToString
                Return DataParam.DataTypeEnum.bigint.ToString
            Case SystemTypeEnum.SByte.ToString
                Return DataParam.DataTypeEnum.real.ToString
            Case SystemTypeEnum.Single.ToString
                Return DataParam.DataTypeEnum.float.ToString
            Case SystemTypeEnum.String.ToString
                Return DataParam.DataTypeEnum.text.ToString
            Case SystemTypeEnum.TimeSpan.ToString
                Return DataParam.DataTypeEnum.datetime.ToString
            Case SystemTypeEnum.UInt16.ToString
                Return DataParam.DataTypeEnum.smallint.ToString
            Case SystemTypeEnum.UInt32.ToString
                Return DataParam.DataTypeEnum.unsignedint.ToString
            Case SystemTypeEnum.UInt64.ToString
                Return DataParam.DataTypeEnum.bit64.ToString
            ' Byte arrays report "Byte[]" as their type name, and no enum member has that name, so
            ' it is matched literally.
            Case "Byte[]"
                Return DataParam.DataTypeEnum.blob.ToString
            Case Else
                Throw New Exception(String.Format("ConvertSystemTypeToSqliteType，UnDealType:{0}{1}", dataType, vbCrLf))
        End Select
    End Function

    ''' <summary>
    ''' Builds column definitions only from the provider's reported type names, with no length,
    ''' nullability or key clauses.
    ''' </summary>
    Private Function CreateTableStringByDataReader(tableName As String, reader As Common.DbDataReader) As String
        Dim sql As New StringBuilder
        sql.Append(String.Format("CREATE TABLE If Not Exists [{0}] (", tableName))

        For iCol = 0 To reader.FieldCount - 1 Step 1
            If iCol = 0 Then
                sql.Append(String.Format("[{0}]  {1}", reader.GetName(iCol), ConvertSystemTypeToSqliteType(reader.GetDataTypeName(iCol))))
            Else
                sql.Append(String.Format(", [{0}]  {1}", reader.GetName(iCol), ConvertSystemTypeToSqliteType(reader.GetDataTypeName(iCol))))
            End If
        Next
        sql.Append(" )")

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Example: columns ID (Int32, AutoIncrement, not nullable) and Name (String, nullable,
    ''' MaxLength 50) give CREATE TABLE If Not Exists [T] ([ID]  integer NOT NULL PRIMARY KEY
    ''' AutoIncrement, [Name]  text(50) ). The If Not Exists clause leaves a table that is already
    ''' present unchanged.
    ''' </summary>
    Private Function CreateTableStringByDataTable(tableName As String, destTable As DataTable) As String
        Dim sql As New StringBuilder
        sql.Append(String.Format("CREATE TABLE If Not Exists [{0}] (", tableName))

        For iCol = 0 To destTable.Columns.Count - 1 Step 1
            ' SQLite allows AutoIncrement only on an integer primary key, whatever the remote type.
            Dim colType = If(destTable.Columns(iCol).AutoIncrement, DataParam.DataTypeEnum.integer.ToString, ConvertSystemTypeToSqliteType(destTable.Columns(iCol).DataType.Name))
            If iCol = 0 Then
                sql.Append(String.Format("[{0}]  {1}", destTable.Columns(iCol).ColumnName, colType))
            Else
                sql.Append(String.Format(", [{0}]  {1}", destTable.Columns(iCol).ColumnName, colType))
            End If

            ' MaxLength is -1 when unset, so only columns with a known length get a size suffix.
            If destTable.Columns(iCol).MaxLength > -1 Then
                sql.Append(String.Format("({0})", destTable.Columns(iCol).MaxLength))
            End If

            If Not destTable.Columns(iCol).AllowDBNull Then
                sql.Append(" NOT NULL")
            End If

            If destTable.Columns(iCol).AutoIncrement Then
                sql.Append(" PRIMARY KEY AutoIncrement")
            End If
        Next
        sql.Append(" )")

        Return sql.ToString
    End Function
End Class
