''' <summary>
''' The service's log: one line with time and level per write, appended to AUTS_DataService.log
''' beside the exe. Tasks write from their own threads, so a write is locked. Lines below LogType
''' are not written.
''' </summary>
Public Module ServiceLog
    Public Enum LogTypeEnum
        Debug
        Info
        Warning
        [Error]
    End Enum

    Public Property LogType As LogTypeEnum = LogTypeEnum.Debug

    Private ReadOnly _lockObj As New Object

    Private Sub WriteLog(type As LogTypeEnum, msg As String)
        If type < LogType Then Return
        SyncLock _lockObj
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AUTS_DataService.log"),
                               $"{Now:yyyy-MM-dd HH:mm:ss.fff} [{type}] {msg}{vbCrLf}")
        End SyncLock
    End Sub

    Public Sub WriteDebugLog(msg As String)
        WriteLog(LogTypeEnum.Debug, msg)
    End Sub

    Public Sub WriteInfoLog(msg As String)
        WriteLog(LogTypeEnum.Info, msg)
    End Sub

    Public Sub WriteWarningLog(msg As String)
        WriteLog(LogTypeEnum.Warning, msg)
    End Sub

    Public Sub WriteErrorLog(msg As String)
        WriteLog(LogTypeEnum.Error, msg)
    End Sub
End Module
