<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Module1's jobs in the test process, under the display and with stubs/ on the PATH that the
' README's test command gives.
Public Class Module1Tests
    Implements IDisposable
    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly log As String = Path.Combine(folder, "log")
    Private ReadOnly services As String = Path.Combine(folder, "services")

    Public Sub New()
        Environment.SetEnvironmentVariable("STUB_LOG", log)
        Environment.SetEnvironmentVariable("STUB_SERVICES", services)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub StartsAStoppedServiceAndInstallsAMissingOne()
        File.WriteAllText(services, "astcc,AST Service,Stopped" & vbLf)
        Module1.startServiceIfRunning()
        Assert.Equal({"astcc,AST Service,Running"}, File.ReadAllLines(services))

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
        File.WriteAllText(services, "astcc,AST Service,Running" & vbLf)
        Module1.stopServiceIfRunning()
        Assert.Equal({"astcc,AST Service,Stopped"}, File.ReadAllLines(services))
    End Sub
End Class
