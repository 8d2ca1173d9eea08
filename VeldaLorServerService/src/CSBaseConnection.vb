Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.OMCommon
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser

''' <summary>
''' The link server's connection to the chat server (LSConfigure.Server, "host" or "host:port"),
''' made directly or through the Socks5 proxy that LSConfigure names.
''' </summary>
Public MustInherit Class CSBaseConnection
    Inherits User

    ''' <summary>
    ''' Bytes from the chat server that do not yet form a whole frame; CSConnection appends each new
    ''' chunk and removes frames as it parses them. ConnectToServer sets it back to Nothing before
    ''' each new connection, so leftovers from an earlier socket are never joined to the new stream.
    ''' </summary>
    Protected _received() As Byte

    ''' <summary>
    ''' Connects in the background; ServerConnected or OnServerErrorConnection follows.
    ''' </summary>
    Public Overridable Function Connect() As Boolean
        ' The socket work runs on its own background thread, so the caller is not blocked and the
        ' thread does not keep the process alive. The outcome arrives later, on that thread,
        ' through ServerConnected or OnServerErrorConnection.
        Dim t As New Thread(AddressOf ConnectToServer)
        t.IsBackground = True
        t.Start()
        ' True only means the thread was started; a refused or unreachable server is reported
        ' through OnServerErrorConnection, not through this result.
        Return True
    End Function

    Private Sub ConnectToServer()
        Dim s As Socket
        Try
            ' Only SocketException becomes an error callback here. OpenSocket closes its own
            ' socket before rethrowing, so nothing is left open on failure.
            s = OpenSocket()
        Catch ex As SocketException
            ' The error code travels in a SocketAsyncEventArgs because the handler takes
            ' EventArgs; CSConnection casts it back to read SocketError.
            OnServerErrorConnection(Me, New SocketAsyncEventArgs With {.SocketError = ex.SocketErrorCode})
            Exit Sub
        End Try
        _received = Nothing
        ' The connection is stored with setConnection before ServerConnected runs, so the subclass
        ' can already Send its first message there. c.Start runs only after ServerConnected
        ' returns.
        Dim c As New OMConnection(s, AddressOf OnReceived_Anonymous)
        setConnection(c)
        ServerConnected(Me)
        c.Start()
    End Sub

    Protected MustOverride Sub ServerConnected(ByVal sender As Object)
    Protected MustOverride Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal b() As Byte)
    Protected MustOverride Sub OnServerErrorConnection(ByVal s As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' A connected socket to the chat server; failures throw SocketException.
    ''' </summary>
    Friend Shared Function OpenSocket() As Socket
        ' Server is split at its last colon: "host:5000" gives host "host" and port 5000. A value
        ' without a colon keeps the whole string as host and uses Constants.CHAT_SERVER_PORT.
        ' Because the test is i > 0, a colon in first position is not taken as a port separator.
        Dim host As String = Server
        Dim port As Integer = Constants.CHAT_SERVER_PORT
        Dim i As Integer = Server.LastIndexOf(":"c)
        If i > 0 Then
            host = Server.Substring(0, i)
            port = CInt(Server.Substring(i + 1))
        End If
        ' Only IPv4 TCP sockets are made, so the host or proxy must resolve to an IPv4 address.
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            ' Through a proxy, the socket first reaches ProxyServer, and the chat server's host
            ' name is handed to the proxy unresolved, so the name lookup happens on the proxy
            ' side.
            If UseProxy Then
                s.Connect(ProxyServer, ProxyPort)
                Socks5Connect(s, host, port)
            Else
                s.Connect(host, port)
            End If
        Catch
            ' Closing on any failure, the proxy handshake included, keeps a half-set-up socket
            ' from staying open; Throw passes the original exception on to ConnectToServer.
            s.Close()
            Throw
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Socks5 (RFC 1928) CONNECT by host name, with user and password (RFC 1929) when a user is
    ''' set.
    ''' </summary>
    Private Shared Sub Socks5Connect(ByVal s As Socket, ByVal host As String, ByVal port As Integer)
        ' The greeting offers exactly one method: 2 (user and password) when ProxyUname is set,
        ' otherwise 0 (no authentication). The bytes are version 5, one method, then that method.
        Dim method As Byte = If(ProxyUname <> "", CByte(2), CByte(0))
        s.Send(New Byte() {5, 1, method})
        Dim reply() As Byte = ReceiveExactly(s, 2)
        ' The reply is the version and the chosen method; any method other than the one offered,
        ' 0xFF for none acceptable included, ends with AccessDenied.
        If reply(1) <> method Then Throw New SocketException(SocketError.AccessDenied)
        If method = 2 Then
            ' RFC 1929 request: version 1, user length, user, password length, password. CByte
            ' throws an OverflowException for a user or password over 255 bytes.
            Dim u() As Byte = StringToBytes(ProxyUname), p() As Byte = StringToBytes(ProxyPwd)
            s.Send(New Byte() {1, CByte(u.Length)}.Concat(u).Concat({CByte(p.Length)}).Concat(p).ToArray)
            If ReceiveExactly(s, 2)(1) <> 0 Then Throw New SocketException(SocketError.AccessDenied)
        End If
        Dim h() As Byte = StringToBytes(host)
        ' CONNECT request: version 5, command 1, reserved 0, address type 3 (domain name), name
        ' length, name, then the port high byte first, so port 14220 becomes 55, 140.
        s.Send(New Byte() {5, 1, 0, 3, CByte(h.Length)}.Concat(h).Concat({CByte(port \ 256), CByte(port Mod 256)}).ToArray)
        ' Reply header: version, status, reserved, address type. Any non-zero status becomes
        ' ConnectionRefused, whatever reason the proxy gave.
        reply = ReceiveExactly(s, 4)
        If reply(1) <> 0 Then Throw New SocketException(SocketError.ConnectionRefused)
        ' The bound address and port that follow are read and dropped, so the next bytes on the
        ' socket are the chat server's own. Type 1 (IPv4) is 4+2 bytes, type 3 is a length byte
        ' then that many plus 2, and any other type is taken as IPv6, 16+2.
        Select Case reply(3)
            Case 1
                ReceiveExactly(s, 6)
            Case 3
                ReceiveExactly(s, ReceiveExactly(s, 1)(0) + 2)
            Case Else
                ReceiveExactly(s, 18)
        End Select
    End Sub

    ''' <summary>
    ''' Receive may return fewer bytes than asked, so the loop runs until count bytes are in. A 0
    ''' return means the peer closed, and it is turned into SocketException(ConnectionReset) so
    ''' callers deal with one exception type.
    ''' </summary>
    Private Shared Function ReceiveExactly(ByVal s As Socket, ByVal count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Receive(b, got, count - got, SocketFlags.None)
            If n = 0 Then Throw New SocketException(SocketError.ConnectionReset)
            got += n
        End While
        Return b
    End Function
End Class
