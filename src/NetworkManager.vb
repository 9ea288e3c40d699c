Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text.Json

''' <summary>
''' Keeps network profiles in a per-user JSON file and applies a chosen profile by running netsh.
''' LoadProfiles seeds the file with defaults built for the first non-loopback, non-tunnel adapter
''' when no file exists. Save, export and import all use one indented serializer setting.
''' ApplyProfile checks a profile first, then sets the IPv4 address, and for DHCP resets DNS as
''' well. Errors are shown in message boxes inside these methods rather than thrown, so callers see
''' only a return value or an empty list.
''' </summary>
Public Module NetworkManager
    Private ReadOnly ConfigPath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "IPProfileManager",
        "ip_profiles.json")

    Private ReadOnly SerializerOptions As New JsonSerializerOptions With {
        .WriteIndented = True
    }

    ''' <summary>
    ''' When the file is missing, the defaults are written and returned. JSON that is literally
    ''' null, or any read or parse failure, gives an empty list and leaves the file as it is, so a
    ''' corrupt file stays until something saves over it.
    ''' </summary>
    Public Function LoadProfiles() As List(Of NetworkProfile)
        Try
            If Not File.Exists(ConfigPath) Then
                Dim defaults = GetDefaultProfiles()
                SaveProfiles(defaults)
                Return defaults
            End If

            Dim json = File.ReadAllText(ConfigPath)
            Return If(JsonSerializer.Deserialize(Of List(Of NetworkProfile))(json), New List(Of NetworkProfile))
        Catch ex As Exception
            Return New List(Of NetworkProfile)
        End Try
    End Function

    ''' <summary>
    ''' Takes the first adapter in enumeration order that is neither loopback nor tunnel, whether or
    ''' not it is up; if there is none, every profile targets an interface named Ethernet. The
    ''' subnet 2 profile has an empty gateway, so ApplyProfile sends it without gateway and metric.
    ''' </summary>
    Private Function GetDefaultProfiles() As List(Of NetworkProfile)
        Dim adapter = NetworkInterface.GetAllNetworkInterfaces().FirstOrDefault(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso n.NetworkInterfaceType <> NetworkInterfaceType.Tunnel)
        Dim ifaceName = If(adapter IsNot Nothing, adapter.Name, "Ethernet")

        Return New List(Of NetworkProfile) From {
            New NetworkProfile With {.ProfileName = "DHCP (Auto IP)", .InterfaceName = ifaceName, .IsDhcp = True},
            New NetworkProfile With {.ProfileName = "PLC Subnet 1", .InterfaceName = ifaceName, .IsDhcp = False, .IpAddress = "192.168.1.100", .SubnetMask = "255.255.255.0", .Gateway = "192.168.1.1"},
            New NetworkProfile With {.ProfileName = "PLC Subnet 0", .InterfaceName = ifaceName, .IsDhcp = False, .IpAddress = "192.168.0.100", .SubnetMask = "255.255.255.0", .Gateway = "192.168.0.1"},
            New NetworkProfile With {.ProfileName = "HMI Commissioning (Subnet 2)", .InterfaceName = ifaceName, .IsDhcp = False, .IpAddress = "192.168.2.100", .SubnetMask = "255.255.255.0", .Gateway = ""}
        }
    End Function

    ''' <summary>
    ''' Failures show a message box instead of propagating, so a caller cannot tell whether the file
    ''' was written. The whole file is replaced.
    ''' </summary>
    Public Sub SaveProfiles(profiles As List(Of NetworkProfile))
        Try
            Dim dir = Path.GetDirectoryName(ConfigPath)
            If Not Directory.Exists(dir) AndAlso Not String.IsNullOrEmpty(dir) Then
                Directory.CreateDirectory(dir)
            End If

            Dim json = JsonSerializer.Serialize(profiles, SerializerOptions)
            File.WriteAllText(ConfigPath, json)
        Catch ex As Exception
            MessageBox.Show($"Failed to save configuration: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Checks that a value is a single IP address token, free of quotes or inner spaces
    Private Function IsPlainIp(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Dim trimmed = value.Trim()
        If trimmed.Any(Function(c) Char.IsWhiteSpace(c) OrElse c = """"c) Then Return False
        Dim parsed As IPAddress = Nothing
        ' TryParse also accepts IPv6 text, so this confirms a single address token, not
        ' specifically an IPv4 one.
        Return IPAddress.TryParse(trimmed, parsed)
    End Function

    ' Rejects profile values that could add extra netsh arguments
    Private Function IsSafeProfile(profile As NetworkProfile) As Boolean
        ' The interface name is later wrapped in double quotes, so a quote or line break in it is
        ' refused; a null name counts as empty and passes.
        If If(profile.InterfaceName, "").IndexOfAny({""""c, ChrW(13), ChrW(10)}) >= 0 Then Return False
        ' DHCP commands never include the address fields, so they are not checked.
        If profile.IsDhcp Then Return True
        If Not IsPlainIp(profile.IpAddress) Then Return False
        If Not IsPlainIp(profile.SubnetMask) Then Return False
        ' A blank gateway is allowed and makes ApplyProfile leave out the gateway and metric.
        If Not String.IsNullOrWhiteSpace(profile.Gateway) AndAlso Not IsPlainIp(profile.Gateway) Then Return False
        Return True
    End Function

    Public Function ApplyProfile(profile As NetworkProfile) As Boolean
        Try
            If Not IsSafeProfile(profile) Then
                MessageBox.Show("The profile contains an invalid interface name or IP address.", "Network Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Dim arguments As String
            If profile.IsDhcp Then
                arguments = $"interface ipv4 set address name=""{profile.InterfaceName}"" source=dhcp"
            Else
                If String.IsNullOrWhiteSpace(profile.Gateway) Then
                    arguments = $"interface ipv4 set address name=""{profile.InterfaceName}"" static {profile.IpAddress} {profile.SubnetMask}"
                Else
                    arguments = $"interface ipv4 set address name=""{profile.InterfaceName}"" static {profile.IpAddress} {profile.SubnetMask} {profile.Gateway} 1"
                End If
            End If

            Dim startInfo As New ProcessStartInfo With {
                .FileName = "netsh.exe",
                .Arguments = arguments,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardError = True,
                .RedirectStandardOutput = True
            }

            Using netshProcess As Process = Process.Start(startInfo)
                If netshProcess Is Nothing Then Return False
                ' Both redirected streams are read to the end before waiting, so the text is
                ' complete when the failure message is built.
                Dim outputStr As String = netshProcess.StandardOutput.ReadToEnd()
                Dim errorStr As String = netshProcess.StandardError.ReadToEnd()

                netshProcess.WaitForExit(7000)
                ' Any nonzero exit code counts as failure; the message shows the full command,
                ' then standard error followed by standard output.
                If netshProcess.ExitCode <> 0 Then
                    Dim combined = (errorStr & vbCrLf & outputStr).Trim()
                    MessageBox.Show($"Command failed: netsh {arguments}" & vbCrLf & vbCrLf &
                                    $"Output: {combined}", "Network Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            End Using

            ' Only DHCP touches DNS: switching to DHCP also returns the DNS servers to DHCP, while
            ' a static profile keeps whatever DNS servers were set. The result of this second call
            ' is not checked, so success depends only on the address change.
            If profile.IsDhcp Then
                Dim dnsInfo As New ProcessStartInfo With {
                    .FileName = "netsh.exe",
                    .Arguments = $"interface ipv4 set dnsservers name=""{profile.InterfaceName}"" source=dhcp",
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
                Using dnsProcess = Process.Start(dnsInfo)
                    dnsProcess?.WaitForExit(3000)
                End Using
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show($"Execution failed: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the same indented JSON as the local store, overwriting any file at the path, and
    ''' returns False after showing the error.
    ''' </summary>
    Public Function ExportProfilesToFile(filePath As String, profiles As List(Of NetworkProfile)) As Boolean
        Try
            Dim json = JsonSerializer.Serialize(profiles, SerializerOptions)
            File.WriteAllText(filePath, json)
            Return True
        Catch ex As Exception
            MessageBox.Show($"Failed to export configuration: {ex.Message}", "Export Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the file cannot be read or parsed, but an empty list when the JSON is
    ''' literally null, so callers must handle both. Nothing is saved here.
    ''' </summary>
    Public Function ImportProfilesFromFile(filePath As String) As List(Of NetworkProfile)
        Try
            Dim json = File.ReadAllText(filePath)
            Dim profiles = JsonSerializer.Deserialize(Of List(Of NetworkProfile))(json)
            If profiles Is Nothing Then Return New List(Of NetworkProfile)

            ' Give unique IDs to imported profiles if they lack them
            For Each profile In profiles
                ' The property initializer only covers an Id missing from the JSON; an Id given as
                ' null or empty is set by the deserializer, so it is replaced here with a new
                ' GUID. Ids that are present are kept as they are.
                If String.IsNullOrWhiteSpace(profile.Id) Then profile.Id = Guid.NewGuid().ToString()
            Next
            Return profiles
        Catch ex As Exception
            MessageBox.Show($"Invalid or unreadable configuration file: {ex.Message}", "Import Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function
End Module
