Public Class ServiceGroupManager
    ''' <summary>
    ''' Entries are keyed by ServiceIndex, and each one records when its service was last heard
    ''' from.
    ''' </summary>
    Private _groupService As New Dictionary(Of Integer, OtherService)

    ''' <summary>
    ''' For a known index only LastTime and IsAlive are refreshed, and the passed object, with
    ''' its LastPacketIndex, is discarded. An unknown index stores the object itself.
    ''' </summary>
    Sub Add(other As OtherService)
        If _groupService.ContainsKey(other.ServiceIndex) Then
            _groupService(other.ServiceIndex).LastTime = Now
            _groupService(other.ServiceIndex).IsAlive = True
        Else
            _groupService.Add(other.ServiceIndex, other)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the service is registered and its stored LastPacketIndex equals
    ''' sendId. An unknown service gives False.
    ''' </summary>
    Function CheckServiceSendIndex(serviceId As Integer, sendId As Integer) As Boolean
        If _groupService.ContainsKey(serviceId) Then
            If _groupService(serviceId).LastPacketIndex = sendId Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 檢查Service 是否過期
    ''' </summary>
    Sub CheckAliveService()
        ' Services silent for more than 30 seconds are marked not alive, but they are never
        ' removed. A later Add for the same index revives them.
        For Each kvp As KeyValuePair(Of Integer, OtherService) In _groupService
            If (Now - kvp.Value.LastTime).TotalSeconds > 30 Then
                kvp.Value.IsAlive = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' 取得活著Service Index
    ''' </summary>
    ''' <returns></returns>
    Function GetAliveServiceIndexString() As String
        Dim sb As New Text.StringBuilder
        ' The keys are sorted so the list comes out ascending. For example, alive services 7,
        ' 2 and 5 give "2,5,7", and with none alive the result is empty.
        Dim sortIndexList() As Integer = _groupService.Keys.ToArray
        Array.Sort(sortIndexList)
        For i As Integer = 0 To sortIndexList.Length - 1
            If _groupService(sortIndexList(i)).IsAlive = False Then
                Continue For
            End If
            If sb.Length = 0 Then
                sb.Append(sortIndexList(i))
            Else
                sb.Append("," & sortIndexList(i))
            End If
        Next
        Return sb.ToString
    End Function
End Class

Public Class OtherService
    ''' <summary>
    ''' A new service starts alive, with the current time as its last contact.
    ''' </summary>
    Public Sub New(index As Integer, packetIndex As Integer)
        Me.ServiceIndex = index
        Me.LastPacketIndex = packetIndex
        Me.LastTime = Now
        Me.IsAlive = True
    End Sub

    Public Property LastTime As DateTime
    Public Property LastPacketIndex As Integer
    Public Property ServiceIndex As Integer
    Public Property IsAlive As Boolean
End Class

