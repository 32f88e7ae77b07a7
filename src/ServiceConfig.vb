Imports System.Threading
Imports UTS_Core.Database
Imports UTS_Core.UTSModule
Imports UTS_Core.UTSModule.DbTableModel.Manage
Imports System.Net
Imports System.Net.Sockets
Imports UTS_Core.UTSModule.DbTableModel


''' <summary>
''' ServiceConfig gathers this data service's identity, version, network address and status
''' counters, and writes them to its row in the central service list. The constructor fills
''' fixed values from the registry and application info, then reads the MAC and IPv4 address
''' from the adapters. Status properties and error messages are set by callers between reports,
''' and UpdateServiceInfo sends the current values. ServiceTasks keeps background tasks keyed by
''' unique name, starts and stops them, and raises an event after each change with the task's
''' current parameters.
''' </summary>
Public Class ServiceConfig
    Private _privateIP As String
    Private _publicIP As String
    Private _mac As String
    ''' <summary>
    ''' Fixed at construction from the registry; it selects which row UpdateServiceInfo updates.
    ''' </summary>
    Private ReadOnly _dsIndex As Integer
    Private ReadOnly _dsName As String
    Private ReadOnly _dsVerString As String
    Private _usVerString As String
    Private ReadOnly _usName As String
    Private _dsVer As Version
    Private _usVer As Version

    Public Sub New()
        _dsIndex = UtsRegistry.DataServiceIndex
        _dsName = My.Application.Info.ProductName
        ' The Version object and its string form come from the same application info, so
        ' DsVersion and DsVerString always agree.
        _dsVer = My.Application.Info.Version
        _dsVerString = My.Application.Info.Version.ToString
        _usName = UtsRegistry.UpdateServiceName
        _usVerString = UtsRegistry.UpdateServiceVersion
        If Not Version.TryParse(_usVerString, _usVer) Then
            _usVer = New Version(0, 0, 0, 0)
        End If
        _BarnchNet = UtsRegistry.BarnchNet
        Dim tryRoles = UtsRegistry.Roles
        ' A Roles registry value that is not an integer, such as an empty string, makes Roles
        ' 0.
        If Not Integer.TryParse(tryRoles, _Roles) Then
            _Roles = 0
        End If
        ' All status counters start at zero, and NetworkNeiborhood starts empty rather than
        ' Nothing, so the first report has a value for every column.
        _IsDBProxyConn = 0
        _CacheCount = 0
        _DbStatus = 0
        _FtpStatus = 0
        _NetworkNeiborhood = ""
        _UsConnected = 0
        ' Any MACChanged or PrivateIPChanged raised here has no listener, since no handler can
        ' be attached before the constructor returns; later calls are the ones that notify.
        InitMacAndLocalIP()
    End Sub

    Public ReadOnly Property DsIndex As Integer
        Get
            Return _dsIndex
        End Get
    End Property

    Public ReadOnly Property DsName As String
        Get
            Return _dsName
        End Get
    End Property

    Public ReadOnly Property DsVerString As String
        Get
            Return _dsVerString
        End Get
    End Property

    Public Property UsVerString As String
        Get
            Return _usVerString
        End Get
        Set(value As String)
            _usVerString = value
            If Not Version.TryParse(_usVerString, _usVer) Then
                _usVer = New Version(0, 0, 0, 0)
            End If
        End Set
    End Property

    Public ReadOnly Property DsVersion As Version
        Get
            Return _dsVer
        End Get
    End Property

    Public ReadOnly Property UsVersion As Version
        Get
            Return _usVer
        End Get
    End Property

    Public ReadOnly Property UsName As String
        Get
            Return _usName
        End Get
    End Property

    Public Event PrivateIPChanged(ip As String)
    Public ReadOnly Property PrivateIP As String
        Get
            Return _privateIP
        End Get
    End Property

    Public Event MACChanged(mac As String)
    Public ReadOnly Property Mac As String
        Get
            Return _mac
        End Get
    End Property

    Public Property UsConnected As Integer
    ''' <summary>
    ''' Holds one pending "type,msg" pair; UpdateErrMsg overwrites it, so only the latest
    ''' message before a report is sent.
    ''' </summary>
    Private Property ErrMsg As String
    Public Property IsDBProxyConn As Integer
    Public Property BarnchNet As String
    Public Property Roles As Integer
    Public Property NetworkNeiborhood As String
    Public Property CacheCount As Integer
    Public Property DbStatus As Integer
    Public Property FtpStatus As Integer


    Public Sub UpdateErrMsg(type As String, msg As String)
        ErrMsg = String.Format("{0},{1}", type, msg)
    End Sub


    ''' <summary>
    ''' Can be called again after construction; each event fires only when the new value differs
    ''' from the stored one.
    ''' </summary>
    Public Sub InitMacAndLocalIP()
        Dim tmpMac As String
        Dim mc As New Management.ManagementObjectSearcher("select * from win32_NetworkAdapterConfiguration")
        Dim moc As Management.ManagementObjectCollection = mc.Get
        Dim mo As Management.ManagementObject
        For Each mo In moc
            ' Adapters without IP enabled are skipped, and their MAC is never taken.
            If CBool(mo("IPEnabled")) = True Then
                tmpMac = mo("MACAddress").ToString
                ' On the first call _mac is Nothing, which compares unequal to any real
                ' address, so the first MAC read always raises MACChanged.
                If String.Compare(_mac, tmpMac) <> 0 Then
                    _mac = tmpMac
                    RaiseEvent MACChanged(_mac)
                End If
                ' The WMI IpAddress array can hold both IPv4 and IPv6 entries; only an
                ' InterNetwork (IPv4) address is kept.
                Dim ary() As String = mo("IpAddress")
                Dim addr As IPAddress = Nothing
                For Each tmpIP As String In ary
                    If IPAddress.TryParse(tmpIP, addr) Then
                        If addr.AddressFamily = AddressFamily.InterNetwork Then
                            If String.Compare(_privateIP, tmpIP) <> 0 Then
                                _privateIP = tmpIP
                                RaiseEvent PrivateIPChanged(_privateIP)
                            End If
                            ' The method ends at the first IPv4 address found, so the stored
                            ' MAC and IP come from the same adapter. If no enabled adapter has
                            ' IPv4, the MAC is that of the last enabled adapter visited and
                            ' the IP is unchanged.
                            Exit Sub
                        End If
                    End If
                Next
            End If
        Next
    End Sub


    Public Sub UpdateServiceInfo()
        Using dbExRun As New DbExecutor(UtsDb.RemoteDbType, UtsDb.RemoteConnString)
            dbExRun.Open()
            Dim sql As String
            Dim tableName = DataServiceListTable.TableName
            Dim upKvs As New Dictionary(Of String, String)
            upKvs.Add($"{DataServiceListTable.ColNames.ver}", DsVerString)
            upKvs.Add($"{DataServiceListTable.ColNames.cache}", CacheCount.ToString)
            upKvs.Add($"{DataServiceListTable.ColNames.db_pc}", IsDBProxyConn.ToString)
            upKvs.Add($"{DataServiceListTable.ColNames.neiborhood}", NetworkNeiborhood)
            ' The error column is written only when a message is pending, so an older error
            ' stays in the row until a new one replaces it.
            If Not String.IsNullOrEmpty(ErrMsg) Then
                upKvs.Add($"{DataServiceListTable.ColNames.errMsg}", ErrMsg)
                ' The pending message is cleared once it is placed in the update, so each
                ' message goes out in at most one report.
                ErrMsg = String.Empty
            End If

            Dim condition = $"`{DataServiceListTable.ColNames.sIndex}` = {_dsIndex}"
            sql = dbExRun.CmdHelper.DbUpdate(UtsDb.RemotePublicDb, tableName, upKvs, condition)
            ' Only the query is guarded: a failed Open or command build propagates to the
            ' caller, while a failed update is logged and skipped.
            Try
                dbExRun.ExecuteNonQuery(sql)
            Catch ex As Exception
                WriteErrorLog($"Update ServiceTable Error:{ex.Message}")
            End Try
            dbExRun.Close()
        End Using
    End Sub
