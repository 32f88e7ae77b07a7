Public Class CheckSum

    ''' <summary>
    ''' 計算封包檢查碼
    ''' </summary>
    ''' <param name="packet"></param>
    ''' <returns></returns>
    Public Shared Function GetPacketCheck(packet As Byte()) As Byte
        ' Sums every byte, keeps the low 8 bits and subtracts them from 255. For example,
        ' bytes 200 and 100 sum to 300, which gives 44 and then 211. An empty array gives 255.
        Dim value As Integer
        For Each item In packet
            value += item
        Next
        Dim b As Byte = CByte(255 - (value And &HFF))
        Return b
    End Function

End Class
