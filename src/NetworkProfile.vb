''' <summary>
''' Holds one interface's addressing settings as a named profile, with a new GUID string as its Id
''' for each instance, and gives a one-line label for display.
''' </summary>
Public Class NetworkProfile
    Public Property Id As String = Guid.NewGuid().ToString()
    Public Property ProfileName As String = ""
    Public Property InterfaceName As String = "Ethernet"
    Public Property IsDhcp As Boolean = False
    Public Property IpAddress As String = ""
    Public Property SubnetMask As String = "255.255.255.0"
    Public Property Gateway As String = ""

    Public Overrides Function ToString() As String
        ' When IsDhcp is set, the label shows DHCP and leaves out IpAddress, e.g. "Home (Ethernet
        ' -> DHCP)".
        If IsDhcp Then
            Return $"{ProfileName} ({InterfaceName} -> DHCP)"
        Else
            Return $"{ProfileName} ({InterfaceName} -> {IpAddress})"
        End If
    End Function
End Class
