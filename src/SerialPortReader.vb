Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Lists present devices of the Ports setup class through SetupAPI, keeps those whose device
''' registry key holds a COM port name, and returns them sorted by port number. OpenPortProperties
''' then opens the system device properties dialog for one entry. SerialPortInfo carries what the
''' list and the dialog need: the upper-case port name, a display name and the device instance ID.
''' Every helper works on the device set and element opened in GetAvailableSerialPorts, which
''' destroys the set when enumeration ends.
''' </summary>
Public Class SerialPortInfo
    Public Property PortName As String = ""
    Public Property DisplayName As String = ""
    Public Property PnpDeviceId As String = ""
End Class

Public Module SerialPortReader

    Private Const DIGCF_PRESENT As UInt32 = 2
    Private Const SPDRP_FRIENDLYNAME As UInt32 = 12
    Private Const SPDRP_DEVICEDESC As UInt32 = 0
    Private Const DICS_FLAG_GLOBAL As UInt32 = 1
    Private Const DIREG_DEV As UInt32 = 1

    ''' <summary>
    ''' The layout must match the native structure, and cbSize must hold its marshaled size before
    ''' enumeration, or SetupDiEnumDeviceInfo rejects it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SP_DEVINFO_DATA
        Public cbSize As UInt32
        Public ClassGuid As Guid
        Public DevInst As UInt32
        Public Reserved As IntPtr
    End Structure

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function SetupDiGetClassDevs(ByRef classGuid As Guid, enumerator As String, hwndParent As IntPtr, flags As UInt32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Function SetupDiEnumDeviceInfo(deviceInfoSet As IntPtr, memberIndex As UInt32, ByRef deviceInfoData As SP_DEVINFO_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function SetupDiGetDeviceRegistryProperty(deviceInfoSet As IntPtr, ByRef deviceInfoData As SP_DEVINFO_DATA, [property] As UInt32, ByRef propertyRegDataType As UInt32, propertyBuffer As Byte(), propertyBufferSize As UInt32, ByRef requiredSize As UInt32) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function SetupDiGetDeviceInstanceId(deviceInfoSet As IntPtr, ByRef deviceInfoData As SP_DEVINFO_DATA, deviceInstanceId As StringBuilder, deviceInstanceIdSize As UInt32, ByRef requiredSize As UInt32) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function SetupDiOpenDevRegKey(deviceInfoSet As IntPtr, ByRef deviceInfoData As SP_DEVINFO_DATA, scope As UInt32, hwProfile As UInt32, keyType As UInt32, samDesired As UInt32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Function SetupDiDestroyDeviceInfoList(deviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function RegQueryValueEx(hKey As IntPtr, lpValueName As String, lpReserved As IntPtr, ByRef lpType As UInt32, lpData As Byte(), ByRef lpcbData As UInt32) As Integer
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Function RegCloseKey(hKey As IntPtr) As Integer
    End Function

    <DllImport("devmgr.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function DevicePropertiesW(hwndParent As IntPtr, machineName As String, deviceId As String, showDevMgr As Boolean) As Integer
    End Function

    ''' <summary>
    ''' SetupDiGetClassDevs and SetupDiOpenDevRegKey report failure with this value, not zero.
    ''' </summary>
    Private ReadOnly INVALID_HANDLE_VALUE As IntPtr = New IntPtr(-1)

    Private ReadOnly GUID_DEVCLASS_PORTS As New Guid("4D36E978-E325-11CE-BFC1-08002BE10318")

    ''' <summary>
    ''' Returns an empty list if the device set cannot be opened. Ports are keyed by the number
    ''' after COM, so a later device with the same number replaces an earlier one, and a name with
    ''' no number is dropped. Example: COM10, COM3 and COM1 come back as COM1, COM3, COM10, not in
    ''' string order.
    ''' </summary>
    Public Function GetAvailableSerialPorts() As List(Of SerialPortInfo)
        Dim ports As New List(Of SerialPortInfo)()
        Dim portMap As New Dictionary(Of Integer, SerialPortInfo)()
        Dim deviceInfoSet = SetupDiGetClassDevs(GUID_DEVCLASS_PORTS, Nothing, IntPtr.Zero, DIGCF_PRESENT)
        If deviceInfoSet = INVALID_HANDLE_VALUE Then Return ports

        Try
            Dim devInfoData As New SP_DEVINFO_DATA()
            devInfoData.cbSize = CUInt(Marshal.SizeOf(GetType(SP_DEVINFO_DATA)))
            Dim memberIndex As UInt32 = 0

            While SetupDiEnumDeviceInfo(deviceInfoSet, memberIndex, devInfoData)
                memberIndex += 1
                Dim portName = GetPortNameFromDevRegKey(deviceInfoSet, devInfoData)
                ' Ports-class devices whose PortName does not start with COM, such as LPT1, are
                ' skipped.
                If Not String.IsNullOrEmpty(portName) AndAlso portName.StartsWith("COM", StringComparison.OrdinalIgnoreCase) Then
                    Dim displayName = GetDeviceRegistryPropertyString(deviceInfoSet, devInfoData, SPDRP_FRIENDLYNAME)
                    ' The display name falls back from the friendly name to "description (COMn)",
                    ' then to the bare port name.
                    If String.IsNullOrEmpty(displayName) Then
                        displayName = GetDeviceRegistryPropertyString(deviceInfoSet, devInfoData, SPDRP_DEVICEDESC)
                        displayName = If(String.IsNullOrEmpty(displayName), portName, $"{displayName} ({portName})")
                    End If
                    Dim pnpDeviceId = GetDeviceInstanceIdString(deviceInfoSet, devInfoData)
                    Dim comNumber As Integer
                    ' Parsing starts at the fourth character, so "COM7" gives 7.
                    If Integer.TryParse(portName.Substring(3), comNumber) Then
                        portMap(comNumber) = New SerialPortInfo() With {
                .PortName = portName.ToUpperInvariant(),
                .DisplayName = displayName,
                .PnpDeviceId = pnpDeviceId
            }
                    End If
                End If
            End While
        Finally
            SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try

        For Each kvp In portMap.OrderBy(Function(x) x.Key)
            ports.Add(kvp.Value)
        Next

        Return ports
    End Function

    ''' <summary>
    ''' Reads the PortName value from the device's hardware key. The returned byte count includes
    ''' the terminating null character, so two bytes are dropped before decoding. A size of 2 bytes
    ''' or less, a failed query, or a value larger than the 256-byte buffer all give an empty
    ''' string.
    ''' </summary>
    Private Function GetPortNameFromDevRegKey(devInfoSet As IntPtr, ByRef devInfoData As SP_DEVINFO_DATA) As String
        Dim hKey = SetupDiOpenDevRegKey(devInfoSet, devInfoData, DICS_FLAG_GLOBAL, 0, DIREG_DEV, CUInt(&H20019))
        If hKey = INVALID_HANDLE_VALUE Then Return ""
        Try
            Dim dataType As UInt32 = 0
            Dim dataSize As UInt32 = 256UI
            Dim propertyBuffer(dataSize - 1UI) As Byte
            If RegQueryValueEx(hKey, "PortName", IntPtr.Zero, dataType, propertyBuffer, dataSize) = 0 AndAlso dataSize > 2UI Then
                Return Encoding.Unicode.GetString(propertyBuffer, 0, CInt(dataSize - 2UI)).Trim()
            End If
        Finally
            RegCloseKey(hKey)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same null-trim decoding with the size SetupAPI reports. A missing property, or one
    ''' larger than 512 bytes, fails the call and returns empty.
    ''' </summary>
    Private Function GetDeviceRegistryPropertyString(devInfoSet As IntPtr, ByRef devInfoData As SP_DEVINFO_DATA, propCode As UInt32) As String
        Dim dataType As UInt32 = 0
        Dim requiredSize As UInt32 = 0
        Dim propertyBuffer(511) As Byte
        If SetupDiGetDeviceRegistryProperty(devInfoSet, devInfoData, propCode, dataType, propertyBuffer, CUInt(propertyBuffer.Length), requiredSize) AndAlso requiredSize > 2UI Then
            Return Encoding.Unicode.GetString(propertyBuffer, 0, CInt(requiredSize - 2UI)).Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The StringBuilder capacity is passed as the buffer size in characters; any failure,
    ''' including an ID too long for it, returns empty.
    ''' </summary>
    Private Function GetDeviceInstanceIdString(devInfoSet As IntPtr, ByRef devInfoData As SP_DEVINFO_DATA) As String
        Dim sb As New StringBuilder(512)
        Dim requiredSize As UInt32 = 0
        If SetupDiGetDeviceInstanceId(devInfoSet, devInfoData, sb, CUInt(sb.Capacity), requiredSize) Then
            Return sb.ToString().Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' An empty instance ID stops here with an information message, before devmgr is called.
    ''' </summary>
    Public Sub OpenPortProperties(portInfo As SerialPortInfo)
        If String.IsNullOrWhiteSpace(portInfo.PnpDeviceId) Then
            MessageBox.Show($"Device Instance ID was not found for {portInfo.DisplayName}.", "KeIP", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The last Win32 error is read right after the call. A warning appears only when the
        ' result is zero and the error code is nonzero, so a zero result with no error code is
        ' taken as success.
        Dim result As Integer = DevicePropertiesW(IntPtr.Zero, Nothing, portInfo.PnpDeviceId, False)
        Dim errCode As Integer = Marshal.GetLastWin32Error()
        If result = 0 AndAlso errCode <> 0 Then
            MessageBox.Show($"Could not open properties for {portInfo.DisplayName} (Win32 Error: {errCode}).", "KeIP", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

End Module
