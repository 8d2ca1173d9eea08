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
    Public ReadOnly Host As TestHost
    Private ReadOnly _process As Process
    Private ReadOnly _output As New System.Text.StringBuilder

    Public Sub New(ParamArray cfgLines() As String)
        Me.New(TestHost.Here, cfgLines)
    End Sub

    ''' <summary>
    ''' A server on a host of the tests' own (TestHosts), where it has port 14221 to itself.
    ''' </summary>
    Public Sub New(ByVal host As TestHost, ParamArray cfgLines() As String)
        Me.Host = host
        Folder = Path.Combine(Path.GetTempPath(), "vl-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f As String In {"VeldaLorServerService.exe", "libkernel32.so"}
            File.Copy(Path.Combine(bin, "..", f), Path.Combine(Folder, f))
        Next
        File.WriteAllLines(Path.Combine(Folder, "ls.cfg"), {"BroadcastIP=127.0.0.1", "IP=ALL"}.Concat(cfgLines))
        Dim psi As New ProcessStartInfo("mono-service", "--debug -l:lock VeldaLorServerService.exe")
        If host.Namespace <> "" Then psi = New ProcessStartInfo("ip", "netns exec " & host.Namespace & " mono-service --debug -l:lock VeldaLorServerService.exe")
        psi.WorkingDirectory = Folder
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        _process = Process.Start(psi)
        AddHandler _process.OutputDataReceived, Sub(o, e)
                                                    SyncLock _output
                                                        _output.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
        _process.BeginOutputReadLine()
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
                Using c As New TcpClient(Host.Address, 14221)
                End Using
                Exit Sub
            Catch ex As SocketException
                If Now > deadline Then Throw
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' What the server printed so far.
    ''' </summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock _output
                Return _output.ToString
            End SyncLock
        End Get
    End Property

    Private Declare Ansi Function CallNamedPipeA Lib "kernel32" (ByVal name As String, ByRef request As Integer, ByVal requestSize As Integer, ByVal reply() As Byte, ByVal replySize As Integer, ByRef replied As Integer, ByVal timeout As Integer) As Integer

    ''' <summary>
    ''' The status pipe's answer, asked as the manager asks it.
    ''' </summary>
    Public Shared Function Status() As String
        Dim reply(1023) As Byte, replied As Integer
        If CallNamedPipeA("\\.\pipe\VeldaLorLS", 1023, 4, reply, 1023, replied, 5000) = 0 Then Return ""
        Return System.Text.Encoding.ASCII.GetString(reply, 0, replied)
    End Function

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
