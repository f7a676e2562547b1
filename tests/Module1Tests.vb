<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Module1's jobs in the test process, under the display and with stubs/ on the PATH that the
' README's test command gives.
Public Class Module1Tests
    Implements IDisposable
    ''' <summary>
    ''' The cleanup at the end of the licensing test deletes this key's parent tree, which removes
    ''' everything written under it.
    ''' </summary>
    Private Const ProductKey As String = "SOFTWARE\RENBENIA Sports Software Inc.\RENBENIA Football DVD\"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder, log and
    ''' services file.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly log As String = Path.Combine(folder, "log")
    Private ReadOnly services As String = Path.Combine(folder, "services")

    ''' <summary>
    ''' Runs once for the class and points Mono's registry at a store that already holds the
    ''' Uninstall key opened below.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewMachineStore())
    End Sub

    ''' <summary>
    ''' These variables are process-wide, which is why parallel tests are disabled. STUB_EXIT=9 is
    ''' the code the msiexec test expects back.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("STUB_LOG", log)
        Environment.SetEnvironmentVariable("STUB_SERVICES", services)
        Environment.SetEnvironmentVariable("STUB_EXIT", "9")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Only "2.2.5" expects a notice. "2.2", "2.3.0" and an absent value expect none, and every
    ''' case expects 0.
    ''' </summary>
    <Theory>
    <InlineData("2.2.5", 1)>
    <InlineData("2.2", 0)>
    <InlineData("2.3.0", 0)>
    <InlineData(Nothing, 0)>
    Public Sub LicensingNoticeShowsForAVersionBefore2_3(version As String, notices As Integer)
        Try
            If version IsNot Nothing Then Registry.CurrentUser.CreateSubKey(ProductKey).SetValue("Current Version", version)
            ' Boxes are closed on Application.Idle, so the call under test does not wait for a
            ' click.
            Using boxes As New MessageBoxes
                Assert.Equal(0, Module1.SearchForPreviousVersion())
                Assert.Equal(notices, boxes.Shown.Count)
                Assert.All(boxes.Shown, Sub(box) Assert.Equal("ATTENTION!", box.Key))
                Assert.All(boxes.Shown, Sub(box) Assert.Contains("update your licensing information", box.Value))
            End Using
        Finally
            ' With False, a missing key (the Nothing case) does not throw.
            Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\RENBENIA Sports Software Inc.", False)
        End Try
    End Sub

    <Fact>
    Public Sub RemovesThePreviousVersionThroughMsiexec()
        Dim uninstall As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", True)
        Try
            ' An unrelated entry must give 0 and no log file, meaning nothing was run.
            uninstall.CreateSubKey("Other").SetValue("DisplayName", "Another program")
            Assert.Equal(0, Module1.SearchAndRemovePreviousVersion())
            Assert.False(File.Exists(log))

            ' The entry is matched by its DisplayName, and the expected log line carries its
            ' braced key in lower case with /x and -qr.
            uninstall.CreateSubKey("{5C2A9F10-2B1D-4E8A-9C3F-0D6E7B8A1F42}").SetValue("DisplayName", "RENBENIA Football DVD")
            Using boxes As New MessageBoxes
                Assert.Equal(9, Module1.SearchAndRemovePreviousVersion())
                ' Single() also fails unless exactly one box was shown.
                Assert.Equal("Uninstalling Previous Version - NO information will be lost", boxes.Shown.Single().Key)
            End Using
            Assert.Equal({"msiexec.exe /x{5c2a9f10-2b1d-4e8a-9c3f-0d6e7b8a1f42} -qr"}, File.ReadAllLines(log))
        Finally
            uninstall.DeleteSubKeyTree("Other", False)
            uninstall.DeleteSubKeyTree("{5C2A9F10-2B1D-4E8A-9C3F-0D6E7B8A1F42}", False)
        End Try
    End Sub

    <Fact>
    Public Sub StartsAStoppedServiceAndInstallsAMissingOne()
        ' Each line is name,display name,status.
        File.WriteAllText(services, "astcc,AST Service,Stopped" & vbLf)
        Module1.startServiceIfRunning()
        Assert.Equal({"astcc,AST Service,Running"}, File.ReadAllLines(services))

        ' With the file empty, astcc is not found. The test expects an sc create line to be logged
        ' and the service to end up Running.
        File.WriteAllText(services, "")
        Dim servicePath As String = Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\ASTSRV.exe")
        File.WriteAllText(servicePath, "")
        Try
            Module1.startServiceIfRunning()
        Finally
            File.Delete(servicePath)
        End Try
        Assert.Equal({"sc create astcc DisplayName= AST Service"}, File.ReadAllLines(log))
        Assert.Equal({"astcc,AST Service,Running"}, File.ReadAllLines(services))
    End Sub

    <Fact>
    Public Sub StopsTheRunningServiceFoundByItsDisplayName()
        ' The service's line matches by either name, in any case.
        File.WriteAllText(services, "astcc,AST Service,Running" & vbLf)
        Module1.stopServiceIfRunning()
        Assert.Equal({"astcc,AST Service,Stopped"}, File.ReadAllLines(services))
    End Sub
End Class
