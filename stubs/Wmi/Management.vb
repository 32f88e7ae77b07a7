' Stand-in for WMI's System.Management: a searcher whose Get gives one ManagementObject per
' network adapter, read from System.Net.NetworkInformation. Only the properties that
' ServiceConfig reads are filled: IPEnabled, MACAddress and IpAddress.

Namespace System.Management

    Public Class ManagementObjectSearcher
        ''' <summary>
        ''' The query text is ignored here, while System.Management runs it as a WMI query; in this
        ''' stub Get always lists every adapter that is not a loopback.
        ''' </summary>
        Public Sub New(query As String)
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim moc As New ManagementObjectCollection
            For Each nic In NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                Dim mo As New ManagementObject
                mo.Values("IPEnabled") = nic.OperationalStatus = OperationalStatus.Up AndAlso nic.Supports(NetworkInterfaceComponent.IPv4)
                mo.Values("MACAddress") = String.Join(":", nic.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))
                mo.Values("IpAddress") = nic.GetIPProperties().UnicastAddresses.Select(Function(a) a.Address.ToString()).ToArray()
                moc.Add(mo)
            Next
            Return moc
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Friend ReadOnly Values As New Dictionary(Of String, Object)

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Values(name)
            End Get
        End Property
    End Class

End Namespace
