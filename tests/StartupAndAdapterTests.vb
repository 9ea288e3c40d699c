Imports Microsoft.Win32

Public Class StartupAndAdapterTests
    <Fact>
    Public Sub StartWithWindows_IsSetAsTheProgramsPathUnderRun_ThenCleared()
        ' This writes to the real current user's Run key and ends by clearing it, so no startup
        ' entry is left behind.
        StartupManager.SetStartWithWindows(True)
        Assert.True(StartupManager.IsStartWithWindowsEnabled())
        Using runKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
            ' The path is stored in quotes, so a path with spaces stays a single command.
            Assert.Equal($"""{Application.ExecutablePath}""", runKey.GetValue("KeIP"))
        End Using

        StartupManager.SetStartWithWindows(False)
        Assert.False(StartupManager.IsStartWithWindowsEnabled())
    End Sub

    <Fact>
    Public Sub AdapterReader_ReadsAnAdaptersIPv4Settings_AndListsNoLoopback()
        ' An unknown name gives empty settings under the given name rather than an error.
        Dim unknown = AdapterReader.GetCurrentAdapterSettings("no such adapter")
        Assert.Equal({"no such adapter", "", "", ""}, {unknown.InterfaceName, unknown.IpAddress, unknown.SubnetMask, unknown.Gateway})

        Dim loopback = AdapterReader.GetCurrentAdapterSettings("lo")
        Assert.Equal({"127.0.0.1", "255.0.0.0"}, {loopback.IpAddress, loopback.SubnetMask})
        ' Loopback can be read by name, yet it is left out of the full adapter list.
        Assert.DoesNotContain(AdapterReader.GetAllCurrentAdapters(), Function(a) a.InterfaceName = "lo")
    End Sub
End Class
