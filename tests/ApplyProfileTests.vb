''' <summary>
''' ApplyProfile runs netsh.exe from PATH, here the stand-in in stubs/, which records each command in
''' the file named by NETSH_LOG. The interface lo exists on every Linux machine.
''' </summary>
Public Class ApplyProfileTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with its own empty log file,
    ''' which the assertions compare line by line.
    ''' </summary>
    Private ReadOnly _netshLog As String = Path.GetTempFileName()

    Public Sub New()
        ' The variable is process-wide and is set before each test so that ApplyProfile's commands
        ' land in this instance's log.
        Environment.SetEnvironmentVariable("NETSH_LOG", _netshLog)
    End Sub

    <Fact>
    Public Sub AStaticProfile_SendsItsGatewayAndMetricOnlyWhenItHasAGateway()
        Assert.True(NetworkManager.ApplyProfile(New NetworkProfile With {.InterfaceName = "lo", .IpAddress = "10.0.0.5", .SubnetMask = "255.255.255.0", .Gateway = "10.0.0.1"}))
        ' A gateway of only a space counts as none, so this command stops after the mask; with a
        ' gateway, as above, the gateway and a metric of 1 follow it.
        Assert.True(NetworkManager.ApplyProfile(New NetworkProfile With {.InterfaceName = "lo", .IpAddress = "10.0.0.6", .SubnetMask = "255.255.0.0", .Gateway = " "}))
        Assert.Equal({"interface ipv4 set address name=lo static 10.0.0.5 255.255.255.0 10.0.0.1 1",
                      "interface ipv4 set address name=lo static 10.0.0.6 255.255.0.0"}, File.ReadAllLines(_netshLog))
    End Sub

    <Fact>
    Public Sub ADhcpProfile_SetsTheAddressThenTheDnsServersToDhcp()
        ' The static address is ignored on the DHCP path, which sends the address command and then
        ' the DNS command, in that order.
        Assert.True(NetworkManager.ApplyProfile(New NetworkProfile With {.InterfaceName = "lo", .IsDhcp = True, .IpAddress = "not used"}))
        Assert.Equal({"interface ipv4 set address name=lo source=dhcp",
                      "interface ipv4 set dnsservers name=lo source=dhcp"}, File.ReadAllLines(_netshLog))
    End Sub

    <Fact>
    Public Sub AProfileWithABadAddress_IsRefusedBeforeNetshRuns()
        Using boxes As New MessageBoxWatcher()
            ' The space in the address would add an extra netsh argument; validation refuses it,
            ' shows one box, and the log stays empty.
            Assert.False(NetworkManager.ApplyProfile(New NetworkProfile With {.InterfaceName = "lo", .IpAddress = "10.0.0.5 gateway=1", .SubnetMask = "255.255.255.0"}))
            Assert.Equal({"Network Configuration Error: The profile contains an invalid interface name or IP address."}, boxes.Shown)
        End Using
        Assert.Empty(File.ReadAllText(_netshLog))
    End Sub

    <Fact>
    Public Sub AProfileForAnInterfaceThisMachineLacks_FailsWithNetshsError()
        Using boxes As New MessageBoxWatcher()
            Assert.False(NetworkManager.ApplyProfile(New NetworkProfile With {.InterfaceName = "no such adapter", .IsDhcp = True}))
            Dim box = Assert.Single(boxes.Shown)
            ' An interface name with spaces appears in quotes in the command, and the box carries
            ' both that command and netsh's own error text.
            Assert.StartsWith("Network Configuration Error: Command failed: netsh interface ipv4 set address name=""no such adapter"" source=dhcp", box)
            Assert.Contains("The interface ""no such adapter"" was not found", box)
        End Using
    End Sub
End Class
