Imports Microsoft.Win32

''' <summary>
''' Keeps the start-with-Windows choice as a KeIP value under the current user's Run key, holding
''' the program's executable path; the value is present exactly while the choice is on.
''' </summary>
Public Module StartupManager
    Private Const RunKeyPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const RunValueName As String = "KeIP"

    Public Function IsStartWithWindowsEnabled() As Boolean
        Using runKey = Registry.CurrentUser.OpenSubKey(RunKeyPath)
            Return runKey?.GetValue(RunValueName) IsNot Nothing
        End Using
    End Function

    Public Sub SetStartWithWindows(enable As Boolean)
        Using runKey = Registry.CurrentUser.CreateSubKey(RunKeyPath)
            If enable Then
                runKey.SetValue(RunValueName, $"""{Application.ExecutablePath}""")
            Else
                runKey.DeleteValue(RunValueName, False)
            End If
        End Using
    End Sub
End Module
