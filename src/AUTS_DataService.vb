Imports System.IO
Imports UTS_Core.Security
Imports UTS_Core.UTSModule.Service
Imports UTS_Core.UTSModule.UtsDb
Imports UTS_Core.Database
Imports UTS_Core.Security.Aes128
Imports UTS_Core.UTSModule
Imports UTS_Core.UTSModule.DbConnect
Imports UTS_Core.UTSModule.DbTableModel.Customer
Imports UTS_Core.UTSModule.Service.ServiceTask


Imports UTS_Core.UTSModule.UtsLog
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Xml.Serialization

''' <summary>
''' 数据库同步服务
''' </summary>
''' <remarks></remarks>
<XmlInclude(GetType(DbSyncServiceTask))>
Public Class DbSyncServiceTask
    Inherits ServiceTask

    ''' <summary>
    ''' Shared by every DbSyncServiceTask instance. It stays empty until the first successful
    ''' sync, then holds the local time of the latest success as "yyyy-MM-dd HH:mm:ss".
    ''' </summary>
    Public Shared LastUpdateTime As String = ""

    ''' <summary>
    ''' The default task is stopped and uses a 5-minute interval. Its connection settings are
    ''' copied from UtsDb here, so later changes to UtsDb do not reach an existing task.
    ''' </summary>
    Public Sub New()
        Me.TaskType = ServiceTaskTypeEnum.SyncTask
        Me.TaskStatus = ServiceTaskStatusEnum.Stoped
        Me.TaskName = "DbSync_Default"
        Me.Interval = 5

        Me.LocalDbType = UtsDb.LocalDbType
        Me.LocalConnString = UtsDb.LocalConnString

        Me.RemoteDbType = UtsDb.RemoteDbType
        Me.RemoteConnString = UtsDb.RemoteConnString

        Me.RemotePublicDb = UtsDb.RemotePublicDb
        Me.RemotePrivateDb = UtsDb.RemotePrivateDb

    End Sub

    ''' <summary>
    ''' Interval is not preset here, so it stays 0 unless params carries an "Interval" entry.
    ''' SetParams runs last so that its values override the defaults.
    ''' </summary>
    Public Sub New(name As String, param As Dictionary(Of String, String))

        Me.TaskType = ServiceTaskTypeEnum.SyncTask
        Me.TaskStatus = ServiceTaskStatusEnum.Stoped
        Me.TaskName = name

        Me.LocalDbType = UtsDb.LocalDbType
        Me.LocalConnString = UtsDb.LocalConnString

        Me.RemoteDbType = UtsDb.RemoteDbType
        Me.RemoteConnString = UtsDb.RemoteConnString

        Me.RemotePublicDb = UtsDb.RemotePublicDb
        Me.RemotePrivateDb = UtsDb.RemotePrivateDb

        ' 设置参数
        Me.SetParams(param)
    End Sub

    ''' <summary>
    ''' 数据库同步服务一个独立线程，避免卡死主线程
    ''' </summary>
    ''' <remarks></remarks>
    Private RemoteDbType As DbExecutor.DbTypeEnum
    ''' <summary>
    ''' These remote settings and RemoteDbType above are copied into each SyncParam. GetParams
    ''' does not export them.
    ''' </summary>
    Private RemoteConnString As String
    Private RemotePublicDb As String
    Private RemotePrivateDb As String


    ''' <summary>
    ''' The local side of each sync. It is taken from UtsDb in the constructors and does not
    ''' change afterwards.
    ''' </summary>
    Private LocalDbType As DbExecutor.DbTypeEnum
    Private LocalConnString As String


    ''' <summary>
    ''' The worker loop syncs first and then waits Interval minutes before the next pass. A new
    ''' DbSynchronizer is built on every pass from the current fields. A failed sync is only
    ''' logged; the loop still waits and retries, so one error never ends the thread.
    ''' </summary>
    Private Sub StartCallback(stat As Object)
        While Me.TaskStatus = ServiceTaskStatusEnum.Running
            Try
                Dim syncParam As DbSynchronizer.SyncParam
                syncParam.LocalConnString = LocalConnString
                syncParam.LocalType = LocalDbType
                syncParam.RemoteType = RemoteDbType
                syncParam.RemoteConnString = RemoteConnString
                syncParam.PublicDb = RemotePublicDb
                syncParam.PrivateDb = RemotePrivateDb

                Dim syncWorker As New DbSynchronizer(syncParam)
                syncWorker.SyncDatabase()
                ServiceLog.WriteInfoLog("DbSynchronizer Succeeded!")
                ' This runs only after SyncDatabase returns without throwing, so it marks the
                ' last success, not the last attempt.
                LastUpdateTime = String.Format("{0:yyyy-MM-dd HH:mm:ss}", Now)

            Catch ex As Exception
                ServiceLog.WriteErrorLog($"TaskName:{TaskName},SyncDatabase Error:{ex.Message}")
            End Try


            ' The wait uses 1-second steps so that Stop is noticed within about a second. For
            ' example, Interval 5 gives up to 300 status checks before the next sync. An
            ' Interval of 0 or less skips the wait entirely.
            Dim loadTime As Date = Now
            While (Now - loadTime).TotalMinutes < Me.Interval
                ' Returning here ends the thread, which is what Stop's wait loop watches for
                ' through IsAlive.
                If TaskStatus = ServiceTaskStatusEnum.Stoped Then
                    Return
                End If


                Thread.Sleep(1000)
            End While
        End While
    End Sub

    ''' <summary>
    ''' 同步线程
    ''' </summary>
    ''' <remarks></remarks>
    Private _syncThread As Thread

    ''' <summary>
    ''' 开始任务
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Start()
        ' Status is set before the alive check. Calling Start while an earlier thread is still
        ' running keeps that thread going instead of starting a second one.
        Me.TaskStatus = ServiceTaskStatusEnum.Running
        If Me._syncThread IsNot Nothing AndAlso Me._syncThread.IsAlive Then
            ServiceLog.WriteDebugLog("SyncThread IsAlive!")
            Return
        End If
        '1、初始化事件线程
        Me._syncThread = New Thread(AddressOf StartCallback)
        ' As a background thread, it does not keep the service process alive on exit.
        Me._syncThread.IsBackground = True
        '2、启动事件线程
        Me._syncThread.Start()
        ServiceLog.WriteDebugLog("DbSync Start!")
    End Sub

    ''' <summary>
    ''' 停止任务
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub [Stop]()
        ' Stoped is the only signal the worker reads. The worker checks it every second while
        ' waiting, but not during SyncDatabase, so a sync in progress keeps the thread alive.
        Me.TaskStatus = ServiceTaskStatusEnum.Stoped

        Dim loadTime As Date = Now
        ' The loop polls every 100 ms. After 10 seconds it calls Abort, and repeats the call
        ' on every later pass until the thread is gone.
        While Me._syncThread IsNot Nothing AndAlso Me._syncThread.IsAlive
            If (Now - loadTime).TotalMilliseconds > 10000 Then
                ' 同步线程超时，结束线程
                Me._syncThread.Abort()
            End If
            '2、主线程等待事件线程stop状态，超时结束事件线程
            Thread.Sleep(100)
        End While

        ServiceLog.WriteInfoLog("DbSync Stop!")
    End Sub

    ''' <summary>
    ''' 重启任务
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Restart()
        ' Restart calls Stop only when a thread is alive, but always calls Start, so it also
        ' starts a task that was never started.
        If Me._syncThread IsNot Nothing AndAlso Me._syncThread.IsAlive Then
            Me.Stop()
        End If
        Me.Start()
        ServiceLog.WriteInfoLog("DbSync Restart!")
    End Sub

    ''' <summary>
    ''' 设置任务参数
    ''' </summary>
    ''' <param name="params"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetParams(params As Dictionary(Of String, String))
        ' Values are staged in locals and stored only after the whole loop, so a bad Interval
        ' throws before Interval changes. TaskStatus is read and restored unchanged.
        Dim tmpStatus = Me.TaskStatus
        Dim tmpInterval = Me.Interval
        For Each kvp As KeyValuePair(Of String, String) In params
            Select Case kvp.Key
                Case "Interval"
                    ' TryParse sets tmpInterval to 0 on failure, but the throw exits before
                    ' that value is stored. For example, "10" gives 10 minutes and "ten"
                    ' throws.
                    If Not Integer.TryParse(kvp.Value, tmpInterval) Then
                        Throw New Exception($"Error Interval :{kvp.Value}")
                    End If
                Case "LocalDbType"

                Case "LocalConnString"

                ' The keys that GetParams emits are accepted without a warning, so its output
                ' can be fed back into SetParams.
                Case "Status", "Type", "Name"

                Case Else
                    ServiceLog.WriteWarningLog($"DbSync Unknown param name :{kvp.Key}")
            End Select
        Next
        Me.TaskStatus = tmpStatus
        Me.Interval = tmpInterval
    End Sub

    Public Overrides Function GetParams() As Dictionary(Of String, String)
        Dim tmpParam = New Dictionary(Of String, String)
        tmpParam.Add("Type", Me.TaskType.ToString())
        tmpParam.Add("Name", Me.TaskName)
        tmpParam.Add("Status", Me.TaskStatus.ToString())
        tmpParam.Add("Interval", Me.Interval.ToString())

        tmpParam.Add("LocalDbType", Me.LocalDbType.ToString())
        ' Only local settings are exported, and the connection string is encrypted with
        ' Aes128.ServerAesKey.
        tmpParam.Add("LocalConnString", Aes128.EncryptStr(LocalConnString, Aes128.ServerAesKey))
        Return tmpParam
    End Function

    ''' <summary>
    ''' 轮询周期Interval
    ''' </summary>
    ''' <remarks></remarks>
    Property Interval As Integer
End Class

''' <summary>
''' Text文件监听，接收测试记录
''' </summary>
''' <remarks></remarks>
Public Class JsonFileListen
    ''' <summary>
    ''' Each line of the file is read as a flat JSON object of strings, and each valid record
    ''' goes into the test log table for its project and station on db. A line that fails
    ''' parsing, lookup, table creation or insert is logged and skipped. After the last line the
    ''' whole file is emptied, so skipped lines are not retried. The method returns True
    ''' whenever it finishes; a missing file throws instead.
    ''' </summary>
    Public Function ReadFile(db As DbExecutor, path As String) As Boolean
        ServiceLog.WriteInfoLog($"FileListen Begin ReadFile!")

        '1、判断文件是否存在
        If Not File.Exists(path) Then
            Throw New Exception($"{path}不存在！")
        End If

        '2、获取文件内容
        ServiceLog.WriteInfoLog($"FileListen Get fileLength!")
        Dim fileInfo = New FileInfo(path)

        '当文件为空时，直接返回True
        If fileInfo.Length = 0 Then
            ' An empty file has nothing to store, and it is left untouched rather than
            ' rewritten.
            Return True
        End If

        ServiceLog.WriteInfoLog($"FileListen Begin Read Text String!")

        ' The file is also opened for writing and is emptied through this handle, which shares
        ' it for reading only, so no record can be appended between the last read and the clear.
        Using sr As StreamReader = New StreamReader(New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
            ' Peek returns -1 at the end of the stream, and ReadLine strips the line break.
            While sr.Peek() <> -1

                Dim jsonString = sr.ReadLine()

                If String.IsNullOrWhiteSpace(jsonString) Then
                    Continue While
                End If

                ' A line that is not valid JSON as written gets every backslash doubled, so a
                ' raw backslash, such as one in a Windows path, is kept literally. For example,
                ' C:\a becomes "C:\\a" in the JSON text and parses back to C:\a. A valid line keeps
                ' its escapes.
                Try
                    JsonConvert.DeserializeObject(jsonString)
                Catch ex As JsonException
                    jsonString = jsonString.Replace("\", "\\")
                End Try

                Dim jsonDict As Dictionary(Of String, String)
                Try
                    ' A line that does not deserialize into a string dictionary goes to the
                    ' catch and is skipped.
                    jsonDict = JsonConvert.DeserializeObject(jsonString, GetType(Dictionary(Of String, String)))
                Catch ex As Exception
                    ServiceLog.WriteErrorLog($"FileListen JsonConvertToKeyValue Error:{ex.Message};JsonString:{jsonString}")
                    Continue While
                End Try

                '获取测试记录数据表的名字,写入本地数据库

                ServiceLog.WriteInfoLog($"FileListen Filter Text String!")
                ' ContainsKey uses the dictionary's default, case-sensitive comparer, while
                ' the filter below drops these keys case-insensitively.
                If Not jsonDict.ContainsKey("ProjectName") OrElse Not jsonDict.ContainsKey("StationName") Then
                    ServiceLog.WriteErrorLog($"FileListen Unexist ProjectName Or StationName Filed,JsonString:{jsonString}")
                    Continue While
                End If

                ServiceLog.WriteInfoLog($"FileListen Filter Text String Success!")
                Dim logTableName As String
                Dim projectIndex As Integer, stationIndex As Integer
                Try
                    ' The project lookup gives the index that the station lookup needs, and
                    ' TestLogTable.TableName combines the two indexes into the table name. Any
                    ' lookup failure skips the line.
                    projectIndex = DbConnector.SearchProjectIndex(db, jsonDict("ProjectName"))
                    stationIndex = DbConnector.SearchStationIndex(db, projectIndex, jsonDict("StationName"))
                    logTableName = TestLogTable.TableName(projectIndex, stationIndex)
                Catch ex As Exception
                    ServiceLog.WriteErrorLog($"FileListen GetTestLogTableName Error:{ex.Message};ProjectName:{jsonDict("ProjectName")};StationName:{jsonDict("StationName")}")
                    Continue While
                End Try

                ServiceLog.WriteInfoLog($"FileListen Begin CreateTestLogTable!")
                Try
                    '无则创建
                    DbConnector.UtsCreateTestLogTableToLocal(db, logTableName)
                Catch ex As Exception
                    ServiceLog.WriteErrorLog($"FileListen CreateTestLogTable Error:{ex.Message}")
                    Continue While
                End Try

                ServiceLog.WriteInfoLog($"FileListen Begin CreateTestLogTable Success!")

                ServiceLog.WriteInfoLog($"FileListen Begin Filter Db Filed!")

                '服务器取到的测试记录，都是没有上传的记录，所以都要上传
                Dim valueDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
                ' This builds the columns to insert. ProjectName and StationName are removed
                ' because they only choose the table, and the four ID fields are dropped when
                ' blank. For example,
                ' {"ProjectName":"P","StationName":"S","OrderID":"","SN":"7"} leaves only
                ' {"SN":"7"}.
                For Each kvp As KeyValuePair(Of String, String) In jsonDict

                    ' 测试记录为空
                    If String.IsNullOrWhiteSpace(kvp.Key) Then
                        Continue For
                    End If

                    '非测试记录数据库属性列,直击过滤掉
                    If String.Compare(kvp.Key, "ProjectName", True) = 0 Then
                        Continue For
                    End If
                    If String.Compare(kvp.Key, "StationName", True) = 0 Then
                        Continue For
                    End If

                    If String.Compare(kvp.Key, "ProductionLineID", True) = 0 AndAlso String.IsNullOrWhiteSpace(kvp.Value) Then
                        Continue For
                    End If
                    If String.Compare(kvp.Key, "OrderID", True) = 0 AndAlso String.IsNullOrWhiteSpace(kvp.Value) Then
                        Continue For
                    End If
                    If String.Compare(kvp.Key, "ServiceID", True) = 0 AndAlso String.IsNullOrWhiteSpace(kvp.Value) Then
                        Continue For
                    End If
                    If String.Compare(kvp.Key, "UserID", True) = 0 AndAlso String.IsNullOrWhiteSpace(kvp.Value) Then
                        Continue For
                    End If

                    ' jsonDict keys are unique and valueDict takes a subset of them, so Add
                    ' never meets a duplicate.
                    valueDict.Add(kvp.Key, kvp.Value)
                Next

                ServiceLog.WriteInfoLog($"FileListen Begin Filter Db Filed Success!")

                ServiceLog.WriteInfoLog($"FileListen SaveTestRecord!")
                Try
                    ' The call passes the shared UtsDb.RemotePrivateDb value, not a task
                    ' field.
                    DbConnector.UtsInsertToLocal(db, UtsDb.RemotePrivateDb, logTableName, valueDict, True)
                Catch ex As Exception
                    ServiceLog.WriteErrorLog($"FileListen SaveTestRecord Error:{ex.Message}")
                    '保存失败，则跳过，测试下一行
                    Continue While
                End Try

                ServiceLog.WriteInfoLog($"FileListen SaveTestRecord Success!")

            End While

            ServiceLog.WriteInfoLog($"FileListen Begin Clear!")
            '清空文件
            sr.BaseStream.SetLength(0)
            sr.Close()
        End Using

        ServiceLog.WriteInfoLog($"FileListen Success!")
        Return True
    End Function

End Class

''' <summary>
''' 文件上传任务，监听线程
''' </summary>
''' <remarks></remarks>
<XmlInclude(GetType(ListenJsonFileServiceTask))>
Public Class ListenJsonFileServiceTask
    Inherits ServiceTask

    ''' <summary>
    ''' One reader per task, reused on every pass.
    ''' </summary>
    Private ReadOnly _jsonFile As JsonFileListen

    ''' <summary>
    ''' Interval stays 0 and FilePath stays Nothing until SetParams is called.
    ''' </summary>
    Public Sub New()
        Me.TaskType = ServiceTaskTypeEnum.FileTask
        Me.TaskStatus = ServiceTaskStatusEnum.Stoped

        Me.TaskName = "ListenJsonFile"
        _jsonFile = New JsonFileListen
    End Sub

    Public Sub New(name As String)
        Me.TaskType = ServiceTaskTypeEnum.FileTask
        Me.TaskStatus = ServiceTaskStatusEnum.Stoped

        Me.TaskName = name
        _jsonFile = New JsonFileListen
    End Sub

    ''' <summary>
    ''' SetParams runs last so params can set Interval and FilePath.
    ''' </summary>
    Public Sub New(name As String, param As Dictionary(Of String, String))
        Me.TaskType = ServiceTaskTypeEnum.FileTask
        Me.TaskStatus = ServiceTaskStatusEnum.Stoped

        Me.TaskName = name
        _jsonFile = New JsonFileListen
        ' 设置参数
        Me.SetParams(param)
    End Sub

    ''' <summary>
    ''' Unlike the sync task, this loop waits Interval minutes first and reads afterwards, so
    ''' the first read happens one interval after Start.
    ''' </summary>
    Private Sub StartCallback(stat As Object)
        While Me.TaskStatus = ServiceTaskStatusEnum.Running

            ServiceLog.WriteInfoLog($"SyncTask Wait Timeout.")
            Dim loadTime As Date = Now
            While (Now - loadTime).TotalMinutes < Me.Interval
                If TaskStatus = ServiceTaskStatusEnum.Stoped Then
                    Return
                End If
                Thread.Sleep(1000)
            End While


            ' Each pass opens its own local connection and transaction, which ReadFile uses
            ' for every lookup, table creation and insert.
            Using localDb As New DbExecutor(UtsDb.LocalDbType, UtsDb.LocalConnString)
                ' Errors, such as a missing file or a local database that cannot be opened, are
                ' only logged. The transaction is committed only when ReadFile succeeds, so rows
                ' inserted before an error are rolled back when the connection closes.
                Try
                    localDb.Open()
                    localDb.BeginTransaction()
                    Me._jsonFile.ReadFile(localDb, Me.FilePath)
                    ' The commit comes after ReadFile has already emptied the file.
                    localDb.CommitTransaction()
                Catch ex As Exception
                    ServiceLog.WriteErrorLog($"_jsonFile.ReadFile TaskName:{TaskName},ListenJsonFile Error:{ex.Message}")
                End Try
                localDb.Close()
            End Using

        End While
    End Sub

    ''' <summary>
    ''' Holds the worker thread so Start, Stop and Restart can test IsAlive.
    ''' </summary>
    Private _syncThread As Thread

    Public Overrides Sub Start()
        ServiceLog.WriteInfoLog($"FileListen Befor StartCallback")
        Me.TaskStatus = ServiceTaskStatusEnum.Running

        ' As in the sync task, status is set first, so a still-running thread simply
        ' continues.
        If Me._syncThread IsNot Nothing AndAlso Me._syncThread.IsAlive Then
            ServiceLog.WriteInfoLog("FileListenThread IsAlive!")
            Return
        End If

        '1、初始化事件线程
        Me._syncThread = New Thread(AddressOf StartCallback)
        Me._syncThread.IsBackground = True
        '2、启动事件线程
        Me._syncThread.Start()
        ServiceLog.WriteInfoLog($"FileListen After StartCallback")
    End Sub

    Public Overrides Sub [Stop]()
        ServiceLog.WriteInfoLog($"FileListen Befor Stop!")

        ' The same shutdown rule as the sync task applies, but it polls every 10 ms. A file
        ' pass in progress does not see the status change.
        Me.TaskStatus = ServiceTaskStatusEnum.Stoped

        Dim startTime As DateTime = Now
        While Me._syncThread IsNot Nothing AndAlso Me._syncThread.IsAlive
            If (Now - startTime).TotalMilliseconds > 10000 Then
                ' 同步线程超时，结束线程
                Me._syncThread.Abort()
            End If
            '2、主线程等待事件线程stop状态，超时结束事件线程
            Thread.Sleep(10)
        End While

        ServiceLog.WriteInfoLog($"FileListen Stop!")
        Return
    End Sub

    Public Overrides Sub Restart()
        ServiceLog.WriteInfoLog($"FileListen Befor Restart!")

        ' Stop runs only for a live thread; Start always follows.
        If Me._syncThread IsNot Nothing AndAlso Me._syncThread.IsAlive Then
            Me.Stop()
        End If
        Me.Start()

        ServiceLog.WriteInfoLog($"FileListen Restart!")
    End Sub

    ''' <summary>
    ''' Path defaults to empty, so params without "Path" clear FilePath. Unknown keys are
    ''' ignored without a log entry, unlike the sync task.
    ''' </summary>
    Public Overrides Sub SetParams(params As Dictionary(Of String, String))
        Dim tmpStatus As ServiceTaskStatusEnum = Me.TaskStatus
        Dim tmpInterval As Integer = Me.Interval
        Dim tmpPath As String = String.Empty
        For Each kvp As KeyValuePair(Of String, String) In params
            Select Case kvp.Key
                Case "Interval"
                    If Not Integer.TryParse(kvp.Value, tmpInterval) Then
                        Throw New Exception($"Error Interval :{kvp.Value}")
                    End If
                Case "Path"
                    tmpPath = kvp.Value
                Case "Status", "Type", "Name"

                Case Else

            End Select
        Next
        Me.TaskStatus = tmpStatus
        Me.Interval = tmpInterval
        Me.FilePath = tmpPath
    End Sub

    ''' <summary>
    ''' Returns the same keys that SetParams reads, with Path in plain text, so the result can
    ''' be passed back to restore the task.
    ''' </summary>
    Public Overrides Function GetParams() As Dictionary(Of String, String)
        Dim tmpParam = New Dictionary(Of String, String) From {{"Type", Me.TaskType.ToString()},
                                                               {"Name", Me.TaskName},
                                                               {"Status", Me.TaskStatus.ToString()},
                                                               {"Interval", Me.Interval.ToString}, {"Path", Me.FilePath}
                                                              }
        Return tmpParam
    End Function

    ''' <summary>
    ''' Minutes between file passes, compared against TotalMinutes in the wait loop.
    ''' </summary>
    Public Property Interval As Integer

    Public Property FilePath As String

End Class
