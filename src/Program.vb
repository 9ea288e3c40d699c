Imports System.Threading

''' <summary>
''' Lets only one copy run across all sessions through a Global named mutex: a second start shows a
''' notice and exits. Otherwise it runs the tray context until it ends, then releases the mutex.
''' </summary>
Friend Module Program
    Private _appMutex As Mutex

    <STAThread>
    Public Sub Main()
        Dim createdNew As Boolean = False
        _appMutex = New Mutex(True, "Global\RALVINEX_KeIP_SingleInstance_Mutex", createdNew)

        If Not createdNew Then
            MessageBox.Show("KeIP is already running in the system tray.", "KeIP", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New TrayAppContext())
        _appMutex.ReleaseMutex()
        _appMutex.Dispose()
    End Sub
End Module