End Class

Public Class ServiceTasks
    ''' <summary>
    ''' Keyed by TaskName, so task names are unique within the collection.
    ''' </summary>
    Private ReadOnly _tasks As Dictionary(Of String, Service.ServiceTask)

    Public Sub New()
        _tasks = New Dictionary(Of String, Service.ServiceTask)
    End Sub


    Public Event AddTask(task As Dictionary(Of String, String))
    Public Event UpdateTask(task As Dictionary(Of String, String))
    Public Event DelTask(task As String)
    Public Event ClearTask()

    Public Function Count() As Integer
        Return _tasks.Count
    End Function

    Public Function GetAllServiceTasks() As List(Of Service.ServiceTask)
        Return _tasks.Values.ToList
    End Function

    ''' <summary>
    ''' An empty name or a duplicate throws before anything is stored. The task is started
    ''' before AddTask is raised, so listeners see its running state.
    ''' </summary>
    Public Sub Add(task As Service.ServiceTask, Optional start As Boolean = True)
        If String.IsNullOrEmpty(task.TaskName) Then
            Throw New Exception($"TaskName {task.TaskName} is invalid!")
        End If

        If _tasks.ContainsKey(task.TaskName) Then
            Throw New Exception($"TaskName {task.TaskName} already exists!")
        End If

        _tasks.Add(task.TaskName, task)
        If start Then
            task.Start()
        End If
        RaiseEvent AddTask(task.GetParams)
    End Sub

    Public Sub Add(taskInfo As Dictionary(Of String, String), Optional start As Boolean = True)
        ' Both the "Type" and "Name" keys are required; the Type value must match an enum
        ' member's name, such as the text of ServiceTaskTypeEnum.dbSync or SyncTask.
        If taskInfo.ContainsKey("Type") AndAlso taskInfo.ContainsKey("Name") Then
            Dim task As Service.ServiceTask
            Select Case taskInfo("Type")
                Case $"{Service.ServiceTask.ServiceTaskTypeEnum.dbSync}", $"{Service.ServiceTask.ServiceTaskTypeEnum.SyncTask}"
                    task = New DbSyncServiceTask(taskInfo("Name"), taskInfo)
                    Add(task, start)
                    WriteInfoLog($"taskParam:{task.TaskName}  {task.TaskStatus} {task.TaskType}")
                Case $"{Service.ServiceTask.ServiceTaskTypeEnum.watchFile}", $"{Service.ServiceTask.ServiceTaskTypeEnum.FileTask}"
                    task = New ListenJsonFileServiceTask(taskInfo("Name"), taskInfo)
                    Add(task, start)
                Case Else
                    Throw New Exception($"Unknown Type:{taskInfo("Type")}")
            End Select
        Else
            Throw New Exception("AddTask Invalid TaskInfo")
        End If
    End Sub

    ''' <summary>
    ''' Stops at the first task that throws; tasks added before it stay in the collection, and
    ''' any that started keep running.
    ''' </summary>
    Public Sub AddRange(tasks As List(Of Service.ServiceTask), Optional start As Boolean = True)
        For Each task As Service.ServiceTask In tasks
            Add(task, start)
        Next
    End Sub

    ''' <summary>
    ''' The task is looked up by its name only, so a different instance with the same name stops
    ''' the stored task's namesake argument, not the stored one, while the stored entry is
    ''' removed.
    ''' </summary>
    Public Sub Remove(task As Service.ServiceTask)
        If _tasks.ContainsKey(task.TaskName) Then
            task.Stop()
            ' DelTask is raised while the entry is still in the dictionary, so a handler can
            ' still read it by name.
            RaiseEvent DelTask(task.TaskName)
            _tasks.Remove(task.TaskName)
        End If
    End Sub

    Public Sub RemoveAt(taskName As String)
        If _tasks.ContainsKey(taskName) Then
            Remove(_tasks(taskName))
        End If
    End Sub

    ''' <summary>
    ''' Stops every task, then raises a single ClearTask instead of one DelTask per task.
    ''' </summary>
    Public Sub Clear()
        For Each tIem As KeyValuePair(Of String, Service.ServiceTask) In _tasks
            tIem.Value.Stop()
        Next
        _tasks.Clear()
        RaiseEvent ClearTask()
    End Sub

    ''' <summary>
    ''' Unknown names throw; after SetParams, UpdateTask carries the parameters as the task now
    ''' reports them.
    ''' </summary>
    Public Sub SetTaskParams(taskName As String, param As Dictionary(Of String, String))
        If Not _tasks.ContainsKey(taskName) Then
            Throw New Exception($"TaskName {taskName} is nonexistent!")
        End If

        _tasks(taskName).SetParams(param)
        RaiseEvent UpdateTask(_tasks(taskName).GetParams)
    End Sub

    Public Function GetTaskParams(taskName As String) As Dictionary(Of String, String)
        If Not _tasks.ContainsKey(taskName) Then
            Throw New Exception($"TaskName {taskName} is nonexistent!")
        End If

        Return _tasks(taskName).GetParams
    End Function

    Public Function GetAllTasksParam() As List(Of Dictionary(Of String, String))
        Dim resList As New List(Of Dictionary(Of String, String))
        For Each tIem As KeyValuePair(Of String, Service.ServiceTask) In _tasks
            resList.Add(tIem.Value.GetParams)
        Next
        Return resList
    End Function

    Public Sub StartTask(taskName As String)
        If Not _tasks.ContainsKey(taskName) Then
            Throw New Exception($"TaskName {taskName} is nonexistent!")
        End If

        _tasks(taskName).Start()
        RaiseEvent UpdateTask(_tasks(taskName).GetParams)
    End Sub

    ''' <summary>
    ''' Each task's UpdateTask follows its own Start; if one Start throws, the tasks after it
    ''' are neither started nor reported.
    ''' </summary>
    Public Sub StartAllTasks()
        For Each tIem As KeyValuePair(Of String, Service.ServiceTask) In _tasks
            tIem.Value.Start()
            RaiseEvent UpdateTask(tIem.Value.GetParams)
        Next
    End Sub

    Public Sub RestartTask(taskName As String)
        If Not _tasks.ContainsKey(taskName) Then
            Throw New Exception($"TaskName {taskName} is nonexistent!")
        End If

        _tasks(taskName).Restart()
        RaiseEvent UpdateTask(_tasks(taskName).GetParams)
    End Sub

    ''' <summary>
    ''' Same order as StartAllTasks, using Restart for each task.
    ''' </summary>
    Public Sub RestartAllTasks()
        For Each tIem As KeyValuePair(Of String, Service.ServiceTask) In _tasks
            tIem.Value.Restart()
            RaiseEvent UpdateTask(tIem.Value.GetParams)
        Next
    End Sub

    Public Sub StopTask(taskName As String)
        If Not _tasks.ContainsKey(taskName) Then
            Throw New Exception($"TaskName {taskName} is nonexistent!")
        End If

        _tasks(taskName).Stop()
        RaiseEvent UpdateTask(_tasks(taskName).GetParams)
    End Sub

    ''' <summary>
    ''' Tasks are stopped one at a time in dictionary order, each followed by its UpdateTask
    ''' event.
    ''' </summary>
    Public Sub StopAllTasks()
        For Each tIem As KeyValuePair(Of String, Service.ServiceTask) In _tasks
            tIem.Value.Stop()
            RaiseEvent UpdateTask(tIem.Value.GetParams)
        Next
    End Sub

End Class
