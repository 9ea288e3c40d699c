Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

''' <summary>
''' Collects the IPv4 settings of every adapter that is up and is neither loopback nor tunnel.
''' GetAllCurrentAdapters filters the system's interfaces and passes only each survivor's name to
''' GetCurrentAdapterSettings. That method looks the interface up again by name and fills a
''' NetworkAdapterInfo. No state is shared between calls, and each lookup enumerates the interfaces
''' afresh.
''' </summary>
Public Module AdapterReader
    Public Function GetAllCurrentAdapters() As List(Of NetworkAdapterInfo)
        Dim AllAdapters As List(Of NetworkAdapterInfo) = New List(Of NetworkAdapterInfo)()

        For Each NetInterface In NetworkInterface.GetAllNetworkInterfaces()

            If NetInterface.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
            If NetInterface.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For
            If NetInterface.OperationalStatus <> OperationalStatus.Up Then Continue For

            AllAdapters.Add(GetCurrentAdapterSettings(NetInterface.Name))
        Next

        Return AllAdapters
    End Function

    Public Function GetCurrentAdapterSettings(InterfaceName As String) As NetworkAdapterInfo
        Dim ReturnInfo As New NetworkAdapterInfo() With {.InterfaceName = InterfaceName}

        Dim matchedInterface = NetworkInterface.GetAllNetworkInterfaces().FirstOrDefault(Function(n) n.Name.Equals(InterfaceName, StringComparison.OrdinalIgnoreCase))
        ' An unknown name returns an object with only InterfaceName set, so the other fields keep
        ' their defaults.
        If matchedInterface Is Nothing Then Return ReturnInfo

        Dim ipProperties As IPInterfaceProperties = matchedInterface.GetIPProperties()

        Dim ipv4InterfaceProperties As IPv4InterfaceProperties = ipProperties.GetIPv4Properties()
        ' GetIPv4Properties can return Nothing when the adapter has no IPv4 support, and IsDhcp
        ' then stays at its default.
        If ipv4InterfaceProperties IsNot Nothing Then
            ReturnInfo.IsDhcp = ipv4InterfaceProperties.IsDhcpEnabled
        End If

        For Each UnicastIpInfo As UnicastIPAddressInformation In ipProperties.UnicastAddresses
            If UnicastIpInfo.Address.AddressFamily = AddressFamily.InterNetwork Then
                ReturnInfo.IpAddress = UnicastIpInfo.Address.ToString()
                ' If that address has no mask, the loop stops and SubnetMask stays unset.
                If UnicastIpInfo.IPv4Mask Is Nothing Then Exit For
                ReturnInfo.SubnetMask = UnicastIpInfo.IPv4Mask.ToString()
                Exit For
            End If
        Next

        ' IPv6 gateways are skipped, and when there is no IPv4 gateway, Gateway stays unset.
        Dim Gateway As GatewayIPAddressInformation = ipProperties.GatewayAddresses.FirstOrDefault(Function(g) g.Address.AddressFamily = AddressFamily.InterNetwork)
        If Gateway IsNot Nothing Then
            ReturnInfo.Gateway = Gateway.Address.ToString()
        End If

        Return ReturnInfo
    End Function
End Module
