''' <summary>
''' Records a task's error: it goes to the error log and to the running service's ServiceConfig,
''' so that the next UpdateServiceInfo reports it.
''' </summary>
Public Module ServiceError
    ''' <summary>
    ''' Set by the service start.
    ''' </summary>
    Public Config As ServiceConfig

    Public Sub RecodeError(type As String, msg As String)
        WriteErrorLog($"{type}:{msg}")
        Config?.UpdateErrMsg(type, msg)
    End Sub
End Module
