Imports System.Net.Sockets

''' <summary>
''' Builds command packets with parameters and validates packets that arrive.
''' </summary>
Public Interface IDataPacket
    Function FillPacket(cmd As Byte, param As Byte()) As Byte()
    Function CheckPacket(packet As Byte()) As Boolean
End Interface
