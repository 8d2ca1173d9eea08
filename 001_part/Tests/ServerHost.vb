Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Runs the built link server as its service (mono-service) in a folder of its own, with the
''' ls.cfg lines given, and stops it at Dispose.
''' </summary>
Public Class ServerHost
    Implements IDisposable

    Public ReadOnly Folder As String
    Private ReadOnly _process As Process

    Public Sub New(ParamArray cfgLines() As String)
        Folder = Path.Combine(Path.GetTempPath(), "vl-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f As String In {"VeldaLorServerService.exe", "libkernel32.so"}
            File.Copy(Path.Combine(bin, "..", f), Path.Combine(Folder, f))
        Next
        File.WriteAllLines(Path.Combine(Folder, "ls.cfg"), {"BroadcastIP=127.0.0.1", "IP=ALL"}.Concat(cfgLines))
        Dim psi As New ProcessStartInfo("mono-service", "--debug -l:lock VeldaLorServerService.exe")
        psi.WorkingDirectory = Folder
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        _process = Process.Start(psi)
        Try
            WaitForPort()
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Private Sub WaitForPort()
        Dim deadline As Date = Now.AddSeconds(15)
        Do
            Try
                Using c As New TcpClient("127.0.0.1", 14221)
                End Using
                Exit Sub
            Catch ex As SocketException
                If Now > deadline Then Throw
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Stops the service as the service control does; True when the process ended.
    ''' </summary>
    Public Function StopService() As Boolean
        If _process.HasExited Then Return True
        Process.Start("kill", "-TERM " & _process.Id).WaitForExit()
        Return _process.WaitForExit(10000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not StopService() Then _process.Kill()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
