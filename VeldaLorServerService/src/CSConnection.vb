Imports BELREDOR.OMSockets
Imports BELREDOR.OMCommon
Imports BELREDOR.OMUser
Imports BELREDOR.OMUser.FileRouter
Imports System.Text
Imports System.Convert
Imports System.Threading

''' <summary>
''' The link server's connection to the chat server. It sends the login on connect, cuts the byte
''' stream into frames, and routes each frame by flag to local users, the remote-user table, file
''' transfers, offline delivery or log requests. Outbound frames are built by CSPack and sent
''' through SendToCS.
''' </summary>
Public Class CSConnection
    Inherits CSBaseConnection
    'Entities
    Private Class CSMessage
        ''' <summary>
        ''' Inbound frame: flag is the single byte after the length. dest is filled only for flags
        ''' 2, 8, 9, 10 and 23. data is the payload after any decryption.
        ''' </summary>
        Public flag As UInt16
        Public dest As String
        Public data() As Byte
    End Class

    ''' <summary>
    ''' Carries one delivered message to LogData on the thread pool: the sender as user@host, the
    ''' recipient's display name and the raw bytes.
    ''' </summary>
    Private Class LMessage
        Public uhname As String
        Public dname As String
        Public data() As Byte
    End Class

    ''' <summary>
    ''' Values raised through ChatServer_StatusChange: CONNECTING from Connect, CONNECTED once the
    ''' socket opens, SUCCESS on login reply 131, AUTHENTICATION_FAILED on reply 16,
    ''' CONNECTION_FAILED on a socket error, and DISCONNECTED when the connection drops.
    ''' </summary>
    Public Enum CS_Status
        CONNECTING = 0
        CONNECTED = 1
        DISCONNECTED = 2
        CONNECTION_FAILED = 3
        AUTHENTICATION_FAILED = 4
        SUCCESS = 5
    End Enum

    ''' <summary>
    ''' Raised on whichever thread is running: the caller's for CONNECTING, the connect thread for
    ''' CONNECTED and CONNECTION_FAILED, and the receive path for the others. details holds the
    ''' socket error name or "Err: " plus the login error text.
    ''' </summary>
    Public Event ChatServer_StatusChange(ByVal s As CS_Status, ByVal details As String)

