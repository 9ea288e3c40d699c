Imports System.Reflection

''' <summary>
''' Drives SettingsForm through its own controls, on a store freshly seeded with the defaults.
''' </summary>
Public Class SettingsFormTests
    Implements IDisposable

    ''' <summary>
    ''' The form is built by this initializer before the constructor body runs, so it exists before
    ''' the store is deleted; it is shown only afterwards.
    ''' </summary>
    Private ReadOnly _form As New SettingsForm()
    ''' <summary>
    ''' This counts ProfilesUpdated raises; each test expects exactly one, so a refused attempt must
    ''' raise none.
    ''' </summary>
    Private _updates As Integer

    Public Sub New()
        ' Deleting the store means that the next load seeds the four defaults, which the indexes
        ' and counts below rely on.
        File.Delete(NetworkManagerTests.StorePath)
        AddHandler _form.ProfilesUpdated, Sub() _updates += 1
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Dispose()
    End Sub

    ''' <summary>Reads one of the form's private controls, a plain field or a WithEvents property.</summary>
    Private Function Control(Of T)(name As String) As T
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim field = GetType(SettingsForm).GetField(name, flags)
        ' A WithEvents control compiles to a property over a differently named backing field, so
        ' the field lookup yields Nothing and the property with that name is read instead.
        Return CType(If(field?.GetValue(_form), GetType(SettingsForm).GetProperty(name, flags).GetValue(_form)), T)
    End Function

    <Fact>
    Public Sub AddNew_RefusesAnEmptyName_ThenSavesTheNewProfile()
        Using boxes As New MessageBoxWatcher()
            ' A name of only spaces counts as empty, so the add is refused and the store keeps its
            ' four profiles.
            Control(Of TextBox)("TxtProfileName").Text = "  "
            Control(Of Button)("BtnAdd").PerformClick()
            Assert.Equal({"Validation Error: Profile Name and Interface are required."}, boxes.Shown)
            Assert.Equal(4, NetworkManager.LoadProfiles().Count)

            Control(Of TextBox)("TxtProfileName").Text = "Bench"
            ' Unchecking DHCP makes the new profile static, which the later assertion on IsDhcp
            ' checks.
            Control(Of CheckBox)("ChkDhcp").Checked = False
            Control(Of TextBox)("TxtIP").Text = "10.1.2.3"
            Control(Of Button)("BtnAdd").PerformClick()
        End Using
        Dim added = NetworkManager.LoadProfiles().Last()
        Assert.Equal("Bench", added.ProfileName)
        Assert.Equal("10.1.2.3", added.IpAddress)
        Assert.False(added.IsDhcp)
        Assert.Equal(5, Control(Of ListBox)("LstProfiles").Items.Count)
        Assert.Equal(1, _updates)
    End Sub

    <Fact>
    Public Sub SaveEdit_ChangesTheSelectedProfileInTheStore()
        ' Index 1 is the seeded "PLC Subnet 1"; selecting it fills the fields, so the gateway,
        ' which is left untouched, is saved unchanged as 192.168.1.1.
        Control(Of ListBox)("LstProfiles").SelectedIndex = 1
        Control(Of TextBox)("TxtProfileName").Text = "PLC Line 4"
        Control(Of TextBox)("TxtIP").Text = "192.168.4.100"
        Control(Of Button)("BtnSaveEdit").PerformClick()

        Dim profiles = NetworkManager.LoadProfiles()
        Assert.Equal(4, profiles.Count)
        Assert.Equal("PLC Line 4", profiles(1).ProfileName)
        Assert.Equal("192.168.4.100", profiles(1).IpAddress)
        Assert.Equal("192.168.1.1", profiles(1).Gateway)
        Assert.Equal(1, _updates)
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheSelectedProfileFromTheStore()
        ' Index 3 is the last default, so three profiles remain in both the store and the list.
        Control(Of ListBox)("LstProfiles").SelectedIndex = 3
        Control(Of Button)("BtnDelete").PerformClick()

        Assert.Equal({"DHCP (Auto IP)", "PLC Subnet 1", "PLC Subnet 0"}, NetworkManager.LoadProfiles().Select(Function(p) p.ProfileName))
        Assert.Equal(3, Control(Of ListBox)("LstProfiles").Items.Count)
        Assert.Equal(1, _updates)
    End Sub
End Class
