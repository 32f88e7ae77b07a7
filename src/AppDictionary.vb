Imports UTS_Core.UTSModule.Test.StatusMonitor
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

''' <summary>
''' UtsApp holds one station app's identity and status. The constructor fills every string with
''' empty and sets the statuses to their closed or stopped values, so a new record never has
''' Nothing in its text fields.
''' </summary>
Public Class UtsApp
    Enum AppStatus
        Started
        Closed
    End Enum

    Public Sub New()
        Me.Name = String.Empty
        Me.ProjectName = String.Empty
        Me.StationName = String.Empty
        Me.TestPlan = String.Empty
        Me.Version = String.Empty
        Me.UtsStatus = ComportStatusMonitor.ComPortConnectStatusEnum.Closed
        Me.TestStatus = TestCommandStatusMonitor.TestCommandStatusEnum.Stop
        Me.Status = AppStatus.Closed
    End Sub

    Public Property Name As String
    Public Property ProjectName As String
    Public Property StationName As String
    Public Property TestPlan As String
    Public Property Version As String

    ''' <summary>
    ''' The enum is written to JSON by name ("Started" or "Closed") rather than by number.
    ''' UtsStatus, TestStatus and Client below are left out of JSON output.
    ''' </summary>
    <JsonConverter(GetType(StringEnumConverter))>
    Public Property Status As AppStatus

    <JsonIgnore>
    Public Property UtsStatus As ComportStatusMonitor.ComPortConnectStatusEnum

    <JsonIgnore>
    Public Property TestStatus As TestCommandStatusMonitor.TestCommandStatusEnum

    <JsonIgnore>
    Public Property Client As Net.Sockets.TcpClient
End Class

Public Class UtsAppManager
    ''' <summary>
    ''' _appDic keys records by app name. _clientDic maps each connected TcpClient to the same
    ''' UtsApp instances, so a change made through either dictionary is seen through the other.
    ''' </summary>
    Private _appDic As New Dictionary(Of String, UtsApp)
    Private _clientDic As New Dictionary(Of Net.Sockets.TcpClient, UtsApp)

    ''' <summary>
    ''' A duplicate name is ignored, and the first record added under that name is kept.
    ''' </summary>
    Sub AddApp(app As UtsApp)
        If _appDic.ContainsKey(app.Name) = False Then
            _appDic.Add(app.Name, app)
        End If
    End Sub

    Public Function AppExists(appName As String) As Boolean
        Return _appDic.ContainsKey(appName)
    End Function

    ''' <summary>
    ''' An unknown name gets an empty UtsApp registered under it, so this never returns Nothing.
    ''' The static lock belongs to this method alone and only serializes GetApp calls.
    ''' </summary>
    Public Function GetApp(appName As String) As UtsApp
        Static lockObj As New Object
        SyncLock lockObj
            If _appDic.ContainsKey(appName) = False Then
                WriteDebugLog($"{appName} Add!")
                _appDic.Add(appName, New UtsApp)
            End If
            Return _appDic(appName)
        End SyncLock
    End Function

    Public Function GetAllApps() As List(Of UtsApp)
        Return _appDic.Values.ToList
    End Function

    ''' <summary>
    ''' Returns Nothing for a client that was never bound or has since been unbound.
    ''' </summary>
    Public Function GetClientBindApp(client As Net.Sockets.TcpClient) As UtsApp
        If _clientDic.ContainsKey(client) Then
            Return _clientDic(client)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A client that is already bound keeps its first app, and a second call for it does
    ''' nothing.
    ''' </summary>
    Sub BindClientAndApp(client As Net.Sockets.TcpClient, app As UtsApp)
        SyncLock _clientDic
            If _clientDic.ContainsKey(client) = False Then
                _clientDic.Add(client, app)
                WriteDebugLog($"{_clientDic(client).Name} Connect!")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unbinding marks the app Closed and clears its Client, but the app stays in _appDic and
    ''' is still returned by GetAllApps. An unknown client is ignored.
    ''' </summary>
    Sub CancelClientBind(client As Net.Sockets.TcpClient)
        ' The same lock as BindClientAndApp, as clients connect and disconnect on their own threads.
        SyncLock _clientDic
            If _clientDic.ContainsKey(client) Then
                WriteDebugLog($"{_clientDic(client).Name} Disconnect!")
                _clientDic(client).Status = UtsApp.AppStatus.Closed
                _clientDic(client).Client = Nothing
                _clientDic.Remove(client)
            End If
        End SyncLock
    End Sub

End Class
