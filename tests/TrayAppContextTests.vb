Imports System.Reflection

Public Class TrayAppContextTests
    <Fact>
    Public Sub TheTrayMenu_ListsAdaptersProfilesAndPorts_AndAppliesAClickedProfile()
        Dim netshLog = Path.GetTempFileName()
        ' Both variables point at fresh temp files: netsh commands go to the log, and the device
        ' list holds only COM3.
        Environment.SetEnvironmentVariable("NETSH_LOG", netshLog)
        Environment.SetEnvironmentVariable("SETUPAPI_DEVICES", Path.GetTempFileName())
        File.WriteAllLines(Environment.GetEnvironmentVariable("SETUPAPI_DEVICES"), {"ACPI\PNP0501\1|COM3||Communications Port"})
        File.Delete(NetworkManagerTests.StorePath)
        ' Index 1 of the seeded defaults is PLC Subnet 1; after its interface is moved to lo, it
        ' is saved as the only profile, so the menu lists exactly one.
        Dim profile = NetworkManager.LoadProfiles()(1)
        profile.InterfaceName = "lo"
        NetworkManager.SaveProfiles({profile}.ToList())

        Dim tray As New TrayAppContext()
        Dim ended = False
        AddHandler tray.ThreadExit, Sub() ended = True
        ' The menu field is private, so it is read by reflection.
        Dim menu = CType(GetType(TrayAppContext).GetField("_trayMenu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(tray), ContextMenuStrip)
        Dim items = menu.Items.Cast(Of ToolStripItem)().ToList()
        Assert.Equal(AdapterReader.GetAllCurrentAdapters().Count, items.TakeWhile(Function(i) TypeOf i IsNot ToolStripSeparator).Count(Function(i) Not i.Enabled))
        ' SkipWhile passes over the disabled adapter rows, and the separators are filtered out,
        ' leaving the profile row and the fixed items.
        Assert.Equal({"PLC Subnet 1 (lo -> 192.168.1.100)", "COM Ports", "Settings...", "Exit"}, items.SkipWhile(Function(i) Not i.Enabled).Where(Function(i) TypeOf i IsNot ToolStripSeparator).Select(Function(i) i.Text))
        Assert.Equal("Communications Port (COM3)", CType(items.First(Function(i) i.Text = "COM Ports"), ToolStripMenuItem).DropDownItems(0).Text)

        ' Clicking the row applies the profile, which logs one static command with gateway and
        ' metric 1.
        items.First(Function(i) i.Text.StartsWith("PLC Subnet 1")).PerformClick()
        Assert.Equal({"interface ipv4 set address name=lo static 192.168.1.100 255.255.255.0 192.168.1.1 1"}, File.ReadAllLines(netshLog))

        ' Exit ends the context, which raises ThreadExit.
        items.First(Function(i) i.Text = "Exit").PerformClick()
        Assert.True(ended)
    End Sub
End Class
