Imports System.Net.NetworkInformation
Imports System.Windows.Forms

Public Class SettingsForm

    ''' <summary>
    ''' Replaced by a fresh list from NetworkManager.LoadProfiles on every RefreshProfileList. Edits
    ''' change this list first and are then saved before it is reloaded.
    ''' </summary>
    Private _profiles As List(Of NetworkProfile)
    ''' <summary>
    ''' Raised after each change that is saved (add, edit, delete, load file), never after a file
    ''' export.
    ''' </summary>
    Public Event ProfilesUpdated()

    Public Sub New()
        InitializeComponentCustom()
    End Sub

    ''' <summary>
    ''' This also fires when PopulateNetworkInterfaces sets a default and when a profile's interface
    ''' is selected. On load the profile list is still unbound at that point, so the first adapter's
    ''' live values are shown.
    ''' </summary>
    Private Sub CboInterface_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CboInterface.SelectedIndexChanged
        ' Only read live config when not editing — avoids overwriting loaded/typed values
        If LstProfiles.SelectedIndex < 0 Then PopulateCurrentSettings()
    End Sub

    Private Sub InitializeComponentCustom()
        Me.Text = "KeIP IP Configuration Profiles"
        Me.Size = New Size(580, 505)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        LstProfiles = New ListBox() With {
            .Location = New Point(15, 15),
            .Size = New Size(220, 425)
        }
        Me.Controls.Add(LstProfiles)

        Dim lblProfileName As New Label() With {.Text = "Profile Name:", .Location = New Point(250, 15), .AutoSize = True}
        TxtProfileName = New TextBox() With {.Location = New Point(250, 35), .Width = 290}

        Dim lblInterface As New Label() With {.Text = "Network Interface (Ethernet / USB / Wi-Fi):", .Location = New Point(250, 65), .AutoSize = True}
        CboInterface = New ComboBox() With {
            .Location = New Point(250, 85),
            .Width = 245,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        BtnRefreshAdapters = New Button() With {
            .Location = New Point(500, 84),
            .Size = New Size(40, 24),
            .Text = "🔄"
        }

        ChkDhcp = New CheckBox() With {.Text = "Enable DHCP (Obtain IP automatically)", .Location = New Point(250, 115), .AutoSize = True}

        Dim lblIP As New Label() With {.Text = "IP Address:", .Location = New Point(250, 145), .AutoSize = True}
        TxtIP = New TextBox() With {.Location = New Point(250, 165), .Width = 290}

        Dim lblSubnet As New Label() With {.Text = "Subnet Mask:", .Location = New Point(250, 195), .AutoSize = True}
        TxtSubnet = New TextBox() With {.Location = New Point(250, 215), .Width = 290, .Text = "255.255.255.0"}

        Dim lblGateway As New Label() With {.Text = "Default Gateway (Optional):", .Location = New Point(250, 245), .AutoSize = True}
        TxtGateway = New TextBox() With {.Location = New Point(250, 265), .Width = 290}

        ChkStartWithWindows = New CheckBox() With {
            .Text = "Start KeIP automatically with Windows",
            .AutoSize = True,
            .Location = New Point(250, 295),
            .Font = New Font("Segoe UI", 9)
        }

        BtnAdd = New Button() With {.Text = "Add New", .Location = New Point(250, 330), .Width = 90, .Height = 32}
        BtnSaveEdit = New Button() With {.Text = "Save Edit", .Location = New Point(350, 330), .Width = 90, .Height = 32}
        BtnDelete = New Button() With {.Text = "Delete", .Location = New Point(450, 330), .Width = 90, .Height = 32}
        BtnExport = New Button() With {.Text = "Save Config...", .Location = New Point(250, 368), .Width = 140, .Height = 28}
        BtnImport = New Button() With {.Text = "Load Config...", .Location = New Point(400, 368), .Width = 140, .Height = 28}
        LnkDisclaimer = New LinkLabel() With {
            .Text = "Legal Disclaimer & Liability Notice",
            .Location = New Point(250, 408),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8.25F, FontStyle.Regular),
            .LinkColor = Color.FromArgb(70, 70, 70)
        }

        Me.Controls.AddRange({lblProfileName, TxtProfileName, lblInterface, CboInterface,
            BtnRefreshAdapters, ChkDhcp, lblIP, TxtIP, lblSubnet, TxtSubnet, lblGateway, TxtGateway,
            ChkStartWithWindows, BtnAdd, BtnSaveEdit, BtnDelete, BtnExport, BtnImport, LnkDisclaimer})
        ChkStartWithWindows.BringToFront()
    End Sub

    Private Sub BtnExport_Click(sender As Object, e As EventArgs) Handles BtnExport.Click
        Using dialog As New SaveFileDialog()
            dialog.Title = "Save KeIP Configuration"
            dialog.Filter = "KeIP Config (*.json)|*.json|All Files (*.*)|*.*"
            ' Default name carries the current year, month and day as digits, for example
            ' KeIP_Profiles_ followed by eight digits and .json.
            dialog.FileName = $"KeIP_Profiles_{Date.Now:yyyyMMdd}.json"
            dialog.DefaultExt = "json"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' When the export returns False, no message is shown from here.
            If NetworkManager.ExportProfilesToFile(dialog.FileName, _profiles) Then
                MessageBox.Show("Configuration saved successfully.", "KeIP", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    Private Sub BtnImport_Click(sender As Object, e As EventArgs) Handles BtnImport.Click
        Using dialog As New OpenFileDialog()
            dialog.Title = "Retrieve KeIP Configuration"
            dialog.Filter = "KeIP Config (*.json)|*.json|All Files (*.*)|*.*"
            dialog.DefaultExt = "json"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim imported = NetworkManager.ImportProfilesFromFile(dialog.FileName)
            ' An unreadable file and an empty one are treated the same, and the current profiles
            ' are left untouched.
            If imported Is Nothing OrElse imported.Count = 0 Then
                MessageBox.Show("No valid profiles found in the selected file.", "KeIP", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Dim result = MessageBox.Show(
                $"Found {imported.Count} profile(s).{vbCrLf}{vbCrLf}" &
                "Click YES to merge with your existing profiles, or NO to replace them.",
                "Load Configuration", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            ' Cancel stops before any change. No discards the current profiles first. Yes appends
            ' without checking names, so loading the same file twice gives duplicate entries.
            If result = DialogResult.Cancel Then Return
            If result = DialogResult.No Then _profiles.Clear()
            _profiles.AddRange(imported)
            ' Saving must come before RefreshProfileList, which reloads from storage; without it
            ' the merged list would be thrown away.
            NetworkManager.SaveProfiles(_profiles)
            RefreshProfileList()
            RaiseEvent ProfilesUpdated()
            MessageBox.Show("Configuration loaded successfully.", "KeIP", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Interfaces are filled before the profile list is bound, so the combo handler still sees
        ' no selected profile.
        PopulateNetworkInterfaces()
        RefreshProfileList()
        ' Load Windows startup setting
        ChkStartWithWindows.Checked = StartupManager.IsStartWithWindowsEnabled()
    End Sub

    ''' <summary>
    ''' Setting Checked in OnLoad raises this handler only when the stored value differs from the
    ''' current one, so opening the form writes back the value that was just read.
    ''' </summary>
    Private Sub ChkStartWithWindows_CheckedChanged(sender As Object, e As EventArgs) Handles ChkStartWithWindows.CheckedChanged
        StartupManager.SetStartWithWindows(ChkStartWithWindows.Checked)
    End Sub

    ''' <summary>
    ''' The interface name is the key shared by the combo box, saved profiles and AdapterReader.
    ''' </summary>
    Private Sub PopulateNetworkInterfaces()
        ' Preserve the current selection before clearing the list
        Dim previousSelection As String = CboInterface.Text

        ' Clearing the items drops the selection, which is why the text was captured above.
        CboInterface.Items.Clear()
        For Each iface In NetworkInterface.GetAllNetworkInterfaces()
            If iface.NetworkInterfaceType = NetworkInterfaceType.Loopback _
            OrElse iface.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For
            CboInterface.Items.Add(iface.Name)
        Next
        If CboInterface.Items.Count > 0 Then
            ' Re-select the previous choice if it is still present; otherwise default to first item
            If Not String.IsNullOrEmpty(previousSelection) AndAlso CboInterface.Items.Contains(previousSelection) Then
                CboInterface.SelectedItem = previousSelection
            Else
                ' Setting the index raises SelectedIndexChanged, which may pull live settings for
                ' this adapter.
                CboInterface.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub PopulateCurrentSettings()
        Dim targetInterface As String = CboInterface.SelectedItem?.ToString()
        ' No adapter selected, for example when every interface was filtered out, leaves the
        ' fields as they are.
        If String.IsNullOrWhiteSpace(targetInterface) Then Return
        Dim adapter = AdapterReader.GetCurrentAdapterSettings(targetInterface)
        ChkDhcp.Checked = adapter.IsDhcp
        TxtIP.Text = adapter.IpAddress
        ' An empty mask falls back to the same default the textbox starts with.
        TxtSubnet.Text = If(String.IsNullOrEmpty(adapter.SubnetMask), "255.255.255.0", adapter.SubnetMask)
        TxtGateway.Text = adapter.Gateway
        ' Show current values; static settings stay editable for pre-filled editing
        Dim isEditable As Boolean = Not adapter.IsDhcp
        ' Set directly because assigning ChkDhcp.Checked raises its handler only when the value
        ' actually changes.
        TxtIP.Enabled = isEditable
        TxtSubnet.Enabled = isEditable
        TxtGateway.Enabled = isEditable
    End Sub

    Private Sub BtnRefreshAdapters_Click(sender As Object, e As EventArgs) Handles BtnRefreshAdapters.Click
        PopulateNetworkInterfaces()
        ' Unlike the combo handler, this reads live settings even while a profile is selected,
        ' overwriting its values in the editor.
        PopulateCurrentSettings()
    End Sub

    Private Sub RefreshProfileList()
        _profiles = NetworkManager.LoadProfiles()
        ' Clearing the source first forces the ListBox to rebind to the newly loaded list.
        LstProfiles.DataSource = Nothing
        LstProfiles.DataSource = _profiles
        ' No member named ToString is looked up on the item, so each entry shows
        ' NetworkProfile.ToString.
        LstProfiles.DisplayMember = "ToString"
    End Sub

    Private Sub ChkDhcp_CheckedChanged(sender As Object, e As EventArgs) Handles ChkDhcp.CheckedChanged
        Dim isEditable = Not ChkDhcp.Checked
        TxtIP.Enabled = isEditable
        TxtSubnet.Enabled = isEditable
        ' Gateway is optional regardless of DHCP state, but normally disabled for DHCP for clarity
        TxtGateway.Enabled = isEditable
    End Sub

    Private Sub LstProfiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstProfiles.SelectedIndexChanged
        Dim selected As NetworkProfile = TryCast(LstProfiles.SelectedItem, NetworkProfile)
        If selected IsNot Nothing Then
            TxtProfileName.Text = selected.ProfileName
            ' A profile whose adapter is not currently present still gets its name listed so it
            ' can be shown and saved again.
            If Not CboInterface.Items.Contains(selected.InterfaceName) AndAlso Not String.IsNullOrEmpty(selected.InterfaceName) Then
                CboInterface.Items.Add(selected.InterfaceName)
            End If
            ' The combo handler skips the live read here because a profile is selected; the fields
            ' below then take the profile's values.
            CboInterface.SelectedItem = selected.InterfaceName
            ' Changing DHCP also toggles the address fields through ChkDhcp_CheckedChanged.
            ChkDhcp.Checked = selected.IsDhcp
            TxtIP.Text = selected.IpAddress
            TxtSubnet.Text = selected.SubnetMask
            TxtGateway.Text = selected.Gateway
        End If
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        ' Appending an empty string turns a missing selection into an empty one, so Trim does not
        ' fail and the check below rejects it.
        Dim adapterName As String = (CboInterface.SelectedItem?.ToString() & "").Trim()
        Dim newProfile As New NetworkProfile() With {
            .ProfileName = TxtProfileName.Text.Trim(),
            .InterfaceName = adapterName,
            .IsDhcp = ChkDhcp.Checked,
            .IpAddress = TxtIP.Text.Trim(),
            .SubnetMask = TxtSubnet.Text.Trim(),
            .Gateway = TxtGateway.Text.Trim()
        }
        ' Only presence is checked; the address, mask and gateway are not checked for format here.
        If String.IsNullOrEmpty(newProfile.ProfileName) OrElse String.IsNullOrEmpty(newProfile.InterfaceName) Then
            MessageBox.Show("Profile Name and Interface are required.", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not newProfile.IsDhcp AndAlso String.IsNullOrEmpty(newProfile.IpAddress) Then
            MessageBox.Show("Static IP address is required when DHCP is disabled.", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' After the reload the list is rebound, so the selection returns to the first entry rather
        ' than the new one.
        _profiles.Add(newProfile)
        NetworkManager.SaveProfiles(_profiles)
        RefreshProfileList()
        RaiseEvent ProfilesUpdated()
    End Sub

    Private Sub BtnSaveEdit_Click(sender As Object, e As EventArgs) Handles BtnSaveEdit.Click
        Dim selected As NetworkProfile = TryCast(LstProfiles.SelectedItem, NetworkProfile)
        ' With no selection the click does nothing. The required-field checks of BtnAdd_Click are
        ' not applied here.
        If selected IsNot Nothing Then
            ' SelectedItem is the very object held in _profiles, so changing it here changes the
            ' list that SaveProfiles writes.
            selected.ProfileName = TxtProfileName.Text.Trim()
            selected.InterfaceName = (CboInterface.SelectedItem?.ToString() & "").Trim()
            selected.IsDhcp = ChkDhcp.Checked
            selected.IpAddress = TxtIP.Text.Trim()
            selected.SubnetMask = TxtSubnet.Text.Trim()
            selected.Gateway = TxtGateway.Text.Trim()
            NetworkManager.SaveProfiles(_profiles)
            RefreshProfileList()
            RaiseEvent ProfilesUpdated()
        End If
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles BtnDelete.Click
        Dim selected As NetworkProfile = TryCast(LstProfiles.SelectedItem, NetworkProfile)
        If selected IsNot Nothing Then
            ' Removal works because the selected item comes from the bound _profiles list itself.
            _profiles.Remove(selected)
            NetworkManager.SaveProfiles(_profiles)
            RefreshProfileList()
            RaiseEvent ProfilesUpdated()
        End If
    End Sub

    Private Sub LnkDisclaimer_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkDisclaimer.LinkClicked
        TrayAppContext.ShowDisclaimerDialog()
    End Sub

End Class
