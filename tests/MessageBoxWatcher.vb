Imports System.Reflection

''' <summary>
''' Answers each message box shown on the test's thread while it is in use, so that no test blocks
''' on one, and keeps every box as "caption: text". Under Mono a message box is an open form of the
''' MessageBoxForm type that holds its text in the msgbox_text field.
''' </summary>
Friend NotInheritable Class MessageBoxWatcher
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly _timer As New Timer() With {.Interval = 20}

    Public Sub New()
        AddHandler _timer.Tick, Sub()
                                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.DialogResult = DialogResult.None).ToList()
                                        Shown.Add(box.Text & ": " & CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                        box.DialogResult = DialogResult.OK
                                    Next
                                End Sub
        _timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
