' Runs a fixed installation sequence from Main. It first warns about licensing when a per-user
' registry value shows a version below 2.3, stops a Windows service, and uninstalls any earlier
' MSI registered under the display name it searches for. It then runs five bundled installers from
' the executable's folder, one after another, and finally makes sure the service is registered and
' started. Each installer is launched as a child process and waited on, so the steps run strictly
' in order.
Imports System.Diagnostics.Process
Module Module1

    ''' <summary>
    ''' The service is stopped before the old version is removed and is started again only after the
    ''' new package has run. The return values of the search, uninstall and first four installers
    ''' are discarded.
    ''' </summary>
    Public Function Main() As Integer
        SearchForPreviousVersion()
        stopServiceIfRunning()
        SearchAndRemovePreviousVersion()
        InstallWMF()
        InstallWMP()
        InstallWME()
        InstallAC3()
        ' Only the main MSI package's exit code becomes the program's exit code, so a failure in
        ' any earlier installer does not show up in it.
        Dim exitCode As Integer = InstallRenbenia()
        startServiceIfRunning()
        Return exitCode
    End Function

    Public Sub startServiceIfRunning()
        CheckStartService()
    End Sub

    ''' <summary>
    ''' Starts the service only when it is Stopped. Other states such as StartPending, StopPending
    ''' or Paused fall through and nothing happens. Any exception at any level ends the method
    ''' silently, so a failure here never changes Main's exit code.
    ''' </summary>
    Private Sub CheckStartService()
        Try
            Dim ServiceName As String = "astcc"
            Dim ctrl As New System.ServiceProcess.ServiceController(ServiceName)
            If Not IsNothing(ctrl) Then
                Try
                    ' Reading Status throws InvalidOperationException when no service with this
                    ' name exists on the machine, which sends control to the registration branch
                    ' below.
                    If ctrl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        'Start the service
                        ctrl.Start()
                    ElseIf ctrl.Status = ServiceProcess.ServiceControllerStatus.Running Then
                        'the service is already running
                        Exit Sub
                    End If
                Catch ex As InvalidOperationException
                    'the exception leads us to believe that the previous installation was with the old installer, 
                    'which didn't install the service properly. Now, we're going to try 
                    'to install it and then run it
                    Try
                        ' The service executable is expected in the Windows system folder. If it
                        ' is not there, nothing is registered or started.
                        Dim servicePath As String = IO.Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\ASTSRV.exe")

                        If IO.File.Exists(servicePath) Then
                            Dim myProcess As New System.Diagnostics.Process
                            Dim myProcessStartInfo As New System.Diagnostics.ProcessStartInfo
                            myProcessStartInfo.FileName = "sc"
                            myProcess.StartInfo = myProcessStartInfo
                            ' sc requires a space after each "name=" option, which is why the
                            ' arguments read "binPath= " and "start= ". The service is registered
                            ' under the same name the controller uses and set to start
                            ' automatically.
                            myProcessStartInfo.Arguments = "create astcc binPath= " & servicePath & " start= auto DisplayName= ""AST Service"""
                            myProcess.Start()
                            myProcess.WaitForExit()
                            'now that we hopefully installed it, we should start it
                            ctrl = New System.ServiceProcess.ServiceController(ServiceName)
                            ' A fresh controller is built after sc finishes so that the status is
                            ' read for the newly created service rather than from the controller
                            ' that just failed.
                            If ctrl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                                'Start the service
                                ctrl.Start()
                            ElseIf ctrl.Status = ServiceProcess.ServiceControllerStatus.Running Then
                                'the service is already running
                                Exit Sub
                            End If
                        End If
                    Catch innerEx As Exception
                        'we haven't been able to install the service or start it, so quit
                        Exit Sub
                    End Try
                End Try
            End If
        Catch ex As Exception
            ' Errors from the whole method are swallowed here.
            Exit Sub
        End Try
    End Sub

    Public Sub stopServiceIfRunning()
        ' This controller is built from a display name, while CheckStartService uses the short
        ' service name.
        Dim ctrl As New System.ServiceProcess.ServiceController("AST Service")
        Try
            If Not IsNothing(ctrl) Then
                ' A service that is still starting is stopped as well. Stop is only requested; the
                ' code does not wait for the Stopped status before the uninstall and install steps
                ' continue.
                If ctrl.Status = ServiceProcess.ServiceControllerStatus.Running _
                Or ctrl.Status = ServiceProcess.ServiceControllerStatus.StartPending Then
                    'Stop the service
                    ctrl.Stop()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Every Install function follows the same pattern: build a path under Application.StartupPath,
    ''' start it, block until it exits, and return its exit code. A missing file makes Start throw,
    ''' and nothing here catches that.
    ''' </summary>
    Public Function InstallAC3() As Integer
        Dim install As New Process
        Dim info As New ProcessStartInfo
        Dim installPath As String = Application.StartupPath & "\ac3filter_0_70b.exe"
        info.FileName = installPath
        install.StartInfo = info
        install.Start()
        install.WaitForExit()
        Return install.ExitCode
    End Function
    Public Function InstallWMF() As Integer
        Dim install As New Process
        Dim info As New ProcessStartInfo
        Dim installPath As String = Application.StartupPath & "\wmfdist.exe"
        info.FileName = installPath
        install.StartInfo = info
        install.Start()
        install.WaitForExit()
        Return install.ExitCode
    End Function
    Public Function InstallRenbenia() As Integer
        Dim install As New Process
        Dim info As New ProcessStartInfo
        Dim installPath As String = Application.StartupPath & "\RENBENIA Football DVD Installer.msi"
        info.FileName = installPath
        ' With .NET Framework's default UseShellExecute, the .msi is opened through its file
        ' association, and "/norestart" is passed along with it.
        info.Arguments = "/norestart"
        install.StartInfo = info
        install.Start()
        install.WaitForExit()
        Return install.ExitCode
    End Function

    ''' <summary>
    ''' Walks every uninstall entry under HKLM and uninstalls only the first one whose DisplayName
    ''' matches exactly. It returns 0 when no entry matches.
    ''' </summary>
    Public Function SearchAndRemovePreviousVersion() As Integer
        Dim key As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        Dim regkey As Microsoft.Win32.RegistryKey
        regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
        Dim index As Integer

        Dim apps() As String = regkey.GetSubKeyNames
        For index = 0 To apps.Length - 1
            Dim appkey As Microsoft.Win32.RegistryKey
            Dim name As String
            appkey = regkey.OpenSubKey(apps(index), False)
            ' Passing "" as the default means entries without a DisplayName simply fail the
            ' comparison.
            name = appkey.GetValue("DisplayName", "")
            If name = "RENBENIA Football DVD" Then
                System.Windows.Forms.MessageBox.Show("A previous version of Renbenia Football DVD is currently installed. The previous version will now be uninstalled. NOTE: NONE of your information previously entered in Renbenia Football will be removed.", "Uninstalling Previous Version - NO information will be lost", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Dim value As String = appkey.Name
                appkey.Close()
                regkey.Close()
                ' For a key named "HKEY_LOCAL_MACHINE\...\Uninstall\{ABC}", the text after the
                ' last backslash gives "{ABC}", the product code msiexec needs.
                Dim GUID As String = value.Substring(value.LastIndexOf("\") + 1)
                Dim startinfo As New ProcessStartInfo
                Dim uninstall As New Process
                startinfo.CreateNoWindow = True
                startinfo.FileName = "msiexec.exe"
                ' /x uninstalls the product identified by the code, and -qr runs it with reduced
                ' UI.
                startinfo.Arguments = " /x" & GUID & " -qr"
                startinfo.UseShellExecute = True
                uninstall.StartInfo = startinfo
                uninstall.Start()
                uninstall.WaitForExit()
                ' The parent and child keys are already closed at this point, so returning from
                ' inside the loop leaves no open handles.
                Return uninstall.ExitCode
            End If
            appkey.Close()
        Next
        regkey.Close()
        Return 0
    End Function

    Public Function InstallWME() As Integer
        Dim install As New Process
        Dim info As New ProcessStartInfo
        Dim installPath As String = Application.StartupPath & "\WMEncoder.exe"
        info.FileName = installPath
        install.StartInfo = info
        install.Start()
        install.WaitForExit()
        Return install.ExitCode
    End Function
    Public Function InstallWMP() As Integer
        Dim install As New Process
        Dim info As New ProcessStartInfo
        Dim installPath As String = Application.StartupPath & "\wmp11-windowsxp-x86-enu.exe"
        info.FileName = installPath
        ' The installer receives a quiet switch and an inner command, and the inner setup gets its
        ' own /qb! option.
        info.Arguments = "/q:a /c:""setup_wm.exe /qb!"""
        install.StartInfo = info
        install.Start()
        install.WaitForExit()
        Return install.ExitCode
    End Function

    Public Function SearchForPreviousVersion() As Integer
        Dim key As String = "SOFTWARE\RENBENIA Sports Software Inc.\RENBENIA Football DVD\"
        Dim regkey As Microsoft.Win32.RegistryKey
        ' A missing key means this user has no earlier install, so there is nothing to warn about.
        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, False)
        If IsNothing(regkey) Then
            Return 0
        End If
        Dim prevVersion As String = regkey.GetValue("Current Version", "")

        If prevVersion <> "" Then
            ' The version must be longer than three characters. For "2.2.15", the first three
            ' characters "2.2" parse to 2.2, which is below 2.3, so the warning shows. For
            ' "2.3.1", the value 2.3 does not. A value of exactly "2.2" is skipped because its
            ' length is 3.
            If prevVersion.Length > 3 Then
                Dim prevDotNetVersion As String = prevVersion.Substring(0, 3)
                Dim numInfo As New System.Globalization.NumberFormatInfo
                numInfo.NumberDecimalSeparator = "."
                ' A "." decimal separator is set explicitly so the parse does not depend on the
                ' machine's culture.
                If Convert.ToDouble(prevDotNetVersion, numInfo) < 2.3 Then
                    System.Windows.Forms.MessageBox.Show("ATTENTION!" & Microsoft.VisualBasic.ControlChars.Cr & _
                        Microsoft.VisualBasic.ControlChars.Cr & _
                        "The version you are upgrading to will require that you contact Renbenia Sports to update your licensing information." & Microsoft.VisualBasic.ControlChars.Cr & _
                        "Renbenia will operate in Demo Mode for the next 30 days, if you do not contact Renbenia Sports before the 30 day expiry you will be unable to use the software." & Microsoft.VisualBasic.ControlChars.Cr & _
                        Microsoft.VisualBasic.ControlChars.Cr & _
                        "Please contact Renbenia Sports at 1-800-555-0100 after you have finished installing the update" _
                        , "ATTENTION!", MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If
            End If
        End If
        Return 0
    End Function

End Module
