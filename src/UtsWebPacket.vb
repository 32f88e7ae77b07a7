Imports System.Net.Sockets

''' <summary>
''' Turns commands into byte packets and validates packets that arrive. Every packet follows the
''' PacketBits layout: head 0xAA, sequence number, two-byte parameter length, checksum, command,
''' then parameters. Its length is therefore always six plus the parameter count. The checksum is
''' computed while its own byte is still zero, and CheckPacket expects the check over the whole
''' finished packet to come out zero.
''' </summary>
Public Class UtsWebPacket
    Implements IDataPacket

    ''' <summary>
    ''' Byte offsets into a packet; ParamLength takes up offsets 2 and 3, which is why CheckValue
    ''' starts at 4.
    ''' </summary>
    Public Enum PacketBits As Integer
        Head = 0
        SerialNumber = 1
        ParamLength = 2
        CheckValue = 4
        Command = 5
        Param = 6
    End Enum

    <Flags>
    Public Enum Commands As Integer
        Heartbeat = &H1
        SetLogType = &H2
        GetLogType = &H3
        UploadTaskStatus = &H10
        AddServiceTask = &H11
        DelServiceTask = &H12
        GetServiceTask = &H13
        SetServiceTask = &H14
        StartServiceTask = &H15
        StopServiceTask = &H16
        RestartServiceTask = &H17
        UploadFile = &H21
        ReadFileSize = &H22
        UploadAppStatus = &H30
        GetAppStatus = &H31
        SetAppStatus = &H32
    End Enum

    ''' <summary>
    ''' Sequence number for the next packet; the two auto-numbered FillPacket overloads advance it,
    ''' wrapping 255 back to 0.
    ''' </summary>
    Private _packetSn As Integer = 0

    ''' <summary>
    ''' Builds a packet with no parameters: six bytes with a length field of 00 00.
    ''' </summary>
    Public Function FillPacket(cmd As Byte) As Byte()
        Dim packet(5) As Byte
        packet(PacketBits.Head) = &HAA
        packet(PacketBits.SerialNumber) = CByte(_packetSn)
        packet(PacketBits.ParamLength) = 0
        packet(PacketBits.ParamLength + 1) = 0
        packet(PacketBits.CheckValue) = 0
        packet(PacketBits.Command) = cmd
        ' The checksum byte must still be zero here so the computed value covers the rest of the
        ' packet.
        packet(PacketBits.CheckValue) = CheckSum.GetPacketCheck(packet)

        _packetSn += 1
        If _packetSn > 255 Then
            _packetSn = 0
        End If

        Return packet
    End Function

    Public Function FillPacket(cmd As Byte, param As Byte()) As Byte() Implements IDataPacket.FillPacket
        ' An upper bound of 5 + n gives 6 + n bytes, so a 3-byte param makes a 9-byte packet.
        Dim packet(5 + param.Length) As Byte
        packet(PacketBits.Head) = &HAA
        packet(PacketBits.SerialNumber) = CByte(_packetSn)
        ' Writes the length in BitConverter byte order; CShort throws OverflowException when param
        ' is longer than 32767 bytes.
        Array.Copy(BitConverter.GetBytes(CShort(param.Length)), 0, packet, PacketBits.ParamLength, 2)
        packet(PacketBits.CheckValue) = 0
        packet(PacketBits.Command) = cmd
        Array.Copy(param, 0, packet, PacketBits.Param, param.Length)

        packet(PacketBits.CheckValue) = CheckSum.GetPacketCheck(packet)

        _packetSn += 1
        If _packetSn > 255 Then
            _packetSn = 0
        End If

        Return packet
    End Function

    ''' <summary>
    ''' Uses the caller's sequence number and leaves _packetSn unchanged.
    ''' </summary>
    Public Function FillPacket(sn As Byte, cmd As Byte, param As Byte()) As Byte()
        Dim packet(5 + param.Length) As Byte
        packet(PacketBits.Head) = &HAA
        packet(PacketBits.SerialNumber) = sn
        Array.Copy(BitConverter.GetBytes(CShort(param.Length)), 0, packet, PacketBits.ParamLength, 2)
        packet(PacketBits.CheckValue) = 0
        packet(PacketBits.Command) = cmd
        Array.Copy(param, 0, packet, PacketBits.Param, param.Length)

        packet(PacketBits.CheckValue) = CheckSum.GetPacketCheck(packet)

        Return packet
    End Function


    ''' <summary>
    ''' Never returns False: each failed check throws, so callers must catch.
    ''' </summary>
    Public Function CheckPacket(packet As Byte()) As Boolean Implements IDataPacket.CheckPacket
        If (packet(PacketBits.Head) <> &HAA) Then
            Throw New Exception(String.Format("Invalid Packet Head!Src:{0} Dest:{1}", packet(PacketBits.Head), &HAA))
        End If

        ' A 9-byte packet must declare a parameter length of 3.
        Dim srcParamLen As Integer = packet.Length - PacketBits.Param
        If BitConverter.ToInt16(packet, PacketBits.ParamLength) <> srcParamLen Then
            Throw New Exception(String.Format("Invalid Packet Lengnt!Src:{0} Dest:{1}", packet(PacketBits.ParamLength), srcParamLen))
        End If

        If CheckSum.GetPacketCheck(packet) <> 0 Then
            Throw New Exception(String.Format("Invalid Packet CheckValue!Src:{0}", BitConverter.ToString(packet)))
        End If

        Return True
    End Function

    Public Class PublicIpChangedEventArgs
        Inherits EventArgs

        Public Property PublicIP As Net.IPAddress

        Public Sub New(ip As Net.IPAddress)
            PublicIP = ip
        End Sub
    End Class

    Public Class AddTaskEventArgs
        Inherits EventArgs
        Public Property JsonString As String

        Public Sub New(json As String)
            JsonString = json
        End Sub
    End Class

End Class
