''' <summary>
''' Runs the built FootballSetup.exe under mono as a child process whose registry store and home
''' folder are one new folder with no earlier install. It passes only if the exit code equals
''' STUB_EXIT and the log lists the five installer command lines in that order.
''' </summary>
Public Class StartTests
    ' Runs the built setup as a user would, beside the installer stand-ins, with no earlier version.
    <Fact>
    Public Sub RunsEachInstallerInOrderAndExitsWithTheProductInstallersCode()
        Dim folder As String = NewMachineStore()
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FootballSetup.exe") & """") With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths regardless of case or backslashes.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = folder
        start.EnvironmentVariables("HOME") = folder
        start.EnvironmentVariables("STUB_LOG") = Path.Combine(folder, "log")
        start.EnvironmentVariables("STUB_EXIT") = "7"
        Using setup As Process = Process.Start(start)
            setup.WaitForExit()
            Assert.Equal(7, setup.ExitCode)
        End Using
        Assert.Equal({"wmfdist.exe", "wmp11-windowsxp-x86-enu.exe /q:a /c:setup_wm.exe /qb!", "WMEncoder.exe",
                      "ac3filter_0_70b.exe", "RENBENIA Football DVD Installer.msi /norestart"}, File.ReadAllLines(Path.Combine(folder, "log")))
        Directory.Delete(folder, True)
    End Sub
End Class
