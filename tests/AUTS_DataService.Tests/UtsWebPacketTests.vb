''' <summary>
''' Checks that packets built by FillPacket pass CheckPacket, that the automatic serial number
''' wraps, and that a changed head, an extra byte or a changed parameter byte each make CheckPacket
''' throw.
''' </summary>
Public Class UtsWebPacketTests
    <Fact>
    Public Sub FillPacket_GivesPacketsThatCheckPacketAccepts()
        Dim packet As New UtsWebPacket
        Dim p = packet.FillPacket(7, &H13, {1, 2, 3})
        ' Head &HAA, serial number 7, length 3 low byte first, check value, command &H13, then the
        ' parameter.
        Assert.Equal(New Byte() {&HAA, 7, 3, 0, p(4), &H13, 1, 2, 3}, p)
        Assert.True(packet.CheckPacket(p))

        ' The numbered overloads count from 0 and wrap 255 back to 0.
        Assert.Equal(0, packet.FillPacket(1)(1))
        ' Both overloads share one counter, so using numbers 1 to 255 here leaves 0 for the next
        ' packet.
        For i = 1 To 255
            Assert.True(packet.CheckPacket(packet.FillPacket(1, New Byte() {})))
        Next
        Assert.Equal(0, packet.FillPacket(1)(1))
    End Sub

    <Fact>
    Public Sub CheckPacket_ThrowsOnBadHeadLengthAndCheckValue()
        Dim packet As New UtsWebPacket
        Dim badHead = packet.FillPacket(1, {5})
        badHead(0) = &HAB
        Assert.StartsWith("Invalid Packet Head", Assert.Throws(Of Exception)(Function() packet.CheckPacket(badHead)).Message)
        Dim badLength = packet.FillPacket(1, {5}).Concat({CByte(0)}).ToArray
        Assert.StartsWith("Invalid Packet Lengnt", Assert.Throws(Of Exception)(Function() packet.CheckPacket(badLength)).Message)
        Dim badCheck = packet.FillPacket(1, {5})
        badCheck(6) = 6
        Assert.StartsWith("Invalid Packet CheckValue", Assert.Throws(Of Exception)(Function() packet.CheckPacket(badCheck)).Message)
    End Sub
End Class
