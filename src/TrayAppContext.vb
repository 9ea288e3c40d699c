''' <summary>
''' The program's start: a tray icon whose menu is rebuilt each time it opens. It lists every
''' adapter's current IPv4 settings, applies a saved profile, opens a COM port's properties, and
''' opens the settings window; Exit hides the icon and ends the context.
''' </summary>
Public Class TrayAppContext
    Inherits ApplicationContext

    ''' <summary>
    ''' The menu strip is declared before the icon because field initializers run in order, so the
    ''' icon's initializer attaches an existing strip; BuildMenu later clears and refills this same
    ''' strip rather than replacing it.
    ''' </summary>
    Private ReadOnly _trayMenu As New ContextMenuStrip()
    Private ReadOnly _trayIcon As New NotifyIcon() With {
        .Icon = SystemIcons.Application,
        .Text = "KeIP",
        .ContextMenuStrip = _trayMenu
    }
    ''' <summary>
    ''' Stays Nothing until Settings is first chosen, and is kept so that choosing it again brings
    ''' the open window forward instead of opening a second one.
    ''' </summary>
    Private _settingsForm As SettingsForm

    Public Sub New()
        ' Opening fires before every display, so adapters, profiles and ports are read fresh each
        ' time; the direct call fills the menu before it is ever opened.
        AddHandler _trayMenu.Opening, Sub(s, e) BuildMenu()
        BuildMenu()
        _trayIcon.Visible = True
    End Sub

    Private Sub BuildMenu()
        _trayMenu.Items.Clear()
        For Each adapter In AdapterReader.GetAllCurrentAdapters()
            Dim source = If(adapter.IsDhcp, "DHCP", "Static")
            ' Adapter rows are disabled because they only report settings; the tray test counts
            ' the disabled rows before the first separator to match the adapter count.
            _trayMenu.Items.Add(New ToolStripMenuItem($"{adapter.InterfaceName}: {adapter.IpAddress} / {adapter.SubnetMask}, gateway {adapter.Gateway} ({source})") With {.Enabled = False})
        Next
        _trayMenu.Items.Add(New ToolStripSeparator())

        For Each profile In NetworkManager.LoadProfiles()
            ' Each click handler captures the profile of its own loop pass, so a row applies the
            ' profile it shows.
            _trayMenu.Items.Add(profile.ToString(), Nothing, Sub(s, e) ApplyProfile(profile))
        Next
        _trayMenu.Items.Add(New ToolStripSeparator())

        Dim comPortsItem As New ToolStripMenuItem("COM Ports")
        For Each port In SerialPortReader.GetAvailableSerialPorts()
            comPortsItem.DropDownItems.Add(port.DisplayName, Nothing, Sub(s, e) SerialPortReader.OpenPortProperties(port))
        Next
        _trayMenu.Items.Add(comPortsItem)
        _trayMenu.Items.Add("Settings...", Nothing, Sub(s, e) ShowSettings())
        _trayMenu.Items.Add("Exit", Nothing, Sub(s, e) ExitApplication())
    End Sub

    Private Sub ApplyProfile(profile As NetworkProfile)
        ' ApplyProfile shows its own errors, so only success is reported here.
        If NetworkManager.ApplyProfile(profile) Then
            ' The balloon is shown for 3000 ms.
            _trayIcon.ShowBalloonTip(3000, "KeIP", $"Profile applied: {profile.ProfileName}", ToolTipIcon.Info)
        End If
    End Sub

    Private Sub ShowSettings()
        ' A window closed after Show is disposed, so a closed settings window is replaced by a new
        ' one.
        If _settingsForm Is Nothing OrElse _settingsForm.IsDisposed Then
            _settingsForm = New SettingsForm()
            ' The handler is attached only when a form is created, so each form refreshes this
            ' menu once per ProfilesUpdated.
            AddHandler _settingsForm.ProfilesUpdated, AddressOf BuildMenu
        End If
        _settingsForm.Show()
        _settingsForm.Activate()
    End Sub

    Private Sub ExitApplication()
        ' Hiding the icon before disposing it takes it off the tray at once; ExitThread then ends
        ' the context and raises ThreadExit.
        _trayIcon.Visible = False
        _trayIcon.Dispose()
        ExitThread()
    End Sub

    Public Shared Sub ShowDisclaimerDialog()
        MessageBox.Show("KeIP changes this computer's IPv4 settings by running netsh. You use it at your own risk: " &
                        "it comes without warranty of any kind, and RALVINEX Technologies accepts no liability " &
                        "for lost connectivity, damage or any other loss that its use may cause.",
                        "Legal Disclaimer & Liability Notice", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
End Class
