Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser

''' <summary>
''' A file transfer that crosses the chat server. On the sender's link server the sender's data goes
''' to the chat server on a connection of the transfer's own; on the recipient's link server it
''' comes from there.
''' </summary>
Public Class FileRouterLS
    Inherits FileRouter

    Public Property TempToUserKey As String

    Public Sub New(ByVal owner As User, ByVal fileKey As String, ByVal d As MessageToSender)
        MyBase.New(owner, fileKey, d)
    End Sub

    ''' <summary>
    ''' The recipient's side is at the chat server (flag 9): the sender may begin.
    ''' </summary>
    Public Sub AddToCSFileConnection()
        ConnectionInProgress = True
        RequestStart()
    End Sub

    ''' <summary>
    ''' The sender is connected: opens the transfer's connection to the chat server with the
    ''' message b, and passes the sender's data to it. When this server itself sends to a remote
    ''' user (a kept offline file, or a log: FileName "user@host&lt;D&lt;filter"), it sends it now.
    ''' </summary>
    Public Sub File_SendStart_toCS(ByVal b() As Byte)
        Dim ax As New CSAXConnection
        ax.Send_toFromCS(b)
        AddRecipient(ax)
        If Not TypeOf _owner Is RUser Then Exit Sub
        If InStr(FileName, "<D<") > 0 Then
            CSConnection.SendCentralLog(LSUserFrom, Key)
        Else
            CSConnection.SendOfflineFileToRemote(LSUserFrom, Key)
        End If
    End Sub

    ''' <summary>
    ''' On the recipient's side the data comes from the chat server, on a connection that the start
    ''' message opens.
    ''' </summary>
    Protected Overrides Sub RequestStart()
        If TypeOf _owner Is CSConnection AndAlso FromUser Is Nothing Then FromUser = New CSAXConnection
        MyBase.RequestStart()
    End Sub
End Class

''' <summary>
''' One file transfer's own connection to the chat server.
''' </summary>
Public Class CSAXConnection
    Inherits User

    ''' <summary>
    ''' Sends b, connecting first when this is the connection's first message.
    ''' </summary>
    Public Sub Send_toFromCS(ByVal b() As Byte)
        If _userConnection Is Nothing Then
            Dim c As New OMConnection(CSBaseConnection.OpenSocket(), Nothing)
            c.Authenticated = True
            setConnection(c)
            c.Start()
        End If
        Send(b)
    End Sub

    Public Overrides Sub Send(ByVal b() As Byte)
        _userConnection.Send(b)
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        RaiseEvent_Received(Me, b)
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        RaiseEvent_Disconnected(Me, e)
    End Sub
End Class
