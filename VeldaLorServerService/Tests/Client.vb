Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A scripted chat client: it speaks the link server's protocol (char 2 login, framed messages).
''' </summary>
Public Class Client
    Implements IDisposable

    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding("ISO-8859-1")
    Private ReadOnly _tcp As TcpClient
    Private ReadOnly _received As New StringBuilder

    Public Sub New(ByVal first As String, Optional ByVal address As String = "127.0.0.1")
        _tcp = New TcpClient(address, 14221)
        SendRaw(first)
    End Sub

    ''' <summary>
    ''' Logs in with the 12 fields host^x^user^display^group^status^...
    ''' </summary>
    Public Shared Function Login(ByVal user As String, Optional ByVal host As String = "pc", Optional ByVal address As String = "127.0.0.1") As Client
        Dim c As New Client(ChrW(2) & String.Join("^", {host, "x", user, "D" & user, "grp", "online", "a", "b", "c", "d", "e", "f"}), address)
        c.WaitFor(ChrW(163))
        Return c
    End Function

    Public Sub SendRaw(ByVal s As String)
        Dim b() As Byte = Latin1.GetBytes(s)
        _tcp.GetStream.Write(b, 0, b.Length)
    End Sub

    Public Sub SendFrame(ByVal dest As String, ByVal flag As Integer, ByVal data As String)
        SendRaw(Frame(dest, flag, data))
    End Sub

    ''' <summary>
    ''' One frame: [2-byte dest length][dest][2-byte frame length][flag][data].
    ''' </summary>
    Public Shared Function Frame(ByVal dest As String, ByVal flag As Integer, ByVal data As String) As String
        Return ChrW(dest.Length \ 256) & ChrW(dest.Length Mod 256) & dest & ChrW((data.Length + 1) \ 256) & ChrW((data.Length + 1) Mod 256) & ChrW(flag) & data
    End Function

    ''' <summary>
    ''' Everything received so far, waiting until it holds text (or the time is up).
    ''' </summary>
    Public Function WaitFor(ByVal text As String, Optional ByVal seconds As Double = 5) As String
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Not _received.ToString.Contains(text) AndAlso Now < deadline
            ReadSome(CInt(Math.Max(1, (deadline - Now).TotalMilliseconds)))
        End While
        Return _received.ToString
    End Function

    ''' <summary>
    ''' Everything received within the time given.
    ''' </summary>
    Public Function ReadAll(Optional ByVal seconds As Double = 0.5) As String
        Return WaitFor(ChrW(0) & "never", seconds)
    End Function

    ''' <summary>
    ''' Until the server closes the connection; False when it stays open.
    ''' </summary>
    Public Function WaitClosed(Optional ByVal seconds As Double = 5) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Now < deadline
            If ReadSome(CInt(Math.Max(1, (deadline - Now).TotalMilliseconds))) = 0 Then Return True
        End While
        Return False
    End Function

    Public Sub Clear()
        _received.Clear()
    End Sub

    Private Function ReadSome(ByVal ms As Integer) As Integer
        Dim buf(65535) As Byte
        _tcp.ReceiveTimeout = ms
        Try
            Dim n As Integer = _tcp.GetStream.Read(buf, 0, buf.Length)
            _received.Append(Latin1.GetString(buf, 0, n))
            Return n
        Catch ex As IO.IOException
            Return -1
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _tcp.Close()
    End Sub
End Class
