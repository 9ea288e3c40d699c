''' <summary>
''' SerialPortReader runs on the SetupAPI stand-in in stubs/, which lists the devices of the file
''' named by SETUPAPI_DEVICES.
''' </summary>
Public Class SerialPortReaderTests
    Public Sub New()
        Dim devices = Path.GetTempFileName()
        ' The fields are instance ID, port, friendly name and description; COM3 has no friendly
        ' name and shows as "Communications Port (COM3)", and COM1 has neither and shows as just
        ' COM1.
        File.WriteAllLines(devices, {
            "USB\VID_0403&PID_6001\A10K3J7Q|COM10|USB Serial Port (COM10)|USB Serial Port",
            "ACPI\PNP0501\1|COM3||Communications Port",
            "ACPI\PNP0400\1|LPT1|Printer Port (LPT1)|ECP Printer Port",
            "|COM4|Virtual Port (COM4)|",
            "FTDIBUS\VID_0403+PID_6015\0000|COM1||"})
        Environment.SetEnvironmentVariable("SETUPAPI_DEVICES", devices)
    End Sub

    <Fact>
    Public Sub Ports_ComeInNumberOrder_WithoutLpt_AndTheirNamesFallBack()
        Dim ports = SerialPortReader.GetAvailableSerialPorts()
        ' Ports sort by number, so COM10 comes after COM4 rather than after COM1, and LPT1 is left
        ' out.
        Assert.Equal({"COM1", "COM3", "COM4", "COM10"}, ports.Select(Function(p) p.PortName))
        Assert.Equal({"COM1", "Communications Port (COM3)", "Virtual Port (COM4)", "USB Serial Port (COM10)"}, ports.Select(Function(p) p.DisplayName))
        Assert.Equal({"FTDIBUS\VID_0403+PID_6015\0000", "ACPI\PNP0501\1", "", "USB\VID_0403&PID_6001\A10K3J7Q"}, ports.Select(Function(p) p.PnpDeviceId))
    End Sub

    <Fact>
    Public Sub OpenPortProperties_StopsAtAMissingInstanceId_AndWarnsOfAnUnknownOne()
        Using boxes As New MessageBoxWatcher()
            ' Index 2 is COM4, whose instance ID is empty, so only a message is shown.
            SerialPortReader.OpenPortProperties(SerialPortReader.GetAvailableSerialPorts()(2))
            Assert.Equal({"KeIP: Device Instance ID was not found for Virtual Port (COM4)."}, boxes.Shown)

            ' An ID missing from the device list gives a warning that carries the Win32 error
            ' code.
            SerialPortReader.OpenPortProperties(New SerialPortInfo With {.PortName = "COM9", .DisplayName = "Gone (COM9)", .PnpDeviceId = "USB\GONE"})
            Assert.Equal("KeIP: Could not open properties for Gone (COM9) (Win32 Error: 1168).", boxes.Shown.Last())
        End Using
    End Sub
End Class
