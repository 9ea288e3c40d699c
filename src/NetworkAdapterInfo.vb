''' <summary>
''' Holds one adapter's DHCP flag and address strings; InterfaceName alone starts as Nothing.
''' </summary>
Public Class NetworkAdapterInfo
    Public Property InterfaceName As String
    Public Property IsDhcp As Boolean
    Public Property IpAddress As String = ""
    Public Property SubnetMask As String = ""
    Public Property Gateway As String = ""
End Class
