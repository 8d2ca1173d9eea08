Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.OMCommon

Namespace BELREDOR.OMSockets

    ''' <summary>
    ''' One TCP connection. What it reads goes to the user that adopted it (User.setConnection)
    ''' once it is Authenticated, else to the anonymous callback. A close by the other side is
    ''' reported to that user; a close from this side is not.
    ''' </summary>
    Public Class OMConnection
        Public Delegate Sub ReceivedCallback(ByVal s As OMConnection, ByVal b() As Byte)
        Public Delegate Sub DisconnectedCallback(ByVal s As OMConnection)

        Private ReadOnly _socket As Socket
        Private ReadOnly _anonymous As ReceivedCallback
        Private ReadOnly _anonymousDisconnected As DisconnectedCallback
        ''' <summary>
        ''' Makes Send calls from different threads, such as a FileRouter forwarding data and other
        ''' senders, take turns on the socket.
        ''' </summary>
        Private ReadOnly _sendLock As New Object
        ''' <summary>
        ''' Set by User.setConnection from another thread; ReadLoop checks it for each chunk, so
        ''' adoption takes effect from the next chunk received.
        ''' </summary>
        Private _owner As BELREDOR.OMUser.User
        ''' <summary>
        ''' Set before the socket is shut down, so ReadLoop can tell a close from this side from a
        ''' close by the other side.
        ''' </summary>
        Private _closed As Boolean

        ''' <summary>
        ''' Assigned by AnonymousConnections.Add before Start, and used to drop the entry when the
        ''' other side closes before any user adopts the connection.
        ''' </summary>
        Public Property AnonymousConnectionId As Long
        ''' <summary>
        ''' Data reaches the owner only when this is True and an owner is set; otherwise it goes to
        ''' the anonymous callback.
        ''' </summary>
        Public Property Authenticated As Boolean

        Public Sub New(ByVal socket As Socket, ByVal anonymous As ReceivedCallback, Optional ByVal anonymousDisconnected As DisconnectedCallback = Nothing)
            _socket = socket
            _anonymous = anonymous
            _anonymousDisconnected = anonymousDisconnected
        End Sub

        Friend Property Owner As BELREDOR.OMUser.User
            Get
                Return _owner
            End Get
            Set(ByVal value As BELREDOR.OMUser.User)
                _owner = value
            End Set
        End Property

        Public WriteOnly Property KeepAlive As Boolean
            Set(ByVal value As Boolean)
                _socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, value)
            End Set
        End Property

        Public Sub Start()
            Dim t As New Thread(AddressOf ReadLoop)
            ' A background thread does not keep the process alive; there is one per connection.
            t.IsBackground = True
            t.Start()
        End Sub

        Public Sub Send(ByVal b() As Byte)
            SyncLock _sendLock
                ' Sending on a socket that has been closed throws, and the caller has to handle
                ' it.
                _socket.Send(b)
            End SyncLock
        End Sub

        Public Sub Send(ByVal s As String)
            Send(StringToBytes(s))
        End Sub

        ''' <summary>
        ''' Sends what is queued, then closes; no disconnect is reported for it.
        ''' </summary>
        Public Sub CloseConnection()
            _closed = True
            Try
                ' Shutdown throws if the socket is not connected; that is ignored so that Close
                ' still runs.
                _socket.Shutdown(SocketShutdown.Both)
            Catch
            End Try
            _socket.Close()
        End Sub

        Private Sub ReadLoop()
            ' A 65,536-byte buffer. A chunk is whatever one Receive returns, so one frame from the
            ' sender can come split across chunks or several can come in one; FileRouter
            ' reassembles them.
            Dim buf(65535) As Byte
            Try
                Do
                    Dim n As Integer = _socket.Receive(buf)
                    ' Zero bytes means the other side ended the connection in order.
                    If n <= 0 Then Exit Do
                    ' A new array for each chunk, because buf is overwritten by the next Receive
                    ' while handlers may keep b.
                    Dim b(n - 1) As Byte
                    Buffer.BlockCopy(buf, 0, b, 0, n)
                    If _owner IsNot Nothing AndAlso Authenticated Then
                        _owner.ConnectionReceived(Me, b)
                    ElseIf _anonymous IsNot Nothing Then
                        _anonymous(Me, b)
                    End If
                Loop
            Catch
            End Try
            ' A close from this side reports nothing.
            If _closed Then Exit Sub
            ' This sets _closed, so closing here does not report the disconnect twice.
            CloseConnection()
            If _owner IsNot Nothing Then
                _owner.ConnectionClosed(Me, EventArgs.Empty)
            Else
                AnonymousConnections.Remove(AnonymousConnectionId)
                If _anonymousDisconnected IsNot Nothing Then _anonymousDisconnected(Me)
            End If
        End Sub
    End Class

    Public MustInherit Class Listener
        ''' <summary>
        ''' Accepts connections at ep; each one's first data goes to callback.
        ''' </summary>
        Public MustOverride Sub StartListen(ByVal ep As IPEndPoint, ByVal callback As OMConnection.ReceivedCallback, ByVal disconnected As OMConnection.DisconnectedCallback, ByVal noDelay As Boolean)
        Public MustOverride Sub EndListen()
    End Class

    Public Class WinListener
        Inherits Listener

        Private _socket As Socket

        Public Overrides Sub StartListen(ByVal ep As IPEndPoint, ByVal callback As OMConnection.ReceivedCallback, ByVal disconnected As OMConnection.DisconnectedCallback, ByVal noDelay As Boolean)
            _socket = New Socket(ep.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            _socket.Bind(ep)
            ' Up to 100 connections can wait for Accept.
            _socket.Listen(100)
            Dim t As New Thread(Sub()
                                    Try
                                        Do
                                            ' Accept throws once EndListen closes the listening
                                            ' socket, which ends this loop without an error.
                                            Dim s As Socket = _socket.Accept()
                                            ' NoDelay turns off Nagle's algorithm, so small sends
                                            ' go out at once.
                                            s.NoDelay = noDelay
                                            Dim c As New OMConnection(s, callback, disconnected)
                                            ' Registered before Start, so the connection has its
                                            ' id before any data or disconnect arrives.
                                            AnonymousConnections.Add(c)
                                            c.Start()
                                        Loop
                                    Catch
                                    End Try
                                End Sub)
            t.IsBackground = True
            t.Start()
        End Sub

        Public Overrides Sub EndListen()
            ' Only stops new connections; open ones remain until AnonymousConnections.Dispose.
            If _socket IsNot Nothing Then _socket.Close()
        End Sub
    End Class

    ''' <summary>
    ''' The connections that no user has adopted yet, by id.
    ''' </summary>
    Public Class AnonymousConnections
        Private Shared ReadOnly _connections As New SafeDictionary(Of Long, OMConnection)
        Private Shared _lastId As Long

        Public Shared Sub Add(ByVal c As OMConnection)
            ' Interlocked gives each connection a unique id even when connections are accepted at
            ' the same time; ids start at 1.
            c.AnonymousConnectionId = Interlocked.Increment(_lastId)
            _connections.Add(c.AnonymousConnectionId, c)
        End Sub

        Public Shared Sub Remove(ByVal id As Long)
            _connections.Remove(id)
        End Sub

        Public Shared Sub Dispose()
            For Each c As OMConnection In _connections.Copy()
                Try
                    ' CloseConnection sets _closed, so the ReadLoop does not also call Remove or
                    ' the disconnect callback.
                    c.CloseConnection()
                Catch
                End Try
            Next
            _connections.Clear()
        End Sub
    End Class
End Namespace
