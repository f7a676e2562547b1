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
