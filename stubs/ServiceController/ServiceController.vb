' Stand-in for the Windows service manager, as System.ServiceProcess.ServiceController reaches it;
' Mono's ServiceController is not implemented on Linux. Only what Form1 calls. It hands the work
' to Mono's service host: service NAME is NAME.exe in the running program's folder, run by
' mono-service, which keeps the service's process id in its lock file /tmp/NAME.exe.lock.
Imports System.IO
Imports System.Threading

Namespace ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Inherits System.ComponentModel.Component
        Private ReadOnly ServiceName As String
        Private ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

        Public Sub New(ByVal name As String)
            ServiceName = name
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Not File.Exists(Path.Combine(Folder, ServiceName & ".exe")) Then
                    Throw New InvalidOperationException("Service " & ServiceName & " was not found on computer '.'.")
                End If
                Return If(ProcessId() > 0, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
            End Get
        End Property

        Public Sub Start()
            Dim info As New ProcessStartInfo("mono-service", ServiceName & ".exe")
            info.UseShellExecute = False
            info.WorkingDirectory = Folder
            Using host As Process = Process.Start(info)
                host.WaitForExit()
            End Using
        End Sub

        Public Sub [Stop]()
            Dim pid As Integer = ProcessId()
            If pid = 0 Then Throw New InvalidOperationException("Cannot stop " & ServiceName & " service on computer '.'.")
            Using kill As Process = Process.Start("kill", "-TERM " & pid)
                kill.WaitForExit()
            End Using
        End Sub

        Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
            Dim deadline As DateTime = DateTime.UtcNow + timeout
            While Status <> desiredStatus
                If DateTime.UtcNow > deadline Then Throw New TimeoutException("Time out has expired and the operation has not been completed.")
                Thread.Sleep(250)
            End While
        End Sub

        ' The process named in the lock file while it lives, else 0.
        Private Function ProcessId() As Integer
            Dim lockFile As String = "/tmp/" & ServiceName & ".exe.lock"
            Dim pid As Integer
            If Not File.Exists(lockFile) OrElse Not Integer.TryParse(File.ReadAllText(lockFile).Trim(), pid) Then Return 0
            Try
                Using service As Process = Process.GetProcessById(pid)
                    Return If(service.HasExited, 0, pid)
                End Using
            Catch ex As ArgumentException
                Return 0
            End Try
        End Function

    End Class

End Namespace
