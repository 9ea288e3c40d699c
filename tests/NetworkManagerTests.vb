''' <summary>
''' Checks the profile store kept in the user's local application data, and export and import
''' through a chosen file. A first load seeds four default profiles and writes the store. Later
''' loads return exactly what SaveProfiles wrote, and a corrupt store loads as empty without being
''' overwritten. An export read back by import keeps names, Ids and gateways, while an empty Id is
''' replaced with a new GUID. The tests share the real store file, so each one first deletes or
''' rewrites it to reach a known state.
''' </summary>
Public Class NetworkManagerTests
    ''' <summary>
    ''' The settings and tray tests use this same path and delete the file there to get a freshly
    ''' seeded store.
    ''' </summary>
    Friend Shared ReadOnly StorePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "IPProfileManager", "ip_profiles.json")

    <Fact>
    Public Sub LoadProfiles_SeedsTheDefaultsOnFirstLoad_AndTheNextLoadKeepsASave()
        File.Delete(StorePath)
        Dim profiles = NetworkManager.LoadProfiles()
        Assert.Equal({"DHCP (Auto IP)", "PLC Subnet 1", "PLC Subnet 0", "HMI Commissioning (Subnet 2)"}, profiles.Select(Function(p) p.ProfileName))
        Assert.True(File.Exists(StorePath))

        ' Dropping the first default and editing the new first one shows that a save replaces the
        ' whole list, in order.
        profiles.RemoveAt(0)
        profiles(0).IpAddress = "10.20.30.40"
        NetworkManager.SaveProfiles(profiles)
        Dim reloaded = NetworkManager.LoadProfiles()
        Assert.Equal(profiles.Select(Function(p) p.Id), reloaded.Select(Function(p) p.Id))
        Assert.Equal("10.20.30.40", reloaded(0).IpAddress)
    End Sub

    <Fact>
    Public Sub LoadProfiles_OfACorruptFile_GivesNoProfilesAndLeavesTheFile()
        ' Loading first creates the store, and with it its folder, so the corrupt text can be
        ' written there.
        NetworkManager.LoadProfiles()
        File.WriteAllText(StorePath, "{ not json")
        Assert.Empty(NetworkManager.LoadProfiles())
        Assert.Equal("{ not json", File.ReadAllText(StorePath))
    End Sub

    <Fact>
    Public Sub ExportThenImport_KeepsTheProfiles_AndGivesAnEmptyIdANewOne()
        Dim configFile = Path.GetTempFileName()
        ' Bench sets no Id and keeps its default one through export; Office sets an empty Id, and
        ' ToString shows Ethernet for its interface although none is set.
        Dim profiles As New List(Of NetworkProfile) From {
            New NetworkProfile With {.ProfileName = "Bench", .InterfaceName = "eth1", .IpAddress = "10.1.2.3", .Gateway = "10.1.2.1"},
            New NetworkProfile With {.Id = "", .ProfileName = "Office", .IsDhcp = True}
        }
        Assert.True(NetworkManager.ExportProfilesToFile(configFile, profiles))

        Dim imported = NetworkManager.ImportProfilesFromFile(configFile)
        Assert.Equal({"Bench (eth1 -> 10.1.2.3)", "Office (Ethernet -> DHCP)"}, imported.Select(Function(p) p.ToString()))
        Assert.Equal(profiles(0).Id, imported(0).Id)
        Assert.Equal("10.1.2.1", imported(0).Gateway)
        Assert.True(Guid.TryParse(imported(1).Id, Nothing))
    End Sub

    <Fact>
    Public Sub Import_OfAnUnreadableFile_GivesNothing_AndOfNullJson_AnEmptyList()
        Dim configFile = Path.GetTempFileName()
        ' JSON null imports as an empty list with no box, while truncated JSON gives Nothing and
        ' one error box.
        File.WriteAllText(configFile, "null")
        Assert.Empty(NetworkManager.ImportProfilesFromFile(configFile))

        File.WriteAllText(configFile, "[{""ProfileName"": ")
        Using boxes As New MessageBoxWatcher()
            Assert.Null(NetworkManager.ImportProfilesFromFile(configFile))
            Assert.StartsWith("Import Error: Invalid or unreadable configuration file", Assert.Single(boxes.Shown))
        End Using
    End Sub
End Class
