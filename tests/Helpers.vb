Friend Module Helpers
    Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ' A Mono machine store (MONO_REGISTRY_PATH) of the test's own, holding only the Uninstall key
    ' that every Windows machine has.
    Function NewMachineStore() As String
        Dim store As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(store, "LocalMachine/software/microsoft/windows/currentversion/uninstall"))
        Return store
    End Function
End Module

' Closes each message box that the code under test shows, and records its caption and text.
Friend Class MessageBoxes
    Implements IDisposable
    Public ReadOnly Shown As New List(Of KeyValuePair(Of String, String))

    Public Sub New()
        AddHandler Application.Idle, AddressOf CloseOpenBoxes
    End Sub

    Private Sub CloseOpenBoxes(sender As Object, e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            Dim text As Object = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
            Shown.Add(New KeyValuePair(Of String, String)(box.Text, text))
            box.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Application.Idle, AddressOf CloseOpenBoxes
    End Sub
End Class