#Region "NetWork Part"
    Public Overrides Function Connect() As Boolean
        ' Raised before the background connect starts, so handlers see it before CONNECTED or
        ' CONNECTION_FAILED.
        RaiseEvent ChatServer_StatusChange(CS_Status.CONNECTING, "")

        If Not (MyBase.Connect()) Then
            RaiseEvent ChatServer_StatusChange(CS_Status.CONNECTION_FAILED, "")
            Return False
        End If
        Return True
    End Function

    Protected Overrides Sub ServerConnected(ByVal sender As Object)
        RaiseEvent ChatServer_StatusChange(CS_Status.CONNECTED, "")
        ' gMyPack is rebuilt from CustomEncryptKey before c.Start, so DecToByte begins this
        ' connection with the current key; a 131 reply can replace it again.
        If NeedEncrypt Then gMyPack = New Packet(CustomEncryptKey, "PLACEHOLDER_PACKET_IV")

        ' The login is packed with gPack, not gMyPack: character 18, LicenseKey, "^", then the
        ' Server setting. Its answer comes back on the anonymous receive path and is read by
        ' ProcessAnonymousData.
        Send(gPack.Pack(StringToBytes(Convert.ToChar(18) & LicenseKey & "^" & Server)))
        ' Authenticated is set as soon as the login is sent, without waiting for the reply;
        ' ProcessAnonymousData sets it again when reply 18 arrives.
        _userConnection.Authenticated = True
    End Sub

    Public Overrides Sub Send(ByVal b() As Byte)
        ' Before setConnection has run there is no connection, and the bytes are dropped without
        ' an error.
        If Not _userConnection Is Nothing Then
            _userConnection.Send(b)
        End If
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal b() As Byte)
        ProcessAnonymousData(b)
    End Sub

    Protected Overrides Sub OnServerErrorConnection(ByVal s As Object, ByVal e As EventArgs)
        ' The cast holds because CSBaseConnection.ConnectToServer passes a SocketAsyncEventArgs
        ' that carries the error code.
        RaiseEvent ChatServer_StatusChange(CS_Status.CONNECTION_FAILED, CType(e, System.Net.Sockets.SocketAsyncEventArgs).SocketError.ToString)
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        ' Parse errors are written to the log file instead of leaving this handler.
        Try
            SplitData(b)
        Catch ex As Exception
            AppendFile("*** Error in OnReadComplete: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        ' Losing the link clears remote state through ChatServer_Offline.
        ChatServer_Offline()
    End Sub

    ''' <summary>
    ''' Inbound frame layout: a 2-byte big-endian length that counts the flag byte, the flag, then
    ''' length minus 1 payload bytes. The bytes 00 03 05 41 42 give length 3, flag 5 and payload
    ''' "AB", and all 5 bytes are used. A chunk may hold part of a frame or several frames; the
    ''' bytes wait in _received until a frame is complete.
    ''' </summary>
    Private Sub SplitData(ByVal bData() As Byte)
        Try
            If _received Is Nothing Then
                _received = bData
            Else
                ' The new chunk goes after the bytes still waiting from earlier calls.
                Dim oldSize As Integer = _received.Length
                ReDim Preserve _received(_received.Length + bData.Length - 1)
                Buffer.BlockCopy(bData, LBound(bData), _received, oldSize, bData.Length)
            End If

            While True
                Dim rMsg As CSMessage = New CSMessage
                Dim nIndex As Short

                nIndex = LBound(_received)
                ' With fewer than 3 bytes, or fewer than length+2 bytes buffered, an index or
                ' BlockCopy error is thrown and the Catch keeps the buffer for the next chunk;
                ' this is how a partial frame waits. A length above 32767 overflows Short and
                ' takes the same path.
                Dim fullLen As Short = _received(nIndex) * 256 Or _received(nIndex + 1)
                nIndex += 2
                rMsg.flag = _received(nIndex)
                nIndex += 1

                Dim newLen As Short
                ' The payload length leaves out the flag byte already read.
                newLen = fullLen - 1
                Dim newdata(newLen - 1) As Byte
                Buffer.BlockCopy(_received, nIndex, newdata, 0, newLen)
                nIndex += newLen
                rMsg.data = newdata

                Dim x As Short = 0
                Select Case rMsg.flag
                    ' For flags 1, 3 and 15 the whole payload is decrypted. A one-byte result is
                    ' taken as a bad frame, and the whole buffer, any frames behind it included,
                    ' is dropped without dispatch.
                    Case 1, 3, 15
                        rMsg.data = DecToByte(newdata)
                        If rMsg.data.Length = 1 Then
                            _received = Nothing
                            Exit Try
                        End If
                    ' Flags 8 and 23 hold a 2-byte destination length, the destination in
                    ' ISO-8859-1, then the encrypted body. With 00 02 'K' '5' first, dest is "K5"
                    ' and the body is the payload minus those 4 bytes.
                    Case 8, 23
                        Dim destLen As Short = (CInt(newdata(x)) * 256 + newdata(x + 1))
                        x += 2
                        rMsg.dest = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(newdata, x, destLen)
                        x += destLen
                        newLen = newLen - destLen - 2 'Because of begining after 2

                        Dim cData(newLen - 1) As Byte
                        Buffer.BlockCopy(newdata, x, cData, 0, newLen)
                        rMsg.data = DecToByte(cData)
                        If rMsg.data.Length = 1 Then
                            _received = Nothing
                            Exit Try
                        End If
                    ' Flag 2 is decrypted before its destination is read, while flags 9 and 10 are
                    ' plain. Both use the same length-prefixed destination, and everything after
                    ' destLen + 2 bytes becomes the data.
                    Case 2, 9, 10
                        Dim bData1() As Byte
                        If rMsg.flag = 2 Then
                            bData1 = DecToByte(newdata)
                            If bData1.Length = 1 Then
                                _received = Nothing
                                Exit Try
                            End If
                        Else
                            bData1 = newdata
                        End If

                        Dim destLen As Short = (CInt(bData1(x)) * 256 + bData1(x + 1))
                        x += 2
                        rMsg.dest = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(bData1, x, destLen)
                        x += destLen
                        destLen = destLen + 2
                        newLen = UBound(bData1) + 1 - destLen

                        Dim bData2(newLen - 1) As Byte
                        Buffer.BlockCopy(bData1, x, bData2, 0, newLen)
                        rMsg.data = bData2
                    ' These flags pass the raw payload with no destination; any flag not named
                    ' above does the same.
                    Case 4, 5, 6, 7
                        'flag ok
                End Select

                ' Each frame is dispatched before it is cut off the buffer, so frames are handled
                ' in the order they arrived.
                ProcessData(rMsg)

                ' When every byte is used, the buffer is cleared and the loop ends. Otherwise the
                ' unread tail is copied into a new array starting at 0 and parsed next. The loop
                ' ends only here or through an exception.
                If nIndex = UBound(_received) + 1 Then
                    _received = Nothing
                    Exit While
                Else
                    Dim cacheDatas(UBound(_received) - nIndex) As Byte
                    Buffer.BlockCopy(_received, nIndex, cacheDatas, 0, _received.Length - nIndex)
                    _received = cacheDatas
                End If
            End While
        Catch
            ' Reached both for real errors and for a frame that is not complete yet; ValidData
            ' decides whether the waiting bytes are kept.
            ValidData()
        End Try
    End Sub

    Private Function ValidData() As Boolean
        Try
            ' A frame's length is read as a Short, so a buffer past 2 + Short.MaxValue can never
            ' complete a frame and is dropped rather than left to grow. A Nothing buffer throws
            ' here and the error is ignored.
            If _received.Length > 2 + Short.MaxValue Then
                _received = Nothing
            End If
        Catch
        End Try
    End Function

    Private Sub ProcessData(ByVal m As CSMessage)
        ProcessData(m.flag, m.dest, m.data)
    End Sub

    ''' <summary>
    ''' Returns True when Send ran without an exception and False otherwise; SendOfflineMessage
    ''' stops on False, so unsent files stay on disk.
    ''' </summary>
    Public Function SendToCS(ByVal cmd As Int16, ByVal dest As String, ByVal msg() As Byte) As Boolean
        Try
            Send(CSPack(cmd, dest, msg))
            Return True
        Catch
        End Try
    End Function

    ''' <summary>
    ''' String form: errors are dropped and no result is returned.
    ''' </summary>
    Public Sub SendToCS(ByVal cmd As Int16, ByVal dest As String, ByVal msg As String)
        Try
            Send(CSPack(cmd, dest, msg))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles replies on the anonymous path. Nothing closes the connection. The bytes are unpacked
    ''' with gPack and the first character is the command. Reply 18 carries "company_linkserver", so
    ''' "12_3" sets gCOMPANYID to 12 and gLINKSERVERID to 3, with Val giving 0 for a part that is
    ''' not numeric.
    ''' </summary>
    Private Sub ProcessAnonymousData(ByVal bdata() As Byte)
        If bdata Is Nothing Then
            CloseConnection()
            Return
        End If
        Dim sData As String = BytesToString(gPack.UnPack(bdata))
        Dim cmd As Int16 = Convert.ToInt32(Convert.ToChar(Left(sData, 1)))
        Dim ldata As String = sData.Substring(1)
        Select Case cmd
            Case 18
                _userConnection.Authenticated = True

                Dim data() As String = ldata.Split("_")
                gCOMPANYID = Val(data(0))
                gLINKSERVERID = Val(data(1))
            Case Else
                ' Convert.ToChar on a string throws unless BytesToString yields exactly one
                ' character, so only a lone character 130 closes the connection here; for longer
                ' replies the exception leaves this method.
                If Convert.ToInt32(Convert.ToChar(BytesToString(bdata))) = 130 Then
                    CloseConnection()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Flag 1 goes to every local user, 2 and 3 to the ';'-separated keys in dest, 4 and 6 to
    ''' RemoteProcess, 5 to Others, and 7 to Others after Decompress. 8 and 23 go to
    ''' SendFileRequest, 9, 10 and 11 to the file-transfer handlers, and 15 to ViewLogRequest. Other
    ''' flags are ignored, and a Nothing payload closes the connection.
    ''' </summary>
    Private Sub ProcessData(ByVal flag As Int16, ByVal dest As String, ByVal bdata() As Byte)
        If bdata Is Nothing Then
            CloseConnection()
            Return
        End If

        Try
            If gTrace Then
                Console.WriteLine("PD-CS: " & flag & " - " & dest & " - " & BytesToString(bdata))
            End If

            Select Case flag
                Case 1
                    SendGroupMsg(bdata)

                Case 2, 3
                    SendtoMultiUsers(dest, bdata)

                Case 4, 6
                    RemoteProcess(BytesToString(bdata))

                Case 5
                    Others(BytesToString(bdata))

                Case 7
                    Others(BytesToString(Decompress(bdata)))

                Case 9
                    File_AcceptResponse(dest, BytesToString(bdata))

                Case 8, 23
                    ' Flag 23 sets IsValidFilePacket on the new router; flag 8 leaves it False.
                    SendFileRequest(dest, bdata, (flag = 23))

                Case 10
                    File_Transfer_Done(dest, BytesToString(bdata))
                Case 11
                    File_Transfer_Cancel(BytesToString(bdata))
                Case 15
                    ViewLogRequest(BytesToString(bdata))
            End Select
        Catch ex As Exception
            ' The log line names the flag and destination so a failing frame can be traced.
            AppendFile("*** Error in Process Data From Chatserver (" & flag & "_" & dest & "): " & ex.Message)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' The sub-command is the first character. Any exception, such as a reply with too few fields,
    ''' is dropped and the message has no effect.
    ''' </summary>
    Private Sub Others(ByVal data As String)
        Try
            Dim flag As Int16 = Convert.ToInt32(Convert.ToChar(Left(data, 1)))
            data = data.Substring(1)
            Select Case flag
                ' Payload "company_linkserver_name[_mode[_key]]". For example "12_3_Name_C" sets
                ' the ids to 12 and 3 and the name to "Name", and leaves encryption as it was.
                Case 131 'Login Success
                    Console.WriteLine("Login Success.")
                    Dim mdata() As String = Split(data, ";")
                    Dim mds() As String = mdata(0).Split("_")
                    gCOMPANYID = Val(mds(0))
                    gLINKSERVERID = Val(mds(1))
                    gCSCONNECTED = True
                    gCOMPANYNAME = mds(2)
                    ' Mode "C" leaves EncryptType and the keys as they were. "S" switches gMyPack
                    ' to the key given here. Any other mode uses the fifth field as the key, but
                    ' only when it is not empty. A custom mode without a fifth field throws, so
                    ' SUCCESS is not raised.
                    If mds.Length > 3 Then
                        '131;(companyId)_(linkserverId)_(companyName)_(C/S)_custom key
                        Select Case mds(3)
                            Case "C" 'No encrypt
                            Case "S" 'Use Server Key
                                EncryptType = mds(3)
                                CustomEncryptKey = "PLACEHOLDER_SERVER_KEY"
                                gMyPack = New Packet(CustomEncryptKey, "PLACEHOLDER_PACKET_IV")
                            Case Else 'Use Custom Key
                                If mds(4) <> "" Then
                                    EncryptType = mds(3)
                                    CustomEncryptKey = mds(4)
                                    gMyPack = New Packet(CustomEncryptKey, "PLACEHOLDER_PACKET_IV")
                                End If
                        End Select
                    Else
                        ' Without a mode field, EncryptType is cleared but gMyPack is left as it
                        ' was.
                        EncryptType = String.Empty
                    End If

                    ' SUCCESS is raised only after the ids and keys are set, so handlers see the
                    ' new values.
                    RaiseEvent ChatServer_StatusChange(CS_Status.SUCCESS, "")

                Case 16 'Login Failed
                    ' Only the part before ';' is the error code. "A" and "L" have fixed texts;
                    ' anything else is shown as sent.
                    data = Split(data, ";")(0)
                    Dim msgErr As String = String.Empty

                    Select Case data
                        Case "A"
                            msgErr = "Authentication Failed"
                        Case "L"
                            msgErr = "Account Locked"
                        Case Else
                            msgErr = data
                    End Select

                    Console.WriteLine("Err: " & msgErr)

                    RaiseEvent ChatServer_StatusChange(CS_Status.AUTHENTICATION_FAILED, "Err: " & msgErr)
                    ' The connection is closed after the event, so handlers learn the reason
                    ' first.
                    CloseConnection()
                Case 134 'Add remote linkserver
                    Login_LinkServer(data)
                Case 133 'Add remote linkServers
                    AddLinkServers(data)
                Case 132 'Add Remote LinkServer Users
                    LinkServer_Users(data)
                Case 4 'Send Remote User
                    Refresh_Remote_User(data)
                Case 61 ' 0x3d
                    Remote_User_Login(data)
                Case 82 '0x52
                    Remote_User_Offline(data)
                Case 19
                    Offline_LinkServer(data)
                Case 124
                    OfflineFileCanceltoRU(data)
            End Select
        Catch
        End Try
    End Sub

#Region "Server Side Connection"
    Private Sub Start_ClientServer()
        Dim obj As New Threading.Thread(AddressOf MainListener.Start)
        obj.Start()
    End Sub
#End Region

#Region "User Process"
    ''' <summary>
    ''' The first character picks the action: 7 for status, and 9, 11 and 55 for field changes. 8,
    ''' 10 and unknown values are ignored.
    ''' </summary>
    Private Sub RemoteProcess(ByVal data As String)
        Dim flag As Int16 = Convert.ToInt32(Convert.ToChar(Left(data, 1)))
        data = data.Substring(1)
        Select Case flag
            Case 7
                Remote_UserStatus(data)
            Case 9, 11, 55
                RemoteUser_Changing_Process(flag, data)
            Case 8, 10
                'Nothing
        End Select
    End Sub

    ''' <summary>
    ''' The payload before ';' is split on '^': 0 host, 2 user, 3 display name, 4 group, and 12
    ''' "L_Id_UserId" (for example "0_42"). For L_Id 0, field 14 is the filter type and 15 the
    ''' filter users. Too few fields throw here, and Others drops the message. The user is stored
    ''' under "L_Id_UserId" and announced to local users; for L_Id 0 the local user list is also
    ''' sent back.
    ''' </summary>
    Public Function Remote_User_Login(ByVal data As String) As Boolean
        Dim newUser As New RUser
        data = Split(data, ";")(0)
        Dim userInfo() As String = Split(data, "^")

        Dim LoginInfo As String = ""

        Dim CI() As String = userInfo(12).Split("_")
        Dim l_Id As Long = CI(0)
        Dim uId As Long = CI(1)
        'check & process filter
        With newUser
            .L_Id = l_Id
            .User_Id = uId
            .Host_Name = LCase(userInfo(0))
            .User_Name = LCase(userInfo(2))
            .Display_Name = userInfo(3)
            .Group_Name = LCase(userInfo(4))
            If l_Id = 0 Then
                ' For L_Id 0 only the first 14 fields are kept, leaving out the filter fields;
                ' other users keep the whole payload.
                .Details = String.Join("^", userInfo, 0, 14)
            Else
                .Details = data
            End If

            If .L_Id = 0 Then
                Dim filterType As String = userInfo(14)
                .FilterType = filterType
                .FilterUsers = LCase(userInfo(15))
                Select Case filterType
                    ' AL or an empty type means no filter, which sends the user down the
                    ' unfiltered path below.
                    Case RUser.FilterTypes.AL, ""
                        .FilterUsers = ""
                End Select
            Else
                .FilterUsers = ""
            End If

            Remove_Duplicate_RemoteUsers(.User_Name, .Host_Name)
        End With

        AddRemoteUser(l_Id & "_" & uId, newUser)

        ' Unfiltered users are broadcast with the payload as received; filtered ones go through
        ' SendFilterGroupMsg with their trimmed Details.
        If newUser.FilterUsers = "" Then
            SendGroupMsg(ChrW(61) & data & ";")
            If l_Id = 0 Then
                LoginInfo = Collect_Local_Users(0)
            End If
        Else
            SendFilterGroupMsg("", ChrW(61) & newUser.Details & ";", newUser)
            If l_Id = 0 Then
                LoginInfo = Collect_Filter_Local_Users(newUser)
            End If
        End If

        ' The list goes back to "K" + User_Id in batches, each prefixed with character 13 and
        ' ended by ";".
        If LoginInfo <> "" Then
            SendMessageByBatch("K" & uId, Convert.ToChar(13), LoginInfo, ";")
        End If

        'This thread will be running after user updated
        ThreadPool.QueueUserWorkItem(AddressOf CheckOfflineMsgForRU, newUser)

        Return True
    End Function

    ''' <summary>
    ''' The key is "L_Id_UserId". The local user list goes to the User_Id part alone, without the
    ''' "K" prefix that Remote_User_Login uses, with character 49 as prefix. Returns False when the
    ''' key is unknown.
    ''' </summary>
    Public Function Refresh_Remote_User(ByVal LS_RemoteUserKey As String) As Boolean
        Dim ru As RUser = GetRemoteUser(LS_RemoteUserKey)

        If Not ru Is Nothing Then

            Dim LoginData As String
            If ru.FilterUsers = "" Then
                LoginData = Collect_Local_Users(0)

            Else
                LoginData = Collect_Filter_Local_Users(ru)

            End If
            If LoginData <> "" Then
                SendMessageByBatch(LS_RemoteUserKey.Split("_")(1), Convert.ToChar(49), LoginData, ";")
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Local users are told first. Then the entry keyed by the part before ';' is removed if
    ''' present. Errors are only logged.
    ''' </summary>
    Public Shared Function Remote_User_Offline(ByVal data As String) As Boolean
        Try
            SendGroupMsg(ChrW(82) & data)

            Dim userKey As String = Split(data, ";")(0)
            If CheckRemoteUserExists(userKey) Then
                RemoveRemoteUser(userKey)
            End If
        Catch ex As Exception
            AppendFile("Remote_User_Offline: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Payload "key^value" updates status field 5 of Details; with a third field, field 11 is
    ''' updated instead. Either way the original payload is rebroadcast with character 7. An unknown
    ''' key changes and sends nothing.
    ''' </summary>
    Public Function Remote_UserStatus(ByVal data As String) As Boolean

        Dim inf() As String = Split(Split(data, ";")(0), "^")
        Dim newValue As String = inf(1)
        Dim flag As Int16
        If inf.Length <= 2 Then
            flag = 7
        Else
            flag = 135
        End If
        Dim ru As RUser = GetRemoteUser(inf(0))
        If Not ru Is Nothing Then
            ru.Details = Change_Commands(ru.Details, flag, newValue)
            SendGroupMsg(ChrW(7) & data)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Flags 9 and 55 also update Display_Name and Group_Name (lower case), while 11 changes only
    ''' Details. The rebroadcast keeps the original text, with the flag as its first character.
    ''' </summary>
    Public Function RemoteUser_Changing_Process(ByVal flag As Int16, ByVal strData As String) As Boolean
        Dim inf() As String = Split(Split(strData, ";")(0), "^")
        Dim newValue As String = inf(1)
        Dim ru As RUser = GetRemoteUser(inf(0))
        If Not ru Is Nothing Then
            With ru
                .Details = Change_Commands(.Details, flag, newValue)
                Select Case flag
                    Case 9
                        .Display_Name = newValue
                    Case 55
                        .Group_Name = LCase(newValue)
                End Select

                SendGroupMsg(Convert.ToChar(flag) & strData)
            End With
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Replaces one '^' field and rebuilds exactly 13 fields; flag 9, for example, gives fields
    ''' 0–2, the new value, then fields 4–12. Every case adds up to 13 (5+1+7, 11+1+1, 3+1+9, 4+1+8,
    ''' 6+1+6), so Details needs at least 13 fields or String.Join throws, and fields past 12 are
    ''' dropped. Flags 8, 10 and others return the text unchanged.
    ''' </summary>
    Private Function Change_Commands(ByVal strDetails As String, ByVal flag As Int16, ByVal rdata As String) As String
        Dim ss() As String = Split(strDetails, "^")
        Select Case flag
            Case 7
                strDetails = String.Join("^", ss, 0, 5) & "^" & rdata & "^" & String.Join("^", ss, 6, 7)
            Case 135
                strDetails = String.Join("^", ss, 0, 11) & "^" & rdata & "^" & String.Join("^", ss, 12, 1)
            Case 9
                strDetails = String.Join("^", ss, 0, 3) & "^" & rdata & "^" & String.Join("^", ss, 4, 9)
            Case 55
                strDetails = String.Join("^", ss, 0, 4) & "^" & rdata & "^" & String.Join("^", ss, 5, 8)
            Case 11
                strDetails = String.Join("^", ss, 0, 6) & "^" & rdata & "^" & String.Join("^", ss, 7, 6)
            Case 8

            Case 10

        End Select
        Return strDetails
    End Function

    ''' <summary>
    ''' Sends msg as compressed flag-7 frames of at most 20 vbLf-separated lines, each as cmd +
    ''' lines + sEOM. nLoop counts full groups, minus one when the count divides evenly, so the last
    ''' group always goes after the loop. 45 lines give 0–19, 20–39, then 40–44. 40 lines give 0–19,
    ''' then 20–39. 20 lines or fewer go in one frame. A trailing vbLf counts as an empty last line.
    ''' </summary>
    Private Sub SendMessageByBatch(ByVal dest As String, ByVal cmd As String, ByVal msg As String, ByVal sEOM As String)
        Dim s() As String = Split(msg, vbLf)
        Dim nOneTimeSend As Int16 = 20
        Dim nLoop As Int16 = ((UBound(s) + 1) \ nOneTimeSend)
        If (UBound(s) + 1) Mod nOneTimeSend = 0 Then
            nLoop = nLoop - 1
        End If

        Dim sData As String

        Dim nCount As Int16
        If nLoop > 0 Then
            For nCount = 0 To nLoop - 1
                sData = String.Join(vbLf, s, nCount * nOneTimeSend, nOneTimeSend)
                SendToCS(7, dest, Compress(cmd & sData & sEOM))
            Next
            ' After the For loop nCount equals nLoop, so this group starts right after the last
            ' full group.
            sData = String.Join(vbLf, s, nCount * nOneTimeSend, UBound(s) - nCount * nOneTimeSend + 1)
            SendToCS(7, dest, Compress(cmd & sData & sEOM))
        Else
            SendToCS(7, dest, Compress(cmd & msg & sEOM))
        End If
    End Sub

    ''' <summary>
    ''' The link server is registered under its bare id with no user object, so Offline_LinkServer
    ''' can remove it by that id. The local list goes to "L" + id, each batch prefixed with
    ''' character 132 and this server's id plus "^", the layout LinkServer_Users reads.
    ''' </summary>
    Public Function Login_LinkServer(ByVal RemoteLinkServerId As String) As Boolean
        RemoteLinkServerId = Split(RemoteLinkServerId, ";")(0)
        AddRemoteUser(RemoteLinkServerId, Nothing)
        Dim s As String = Collect_Local_Users(0)
        If s <> "" Then
            SendMessageByBatch("L" & RemoteLinkServerId, Convert.ToChar(132) & CStr(gLINKSERVERID) & "^", s, "")
        End If
    End Function

    ''' <summary>
    ''' One id per vbLf line; empty lines are skipped.
    ''' </summary>
    Public Function AddLinkServers(ByVal data As String) As Boolean
        Dim ls() As String = Split(data, vbLf)
        Dim s As String
        For Each s In ls
            If s <> "" Then
                Login_LinkServer(s)
            End If
        Next
    End Function

    ''' <summary>
    ''' Local users are told first, with character 19. Then the bare-id entry from Login_LinkServer
    ''' is removed, followed by each remote user with the same L_Id. An id that is not numeric
    ''' throws before the Try, and Others drops the message.
    ''' </summary>
    Public Function Offline_LinkServer(ByVal LinkServerId As String) As Boolean
        Dim l_Id As Long = Split(LinkServerId, ";")(0)
        Try
            Console.WriteLine("Linkserver Disconnected: " & LinkServerId)

            LSActions.SendGroupMsg(0, StringToBytes(ChrW(19) & LinkServerId))

            RemoveRemoteUser(l_Id)
            Dim remoteUsers() As User = GetRemoteUsers()
            Dim RemoteUser As RUser
            Dim count As Integer = remoteUsers.Length
            For i As Integer = 0 To count - 1
                Try
                    RemoteUser = remoteUsers(i)
                    ' Entries without a user object are skipped, and a failure on one entry does
                    ' not stop the rest.
                    If RemoteUser Is Nothing Then Continue For
                    If RemoteUser.L_Id = l_Id Then
                        RemoveRemoteUser(RemoteUser.L_Id & "_" & RemoteUser.User_Id)
                    End If
                    RemoteUser = Nothing
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            AppendFile("*** Error in Offline_LinkServer: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Payload "lsId^user\nuser...", with each user line laid out as in Remote_User_Login. Each
    ''' user is announced to local users, stored under "lsId_UserId" and checked for offline items.
    ''' For lsId 0 the local list is collected once and sent to each unfiltered user, while filtered
    ''' users get their own list. An error stops the rest of the list and is logged.
    ''' </summary>
    Public Function LinkServer_Users(ByVal RemoteLSUsers As String) As Boolean
        Dim rdata As String = RemoteLSUsers
        Dim remoteLsId As Long = Mid(rdata, 1, InStr(rdata, "^") - 1)
        Dim ruLists() As String = Nothing
        Dim ruDetailLists() As String = Nothing
        Dim ru As RUser
        Dim RemoteUser As String
        Dim filterType As String
        Dim LoginInfo As String
        Dim LocalStr As String = ""

        rdata = Mid(rdata, InStr(rdata, "^") + 1)
        ruLists = Split(rdata, vbLf)
        If remoteLsId = 0 Then LocalStr = Collect_Local_Users(0)

        Try
            For Each RemoteUser In ruLists
                If RemoteUser <> "" Then
                    ruDetailLists = Split(RemoteUser, "^")

                    ru = New RUser

                    With ru
                        'Load information from UserList
                        .L_Id = remoteLsId
                        .User_Id = Split(ruDetailLists(12), "_")(1)
                        .Host_Name = LCase(ruDetailLists(0))
                        .User_Name = LCase(ruDetailLists(2))
                        .Display_Name = ruDetailLists(3)
                        .Group_Name = LCase(ruDetailLists(4))
                        ' Details is the first 14 fields when there are more than 14, otherwise
                        ' 13; fewer than 13 fields throw.
                        If ruDetailLists.Length > 14 Then
                            .Details = String.Join("^", ruDetailLists, 0, 14)
                        Else
                            .Details = String.Join("^", ruDetailLists, 0, 13)
                        End If
                        If .L_Id = 0 Then
                            filterType = ruDetailLists(14)
                            .FilterType = filterType
                            .FilterUsers = LCase(ruDetailLists(15))
                            Select Case filterType
                                Case RUser.FilterTypes.AL, ""
                                    .FilterUsers = ""
                                    SendGroupMsg(ChrW(61) & .Details & ";")
                                Case Else
                                    SendFilterGroupMsg("", ChrW(61) & .Details & ";", ru)
                            End Select
                            If ru.FilterUsers = "" Then
                                LoginInfo = LocalStr
                            Else
                                LoginInfo = Collect_Filter_Local_Users(ru)
                            End If

                            If LoginInfo <> "" Then
                                SendMessageByBatch("K" & .User_Id, Convert.ToChar(13), LoginInfo, ";")
                            End If
                        Else
                            SendGroupMsg(ChrW(61) & .Details & ";")

                        End If
                    End With
                    AddRemoteUser(ru.L_Id & "_" & ru.User_Id, ru)

                    'This thread will be running after user updated
                    ThreadPool.QueueUserWorkItem(AddressOf CheckOfflineMsgForRU, ru)
                End If
            Next
        Catch ex As Exception
            AppendFile("*** Error in LinkServer_Users: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds one Details line per local user that is not Nothing, each ending in vbLf, the layout
    ''' SendMessageByBatch splits on. An entry that cannot be read as an LSUser is skipped.
    ''' </summary>
    Private Function Collect_Filter_Local_Users(ByVal objRUser As RUser) As String
        Dim LoginInfo As StringBuilder = New StringBuilder
        Dim locUsers() As User = GetUsers()
        Dim u As LSUser
        Dim f_Type As String = objRUser.FilterType
        Dim excludeF_Type As Boolean = (f_Type = RUser.FilterTypes.AU Or f_Type = RUser.FilterTypes.AG)

        With LoginInfo
            Try
                For i As Integer = 0 To UBound(locUsers)
                    Try
                        u = locUsers(i)
                        If IsNothing(u) Then Continue For
                        .Append(u.Details)
                        .Append(vbLf)
                    Catch
                    End Try
                Next
            Catch ex As Exception
                AppendFile("*** Error in Collect_Filter_Local_Users: " & ex.Message)
            End Try
        End With

        Return LoginInfo.ToString
    End Function

    ''' <summary>
    ''' Tells listeners, and local users with character 17, that the chat server is gone, then
    ''' clears all remote users.
    ''' </summary>
    Public Function ChatServer_Offline() As Boolean
        Try
            RaiseEvent ChatServer_StatusChange(CS_Status.DISCONNECTED, "")
            gCSCONNECTED = False

            SendGroupMsg(ChrW(17) & ";")

            RemoveAllRemoteUsers()
        Catch ex As Exception
            AppendFile("*** Error in ChatServer_Offline: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes at most one remote user: the first whose User_Name and Host_Name match. The stored
    ''' names are lower case, so only lower-case arguments can match.
    ''' </summary>
    Private Sub CheckRemoteUsersExists(ByVal strUserName As String, ByVal strHostName As String)
        Dim remoteUsers() As User = GetRemoteUsers()
        Dim ru As RUser
        Try
            For i As Integer = 0 To UBound(remoteUsers)
                Try
                    ru = remoteUsers(i)
                    If IsNothing(ru) Then Continue For
                    If ru.User_Name = strUserName And ru.Host_Name = strHostName Then
                        RemoveRemoteUser(ru.L_Id & "_" & ru.User_Id)
                        Exit For
                    End If
                Catch
                End Try
            Next
        Catch ex As Exception
            AppendFile("*** Error in CheckRemoteUsersExists: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Send Data"
    ''' <summary>
    ''' Only keys present in the local user table get the message; errors are logged.
    ''' </summary>
    Public Function SendtoSingleUser(ByVal destUserKey As String, ByVal data As String) As Boolean
        Try
            If CheckUserExists(destUserKey) Then
                Dim ur As LSUser = GetUser(destUserKey)
                ur.Send(StringToBytes(data))
            End If
        Catch ex As Exception
            AppendFile("*** Error in SendtoSingleUser: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' dest lists local user keys separated by ';', and the first character of data is the message
    ''' flag. With chat logging on and flag 1, 52, 53, 58 or 60, each delivery also queues LogData
    ''' on the thread pool. Unknown keys and failures for one user are skipped.
    ''' </summary>
    Public Function SendtoMultiUsers(ByVal destUsers As String, ByVal data() As Byte) As Boolean
        Dim destUser As String
        Dim destUsersList() As String = destUsers.Split(";"c)
        Dim ru As LSUser
        Dim flag As UShort = Convert.ToInt32(Convert.ToChar(BytesToString(data, 0, 1)))

        Dim bLog As Boolean
        If gCHATLOG Then
            Select Case flag
                Case 1, 52, 53, 58, 60
                    bLog = True
                Case Else
            End Select
        End If
        Try
            For Each destUser In destUsersList
                Try
                    ru = GetUser(destUser)
                    If Not ru Is Nothing Then
                        ru.Send(data)

                        If bLog Then
                            Dim logMsg As LMessage = New LMessage
                            With logMsg
                                .uhname = ru.User_Name & "@" & ru.Host_Name
                                .dname = ru.Display_Name
                                .data = data
                            End With

                            'This thread will be running for logging (message >> file)
                            ThreadPool.QueueUserWorkItem(AddressOf LogData, logMsg)
                        End If
                    End If
                Catch
                End Try
            Next
        Catch ex As Exception
            AppendFile("*** Error in SendtoMultiUsers: " & ex.Message)
        End Try
    End Function

    Public Shared Sub SendGroupMsg(ByVal strData As String)
        SendGroupMsg(StringToBytes(strData))
    End Sub

    ''' <summary>
    ''' Each local user that is not Nothing gets the same bytes; one user's send error does not stop
    ''' the others.
    ''' </summary>
    Private Shared Sub SendGroupMsg(ByVal bData() As Byte)
        Dim ru() As User = GetUsers()
        Try
            For i As Integer = LBound(ru) To UBound(ru)
                Try
                    If ru(i) Is Nothing Then
                        Continue For
                    End If
                    ru(i).Send(bData)
                Catch
                End Try
            Next
        Catch ex As Exception
            AppendFile("*** Error in SendGroupMsg: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "File Transfer"
    ''' <summary>
    ''' The part before ';', minus its first character, is split on '^': field 0 is the sender's
    ''' "L_Id_UserId" and field 3 the file key. A sender with L_Id &gt; 0 is recorded as "L" + L_Id,
    ''' otherwise as "K" + UserId, so "0_42" gives "K42". The router is queued on this connection
    ''' before the offer goes out. A comma list in dest goes to those users; an empty dest goes to
    ''' everyone.
    ''' </summary>
    Private Sub SendFileRequest(ByVal dest As String, ByVal edata() As Byte, Optional ByVal isValidFilePacket As Boolean = False)
        Dim msg As String = BytesToString(edata)
        Dim s As String() = Split(Split(msg, ";")(0).Substring(1), "^")
        Dim dFileKey As String = s(3)
        Dim msgToCol As Byte() = StringToBytes(msg)
        Try
            Dim fr As FileRouterLS = New FileRouterLS(Me, dFileKey, AddressOf SendToFileSender)
            fr.IsValidFilePacket = isValidFilePacket

            Dim args() As String = s(0).Split("_")
            If args(0) > 0 Then
                fr.LSUserFrom = "L" & args(0)
            Else
                fr.LSUserFrom = "K" & args(1)
            End If

            AddFileSendQueue(fr)

            If dest <> "" Then
                Dim userlist() As String = dest.Split(",")
                ' RecipientCount is the number of keys listed.
                fr.RecipientCount = userlist.Length
                For i As Integer = LBound(userlist) To UBound(userlist)
                    SendtoSingleUser(userlist(i), msg)
                Next
            Else
                SendGroupMsg(msgToCol)
            End If

        Catch
        End Try

    End Sub

    ''Receive from CS
    Public Shared Function File_AcceptResponse(ByVal SenderKey As String, ByVal filekey As String) As Boolean
        ' A sender key containing "_" is a remote user; otherwise it is local. Only a transfer not
        ' yet started is set up: the pending recipients are taken from TempToUserKey, the sender
        ' becomes LSUserFrom, and AddToCSFileConnection runs. Returns False when the transfer has
        ' already started, and also when the user or router is missing, because that exception is
        ' dropped.
        Dim su As Object
        Dim fr As FileRouterLS = Nothing
        Try
            If InStr(SenderKey, "_") > 0 Then
                su = GetRemoteUser(SenderKey)
            Else
                su = GetUser(SenderKey)
            End If

            If Not su Is Nothing Then fr = su.GetFileRouter(filekey)
            If Not fr.TransferStarted Then
                Dim toUserKey As String = fr.TempToUserKey
                fr.TempToUserKey = String.Empty

                fr.LSUserFrom = SenderKey
                fr.AddToCSFileConnection()
                If Not String.IsNullOrEmpty(toUserKey) Then

                    ' TempToUserKey is "localIds_lsId_ids_lsId_ids...". The first part's comma ids
                    ' are looked up as "0_id", then each later pair gives a link server id and its
                    ' ids, so "5,6_3_7" looks up "0_5", "0_6" and "3_7". The display names found
                    ' are joined with commas for a log entry.
                    Dim datas() As String = toUserKey.Split("_"c)
                    Dim data() As String
                    Dim du As RUser
                    Dim dest As New StringBuilder
                    If datas.Length > 0 Then
                        Dim maxIndex As Int16 = UBound(datas)
                        Dim i, j As Int16
                        Dim msg As String

                        'LocalUsers
                        If datas(0).Length > 0 Then
                            data = datas(0).Split(","c)
                            For i = LBound(data) To UBound(data)
                                du = GetRemoteUser(String.Format("0_{0}", data(i)))
                                If Not du Is Nothing Then
                                    dest.Append(String.Format("{0},", du.Display_Name))
                                End If
                            Next
                        End If

                        'RemoteUser
                        For i = 1 To maxIndex Step 2
                            data = datas(i + 1).Split(","c)
                            For j = LBound(data) To UBound(data)
                                du = GetRemoteUser(String.Format("{0}_{1}", datas(i), data(j)))
                                If Not du Is Nothing Then
                                    dest.Append(String.Format("{0},", du.Display_Name))
                                End If
                            Next
                        Next

                        If dest.Length > 0 Then
                            Dim rLogMsg As LogMessage
                            dest.Remove(dest.Length - 1, 1)
                            msg = String.Format("[File: {0} - {1}KB]", fr.TempFileName, fr.FileLength)
                            rLogMsg = New LogMessage With {.UserName = String.Format("{0}@{1}", su.User_Name, su.Host_Name), .FromName = su.Display_Name, .ToName = dest.ToString, .Message = msg}
                            ThreadPool.QueueUserWorkItem(AddressOf ChatLog, rLogMsg)
                        End If
                    End If
                End If
            Else
                Return False
            End If
            Return True
        Catch
        End Try
    End Function

    Public Shared Function File_Transfer_Done(ByVal SenderKey As String, ByVal filekey As String) As Boolean
        Dim su As Object
        Dim fr As FileRouterLS = Nothing
        Try
            If InStr(SenderKey, "_") > 0 Then
                su = GetRemoteUser(SenderKey)
            Else
                su = GetUser(SenderKey)
            End If

            If Not su Is Nothing Then
                fr = su.GetFileRouter(filekey)
                If Not fr Is Nothing Then
                    If fr.FileName <> "" And InStr(fr.FileName, "@D@") > 0 Then
                        If System.IO.File.Exists(fr.FileName) Then System.IO.File.Delete(fr.FileName)
                        CheckOfflineMsgForRU(su)
                    End If
                    fr.CloseTransfer(True)
                End If
                su.RemoveFileSendQueue(filekey)
            End If

            Return True
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Payload "fileKey;…": the key is removed from this connection's own queue.
    ''' </summary>
    Public Function File_Transfer_Cancel(ByVal filekey As String) As Boolean
        Try
            MyBase.RemoveFileSendQueue(Split(filekey, ";")(0))
            Return True
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Callback for the routers made in SendFileRequest. On Start, the sender gets a gPack-packed
    ''' character 38 message "company|dest|Llinkserver|fileKey", through Send_toFromCS for a
    ''' CSAXConnection. On Cancel, the router is dequeued and the chat server is told with flag 5,
    ''' character 95 and "fileKey|dest".
    ''' </summary>
    Private Function SendToFileSender(ByVal s As User, ByVal from As User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As Transfer_Event) As Boolean
        If trans_event = Transfer_Event.Start Then
            Dim bStart() As Byte = gPack.Pack(StringToBytes(Convert.ToChar(38) & gCOMPANYID & "|" & dest & "|L" & gLINKSERVERID & "|" & fileKey))
            Try
                If TypeOf from Is CSAXConnection Then
                    CType(from, CSAXConnection).Send_toFromCS(bStart)
                Else
                    from.Send(bStart)
                End If
            Catch
            End Try
        ElseIf trans_event = Transfer_Event.Cancel Then
            Try
                MyBase.RemoveFileSendQueue(fileKey)
                SendToCS(5, "", Convert.ToChar(95) & fileKey & "|" & dest)
            Catch
            End Try
        End If
    End Function

    ''' <summary>
    ''' Decrypts with gMyPack only when NeedEncrypt is set; otherwise the bytes pass through
    ''' unchanged.
    ''' </summary>
    Private Function DecToByte(ByVal bdata() As Byte) As Byte()
        Dim b() As Byte
        If NeedEncrypt Then
            b = gMyPack.UnPack(bdata)
        Else
            b = bdata
        End If
        Return b
    End Function

    Public Function CSPack(ByVal cmd As UShort, ByVal dest As String, ByVal s As String) As Byte()
        Return CSPack(cmd, dest, StringToBytes(s))
    End Function

    ''' <summary>
    ''' Outbound frame, all big-endian: a 2-byte destination length, the destination, a 2-byte
    ''' length counting the cmd byte, cmd, then the message. Dest "K5", cmd 2 and 3 message bytes
    ''' give 00 02 'K' '5' 00 04 02 m m m, 10 bytes; the array is destLen + msgLen + 5 long. Inbound
    ''' frames read by SplitData have no leading destination.
    ''' </summary>
    Public Function CSPack(ByVal cmd As UShort, ByVal dest As String, ByVal bmsg() As Byte) As Byte()
        Dim bDest() As Byte = StringToBytes(dest)
        Dim destLen As UShort = bDest.Length
        Dim msgLen As UShort = bmsg.Length
        Dim result(destLen + msgLen + 4) As Byte
        Dim pos As UShort = 0
        result(pos) = Convert.ToByte((destLen And &HFF00) >> 8)
        pos += 1
        result(pos) = Convert.ToByte(destLen And &HFF)
        pos += 1
        Buffer.BlockCopy(bDest, 0, result, pos, bDest.Length)
        pos += bDest.Length
        result(pos) = Convert.ToByte(((msgLen + 1) And &HFF00) >> 8)
        pos += 1
        result(pos) = Convert.ToByte((msgLen + 1) And &HFF)
        pos += 1
        result(pos) = cmd
        pos += 1
        Buffer.BlockCopy(bmsg, 0, result, pos, bmsg.Length)
        pos += bmsg.Length
        Return result
    End Function

    Private Shared Sub CheckOfflineMsgForRU(ByVal u As RUser)
        Dim uhName As String = u.User_Name & "@" & u.Host_Name
        Dim path As String = ""
        Dim paths() As String
        Dim files() As System.IO.FileInfo
        Dim hasFile As Boolean
        Dim msg As String
        Dim fInfo() As String
        Dim fileCount As Short
        Try
            If Not GetOfflineUserDirectory(uhName, u.Display_Name, path) Then Return
            paths = Split(path, vbLf)
            For Each path In paths
                If Not System.IO.Directory.Exists(path) Then Continue For
                hasFile = False
                If System.IO.Directory.Exists(path & "\File") Then
                    Dim objFolder As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(path & "\File")
                    files = objFolder.GetFiles("*.*")
                    If files.Length > 0 Then
                        Dim fileKey As String
                        For Each f As System.IO.FileInfo In files
                            Try
                                Using fs As System.IO.FileStream = f.OpenRead()
                                    ' Name parts split on "@D@". Part 1 "F" picks message
                                    ' character 36; anything else picks 39 and adds part 1. Parts
                                    ' 0, 2 and 3 go into the message fields.
                                    fInfo = Split(f.Name, "@D@")
                                    If fInfo.Length > 1 Then
                                        hasFile = True
                                        fileCount += 1
                                        ' The key is "O", the file count, L_Id and User_Id joined
                                        ' by "~", then "0": 3 files for user 0_42 give "O3~0~420".
                                        fileKey = "O" & files.Length & "~" & u.L_Id & "~" & u.User_Id & "0"
                                        Dim fr As FileRouterLS = New FileRouterLS(u, fileKey, AddressOf OfflineFile_SendStart)
                                        u.AddFileSendQueue(fr)
                                        fr.FileName = path & "\File\" & f.Name
                                        fr.LSUserFrom = u.L_Id & "_" & u.User_Id
                                        fr.RecipientCount = 1
                                        If fInfo(1) = "F" Then
                                            msg = Convert.ToChar(36) & gLINKSERVERID & "_" & fInfo(0) & "^" & fInfo(3) & "^" & fs.Length & "^" & fileKey & "^" & fInfo(2)
                                        Else
                                            msg = Convert.ToChar(39) & gLINKSERVERID & "_" & fInfo(0) & "^" & fInfo(3) & "^" & fs.Length & "^" & fileKey & "^^" & fInfo(1) & "^" & fInfo(2)
                                        End If
                                        ' The destination for L_Id 0 is "UserId|0_UserId|key",
                                        ' otherwise "_L_U|L_U|key".
                                        If u.L_Id = 0 Then
                                            gCSCon.SendToCS(8, u.User_Id & "|" & u.L_Id & "_" & u.User_Id & "|" & fileKey, EncToByte(StringToBytes(msg & ";")))
                                        Else
                                            gCSCon.SendToCS(8, "_" & u.L_Id & "_" & u.User_Id & "|" & u.L_Id & "_" & u.User_Id & "|" & fileKey, EncToByte(StringToBytes(msg & ";")))
                                        End If
                                    End If
                                End Using
                                ' Stops after the first offered file; text messages wait until the
                                ' files are gone.
                                If hasFile Then Return
                            Catch ex As Exception
                                AppendFile("CheckOfflineMsgForRU-File: " & ex.Message)
                            End Try
                        Next
                        If Not hasFile Then
                            SendOfflineMessage(path, u)
                        End If
                    Else
                        SendOfflineMessage(path, u)
                    End If
                Else
                    SendOfflineMessage(path, u)
                End If
            Next
        Catch ex As Exception
            AppendFile("CheckOfflineMsgForRU: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends each .txt file whole with flag 2, to "K" + UserId, or for another link server to "L" +
    ''' L_Id wrapped by LSPack, and deletes it once sent. When SendToCS fails the method returns, so
    ''' unsent files and the folder stay for the next try. Otherwise the folder is removed with all
    ''' its contents, the File subfolder included.
    ''' </summary>
    Private Shared Sub SendOfflineMessage(ByVal path As String, ByVal u As RUser)
        Dim objFolder As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(path)
        Dim b() As Byte
        Dim size As Long
        For Each f As System.IO.FileInfo In objFolder.GetFiles("*.txt")
            Using fs As System.IO.FileStream = f.OpenRead()
                size = fs.Length
                If size > 0 Then
                    ReDim b(size - 1)
                    fs.Read(b, 0, size)
                    If u.L_Id = 0 Then
                        If Not gCSCon.SendToCS(2, "K" & u.User_Id, EncToByte(b)) Then Return
                    Else
                        If Not gCSCon.SendToCS(2, "L" & u.L_Id, EncToByte(LSPack(u.User_Id, b))) Then Return
                    End If
                End If
            End Using
            f.Delete()
        Next
        System.IO.Directory.Delete(path, True)
    End Sub

    ''' <summary>
    ''' Callback for offline-file and log routers. dest is the remote user key, and the start
    ''' message is character 36 with "company|Llinkserver|fileKey". The trans_event value is not
    ''' checked.
    ''' </summary>
    Private Shared Function OfflineFile_SendStart(ByVal s As User, ByVal from As User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As Transfer_Event) As Boolean
        Dim ru As RUser
        Dim fr As FileRouterLS = Nothing
        ru = GetRemoteUser(dest)
        If Not ru Is Nothing Then
            fr = ru.GetFileRouter(fileKey)
            If Not fr Is Nothing Then
                fr.File_SendStart_toCS(gPack.Pack(StringToBytes(Convert.ToChar(36) & gCOMPANYID & "|L" & gLINKSERVERID & "|" & fileKey)))
            End If
        End If
    End Function

    ''' <summary>
    ''' Streams the router's file in 1019-byte chunks numbered from 1 by FPack: 2500 bytes go as
    ''' chunks 1 and 2 of 1019 bytes and chunk 3 of 462. The file is deleted only after the last
    ''' chunk. A read or send error is rethrown, logged by the outer Catch, and leaves the file on
    ''' disk.
    ''' </summary>
    Public Shared Sub SendOfflineFileToRemote(ByVal uKey As String, ByVal fileKey As String)
        Dim ru As RUser
        Dim fr As FileRouterLS = Nothing

        Try
            ru = GetRemoteUser(uKey)
            If ru Is Nothing Then Exit Sub

            fr = ru.GetFileRouter(fileKey)
            If fr Is Nothing Then Exit Sub

            Dim FPath As String = fr.FileName

            Dim flen As Long
            Dim indexMax As Integer = 1019
            Dim b() As Byte
            Dim bucketData As Integer
            Dim index As Long = 1

            Try
                Using fRead As New System.IO.FileStream(FPath, IO.FileMode.Open)
                    fRead.Position = 0

                    Using br As New System.IO.BinaryReader(fRead)
                        flen = br.BaseStream.Length
                        For BucketCount As Long = 1 To flen \ indexMax
                            'Send B to C
                            b = br.ReadBytes(indexMax)
                            'Send bucket to C
                            fr.sendtoSingleUser(FPack(b, index))
                            'Increase bucket Count to reading bucket data
                            index += 1
                        Next

                        If (flen Mod indexMax) <> 0 Then
                            bucketData = flen Mod indexMax
                            ReDim b(bucketData - 1)
                            b = br.ReadBytes(bucketData)
                            'Send B to C
                            fr.sendtoSingleUser(FPack(b, index))
                        End If
                    End Using
                End Using
            Catch
                ' The file is kept for the next time the user comes.
                Throw
            End Try

            If System.IO.File.Exists(FPath) Then System.IO.File.Delete(FPath)

        Catch ex As Exception
            AppendFile("*** Error in SendOfflineFileToRemote: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub SendOfflineMsgAfterFileSent(ByVal targetUser As RUser, ByVal fPath As String)
        Dim pos As Int16 = InStrRev(fPath, "\")
        If pos > 0 Then
            fPath = Mid(fPath, 1, pos - 1)
            If System.IO.Directory.Exists(fPath) Then
                Dim objFolder As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(fPath)
                If objFolder.GetFiles("*.*").Length <= 1 Then
                    pos = InStrRev(fPath, "\")
                    If pos > 0 Then
                        fPath = Mid(fPath, 1, pos - 1)
                        SendOfflineMessage(fPath, targetUser)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Payload "fileKey|ruKey;": the stored file is deleted, the router dequeued, and the next
    ''' offline item offered.
    ''' </summary>
    Private Shared Sub OfflineFileCanceltoRU(ByVal data As String)
        Dim fr As FileRouterLS = Nothing
        Dim cInf() As String = Split(Split(data, ";")(0), "|")
        Dim ruKey As String = cInf(1)
        Dim fileKey As String = cInf(0)

        Try
            Dim ru As RUser = GetRemoteUser(ruKey)
            If ru Is Nothing Then Exit Try
            fr = ru.GetFileRouter(fileKey)
            If fr Is Nothing Then Exit Try
            System.IO.File.Delete(fr.FileName)
            ru.RemoveFileSendQueue(fileKey)
            CheckOfflineMsgForRU(ru)
        Catch ex As Exception
            AppendFile("OfflineFileCanceltoRU: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Payload "x_uKey^filter^fileKey^requesterKey;". A uKey containing "@" is the log name itself;
    ''' otherwise the local user's user@host is used. IsPlainFileName must accept the ".csv" name,
    ''' or nothing is searched. The sizes of that file in each dated log folder inside the window
    ''' are summed, each plus the header line SendCentralLog adds. With a size, the requester gets a
    ''' flag-8 offer of "admin.csv" and a router whose FileName holds "name&lt;D&lt;filter". Without
    ''' one, the reply is character 25.
    ''' </summary>
    Public Shared Function ViewLogRequest(ByVal data As String) As Boolean
        Dim msgInf() As String = Split(Split(data, ";")(0), "^")
        Dim dest As String = String.Empty
        Dim filesize As Long
        Dim destFile As String
        Dim minDate As Date
        Dim maxDate As Date

        ' The header template is 23 characters, plus 2 for NewLine: the same 25 bytes
        ' SendCentralLog writes per file when the date text is nine characters long.
        Dim lenheader As Integer = ("'MMM dd,yy','','','',''".Length + 2)

        Try
            Dim uKey As String = Split(msgInf(0), "_")(1)
            Dim requesterKey As String = msgInf(3)
            Dim timefilter As String = msgInf(1)
            Dim logName As String = String.Empty

            If InStr(uKey, "@") > 0 Then
                dest = uKey & ".csv"
                logName = uKey
            Else
                Dim su As LSUser = GetUser(uKey)
                If Not su Is Nothing Then
                    dest = su.User_Name & "@" & su.Host_Name & ".csv"
                    logName = su.User_Name & "@" & su.Host_Name
                End If
            End If

            If Not IsPlainFileName(dest) Then
                dest = String.Empty
                logName = String.Empty
            End If

            If dest <> "" Then
                'Existing Log File
                maxDate = Now.ToString("d")
                ' Dates pass through ToString("d") to drop the time, so whole days are compared.
                ' "T" is today, "Y" only yesterday, "7" to "25" that many days back, and "1" and
                ' "3" that many months back. An unknown filter leaves minDate at its default, so
                ' every folder up to today counts.
                Select Case timefilter
                    Case "T"
                        minDate = DateAdd("d", 0, Now)
                    Case "Y"
                        minDate = DateAdd("d", -1, Now)
                        maxDate = minDate.ToString("d")
                    Case "7"
                        minDate = DateAdd("d", -7, Now)
                    Case "15"
                        minDate = DateAdd("d", -15, Now)
                    Case "20"
                        minDate = DateAdd("d", -20, Now)
                    Case "25"
                        minDate = DateAdd("d", -25, Now)
                    Case "1"
                        minDate = DateAdd("m", -1, Now)
                    Case "3"
                        minDate = DateAdd("m", -3, Now)
                End Select
                minDate = minDate.ToString("d")
                Dim objfolder As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(gCHATLOGPATH)
                Dim objlist() As System.IO.DirectoryInfo = objfolder.GetDirectories()

                If timefilter = "All" Then
                    For Each obj As System.IO.DirectoryInfo In objlist
                        destFile = gCHATLOGPATH & "\" & obj.Name & "\" & dest
                        If System.IO.File.Exists(destFile) Then
                            filesize += lenheader
                            filesize += FileLen(destFile)
                        End If
                    Next
                Else
                    Dim dtCompare As Date
                    For Each obj As System.IO.DirectoryInfo In objlist
                        With obj.Name
                            ' Folder names are read as yyyymmdd (first 4, next 2, last 2). Names
                            ' of 7 characters or fewer, or names that are not a date, are skipped.
                            If .Length > 7 AndAlso IsDate(Left(.ToString, 4) & "/" & Mid(.ToString, 5, 2) & "/" & Right(.ToString, 2)) Then
                                dtCompare = CDate(Left(.ToString, 4) & "/" & Mid(.ToString, 5, 2) & "/" & Right(.ToString, 2))
                                If dtCompare >= minDate And dtCompare <= maxDate Then
                                    destFile = gCHATLOGPATH & "\" & .ToString & "\" & dest
                                    If System.IO.File.Exists(destFile) Then
                                        filesize += lenheader
                                        filesize += FileLen(destFile)
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If
            End If

            ' requesterKey is "L_Id_UserId". L_Id 0 is answered at "K" + UserId; any other value
            ' at "L" + L_Id, through the "_L_U" destination or LSPack.
            Dim uInf() As String = Split(requesterKey, "_")
            If filesize > 0 Then
                Dim ru As RUser = GetRemoteUser(requesterKey)
                Dim fr As FileRouterLS = New FileRouterLS(ru, msgInf(2), AddressOf OfflineFile_SendStart)
                ru.AddFileSendQueue(fr)

                fr.FileName = logName & "<D<" & timefilter
                fr.LSUserFrom = requesterKey
                fr.RecipientCount = 1
                data = ChrW(39) & msgInf(0) & "^admin.csv^" & filesize & "^" & msgInf(2) & "^File^C^^" & timefilter
                If uInf(0) = 0 Then
                    gCSCon.SendToCS(8, uInf(1) & "|" & requesterKey & "|" & msgInf(2), EncToByte(StringToBytes(data & ";")))
                Else
                    gCSCon.SendToCS(8, "_" & requesterKey & "|" & requesterKey & "|" & msgInf(2), EncToByte(StringToBytes(data & ";")))
                End If
            Else
                If uInf(0) = 0 Then
                    gCSCon.SendToCS(2, "K" & uInf(1), EncToByte(StringToBytes(ChrW(25) & ";")))
                Else
                    gCSCon.SendToCS(2, "L" & uInf(0), EncToByte(LSPack(uInf(1), StringToBytes(ChrW(25) & ";"))))
                End If
            End If

            Return True
        Catch

        End Try
    End Function

    ''' <summary>
    ''' Works from the router set up by ViewLogRequest: its FileName "name&lt;D&lt;filter" gives the
    ''' .csv name, and the window is computed as in ViewLogRequest. For each dated folder that holds
    ''' the file inside the window, or every such folder with "All", a header line with the date is
    ''' sent, then the file in 1019-byte chunks. bytePos numbers every chunk across all files,
    ''' starting at 1. A folder name that CDate cannot read ends the send with False.
    ''' </summary>
    Public Shared Function SendCentralLog(ByVal uKey As String, ByVal fileKey As String) As Boolean
        Dim timefilter As String
        Dim minDate As Date
        Dim maxDate As Date
        Dim quote As Char = Convert.ToChar(34)
        Dim ru As RUser
        Dim fr As FileRouterLS = Nothing

        Try
            ru = GetRemoteUser(uKey)
            If ru Is Nothing Then Exit Try
            fr = ru.GetFileRouter(fileKey)
            If fr Is Nothing Then Exit Try

            'SendCentralLogData
            'Filename: Username@Hostname<D<Timefilter - need 'Username@Hostname.csv' & Timefilter
            Dim finfo() As String = Split(fr.FileName, "<D<")
            timefilter = finfo(1)
            Dim destFile As String = finfo(0) & ".csv"
            'loop all LogFolder and resend file

            maxDate = Now.ToString("d")
            Select Case timefilter
                Case "T"
                    minDate = DateAdd("d", 0, Now)
                Case "Y"
                    minDate = DateAdd("d", -1, Now)
                    maxDate = minDate.ToString("d")
                Case "7"
                    minDate = DateAdd("d", -7, Now)
                Case "15"
                    minDate = DateAdd("d", -15, Now)
                Case "20"
                    minDate = DateAdd("d", -20, Now)
                Case "25"
                    minDate = DateAdd("d", -25, Now)
                Case "1"
                    minDate = DateAdd("m", -1, Now)
                Case "3"
                    minDate = DateAdd("m", -3, Now)
            End Select
            minDate = minDate.ToString("d")
            Dim objfolder As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(gCHATLOGPATH)
            Dim objlist() As System.IO.DirectoryInfo = objfolder.GetDirectories()
            Dim dtCompare As Date
            Dim fName As String
            Dim bytePos As Long = 1
            For Each obj As System.IO.DirectoryInfo In objlist
                fName = obj.Name
                If System.IO.File.Exists(gCHATLOGPATH & "\" & fName & "\" & destFile) Then
                    dtCompare = CDate(Left(fName, 4) & "/" & Mid(fName, 5, 2) & "/" & Right(fName, 2))
                    If (dtCompare >= minDate And dtCompare <= maxDate) Or (timefilter = "All") Then
                        Using fRead As New System.IO.FileStream(gCHATLOGPATH & "\" & fName & "\" & destFile, IO.FileMode.Open)
                            fRead.Position = 0

                            ' The header is the folder date in quotes followed by three quoted
                            ' blanks, one CSV row ahead of each day's log.
                            fr.sendtoSingleUser(FPack(StringToBytes(quote & dtCompare.ToString("MMM dd,yy") & quote & "," & quote & " " & quote & "," & quote & " " & quote & "," & quote & " " & quote & ControlChars.NewLine), bytePos))
                            bytePos += 1
                            Dim flen As Long
                            Dim indexMax As Integer = 1019
                            Dim b() As Byte
                            Dim bucketData As Integer
                            Using br As New System.IO.BinaryReader(fRead)
                                flen = br.BaseStream.Length
                                For BucketCount As Integer = 1 To flen \ indexMax
                                    'Send B to C
                                    b = br.ReadBytes(indexMax)
                                    'Send bucket to C
                                    fr.sendtoSingleUser(FPack(b, bytePos))
                                    'Increase bucket Count to reading bucket data
                                    bytePos += 1
                                Next
                                If (flen Mod indexMax) <> 0 Then
                                    bucketData = flen Mod indexMax
                                    ReDim b(bucketData - 1)
                                    b = br.ReadBytes(bucketData)
                                    'Send B to C
                                    fr.sendtoSingleUser(FPack(b, bytePos))
                                    'Increase bucket Count to reading bucket data
                                    bytePos += 1
                                End If
                            End Using
                        End Using
                    End If
                End If
            Next

            Return True
        Catch

        End Try
    End Function
#End Region

    ''' <summary>
    ''' Runs on the thread pool for SendtoMultiUsers. Only the part before ';' counts: its first
    ''' character is the flag, and the rest splits on '^'. The name passed to ChatLog comes from the
    ''' remote user in field 2 for flag 52, in field 1 for flags 1 and 58, or directly from field 7
    ''' (53) or field 4 (60); field 0 is the text logged. An unknown remote user throws, and nothing
    ''' is logged.
    ''' </summary>
    Private Sub LogData(ByVal lm As LMessage)
        Dim msgsData As String = Split(BytesToString(lm.data), ";")(0)
        Dim flag As UInt16 = Convert.ToInt32(Convert.ToChar(Left(msgsData, 1)))
        Try
            Select Case flag
                Case 1, 52, 53, 58, 60
                    msgsData = Mid(msgsData, 2)
                    Dim msgs() As String = msgsData.Split("^")
                    Dim du As String
                    Select Case flag
                        Case 52
                            du = CType(GetRemoteUser(msgs(2)), RUser).Display_Name
                        Case 53
                            du = msgs(7)
                        Case 60
                            du = msgs(4)
                        Case Else
                            du = CType(GetRemoteUser(msgs(1)), RUser).Display_Name
                    End Select
                    ChatLog(lm.uhname, du, lm.dname, msgs(0))
                Case Else
            End Select
        Catch
        End Try
    End Sub
End Class
