' Stand-in for the chat server, another program that can't be had here. It plays the chat server
' for link servers only: it accepts their login with the access key it was started with (others get
' 16 "A;"), gives each an id, tells each about the others (133, 134) and about one that leaves (19),
' and passes on what one link server sends for another by the dest that the link server wrote;
' a sender's cancel (5 with 110) goes to the others as flag 11.
' For a file it pairs the two connections of one file key (38 from the recipient's link server,
' 36 from the sender's), tells the sender's link server with flag 9, passes the bytes through and
' reports the end with flag 10. It keeps no users of its own. Usage:
'   mono ChatServerStandIn.exe PORT ACCESSKEY [ENCRYPTION]
' ENCRYPTION, when given, is appended to the login answer (for example "S", or "X_customkey").
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BELREDOR.OMCommon

Module ChatServer
    Private ReadOnly Pack As New Packet("<PACKET_KEY_PLACEHOLDER>", "<PACKET_SECRET_PLACEHOLDER>")
    Private ReadOnly _servers As New Dictionary(Of Integer, Socket)
    Private ReadOnly _files As New Dictionary(Of String, FileSide)
    Private _accessKey As String
    Private _encryption As String = ""
    Private _lastId As Integer

    ''' <summary>
    ''' One file key: the sender's link server and user, and the recipient side's connection.
    ''' </summary>
    Private Class FileSide
        Public SenderServer As Integer
        Public SenderKey As String
        Public Recipient As Socket
    End Class

    Sub Main(ByVal args() As String)
        _accessKey = args(1)
        If args.Length > 2 Then _encryption = "_" & args(2)
        Dim listener As New TcpListener(IPAddress.Any, CInt(args(0)))
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Console.WriteLine("Chat server stand-in listening on " & args(0))
        Do
            Dim s As Socket = listener.AcceptSocket()
            Dim t As New Thread(Sub() Serve(s))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ''' <summary>
    ''' The first message is packed and unframed; as more may follow in the same read, the shortest
    ''' prefix that unpacks to a known command is taken.
    ''' </summary>
    Private Sub Serve(ByVal s As Socket)
        Try
            Dim buf As New List(Of Byte)
            Do
                Dim chunk(65535) As Byte
                Dim n As Integer = s.Receive(chunk)
                If n = 0 Then s.Close() : Exit Sub
                buf.AddRange(chunk.Take(n))
                For len As Integer = 16 To buf.Count Step 16
                    Dim msg() As Byte = Pack.UnPack(buf.Take(len).ToArray)
                    If msg.Length < 2 OrElse Not {18, 36, 38}.Contains(msg(0)) Then Continue For
                    Dim text As String = BytesToString(msg)
                    Dim rest() As Byte = buf.Skip(len).ToArray
                    Select Case msg(0)
                        Case 18
                            LinkServerLogin(s, text.Substring(1), rest)
                        Case 38
                            FileRecipient(s, Split(text.Substring(1), "|"))
                        Case 36
                            FileSender(s, Split(text.Substring(1), "|"), rest)
                    End Select
                    Exit Sub
                Next
            Loop
        Catch ex As Exception
            Console.WriteLine("Connection ended: " & ex.Message)
            s.Close()
        End Try
    End Sub

    Private Sub LinkServerLogin(ByVal s As Socket, ByVal login As String, ByVal rest() As Byte)
        If Split(login, "^")(0) <> _accessKey Then
            SendFrame(s, 5, StringToBytes(ChrW(16) & "A;"))
            s.Close()
            Exit Sub
        End If
        Dim id As Integer, others As List(Of Integer)
        SyncLock _servers
            _lastId += 1
            id = _lastId
            others = _servers.Keys.ToList
            _servers.Add(id, s)
        End SyncLock
        Console.WriteLine("Link server " & id & " logged in")
        SendFrame(s, 5, StringToBytes(ChrW(131) & "1_" & id & "_StandIn" & _encryption & ";"))
        If others.Count > 0 Then SendFrame(s, 5, StringToBytes(ChrW(133) & String.Join(vbLf, others)))
        For Each o As Integer In others
            SendTo(o, 5, StringToBytes(ChrW(134) & id & ";"))
        Next
        Try
            ReadFrames(id, s, rest)
        Catch ex As SocketException
        End Try
        SyncLock _servers
            _servers.Remove(id)
            others = _servers.Keys.ToList
        End SyncLock
        Console.WriteLine("Link server " & id & " left")
        For Each o As Integer In others
            SendTo(o, 5, StringToBytes(ChrW(19) & id & ";"))
        Next
        s.Close()
    End Sub

    ''' <summary>
    ''' Frames from a link server: [2-byte dest length][dest][2-byte length][flag][data].
    ''' </summary>
    Private Sub ReadFrames(ByVal id As Integer, ByVal s As Socket, ByVal pending() As Byte)
        Dim buf As New List(Of Byte)(pending)
        Do
            Do While buf.Count >= 2
                Dim destLen As Integer = buf(0) * 256 + buf(1)
                If buf.Count < 4 + destLen Then Exit Do
                Dim frameLen As Integer = buf(2 + destLen) * 256 + buf(3 + destLen)
                If buf.Count < 4 + destLen + frameLen Then Exit Do
                Dim dest As String = BytesToString(buf.Skip(2).Take(destLen).ToArray)
                Dim flag As Integer = buf(4 + destLen)
                Dim data() As Byte = buf.Skip(5 + destLen).Take(frameLen - 1).ToArray
                buf.RemoveRange(0, 4 + destLen + frameLen)
                Route(id, flag, dest, data)
            Loop
            Dim chunk(65535) As Byte
            Dim n As Integer = s.Receive(chunk)
            If n = 0 Then Exit Sub
            buf.AddRange(chunk.Take(n))
        Loop
    End Sub

    Private Sub Route(ByVal from As Integer, ByVal flag As Integer, ByVal dest As String, ByVal data() As Byte)
        Select Case flag
            Case 1, 6
                SendToOthers(from, flag, data)
            Case 2, 3
                If dest.StartsWith("L") Then SendTo(CInt(dest.Substring(1)), 2, data)
            Case 5
                If dest.StartsWith("L") Then
                    SendTo(CInt(dest.Substring(1)), 5, data)
                ElseIf data.Length > 0 AndAlso data(0) = 110 Then
                    ' A sender's cancel: the recipients' link servers drop the transfer (flag 11).
                    SendToOthers(from, 11, data.Skip(1).ToArray)
                ElseIf data.Length > 0 AndAlso data(0) <> 121 Then
                    SendToOthers(from, 5, data)
                End If
            Case 7, 15
                If dest.StartsWith("L") Then SendTo(CInt(dest.Substring(1)), flag, data)
            Case 8, 23
                ' dest: "<own users>_<server>_<users>[_<server>_<users>...]|<sender>|<file key>"
                Dim parts() As String = Split(dest, "|")
                SyncLock _files
                    _files(parts(2)) = New FileSide With {.SenderServer = from, .SenderKey = parts(1)}
                End SyncLock
                Dim keys() As String = Split(parts(0), "_")
                For i As Integer = 1 To keys.Length - 2 Step 2
                    SendTo(CInt(keys(i)), flag, WithDest(keys(i + 1), data))
                Next
        End Select
    End Sub

    ''' <summary>
    ''' The recipient's link server: "company|L sender server|L own server|file key".
    ''' </summary>
    Private Sub FileRecipient(ByVal s As Socket, ByVal f() As String)
        Dim side As FileSide
        SyncLock _files
            If Not _files.TryGetValue(f(3), side) Then s.Close() : Exit Sub
            side.Recipient = s
        End SyncLock
        SendTo(side.SenderServer, 9, WithDest(side.SenderKey, StringToBytes(f(3))))
        Dim chunk(65535) As Byte
        Try
            While s.Receive(chunk) > 0
            End While
        Catch ex As SocketException
        End Try
        SyncLock _files
            _files.Remove(f(3))
        End SyncLock
        SendTo(side.SenderServer, 10, WithDest(side.SenderKey, StringToBytes(f(3))))
        s.Close()
    End Sub

    ''' <summary>
    ''' The sender's link server: "company|L own server|file key"; its bytes go to the recipient.
    ''' </summary>
    Private Sub FileSender(ByVal s As Socket, ByVal f() As String, ByVal rest() As Byte)
        Dim side As FileSide = Nothing
        SyncLock _files
            _files.TryGetValue(f(2), side)
        End SyncLock
        If side Is Nothing OrElse side.Recipient Is Nothing Then s.Close() : Exit Sub
        Try
            If rest.Length > 0 Then side.Recipient.Send(rest)
            Dim chunk(65535) As Byte
            Dim n As Integer = s.Receive(chunk)
            While n > 0
                side.Recipient.Send(chunk, n, SocketFlags.None)
                n = s.Receive(chunk)
            End While
        Catch ex As SocketException
        End Try
        s.Close()
        side.Recipient.Shutdown(SocketShutdown.Send)
    End Sub

    Private Function WithDest(ByVal dest As String, ByVal data() As Byte) As Byte()
        Dim d() As Byte = StringToBytes(dest)
        Return New Byte() {CByte(d.Length \ 256), CByte(d.Length Mod 256)}.Concat(d).Concat(data).ToArray
    End Function

    Private Sub SendToOthers(ByVal from As Integer, ByVal flag As Integer, ByVal data() As Byte)
        Dim ids As List(Of Integer)
        SyncLock _servers
            ids = _servers.Keys.Where(Function(i) i <> from).ToList
        End SyncLock
        For Each i As Integer In ids
            SendTo(i, flag, data)
        Next
    End Sub

    Private Sub SendTo(ByVal id As Integer, ByVal flag As Integer, ByVal data() As Byte)
        Dim s As Socket = Nothing
        SyncLock _servers
            If Not _servers.TryGetValue(id, s) Then Exit Sub
        End SyncLock
        SendFrame(s, flag, data)
    End Sub

    ''' <summary>
    ''' To a link server: [2-byte length][flag][data].
    ''' </summary>
    Private Sub SendFrame(ByVal s As Socket, ByVal flag As Integer, ByVal data() As Byte)
        Dim len As Integer = data.Length + 1
        SyncLock s
            Try
                s.Send(New Byte() {CByte(len \ 256), CByte(len Mod 256), CByte(flag)}.Concat(data).ToArray)
            Catch ex As SocketException
            End Try
        End SyncLock
    End Sub
End Module
