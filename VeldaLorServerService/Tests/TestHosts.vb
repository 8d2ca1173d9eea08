Imports System.Diagnostics

''' <summary>
''' Where a test's link server runs: this machine, or a network namespace of the tests' own.
''' </summary>
Public Class TestHost
    Public Shared ReadOnly Here As New TestHost With {.Namespace = "", .Address = "127.0.0.1", .Gateway = "127.0.0.1"}
    Public [Namespace] As String
    ''' <summary>The host's own address.</summary>
    Public Address As String
    ''' <summary>This machine's address as the host sees it.</summary>
    Public Gateway As String
End Class

''' <summary>
''' Two hosts of the tests' own, so that two link servers can each have port 14221: network
''' namespaces vltest1 and vltest2, each joined to this machine by a veth pair (10.231.N.1 here,
''' 10.231.N.2 there). Needs root.
''' </summary>
Public Class TestHosts
    Implements IDisposable

    Public ReadOnly Hosts As New List(Of TestHost)

    Public Sub New()
        Dispose()
        For n As Integer = 1 To 2
            Dim ns As String = "vltest" & n
            Ip("netns add " & ns)
            Ip("link add vlt" & n & "a type veth peer name vlt" & n & "b")
            Ip("link set vlt" & n & "b netns " & ns)
            Ip("addr add 10.231." & n & ".1/24 dev vlt" & n & "a")
            Ip("link set vlt" & n & "a up")
            Ip("netns exec " & ns & " ip addr add 10.231." & n & ".2/24 dev vlt" & n & "b")
            Ip("netns exec " & ns & " ip link set vlt" & n & "b up")
            Ip("netns exec " & ns & " ip link set lo up")
            Hosts.Add(New TestHost With {.Namespace = ns, .Address = "10.231." & n & ".2", .Gateway = "10.231." & n & ".1"})
        Next
    End Sub

    Private Shared Sub Ip(ByVal args As String)
        Dim p As Process = Process.Start(New ProcessStartInfo("ip", args) With {.UseShellExecute = False, .RedirectStandardError = True})
        p.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For n As Integer = 1 To 2
            Ip("netns del vltest" & n)
            Ip("link del vlt" & n & "a")
        Next
    End Sub
End Class

''' <summary>
''' The chat server stand-in (stubs/ChatServer), started on a port with the access key it accepts.
''' </summary>
Public Class ChatServerHost
    Implements IDisposable

    Public Const Port As Integer = 14220
    Private ReadOnly _process As Process

    Public Sub New(ByVal accessKey As String, Optional ByVal encryption As String = "")
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "ChatServerStandIn.exe")
        _process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & Port & " " & accessKey & " " & encryption) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _process.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        _process.WaitForExit()
    End Sub
End Class
