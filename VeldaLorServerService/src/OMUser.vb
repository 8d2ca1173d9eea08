Imports System.IO
Imports BELREDOR.OMCommon
Imports BELREDOR.OMSockets

Namespace BELREDOR.OMUser

    ''' <summary>
    ''' Something that owns a connection: a local user, a file connection, a remote user or the
    ''' chat-server link. It also holds the file transfers that it owns, by file key.
    ''' </summary>
    Public MustInherit Class User
        Protected _userConnection As OMConnection
        Private ReadOnly _fileRouters As New SafeDictionary(Of String, FileRouter)

        Public Property L_Id As Long
        Public Property User_Id As Long
        Public Property Key As String

        Public Event Received(ByVal u As User, ByVal b() As Byte)
        Public Event Disconnected(ByVal u As User, ByVal e As EventArgs)

        Protected MustOverride Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        Protected MustOverride Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        Public MustOverride Sub Send(ByVal b() As Byte)

        ''' <summary>
        ''' Adopts the connection: from now on its data and its close come to this user.
        ''' </summary>
        Public Sub setConnection(ByVal c As OMConnection)
            _userConnection = c
            c.Owner = Me
        End Sub

        Friend Sub ConnectionReceived(ByVal s As OMConnection, ByVal b() As Byte)
            OnReceived(s, b)
        End Sub

        Friend Sub ConnectionClosed(ByVal s As OMConnection, ByVal e As EventArgs)
            onDisconnected(s, e)
        End Sub

        Public Sub RaiseEvent_Received(ByVal u As User, ByVal b() As Byte)
            RaiseEvent Received(u, b)
        End Sub

        Public Sub RaiseEvent_Disconnected(ByVal u As User, ByVal e As EventArgs)
            RaiseEvent Disconnected(u, e)
        End Sub

        Public Sub CloseConnection()
            If _userConnection IsNot Nothing Then _userConnection.CloseConnection()
        End Sub

        ''' <summary>
        ''' False lets a dead peer go unnoticed until the next send; True turns TCP keep-alive on.
        ''' </summary>
        Public Sub ExtendTimeOut(ByVal extend As Boolean)
            If _userConnection IsNot Nothing Then _userConnection.KeepAlive = extend
        End Sub

        ''' <summary>
        ''' Ends the user's transfers and closes its connection, reporting nothing.
        ''' </summary>
        Public Sub Dispose()
            For Each fr As FileRouter In _fileRouters.Copy()
                RemoveFileSendQueue(fr.Key)
            Next
            CloseConnection()
        End Sub

        Public Sub AddFileSendQueue(ByVal fr As FileRouter)
            _fileRouters.Remove(fr.Key)
            _fileRouters.Add(fr.Key, fr)
        End Sub

        Public Function GetFileRouter(ByVal fileKey As String) As FileRouter
            Try
                Return _fileRouters(fileKey)
            Catch ex As KeyNotFoundException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Drops the transfer and closes its connections without telling its sender.
        ''' </summary>
        Public Sub RemoveFileSendQueue(ByVal fileKey As String)
            Dim fr As FileRouter = GetFileRouter(fileKey)
            If fr Is Nothing Then Exit Sub
            _fileRouters.Remove(fileKey)
            fr.CloseTransfer(True)
        End Sub
    End Class

    ''' <summary>
    ''' One file transfer owned by a user. Recipients join on their own connections; the router
    ''' asks the sender to begin when the first one joins, passes what FromUser sends (FPack
    ''' frames) to them, keeps the data in FileName when it has one, and ends when FileLength
    ''' bytes have come, or when the sender or every recipient leaves first (then the sender is told
    ''' through MessageToSender with Cancel).
    ''' </summary>
    Public Class FileRouter
        Public Delegate Function MessageToSender(ByVal s As User, ByVal from As User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As Transfer_Event) As Boolean

        Public Enum Transfer_Event
            Start = 0
            Cancel = 1
        End Enum

        Protected ReadOnly _owner As User
        Protected ReadOnly _messageToSender As MessageToSender
        Protected ReadOnly _recipients As New List(Of User)
        Protected ReadOnly _lock As New Object
        Private _fromUser As User
        Private _file As FileStream
        Private _pending() As Byte = {}
        Private _receivedLength As Long
        Private _closed As Boolean

        Public Sub New(ByVal owner As User, ByVal fileKey As String, ByVal d As MessageToSender)
            _owner = owner
            Key = fileKey
            _messageToSender = d
        End Sub

        Public ReadOnly Property Key As String
        Public Property IsValidFilePacket As Boolean
        Public Property TempFileName As String
        Public Property FileLength As Long
        Public Property RecipientCount As Integer
        Public Property LSUserFrom As String
        Public Property FileName As String
        Public Property TransferStarted As Boolean
        Public Property ConnectionInProgress As Boolean

        Public Property FromUser As User
            Get
                Return _fromUser
            End Get
            Set(ByVal value As User)
                _fromUser = value
                AddHandler value.Received, AddressOf FromUser_Received
                AddHandler value.Disconnected, AddressOf FromUser_Disconnected
            End Set
        End Property

        ''' <summary>
        ''' Adds a recipient; the first one asks the sender to begin.
        ''' </summary>
        Public Sub AddToUser(ByVal u As User)
            If ConnectionInProgress Then
                AddRecipient(u)
            Else
                AddToConnection_AfterFromConnection(u)
            End If
        End Sub

        ''' <summary>
        ''' Adds a recipient, then asks the sender to begin.
        ''' </summary>
        Public Sub AddToConnection_AfterFromConnection(ByVal u As User)
            AddRecipient(u)
            ConnectionInProgress = True
            RequestStart()
        End Sub

        Protected Sub AddRecipient(ByVal u As User)
            SyncLock _lock
                _recipients.Add(u)
            End SyncLock
            AddHandler u.Disconnected, AddressOf Recipient_Disconnected
        End Sub

        Protected Overridable Sub RequestStart()
            _messageToSender(_owner, _fromUser, LSUserFrom, Key, Transfer_Event.Start)
        End Sub

        Public Sub sendtoSingleUser(ByVal b() As Byte)
            SyncLock _lock
                For Each r As User In _recipients
                    Try
                        r.Send(b)
                    Catch
                    End Try
                Next
            End SyncLock
        End Sub

        Private Sub FromUser_Received(ByVal u As User, ByVal b() As Byte)
            sendtoSingleUser(b)
            Dim done As Boolean
            SyncLock _lock
                If _closed Then Exit Sub
                Dim all(_pending.Length + b.Length - 1) As Byte
                Buffer.BlockCopy(_pending, 0, all, 0, _pending.Length)
                Buffer.BlockCopy(b, 0, all, _pending.Length, b.Length)
                Dim pos As Integer = 0
                Do While all.Length - pos >= 5
                    Dim len As Integer = all(pos) * 256 + all(pos + 1)
                    If all.Length - pos - 5 < len Then Exit Do
                    If Not String.IsNullOrEmpty(FileName) Then
                        If _file Is Nothing Then _file = New FileStream(FileName, FileMode.Create)
                        _file.Write(all, pos + 5, len)
                    End If
                    _receivedLength += len
                    pos += 5 + len
                Loop
                _pending = all.Skip(pos).ToArray()
                done = FileLength > 0 AndAlso _receivedLength >= FileLength
            End SyncLock
            If Not done Then Exit Sub
            _owner.RemoveFileSendQueue(Key)
            CloseTransfer(True)
        End Sub

        Private Sub FromUser_Disconnected(ByVal u As User, ByVal e As EventArgs)
            CloseTransfer(False)
        End Sub

        Private Sub Recipient_Disconnected(ByVal u As User, ByVal e As EventArgs)
            Dim last As Boolean
            SyncLock _lock
                _recipients.Remove(u)
                last = _recipients.Count = 0
            End SyncLock
            If last Then CloseTransfer(False)
        End Sub

        ''' <summary>
        ''' Closes the file and every connection of the transfer; when it is given up (not done),
        ''' the sender is told with Cancel.
        ''' </summary>
        Public Sub CloseTransfer(ByVal done As Boolean)
            Dim users As List(Of User)
            SyncLock _lock
                If _closed Then Exit Sub
                _closed = True
                If _file IsNot Nothing Then _file.Close()
                users = New List(Of User)(_recipients)
            End SyncLock
            If _fromUser IsNot Nothing Then users.Add(_fromUser)
            For Each u As User In users
                Try
                    u.CloseConnection()
                Catch
                End Try
            Next
            If done Then Exit Sub
            _owner.RemoveFileSendQueue(Key)
            _messageToSender(_owner, _fromUser, LSUserFrom, Key, Transfer_Event.Cancel)
        End Sub
    End Class
End Namespace