''' <summary>
''' The Windows service: it loads the saved tasks and starts them, answers station apps and tools
''' over the UtsWebPacket protocol on the port that App.config names, and reports its state into
''' the central data service list every 30 seconds.
''' </summary>
Public Class UtsService
    Inherits ServiceProcess.ServiceBase

    Private _config As ServiceConfig
    Private WithEvents _tasks As ServiceTasks
    Private _listener As TcpListener
    Private _timer As Threading.Timer
    Private ReadOnly _packet As New UtsWebPacket
    Private ReadOnly _apps As New UtsAppManager
    Private ReadOnly _group As New ServiceGroupManager
    Private ReadOnly _clients As New List(Of TcpClient)
    Private ReadOnly _settingsPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServiceSettings.xml")

    Public Sub New()
        ServiceName = "AUTS_DataService"
    End Sub

    Public Shared Sub Main()
        Run(New UtsService)
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        _config = New ServiceConfig
        ServiceError.Config = _config

        Dim settings As New ServiceSettings
        If File.Exists(_settingsPath) Then
            Using reader As New StreamReader(_settingsPath)
                settings = New XmlSerializer(GetType(ServiceSettings)).Deserialize(reader)
            End Using
        Else
            settings.Tasks.Add(New DbSyncServiceTask)
        End If
        _tasks = New ServiceTasks
        _tasks.AddRange(settings.Tasks)

        _listener = New TcpListener(IPAddress.Any, CInt(Configuration.ConfigurationManager.AppSettings("ServicePort")))
        _listener.Start()
        Dim acceptThread As New Threading.Thread(AddressOf AcceptClients) With {.IsBackground = True}
        acceptThread.Start()

        _timer = New Threading.Timer(AddressOf ReportState, Nothing, 0, 30000)
        ServiceLog.WriteInfoLog("Service Start!")
    End Sub

    Protected Overrides Sub OnStop()
        _timer.Dispose()
        _listener.Stop()
        SyncLock _clients
            For Each client In _clients
                client.Close()
            Next
        End SyncLock
        SyncLock _tasks
            _tasks.StopAllTasks()
            SaveSettings()
        End SyncLock
        ServiceLog.WriteInfoLog("Service Stop!")
    End Sub

    Private Sub SaveSettings()
        Dim settings As New ServiceSettings With {.Tasks = _tasks.GetAllServiceTasks}
        SyncLock _settingsPath
            Using writer As New StreamWriter(_settingsPath)
                Call New XmlSerializer(GetType(ServiceSettings)).Serialize(writer, settings)
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every change of the task list is saved and sent to every connected client.
    ''' </summary>
    Private Sub TasksChanged() Handles _tasks.AddTask, _tasks.UpdateTask, _tasks.DelTask, _tasks.ClearTask
        SaveSettings()
        Dim param = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(_tasks.GetAllTasksParam))
        SyncLock _clients
            For Each client In _clients
                Try
                    Send(client, _packet.FillPacket(UtsWebPacket.Commands.UploadTaskStatus, param))
                Catch ex As Exception
                    ServiceLog.WriteWarningLog($"UploadTaskStatus Error:{ex.Message}")
                End Try
            Next
        End SyncLock
    End Sub

    Private Sub ReportState(state As Object)
        Try
            _group.CheckAliveService()
            _config.NetworkNeiborhood = _group.GetAliveServiceIndexString
            Using localDb As New DbExecutor(UtsDb.LocalDbType, UtsDb.LocalConnString)
                localDb.Open()
                localDb.ExecuteNonQuery(CacheTable.CreateTableString())
                _config.CacheCount = CInt(localDb.ExecuteScalar(localDb.CmdHelper.Search("count(*)", CacheTable.TableName, $"{CacheTable.ColNamesEnum.Uploaded} = 0")))
                localDb.Close()
            End Using
            _config.UpdateServiceInfo()
        Catch ex As Exception
            ServiceLog.WriteErrorLog($"ReportState Error:{ex.Message}")
        End Try
    End Sub

    Private Sub AcceptClients()
        Try
            While True
                Dim client = _listener.AcceptTcpClient()
                Dim clientThread As New Threading.Thread(AddressOf ServeClient) With {.IsBackground = True}
                clientThread.Start(client)
            End While
        Catch ex As SocketException
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Send(client As TcpClient, packet As Byte())
        SyncLock client
            client.GetStream().Write(packet, 0, packet.Length)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fills buffer from the stream; False when the connection closes first.
    ''' </summary>
    Private Shared Function ReadAll(stream As NetworkStream, buffer As Byte(), offset As Integer) As Boolean
        While offset < buffer.Length
            Dim count = stream.Read(buffer, offset, buffer.Length - offset)
            If count = 0 Then Return False
            offset += count
        End While
        Return True
    End Function

    ''' <summary>
    ''' Reads packets until the connection closes: a packet that fails CheckPacket is logged and
    ''' dropped; every other one is answered with its own sequence number and command.
    ''' </summary>
    Private Sub ServeClient(state As Object)
        Dim client As TcpClient = state
        SyncLock _clients
            _clients.Add(client)
        End SyncLock
        Try
            Dim stream = client.GetStream()
            Dim head(5) As Byte
            While ReadAll(stream, head, 0)
                Dim packet(5 + BitConverter.ToUInt16(head, UtsWebPacket.PacketBits.ParamLength)) As Byte
                head.CopyTo(packet, 0)
                If Not ReadAll(stream, packet, UtsWebPacket.PacketBits.Param) Then Exit While
                Try
                    _packet.CheckPacket(packet)
                Catch ex As Exception
                    ServiceLog.WriteWarningLog($"Drop Packet:{ex.Message}")
                    Continue While
                End Try

                Dim sn = packet(UtsWebPacket.PacketBits.SerialNumber)
                Dim cmd = packet(UtsWebPacket.PacketBits.Command)
                Dim reply As String
                ' One command at a time: the clients share the task list.
                SyncLock _tasks
                    Try
                        reply = RunCommand(client, sn, cmd, Text.Encoding.UTF8.GetString(packet, UtsWebPacket.PacketBits.Param, packet.Length - UtsWebPacket.PacketBits.Param))
                    Catch ex As Exception
                        reply = $"Error:{ex.Message}"
                    End Try
                End SyncLock
                Send(client, _packet.FillPacket(sn, cmd, Text.Encoding.UTF8.GetBytes(reply)))
            End While
        Catch ex As Exception
            ServiceLog.WriteDebugLog($"Client Closed:{ex.Message}")
        Finally
            SyncLock _clients
                _clients.Remove(client)
            End SyncLock
            _apps.CancelClientBind(client)
            client.Close()
        End Try
    End Sub

    Private Function FileTask(name As String) As ListenJsonFileServiceTask
        Dim task = _tasks.GetAllServiceTasks.OfType(Of ListenJsonFileServiceTask).FirstOrDefault(Function(t) t.TaskName = name)
        If task Is Nothing Then Throw New Exception($"ListenJsonFile {name} is nonexistent!")
        Return task
    End Function

    ''' <summary>
    ''' The parameters of one task as JSON, or of all tasks when name is empty.
    ''' </summary>
    Private Function TaskParams(name As String) As String
        If name = "" Then Return JsonConvert.SerializeObject(_tasks.GetAllTasksParam)
        Return JsonConvert.SerializeObject(_tasks.GetTaskParams(name))
    End Function

    Private Function RunCommand(client As TcpClient, sn As Byte, cmd As Byte, param As String) As String
        Dim info As Dictionary(Of String, String)
        Select Case CType(cmd, UtsWebPacket.Commands)
            Case UtsWebPacket.Commands.Heartbeat
                If param <> "" Then _group.Add(New OtherService(CInt(param), sn))
                Return _config.DsIndex.ToString
            Case UtsWebPacket.Commands.SetLogType
                ServiceLog.LogType = [Enum].Parse(GetType(ServiceLog.LogTypeEnum), param)
                Return ServiceLog.LogType.ToString
            Case UtsWebPacket.Commands.GetLogType
                Return ServiceLog.LogType.ToString
            Case UtsWebPacket.Commands.AddServiceTask
                info = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(param)
                _tasks.Add(info)
                Return TaskParams(info("Name"))
            Case UtsWebPacket.Commands.DelServiceTask
                _tasks.RemoveAt(param)
                Return param
            Case UtsWebPacket.Commands.GetServiceTask
                Return TaskParams(param)
            Case UtsWebPacket.Commands.SetServiceTask
                info = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(param)
                _tasks.SetTaskParams(info("Name"), info)
                Return TaskParams(info("Name"))
            Case UtsWebPacket.Commands.StartServiceTask
                If param = "" Then _tasks.StartAllTasks() Else _tasks.StartTask(param)
                Return TaskParams(param)
            Case UtsWebPacket.Commands.StopServiceTask
                If param = "" Then _tasks.StopAllTasks() Else _tasks.StopTask(param)
                Return TaskParams(param)
            Case UtsWebPacket.Commands.RestartServiceTask
                If param = "" Then _tasks.RestartAllTasks() Else _tasks.RestartTask(param)
                Return TaskParams(param)
            Case UtsWebPacket.Commands.UploadFile
                info = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(param)
                Dim filePath = FileTask(info("Name")).FilePath
                File.AppendAllText(filePath, info("Text"))
                Return New FileInfo(filePath).Length.ToString
            Case UtsWebPacket.Commands.ReadFileSize
                Return New FileInfo(FileTask(param).FilePath).Length.ToString
            Case UtsWebPacket.Commands.UploadAppStatus, UtsWebPacket.Commands.SetAppStatus
                Dim app = _apps.GetApp(JsonConvert.DeserializeObject(Of UtsApp)(param).Name)
                JsonConvert.PopulateObject(param, app)
                If cmd = UtsWebPacket.Commands.UploadAppStatus Then
                    app.Client = client
                    _apps.BindClientAndApp(client, app)
                End If
                Return ""
            Case UtsWebPacket.Commands.GetAppStatus
                Return JsonConvert.SerializeObject(_apps.GetAllApps)
            Case Else
                Throw New Exception($"Unknown Command:{cmd}")
        End Select
    End Function
End Class
