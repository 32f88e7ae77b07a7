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
