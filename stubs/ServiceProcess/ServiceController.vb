' Stand-in for Windows' service control manager, for builds outside Windows. The services stand in
' one text file, a line each: name,display name,status. Its path is STUB_SERVICES, else
' .stub-services in the home folder.
Public Class ServiceController
    Private ReadOnly serviceName As String

    Public Sub New(name As String)
        serviceName = name
    End Sub

    Private Shared Function ServicesPath() As String
        Dim path As String = Environment.GetEnvironmentVariable("STUB_SERVICES")
        If String.IsNullOrEmpty(path) Then
            path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".stub-services")
        End If
        Return path
    End Function

    ' Finds the line of this service by its name or its display name, in any case. A service that
    ' the file lacks is not installed.
    Private Function Find(lines As String()) As Integer
        For index As Integer = 0 To lines.Length - 1
            Dim fields() As String = lines(index).Split(","c)
            If fields.Length = 3 AndAlso (String.Equals(fields(0), serviceName, StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(fields(1), serviceName, StringComparison.OrdinalIgnoreCase)) Then
                Return index
            End If
        Next
        Throw New InvalidOperationException("Service " & serviceName & " was not found.")
    End Function

    Private Shared Function ReadLines() As String()
        If IO.File.Exists(ServicesPath()) Then Return IO.File.ReadAllLines(ServicesPath())
        Return New String() {}
    End Function

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Dim lines() As String = ReadLines()
            Return [Enum].Parse(GetType(ServiceControllerStatus), lines(Find(lines)).Split(","c)(2))
        End Get
    End Property

    Public Sub Start()
        SetStatus(ServiceControllerStatus.Running)
    End Sub

    Public Sub [Stop]()
        SetStatus(ServiceControllerStatus.Stopped)
    End Sub

    Private Sub SetStatus(status As ServiceControllerStatus)
        Dim lines() As String = ReadLines()
        Dim index As Integer = Find(lines)
        lines(index) = lines(index).Substring(0, lines(index).LastIndexOf(","c) + 1) & status.ToString()
        IO.File.WriteAllLines(ServicesPath(), lines)
    End Sub
End Class

' Stand-in for Windows' ServiceControllerStatus, with the members that the setup names.
Public Enum ServiceControllerStatus
    Stopped = 1
    StartPending = 2
    Running = 4
End Enum
