Imports System.Threading
Imports BELREDOR.OMCommon.Func
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.OMUser.FileRouter

''' <summary>
''' Handles the messages that reach this link server from its own clients. ProcessAnonymousData
''' takes the first packet of connections that have not logged in: logins, file-transfer side
''' connections and log downloads. ProcessData takes packets from logged-in users and forwards them
''' to the chat server through gCSCon, delivers them to local users or handles them here. Logged-in
''' users live in LSUserCollection under the User_Id that Login_Process takes from gUSERID under
''' _lock, and peers receive their Details strings in user lists. File transfers, log downloads
''' (ViewLogRequest records a grant that ViewCentralLog consumes) and offline messages (saved under
''' gOFFLINEPATH, replayed by CheckOfflineMsgForLU at login) each take two steps.
''' </summary>
Public Class LSActions
    Private Shared ReadOnly _lock As New Object
    ' "user|option" of each view (118) sent and not downloaded yet; each download (119) takes one.
    Private Shared ReadOnly _viewLogGrants As New List(Of String)
#Region "LinkServer To Process"

    ''' <summary>
    ''' First packet of a connection that has not logged in yet: the first character's code is the
    ''' flag and the rest is the payload. An unknown flag is ignored. Any exception, an empty packet
    ''' included, is only written to the log file.
    ''' </summary>
    Public Shared Sub ProcessAnonymousData(ByVal uConnection As OMConnection, ByVal b As Byte())

        Dim sData As String = BytesToString(b)
        Try
            If gTrace Then
                Console.WriteLine(uConnection.AnonymousConnectionId & ".... PAD: " & sData)
            End If
            ' The one-character string becomes a Char and then its code. A leading character with
            ' code 38 selects Case 38, which attaches a recipient to a transfer held by the
            ' chat-server connection.
            Select Case Convert.ToInt32(Convert.ToChar(Microsoft.VisualBasic.Left(sData, 1)))
                Case 2
                    Login_Process(uConnection, sData.Substring(1))

                Case 38
                    File_AcceptResponse(uConnection, sData.Substring(1))

                Case 36
                    File_SendStart(uConnection, sData.Substring(1))

                Case 119
                    ViewCentralLog(uConnection, sData.Substring(1))

                Case 113
                    LocalFile_AcceptResponse(uConnection, sData.Substring(1))

                Case 37
                    LocalFile_SendStart(uConnection, sData.Substring(1))
            End Select
        Catch ex As Exception
            AppendFile("*** Error in ProcessAnonymousData (" & sData & "): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Takes packets from logged-in users, already split into flag, destination and data. Returns
    ''' True after any handled or unknown flag. Returns the default False when a step outside the
    ''' handlers' own Try blocks throws, such as CInt on a bad destination.
    ''' </summary>
    Public Shared Function ProcessData(ByVal CUser As LSUser, ByVal flag As UInt16, ByVal dest As String, ByVal bdata() As Byte) As Boolean
        Dim sdata As String = ""
        Try
            If gTrace Then
                Console.WriteLine("PD: " & flag & " - " & dest & " - " & BytesToString(bdata))
            End If
            Select Case flag
                Case 1
                    LU_SendGroupMsgToAll(CUser.User_Id, bdata)

                ' Flags 2 and 3 go straight to the chat server with the same flag and destination,
                ' packed when encryption is configured.
                Case 2, 3
                    gCSCon.SendToCS(flag, dest, EncToByte(bdata))

                Case 6
                    LocalUserProcess(CUser, BytesToString(bdata))

                Case 5
                    OtherProcess(CUser, BytesToString(bdata), dest)

                ' The destination holds "recipients|senderId|fileKey". Flag 23 sets the router's
                ' IsValidFilePacket and flag 8 leaves it False. A destination with fewer than
                ' three fields throws here and ends in the Catch.
                Case 8, 23
                    Dim tempData() As String = dest.Split(New Char() {"|"c})
                    SendFileRequest(CUser, flag, tempData(0), bdata, tempData(1), tempData(2), AddressOf SendToFileSender, flag = 23)

                ' The destination is the recipient's numeric User_Id, and CInt throws on anything
                ' else.
                Case 12
                    SendtoUser(CInt(dest), bdata)

                Case 13
                    SendtoMultiUsers(dest, bdata)

                ' Same destination layout as flags 8 and 23, for a transfer between users of this
                ' link server. Flag 22 sets IsValidFilePacket.
                Case 14, 22
                    Dim tempData() As String = dest.Split(New Char() {"|"c})
                    SendLocalFileRequest(CUser, tempData(0), bdata, tempData(1), tempData(2), AddressOf SendToFileSender, flag = 22)

                Case 15
                    ViewLogRequest(CUser, BytesToString(bdata))

                Case 17
                    ' The offline message is handled on a thread-pool thread, so ProcessData
                    ' returns before it is logged, delivered or saved. The sender is recorded as
                    ' "user@host" with the display name.
                    ThreadPool.QueueUserWorkItem(Sub(a) Process_OfflineMessage(CType(a, OfflineMessage)), New OfflineMessage(dest, bdata, CUser.User_Name + "@" + CUser.Host_Name, CUser.Display_Name))

                Case 18
                    Dim tempData() As String = dest.Split(New Char() {"|"c})
                    ' Only the first "|" field, the recipient's offline folder name, is used.
                    OfflineFileRequest(CUser, tempData(0), bdata, AddressOf SendToFileSender)

            End Select

            Return True
        Catch ex As Exception
            AppendFile("*** Error in Process Data From Linkserver (" & sdata & "_" & BytesToString(bdata) & "): " & ex.Message)
        End Try
    End Function

#End Region

#Region "LocalUser Process"

    ''' <summary>
    ''' The first character's code selects the change and is stripped before the handler sees the
    ''' rest. Flags 7 and 9 are accepted and do nothing. In the pairs 8/9, 54/55 and 10/11, the
    ''' first flag is used here and the second is sent on to the chat server.
    ''' </summary>
    Private Shared Sub LocalUserProcess(ByVal CUser As LSUser, ByVal data As String)
        Dim flag As Int16 = Convert.ToInt32(Convert.ToChar(Microsoft.VisualBasic.Left(data, 1)))
        Try
            data = data.Substring(1)
            Select Case flag
                Case 6
                    UserStatus_Process(CUser, data)
                Case 8
                    NameChanging_Process(CUser, flag, 9, data)
                Case 54
                    NameChanging_Process(CUser, flag, 55, data)
                Case 10
                    NameChanging_Process(CUser, flag, 11, data)
                Case 7
                Case 9
            End Select
        Catch ex As Exception
            AppendFile("*** Error in LocalUserProcess (" & flag & "_" & data & "): " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Other Process"

    ''' <summary>
    ''' Unlike LocalUserProcess, data keeps its flag character. Each handler takes the text after
    ''' the flag, up to the first ";", as its key. Flags 121 to 123 are accepted and do nothing.
    ''' </summary>
    Private Shared Sub OtherProcess(ByVal CUser As LSUser, ByVal data As String, ByVal dest As String)
        Dim flag As Int16 = Convert.ToInt32(Convert.ToChar(Microsoft.VisualBasic.Left(data, 1)))
        Try
            Select Case flag
                Case 4
                    Refresh_User(CUser)
                Case 110
                    ' Flag 110 drops the router from this user's queue and also forwards the whole
                    ' packet, flag character included, to the chat server. Flag 111 only drops it
                    ' locally.
                    CUser.RemoveFileSendQueue(Split(data.Substring(1), ";")(0))
                    gCSCon.SendToCS(5, "", data)
                Case 111
                    CUser.RemoveFileSendQueue(Split(data.Substring(1), ";")(0))
                Case 124
                    ' The destination is passed on so that OfflineFileCancel can route a cancel
                    ' aimed at a transfer elsewhere.
                    OfflineFileCancel(CUser, Split(data.Substring(1), ";")(0), dest)
                Case 120
                    ClearViewLog(CUser, Split(data.Substring(1), ";")(0))
                Case 121
                Case 122
                Case 123
            End Select
        Catch ex As Exception
            AppendFile("*** Error in OtherProcess (" & flag & "_" & data & "): " & ex.Message)
        End Try
    End Sub

#End Region


#Region "Login Process"

    ''' <summary>
    ''' The login payload is "^"-separated: field 0 host, 2 user name, 3 display name, 4 group.
    ''' Host, user and group are lower-cased, so duplicate checks ignore case. The reply carries
    ''' three 1/0 switches (standalone, chat-server link, chat-server connected), the company name
    ''' and, when encryption is on, its type and key.
    ''' </summary>
    Private Shared Function Login_Process(ByVal uConnection As OMConnection, ByVal data As String) As Boolean
        Dim data_split() As String = Split(data, "^")
        Dim userList As String
        Dim reply As String = String.Empty
        Try


            uConnection.Authenticated = True
            Dim CUser As New LSUser
            CUser.L_Id = gLINKSERVERID
            CUser.Host_Name = LCase(data_split(0))
            CUser.User_Name = LCase(data_split(2))
            CUser.Display_Name = data_split(3)
            CUser.Group_Name = LCase(data_split(4))

            If gSTANDALONESERVER Then
                reply += "^1"
            Else
                reply += "^0"
            End If

            If gCSLINK Then
                reply += "^1"
            Else
                reply += "^0"
            End If

            If gCSCONNECTED Then
                reply += "^1"
            Else
                reply += "^0"
            End If

            reply += "^" + gCOMPANYNAME

            If (LSConfigure.NeedEncrypt) Then
                reply += "^" + LSConfigure.EncryptType + "^" + LSConfigure.CustomEncryptKey
            End If

            ' The connection moves from the anonymous table to the user object before duplicates
            ' are removed. The new user is not in the collection yet, so only older sessions of
            ' the same user@host match.
            AnonymousConnections.Remove(uConnection.AnonymousConnectionId)

            CUser.setConnection(uConnection)

            ' Runs before the id is assigned, so a relogin of the only user empties the collection
            ' and ids restart at 1. For example, with only user 7 online, the same user logging in
            ' again removes 7 and gets id 1.
            Remove_Duplicate_LocalUsers(CUser.User_Name, CUser.Host_Name)

            ' _lock keeps the reset-or-increment and the Add together, so two logins cannot get
            ' the same id. Remove first clears any entry still held under that id.
            SyncLock _lock
                If LSUserCollection.HasUsers = False Then
                    Interlocked.Exchange(gUSERID, 1)
                Else
                    Interlocked.Increment(gUSERID)
                End If
                CUser.User_Id = gUSERID
                LSUserCollection.Remove(CUser.User_Id)
                LSUserCollection.Add(CUser.User_Id, CUser)
            End SyncLock

            ' Built last so the assigned id can be prefixed. Link server 2 and user 5 give
            ' character 15 + "2_5^0^1^1^" followed by the company name.
            reply = Convert.ToChar(15) + CStr(CUser.L_Id) + "_" + CStr(CUser.User_Id) + reply
            Console.WriteLine(CStr(CUser.L_Id) + "_" + CStr(CUser.User_Id) + vbCrLf)
            CUser.Send(reply)

            ' Details becomes the raw login fields plus "^lid_uid". Change_Commands and
            ' ReSendUserstoAll expect thirteen fields with the id at index 12, so the login
            ' payload must carry twelve.
            data = data & "^" & CUser.L_Id & "_" & CUser.User_Id
            CUser.Details = data

            ' A remote entry for the same user@host is dropped, so the user is not listed twice.
            Remove_Duplicate_RemoteUsers(CUser.User_Name, CUser.Host_Name)

            ' Messages to the chat server go out only while it is connected and remote users
            ' exist. The same guard appears before most forwards in this class.
            If gCSCONNECTED And LSUserCollection.HasRemoteUsers Then
                gCSCon.SendToCS(5, "", Convert.ToChar(61) + data)
            End If

            ' The local list goes out with flag 12 and the remote list with flag 13. Each list is
            ' Details lines separated by LF, and the new user is left out of the local one.
            userList = Collect_Local_Users(CUser.User_Id)
            If userList <> "" Then
                CUser.Send(Convert.ToChar(12) + userList)
            End If

            If gCSCONNECTED And LSUserCollection.HasRemoteUsers Then
                userList = Collect_Remote_Users(CUser)
                If userList <> "" Then CUser.Send(Convert.ToChar(13) + userList)
            End If


            ' Announces the newcomer with flag 2 to the other local users. SendGroupMsg skips the
            ' newcomer's own id.
            SendGroupMsg(CUser.User_Id, (StringToBytes(Convert.ToChar(2) + data + ";")))

            RequestOMRegID(CUser)


            ' Offline items are replayed on a pool thread, queued after the login reply and the
            ' lists have been sent.
            ThreadPool.QueueUserWorkItem(Sub(a) CheckOfflineMsgForLU(CType(a, LSUser)), CUser)
            Return True
        Catch ex As Exception
            AppendFile("*** Error in Login_Process: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Each matching older session is taken offline with SameUser, which sends it "3S;" before
    ''' disposing it.
    ''' </summary>
    Private Shared Sub Remove_Duplicate_LocalUsers(ByVal uname As String, ByVal hname As String)
        Try
            Dim objUsers() As User = LSUserCollection.GetUsers
            Dim objCUser As LSUser
            For i As Integer = 0 To UBound(objUsers)
                objCUser = CType(objUsers(i), LSUser)
                If objCUser.User_Name = uname And objCUser.Host_Name = hname Then
                    Offline_Process(objCUser, True)

                End If
            Next
        Catch ex As Exception
            AppendFile("*** Error in Remove_Duplicate_LocalUsers: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Remote users with an empty name or host are skipped. A match is taken offline through
    ''' CSConnection.Remote_User_Offline with its "lid_uid;" key.
    ''' </summary>
    Public Shared Sub Remove_Duplicate_RemoteUsers(ByVal uname As String, ByVal hname As String)
        Try
            Dim objUsers() As User = LSUserCollection.GetRemoteUsers
            Dim objRUser As RUser
            For i As Integer = 0 To UBound(objUsers)
                objRUser = CType(objUsers(i), RUser)
                If IsNothing(objRUser) = False Then
                    If Not objRUser.User_Name = "" And Not objRUser.Host_Name = "" Then
                        If objRUser.User_Name = uname And objRUser.Host_Name = hname Then
                            CSConnection.Remote_User_Offline(objRUser.L_Id & "_" & objRUser.User_Id & ";")
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            AppendFile("*** Error in Remove_Duplicate_Users: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resends both lists on request with flags 5 and 49, not the 12 and 13 used at login. A user
    ''' already removed from the collection has its connection closed and gets nothing.
    ''' </summary>
    Private Shared Function Refresh_User(ByVal CUser As LSUser) As Boolean
        Try
            If LSUserCollection.GetUser(CUser.User_Id) Is Nothing Then
                CUser.CloseConnection()
                Exit Function
            End If

            Dim uname As String
            uname = Collect_Local_Users(CUser.User_Id)
            If uname <> "" Then
                CUser.Send(Convert.ToChar(5) + uname)
            End If
            If gCSCONNECTED And LSUserCollection.HasRemoteUsers Then
                uname = Collect_Remote_Users(CUser)
                If uname <> "" Then CUser.Send(Convert.ToChar(49) + uname)
            End If
        Catch ex As Exception
            AppendFile("*** Error in Refresh_User: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Announces the departure before removing the user: "lid_uid;" goes to the chat server with
    ''' flag 82 and to local users with flag 3. SameUser is used when a newer login replaces this
    ''' session: the old client gets "3S;", its timeout extension is turned off and it is disposed.
    ''' Otherwise the connection is closed. Returns True, or the default False on an exception.
    ''' </summary>
    Public Shared Function Offline_Process(ByVal CUser As LSUser, Optional ByVal SameUser As Boolean = False) As Boolean
        Try

            Dim luid As String
            luid = CStr(CUser.L_Id) + "_" + CStr(CUser.User_Id)
            If gCSCONNECTED And LSUserCollection.HasRemoteUsers Then gCSCon.SendToCS(5, "", StringToBytes(Convert.ToChar(82) + luid + ";"))
            SendGroupMsg(CUser.User_Id, StringToBytes(Convert.ToChar(3) + luid + ";"))


            If SameUser Then
                LSUserCollection.Remove(CUser.User_Id)
                CUser.Send(Convert.ToChar(3) + "S;")
                CUser.ExtendTimeOut(False)
                CUser.Dispose()
            Else
                LSUserCollection.Remove(CUser.User_Id)
                CUser.CloseConnection()
            End If

            Return True
        Catch ex As Exception
            AppendFile("*** Error in Offline_Process: " + ex.Message)
        End Try
    End Function

    Private Shared Sub RequestOMRegID(ByVal CUser As LSUser)
        ' Flag 163 followed by gOMREGID.
        CUser.Send(Convert.ToChar(163).ToString + gOMREGID)
    End Sub

#End Region

#Region "LocalUser Related"

    ''' <summary>
    ''' Ignores senders that are no longer logged in. Otherwise it sends to the chat server with
    ''' flag 1, packed when encryption is on, and to the other local users as received.
    ''' </summary>
    Private Shared Function LU_SendGroupMsgToAll(ByVal uid As Long, ByVal bData() As Byte) As Boolean
        If LSUserCollection.GetUser(uid) Is Nothing Then Exit Function
        If gCSCONNECTED And LSUserCollection.HasRemoteUsers Then
            gCSCon.SendToCS(1, "", EncToByte(bData))
        End If

        SendGroupMsg(uid, bData)

        Return True
    End Function

    ''' <summary>
    ''' Data is "id^detail[^more];", and a first field containing "." is ignored. Two fields update
    ''' the status at Details index 5 (flag 6); three or more update index 11 (flag 135). The chat
    ''' server gets character 7 and the local users character 6, each followed by the whole data.
    ''' </summary>
    Private Shared Function UserStatus_Process(ByVal CUser As LSUser, ByVal data As String) As Boolean
        Try
            ' A user no longer in the collection has its connection closed here, while
            ' NameChanging_Process only ignores such a user.
            If LSUserCollection.GetUser(CUser.User_Id) Is Nothing Then CUser.CloseConnection() : Exit Function
            Dim dw() As String = Split(Split(data, ";")(0), "^")
            If dw(0).IndexOf(".") >= 0 Then Exit Function

            Dim detail As String = dw(1)
            Dim flag As Int16
            If dw.Length <= 2 Then
                flag = 6
            Else
                flag = 135
            End If
            Change_Commands(CUser, flag, detail)
            If gCSCONNECTED And LSUserCollection.HasRemoteUsers Then gCSCon.SendToCS(6, "", Convert.ToChar(7) + data)
            SendGroupMsg(CUser.User_Id, Convert.ToChar(6) + data)
            Return True
        Catch ex As Exception
            AppendFile("*** Error in UserStatus_Process: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The second "^" field is the new value. It is written into Details with the local flag, then
    ''' sent on with rflag to the chat server and with flag to the local users.
    ''' </summary>
    Private Shared Function NameChanging_Process(ByVal CUser As LSUser, ByVal flag As Int16, ByVal rflag As Int16, ByVal data As String) As Boolean
        Try
            If LSUserCollection.GetUser(CUser.User_Id) Is Nothing Then Exit Function
            Dim dw() As String = Split(Split(data, ";")(0), "^")
            Dim nvalue As String = dw(1)
            Change_Commands(CUser, flag, nvalue)
            If gCSCONNECTED And LSUserCollection.HasRemoteUsers Then gCSCon.SendToCS(6, "", Convert.ToChar(rflag) + data)
            SendGroupMsg(CUser.User_Id, Convert.ToChar(flag) + data)
            Return True
        Catch ex As Exception
            AppendFile("*** Error in NameChanging_Process: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns False for an unknown id and, through the empty Catch, when Send throws.
    ''' SendOfflineMessage relies on this to stop and keep the remaining files.
    ''' </summary>
    Private Shared Function SendtoUser(ByVal key As Integer, ByVal data() As Byte) As Boolean
        Try
            If LSUserCollection.CheckUserExists(key) = False Then Return False
            LSUserCollection.GetUser(key).Send(data)
            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Ids are ";"-separated. An id that fails CInt, such as the empty piece after a trailing ";",
    ''' or whose send throws is skipped, and the rest still go out.
    ''' </summary>
    Private Shared Sub SendtoMultiUsers(ByVal strUsers As String, ByVal data() As Byte)
        Dim TempCon As User
        Dim strArrUsers() As String = strUsers.Split(New Char() {";"c})

        Try
            For Each nPoint As String In strArrUsers
                Try
                    TempCon = LSUserCollection.GetUser(CInt(nPoint))
                    If TempCon Is Nothing = False Then
                        TempCon.Send(data)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Joins each local user's Details, each followed by LF, leaving out uid. Returns "" when no
    ''' other user exists, and callers then skip sending the list.
    ''' </summary>
    Public Shared Function Collect_Local_Users(ByVal uid As Long) As String

        Dim objUser() As User = LSUserCollection.GetUsers
        Dim objCUser As LSUser
        Dim sb As New System.Text.StringBuilder
        Try

            With sb
                For I As Integer = LBound(objUser) To UBound(objUser)
                    Try
                        objCUser = CType(objUser(I), LSUser)
                        If IsNothing(objCUser) = True Then
                            Continue For
                        End If
                        If uid = objCUser.User_Id Then Continue For
                        .Append(objCUser.Details)
                        .Append(vbLf)
                    Catch ex As Exception
                    End Try
                Next
            End With

        Catch ex As Exception
            AppendFile("*** Error in Collect_Local_Users: " + ex.Message)
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Sends bData to every local user except uid. A failure for one user does not stop the others.
    ''' </summary>
    Public Shared Sub SendGroupMsg(ByVal uid As Long, ByVal bData() As Byte)
        Dim objUser() As User = LSUserCollection.GetUsers
        Try
            Dim i As Integer
            Dim objCUser As LSUser
            For i = 0 To UBound(objUser)
                Try
                    objCUser = CType(objUser(i), LSUser)
                    If objCUser Is Nothing Then Continue For
                    If objCUser.User_Id = uid Then Continue For
                    objCUser.Send(bData)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            Write_Msg("*** Error in SendGroupMsg: " + ex.Message)
        End Try
    End Sub

    Private Shared Sub SendGroupMsg(ByVal uid As Long, ByVal data As String)
        SendGroupMsg(uid, StringToBytes(data))
    End Sub

    ''' <summary>
    ''' key is a "lid_uid" string. Every local user except the one with that key receives data.
    ''' </summary>
    Public Shared Sub SendFilterGroupMsg(ByVal key As String, ByVal data As String, ByVal objRUser As RUser)
        Dim objUser() As User = LSUserCollection.GetUsers
        Dim objCUser As LSUser
        Dim filter As String = objRUser.FilterType
        Dim IsLSOnly As Boolean = filter = RUser.FilterTypes.AU Or filter = RUser.FilterTypes.AG

        Try

            Dim bData() As Byte = StringToBytes(data)
            Dim i As Integer
            For i = 0 To UBound(objUser)
                Try
                    objCUser = CType(objUser(i), LSUser)
                    If IsNothing(objCUser) Then Continue For

                    If objCUser.L_Id & "_" & objCUser.User_Id <> key Then
                        objCUser.Send(bData)
                    End If

                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            AppendFile("*** Error in SendFilterGroupMsg: " + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Rewrites one "^" field of Details and keeps the rest; every case assumes thirteen fields,
    ''' indices 0 to 12. For flag 6, Join(0,5) keeps fields 0–4, rdata becomes field 5 and Join(6,7)
    ''' keeps fields 6–12. With fewer fields String.Join throws, the error is logged and Details is
    ''' unchanged. Flag 54 stores Group_Name lower-cased but writes rdata into Details unchanged.
    ''' </summary>
    Private Shared Sub Change_Commands(ByVal CUser As LSUser, ByVal flag As Int16, ByVal rdata As String)
        Try
            Dim strUserDtls() As String = Split(CUser.Details, "^")
            Select Case flag
                Case 6
                    CUser.Details = String.Join("^", strUserDtls, 0, 5) + "^" + rdata + "^" + String.Join("^", strUserDtls, 6, 7)
                Case 135
                    CUser.Details = String.Join("^", strUserDtls, 0, 11) + "^" + rdata + "^" + String.Join("^", strUserDtls, 12, 1)
                Case 8
                    CUser.Display_Name = rdata
                    CUser.Details = String.Join("^", strUserDtls, 0, 3) + "^" + rdata + "^" + String.Join("^", strUserDtls, 4, 9)
                Case 54
                    CUser.Group_Name = LCase(rdata)
                    CUser.Details = String.Join("^", strUserDtls, 0, 4) + "^" + rdata + "^" + String.Join("^", strUserDtls, 5, 8)
                Case 10
                    CUser.Details = String.Join("^", strUserDtls, 0, 6) + "^" + rdata + "^" + String.Join("^", strUserDtls, 7, 6)
                Case 7
                Case 9
            End Select
        Catch ex As Exception
            AppendFile("*** Error in Change_Commands: " + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Same LF-joined list as Collect_Local_Users, but over remote users and with no one left out.
    ''' </summary>
    Private Shared Function Collect_Remote_Users(ByVal CUser As LSUser) As String

        Dim objUser() As User
        Dim objRUser As RUser
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        With sb
            Try
                objUser = LSUserCollection.GetRemoteUsers
                For i = 0 To UBound(objUser)
                    Try
                        objRUser = CType(objUser(i), RUser)

                        If IsNothing(objRUser) Then Continue For
                        .Append(objRUser.Details)
                        .Append(vbLf)
                    Catch
                    End Try
                Next
            Catch ex As Exception
                AppendFile("*** Error in Collect_Remote_Users: " + ex.Message)
            End Try
        End With

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Packs with gMyPack only when LSConfigure.NeedEncrypt is set; otherwise the bytes go out as
    ''' they are.
    ''' </summary>
    Private Shared Function EncToByte(ByVal sData As String) As Byte()
        ' Pack given sData using Str To Byte()
        If LSConfigure.NeedEncrypt Then
            Return gMyPack.Pack(StringToBytes(sData))
        Else
            Return StringToBytes(sData)
        End If
    End Function

    Public Shared Function EncToByte(ByVal bData() As Byte) As Byte()
        If LSConfigure.NeedEncrypt Then
            Return gMyPack.Pack(bData)
        Else
            Return bData
        End If
    End Function

    ''' <summary>
    ''' Closes the socket and drops it from AnonymousConnections under its anonymous id.
    ''' </summary>
    Public Shared Sub CloseAnonymousConnection(ByVal uConnection As OMConnection)
        uConnection.CloseConnection()

        AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
        uConnection = Nothing
    End Sub

    ''' <summary>
    ''' Builds a data packet: two bytes of length, three bytes of position, then the data, all high
    ''' byte first. For 1019 bytes at position 70000 the header is 3, 251, 1, 17, 112 (1019 =
    ''' 3·256+251; 70000 = 65536 + 17·256 + 112). The callers here pass a packet counter that starts
    ''' at 1. CByte throws once the length reaches 65536 or pos reaches 16777216.
    ''' </summary>
    Public Shared Function FPack(ByVal bMsg() As Byte, ByVal pos As Long)
        Dim sendLen As Integer = UBound(bMsg) - LBound(bMsg) + 1
        Dim posi As Integer
        Dim data(4 + sendLen) As Byte

        ' Form packet
        posi = 0

        ' Length
        data(posi) = CByte(sendLen \ 256)
        posi += 1
        data(posi) = CByte(sendLen Mod 256)
        posi += 1

        ' File Position
        Dim valx As Long = 65536
        ' pos \ valx gives the top byte, and pos Mod valx keeps the low sixteen bits for the next
        ' two bytes.
        data(posi) = CByte(pos \ valx)
        posi += 1
        pos = pos Mod valx
        data(posi) = CByte(pos \ 256)
        posi += 1
        data(posi) = CByte(pos Mod 256)
        posi += 1

        ' Data
        If sendLen > 0 Then Buffer.BlockCopy(bMsg, LBound(bMsg), data, posi, sendLen)
        posi += sendLen
        Return data
    End Function

#End Region

#Region "File"

    ''' <summary>
    ''' Sender side of a transfer through the chat server. bData is "x^name^length...", and its name
    ''' and length go into a FileRouterLS kept in the sender's queue under fileKey. RecipientCount
    ''' is 1 whatever toUserKeys holds. The request goes to the chat server with the same flag and a
    ''' rebuilt destination. Any failure, including an empty recipient list, returns silently.
    ''' </summary>
    Private Shared Sub SendFileRequest(ByVal user As LSUser, ByVal flag As Short, ByVal toUserKeys As String, ByVal bData As Byte(), ByVal FileSenderLSUserId As String, ByVal fileKey As String, ByVal RequestSenderDelegate As FileRouter.MessageToSender, Optional ByVal isValidFilePacket As Boolean = False)
        Try
            If toUserKeys.Length = 0 Then Exit Sub
            Dim dataString() As String = Split(BytesToString(bData), "^")
            Dim objfile_router As New FileRouterLS(user, fileKey, RequestSenderDelegate)
            objfile_router.IsValidFilePacket = isValidFilePacket
            objfile_router.TempFileName = dataString(1)
            objfile_router.FileLength = CLng(dataString(2))
            objfile_router.TempToUserKey = toUserKeys

            ' Queued before the request leaves, so a quick start or acceptance can already find
            ' the router by key.
            user.AddFileSendQueue(objfile_router)

            objfile_router.RecipientCount = 1

            gCSCon.SendToCS(flag, toUserKeys & "|" & FileSenderLSUserId & "|" + fileKey, EncToByte(bData))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Anonymous flag 38 with "x|recipientKey|fileKey" attaches a recipient connection to a
    ''' transfer held by gCSCon, not by a local user's queue. If the router is missing or its
    ''' transfer has already started, the connection gets "File Transfer Timeout!" and is closed.
    ''' </summary>
    Public Shared Function File_AcceptResponse(ByVal uConnection As OMConnection, ByVal strData As String) As Boolean
        Dim get_data() As String = strData.Split(New Char() {"|"c})
        Dim objfile_router As FileRouterLS = Nothing
        Try

            Dim recipientKey As String = get_data(1)
            Dim fileKey As String = get_data(2)
            objfile_router = gCSCon.GetFileRouter(fileKey)
            If objfile_router Is Nothing Then
                uConnection.Send("File Transfer Timeout!")
                CloseAnonymousConnection(uConnection)
                Return False
            End If

            If objfile_router.TransferStarted = False Then

                Dim cFileUser As New LSFileUser
                cFileUser.Key = recipientKey

                uConnection.Authenticated = True
                cFileUser.setConnection(uConnection)

                ' A key ending in "0" always takes AddToConnection_AfterFromConnection. For other
                ' keys the choice follows ConnectionInProgress, which
                ' FileRouterLS.AddToCSFileConnection sets.
                If Microsoft.VisualBasic.Right(fileKey, 1) = "0" Then
                    objfile_router.AddToConnection_AfterFromConnection(cFileUser)
                Else
                    If objfile_router.ConnectionInProgress Then
                        objfile_router.AddToUser(cFileUser)
                    Else
                        objfile_router.AddToConnection_AfterFromConnection(cFileUser)
                    End If
                End If
            Else

                uConnection.Send("File Transfer Timeout!")
                CloseAnonymousConnection(uConnection)
                Return False
            End If

            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Anonymous flag 36 with "senderUserId|fileKey" binds the sender's data connection to the
    ''' router in that user's queue. The start message for the chat server is rebuilt as character
    ''' 36 + company id + "|L" + link server id + "|" + fileKey and packed with gPack.
    ''' File_SendStart_toCS sends it on a new CSAXConnection and adds that connection as the
    ''' recipient.
    ''' </summary>
    Public Shared Function File_SendStart(ByVal uConnection As OMConnection, ByVal strData As String) As Boolean
        Dim get_data() As String = strData.Split(New Char() {"|"c})
        Dim objfile_router As FileRouterLS = Nothing

        Try

            Dim fileKey As String = get_data(1)
            strData = Convert.ToChar(36) & gCOMPANYID & "|" & "L" & gLINKSERVERID & "|" & fileKey

            Dim objuser As LSUser = LSUserCollection.GetUser(CInt(get_data(0)))
            If Not (objuser Is Nothing) Then
                objfile_router = objuser.GetFileRouter(fileKey)
            End If
            If Not (objfile_router Is Nothing) Then
                uConnection.Authenticated = True
                Dim cFileUser As New LSFileUser
                cFileUser.setConnection(uConnection)
                objfile_router.FromUser = cFileUser
                objfile_router.File_SendStart_toCS(gPack.Pack(StringToBytes(strData)))
                ' Set only after File_SendStart_toCS returns, so an exception while connecting
                ' leaves the transfer unstarted.
                objfile_router.TransferStarted = True
            Else
                uConnection.Send("Transfer failed!")
                uConnection.CloseConnection()
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                uConnection = Nothing
                Return False
            End If

            Return True
        Catch ex As Exception


        End Try
    End Function

    ''' <summary>
    ''' Router callback for requests. On Start the sender (s) gets character 38 + fileKey + ";", on
    ''' Cancel character 95; other events send nothing.
    ''' </summary>
    Private Shared Function SendToFileSender(ByVal s As User, ByVal from As User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As FileRouter.Transfer_Event) As Boolean
        If trans_event = Transfer_Event.Start Then
            s.Send(StringToBytes(Convert.ToChar(38) + fileKey + ";"))
        ElseIf trans_event = Transfer_Event.Cancel Then
            s.Send(StringToBytes(Convert.ToChar(95) + fileKey + ";"))
        End If
    End Function

#End Region

#Region "ViewLogs"

    Private Class OfflineMessage
        Public dest As String
        Public msg() As Byte
        Public suhname, sdname As String
        Public Sub New(ByVal d As String, ByVal m() As Byte, ByVal uhname As String, ByVal dname As String)
            dest = d
            msg = m
            suhname = uhname
            sdname = dname
        End Sub
    End Class

    ''' <summary>
    ''' Data is "target^option^extra;". A "lid_uid" target containing "@" goes to another link
    ''' server, and a plain "user@host" names the file directly. A local User_Id resolves to its
    ''' user@host, and a "lid_uid" of another link server goes out with flag 15 and destination
    ''' "L"+lid. Failures and empty results get character 25.
    ''' </summary>
    Public Shared Function ViewLogRequest(ByVal user As LSUser, ByVal data As String) As Boolean
        data = Split(data, ";")(0)
        Dim objUser As LSUser
        Dim dw() As String = Split(data, ";")(0).Split(New Char() {"^"c})
        Dim filename As String = String.Empty

        Dim msg As String
        ' Length of the header line ViewCentralLog writes before each file: a quoted date, three
        ' quoted blanks and CRLF. That is 25 bytes when "MMM dd,yy" gives nine characters, as with
        ' a three-letter month.
        Dim hdrlen As Int32 = "'MMM dd,yy','','','',''".Length + 2
        Dim csvlen As Long

        Try
            Dim useridhostname As String = dw(0)
            Dim option_type As String = dw(1)
            Dim myDateFrom As DateTime
            If InStr(useridhostname, "_") > 0 And InStr(useridhostname, "@") > 0 Then
                Dim splitServer() As String = Split(useridhostname, "_")
                ' Forwarded only when CheckRemoteUserExists accepts the part before the first "_".
                ' Otherwise the requester gets character 25.
                If LSUserCollection.CheckRemoteUserExists(splitServer(0)) = True Then
                    gCSCon.SendToCS(15, "L" & splitServer(0), EncToByte(data & "^" & user.L_Id & "_" & user.User_Id & ";"))
                Else
                    user.Send(Convert.ToChar(25).ToString())
                End If
                Exit Function
            ElseIf InStr(useridhostname, "@") > 0 Then
                filename = useridhostname + ".csv"
            Else
                If InStr(useridhostname, "_") > 0 And Not Split(useridhostname, "_")(0) = gLINKSERVERID Then
                    gCSCon.SendToCS(15, "L" & Split(useridhostname, "_")(0), EncToByte(data & "^" & user.L_Id & "_" & user.User_Id & ";"))
                    Exit Function
                End If
                objUser = CType(LSUserCollection.GetUser(CInt(useridhostname)), LSUser)
                If Not (objUser Is Nothing) Then
                    filename = objUser.User_Name + "@" + objUser.Host_Name + ".csv"
                End If
            End If
            ' The target comes from the client, so a name with path parts is cleared and gets the
            ' "nothing found" reply.
            If Not IsPlainFileName(filename) Then filename = ""
            If filename <> "" Then
                Dim today_date As DateTime = Now
                Dim today_date_s As DateTime = CDate(today_date.ToString("d"))
                ' Sets the first day counted: T today; Y yesterday, with the last day also moved
                ' back to yesterday; 7, 15, 20 or 25 days back; 1 or 3 months back. Any other
                ' option leaves the DateTime default. The "d" round trip then cuts off the time of
                ' day.
                Select Case option_type
                    Case "T"
                        myDateFrom = DateAdd("d", 0, Now)
                    Case "Y"
                        myDateFrom = DateAdd("d", -1, Now)
                        today_date_s = CDate(myDateFrom.ToString("d"))
                    Case "7"
                        myDateFrom = DateAdd("d", -7, Now)
                    Case "15"
                        myDateFrom = DateAdd("d", -15, Now)
                    Case "20"
                        myDateFrom = DateAdd("d", -20, Now)
                    Case "25"
                        myDateFrom = DateAdd("d", -25, Now)
                    Case "1"
                        myDateFrom = DateAdd("m", -1, Now)
                    Case "3"
                        myDateFrom = DateAdd("m", -3, Now)

                End Select
                myDateFrom = CDate(myDateFrom.ToString("d"))
                Dim di As New IO.DirectoryInfo(gCHATLOGPATH)
                Dim diar1() As IO.DirectoryInfo = di.GetDirectories()
                Dim dra As IO.DirectoryInfo
                Dim current_dirName As String
                Dim current_DirName_Date As Date
                Dim my_file_path As String
                ' "All" counts the file in every subfolder. Other options count only folders whose
                ' names read as dates inside the range, both ends included.
                If option_type = "All" Then
                    For Each dra In diar1
                        my_file_path = gCHATLOGPATH + "\" + dra.Name + "\" + filename
                        If IO.File.Exists(my_file_path) Then
                            csvlen += hdrlen
                            csvlen += FileLen(my_file_path)
                        End If
                    Next
                Else
                    For Each dra In diar1
                        current_dirName = dra.Name
                        If current_dirName.Length > 7 Then
                            ' The first four, the next two and the last two characters of the
                            ' folder name are joined with "/" as year, month and day. Names of
                            ' seven characters or fewer, or that do not form a date, are skipped.
                            If IsDate(Left(current_dirName, 4) & "/" & Mid(current_dirName, 5, 2) & "/" & Right(current_dirName, 2)) = True Then
                                current_DirName_Date = CDate(Left(current_dirName, 4) & "/" & Mid(current_dirName, 5, 2) & "/" & Right(current_dirName, 2))
                                If current_DirName_Date >= myDateFrom And current_DirName_Date <= today_date_s Then
                                    my_file_path = gCHATLOGPATH + "\" + current_dirName + "\" + filename
                                    If IO.File.Exists(my_file_path) Then
                                        csvlen += hdrlen
                                        csvlen += FileLen(my_file_path)
                                    End If
                                End If
                            End If

                        End If
                    Next
                End If
            End If

            ' csvlen is the byte count ViewCentralLog sends: each file's length plus one 25-byte
            ' header. Character 118 carries the target, the fixed name "admin.csv", that size, the
            ' third request field and the option. The grant "target|option" stored here allows one
            ' matching download.
            If csvlen > 0 Then
                msg = Convert.ToChar(118) + useridhostname + "^" + "admin.csv" + "^" + csvlen.ToString() + "^" + dw(2) + "^" + option_type
                SyncLock _viewLogGrants
                    _viewLogGrants.Add(useridhostname + "|" + option_type)
                End SyncLock
                user.Send(msg)
            Else
                user.Send(Convert.ToChar(25))
            End If
            Return True
        Catch ex As Exception
            user.Send(Convert.ToChar(25))
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the requester's own logs: the part before "|" must equal the caller's User_Id.
    ''' Option "A" deletes the file from every folder. Otherwise the option is a number of months,
    ''' and files in folders dated on or before that cut-off are deleted. Returns True when done,
    ''' False when refused, and the default False on an exception.
    ''' </summary>
    Public Shared Function ClearViewLog(ByVal user As LSUser, ByVal data As String) As Boolean
        Dim objUser As LSUser
        Dim dw() As String = Split(data, ";")(0).Split(New Char() {"|"c})
        Try
            Dim useridhostname As String = dw(0)
            Dim option_type As String = dw(1)

            Dim filePath As String
            Dim filename As String
            If CInt(useridhostname) <> user.User_Id Then Return False
            objUser = CType(LSUserCollection.GetUser(CInt(useridhostname)), LSUser)
            If Not (objUser Is Nothing) Then
                filename = objUser.User_Name + "@" + objUser.Host_Name + ".csv"
                If Not IsPlainFileName(filename) Then Return False
                Dim di As New IO.DirectoryInfo(gCHATLOGPATH)
                Dim diar1() As IO.DirectoryInfo = di.GetDirectories()
                Dim dra As IO.DirectoryInfo
                If option_type = "A" Then
                    For Each dra In diar1
                        filePath = gCHATLOGPATH + "\" + dra.Name + "\" + filename
                        If IO.File.Exists(filePath) Then
                            IO.File.Delete(filePath)
                        End If
                    Next
                Else
                    Dim current_DirName_Date As Date
                    Dim current_dirName As String
                    Dim myDateFrom As DateTime
                    ' Val turns "6" into 6, so the cut-off is six months before now. A non-numeric
                    ' option gives 0 and the cut-off is now.
                    myDateFrom = DateAdd("m", -Val(option_type), Now)
                    For Each dra In diar1
                        current_dirName = dra.Name
                        ' Folder names are parsed here with no length check. A name that is not a
                        ' date throws and ends the method in the empty Catch, so later folders are
                        ' left as they are.
                        current_DirName_Date = CDate(Left(current_dirName, 4) & "/" & Mid(current_dirName, 5, 2) & "/" & Right(current_dirName, 2))
                        ' The day difference is zero or negative when the folder's date falls on
                        ' or before the cut-off day.
                        If DateDiff("d", myDateFrom, current_DirName_Date) <= 0 Then
                            filePath = gCHATLOGPATH + "\" + current_dirName + "\" + filename
                            If IO.File.Exists(filePath) Then
                                IO.File.Delete(filePath)
                            End If
                        End If
                    Next
                End If

            End If
            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Anonymous flag 119 with "target|option;" streams the log files that ViewLogRequest sized.
    ''' The target is a user@host or a local User_Id. The download goes ahead only if a grant for
    ''' exactly "target|option" is still stored, and using it removes it, so a repeat fails until
    ''' another view is sent. A refusal answers "Transfer failed!" and closes the connection.
    ''' </summary>
    Public Shared Function ViewCentralLog(ByVal uConnection As OMConnection, ByVal data As String) As Boolean
        Dim objUser As LSUser
        Dim dw() As String = Split(data, ";")(0).Split(New Char() {"|"c})
        Dim bMsg() As Byte

        Try
            Dim useridhostname As String = dw(0)
            Dim option_type As String = dw(1)

            Dim filename As String
            If InStr(useridhostname, "@") > 0 Then
                filename = useridhostname + ".csv"
            Else
                objUser = CType(LSUserCollection.GetUser(CInt(useridhostname)), LSUser)
                If objUser Is Nothing Then
                    uConnection.Send("Transfer failed!")
                    uConnection.CloseConnection()
                    AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                    uConnection = Nothing
                    Return False
                End If
                filename = objUser.User_Name + "@" + objUser.Host_Name + ".csv"
            End If

            If Not IsPlainFileName(filename) OrElse Not TakeViewLogGrant(useridhostname + "|" + option_type) Then
                uConnection.Send("Transfer failed!")
                uConnection.CloseConnection()
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                uConnection = Nothing
                Return False
            End If

            uConnection.Authenticated = True

            Dim myDateFrom As DateTime
            Dim today_date As DateTime = Now()
            Dim today_date_s As DateTime = CDate(today_date.ToString("d"))
            ' Same date ranges as ViewLogRequest, so the folder selection follows the size
            ' announced there.
            Select Case option_type
                Case "T"
                    myDateFrom = DateAdd("d", 0, Now)
                Case "Y"
                    myDateFrom = DateAdd("d", -1, Now)
                    today_date_s = CDate(myDateFrom.ToString("d"))
                Case "7"
                    myDateFrom = DateAdd("d", -7, Now)
                Case "15"
                    myDateFrom = DateAdd("d", -15, Now)
                Case "20"
                    myDateFrom = DateAdd("d", -20, Now)
                Case "25"
                    myDateFrom = DateAdd("d", -25, Now)
                Case "1"
                    myDateFrom = DateAdd("m", -1, Now)
                Case "3"
                    myDateFrom = DateAdd("m", -3, Now)

            End Select
            myDateFrom = CDate(myDateFrom.ToString("d"))
            Dim di As New IO.DirectoryInfo(gCHATLOGPATH)
            Dim diar1() As IO.DirectoryInfo = di.GetDirectories()
            Dim dra As IO.DirectoryInfo
            Dim current_dirName As String
            Dim current_DirName_Date As Date
            ' Files go out in 1019-byte pieces, each wrapped by FPack with a 5-byte header. A
            ' 2500-byte file gives two full pieces (cnt = 2) and a last piece of 462 bytes.
            Dim pacSize As Integer = 1017 + 2

            Dim position As Long
            ' One packet counter runs across all header lines and files, starting at 1, and goes
            ' out as FPack's position.
            position = 1
            For Each dra In diar1
                current_dirName = dra.Name
                If System.IO.File.Exists(gCHATLOGPATH + "\" + current_dirName + "\" + filename) Then
                    current_DirName_Date = CDate(Left(current_dirName, 4) & "/" & Mid(current_dirName, 5, 2) & "/" & Right(current_dirName, 2))
                    ' "All" takes every folder holding the file, but the folder name is still
                    ' parsed as a date first.
                    If (current_DirName_Date >= myDateFrom And current_DirName_Date <= today_date_s) Or option_type = "All" Then
                        Using fstream As New System.IO.FileStream(gCHATLOGPATH + "\" + current_dirName + "\" + filename, IO.FileMode.Open)
                            fstream.Position = 0

                            ' Header line before each file's contents: the folder date in quotes,
                            ' three quoted blanks and CRLF, the 25 bytes counted in
                            ' ViewLogRequest.
                            uConnection.Send(FPack(StringToBytes("""" + current_DirName_Date.ToString("MMM dd,yy") + """" + "," + """" + " " + """" + "," + """ """ + "," + """" + " " + """" + vbCrLf), position))
                            position += 1

                            Using bin As New System.IO.BinaryReader(fstream)
                                Dim clen As Long = bin.BaseStream.Length
                                Dim cnt As Integer = clen \ pacSize

                                For i As Integer = 1 To cnt
                                    bMsg = bin.ReadBytes(pacSize)
                                    uConnection.Send(FPack(bMsg, position))
                                    position += 1
                                Next

                                If clen Mod pacSize <> 0 Then
                                    Dim len As Integer = clen Mod pacSize
                                    ReDim bMsg(len - 1)
                                    bMsg = bin.ReadBytes(len)
                                    uConnection.Send(FPack(bMsg, position))
                                    position += 1
                                End If
                            End Using
                        End Using

                    End If
                End If
            Next
            Return True
        Catch ex As Exception

        End Try
    End Function

    Friend Shared Function IsPlainFileName(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        If name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then Return False
        ' The paths are joined with "\", which is a separator wherever the server runs.
        If name.IndexOf(IO.Path.DirectorySeparatorChar) >= 0 Or name.IndexOf(IO.Path.AltDirectorySeparatorChar) >= 0 Or name.IndexOf("\"c) >= 0 Then Return False
        If name = "." Or name = ".." Then Return False
        Return String.Equals(IO.Path.GetFileName(name), name, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' List.Remove drops only the first equal entry and reports whether one was found. Each stored
    ''' grant therefore allows exactly one download, and two views of the same pair allow two.
    ''' </summary>
    Private Shared Function TakeViewLogGrant(ByVal key As String) As Boolean
        SyncLock _viewLogGrants
            Return _viewLogGrants.Remove(key)
        End SyncLock
    End Function


#End Region

#Region "Local File Transfer Process"

    ''' <summary>
    ''' Requests a transfer between users of this link server. A plain FileRouter is queued on the
    ''' sender, and the request packet goes unchanged to each recipient. toUserKeys is a ","-list of
    ''' User_Ids, or "0" for every user logged in here, the sender included. RecipientCount is set
    ''' from that count before any recipient answers.
    ''' </summary>
    Private Shared Sub SendLocalFileRequest(ByVal user As LSUser, ByVal toUserKeys As String, ByVal data As Byte(), ByVal FileSenderLSUserId As String, ByVal fileKey As String, ByVal RequestSenderDelegate As FileRouter.MessageToSender, Optional ByVal isValidFilePacket As Boolean = False)
        Try

            Dim dataString() As String = Split(BytesToString(data), "^")
            Dim objfile_router As New FileRouter(user, fileKey, RequestSenderDelegate)
            objfile_router.IsValidFilePacket = isValidFilePacket
            objfile_router.LSUserFrom = FileSenderLSUserId
            objfile_router.TempFileName = dataString(1)
            objfile_router.FileLength = CLng(dataString(2))
            user.AddFileSendQueue(objfile_router)
            Dim temp_tokey As Integer
            Dim temp_toUserKeys() As String
            If toUserKeys <> "0" Then
                temp_toUserKeys = toUserKeys.Split(New Char() {","c})
                objfile_router.RecipientCount = temp_toUserKeys.Length
                For temp_tokey = LBound(temp_toUserKeys) To UBound(temp_toUserKeys)
                    ' SendtoUser swallows failures, so an absent recipient still counts in
                    ' RecipientCount.
                    SendtoUser(CInt(temp_toUserKeys(temp_tokey)), data)
                Next
            Else
                Dim AllUsers() As User = LSUserCollection.GetUsers
                objfile_router.RecipientCount = AllUsers.Length
                For temp_tokey = LBound(AllUsers) To UBound(AllUsers)
                    AllUsers(temp_tokey).Send(data)
                Next
            End If

        Catch ex As Exception
            AppendFile("*** Error in SendLocalFileRequest: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Anonymous flag 113 attaches a recipient connection to a local transfer, found through the
    ''' sender's queue. A missing router, or one whose transfer has already started, gets "File
    ''' Transfer Timeout!".
    ''' </summary>
    Public Shared Function LocalFile_AcceptResponse(ByVal uConnection As OMConnection, ByVal strData As String) As Boolean
        'connid|recipientKey|fileKey
        Dim get_data() As String = strData.Split(New Char() {"|"c})
        Dim objuser As LSUser
        Dim objfile_router As FileRouter = Nothing
        Try

            Dim recipientKey As String
            Dim fileKey As String
            Dim filemsg As String

            recipientKey = get_data(1)
            fileKey = get_data(2)
            objuser = CType(LSUserCollection.GetUser(CInt(get_data(0))), LSUser)
            If Not (objuser Is Nothing) Then objfile_router = objuser.GetFileRouter(fileKey)

            If objfile_router Is Nothing Then
                uConnection.Authenticated = False
                uConnection.Send("File Transfer Timeout!")
                CloseAnonymousConnection(uConnection)
                Return False
            End If

            uConnection.Authenticated = True
            If objfile_router.TransferStarted = False Then
                Dim cFileUser As New LSFileUser
                cFileUser.Key = recipientKey
                cFileUser.setConnection(uConnection)

                objfile_router.AddToUser(cFileUser)

                ' Removed from AnonymousConnections only once the connection belongs to the
                ' router.
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                ' Write Log for File Transfer
                If String.IsNullOrEmpty(objfile_router.FileName) Then
                    ' Only when the router has no FileName is the transfer logged. The recipient's
                    ' User_Id is the part after "_" in recipientKey.
                    Dim tempUser As LSUser = CType(LSUserCollection.GetUser(CInt(Split(recipientKey, "_")(1))), LSUser)
                    If Not (tempUser Is Nothing) Then
                        filemsg = String.Format("[File: {0} - {1}KB]", objfile_router.TempFileName, objfile_router.FileLength)
                        ' Two entries are queued, one under each user's user@host, so the transfer
                        ' shows in both logs. The size is FileLength as given in the request.
                        ThreadPool.QueueUserWorkItem(Sub(a) ChatLog(CType(a, LogMessage)), New LogMessage() With {.UserName = String.Format("{0}@{1}", objuser.User_Name, objuser.Host_Name), .FromName = objuser.Display_Name, .ToName = tempUser.Display_Name, .Message = filemsg})
                        ThreadPool.QueueUserWorkItem(Sub(a) ChatLog(CType(a, LogMessage)), New LogMessage() With {.UserName = String.Format("{0}@{1}", tempUser.User_Name, tempUser.Host_Name), .FromName = objuser.Display_Name, .ToName = tempUser.Display_Name, .Message = filemsg})
                    End If
                End If
            Else
                uConnection.Send("File Transfer Timeout!")
                CloseAnonymousConnection(uConnection)
                Return False
            End If
            Return True
        Catch ex As Exception
            AppendFile("*** Error in LocalFile_AcceptResponse: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Anonymous flag 37 with "senderUserId|fileKey;" binds the sender's data connection as
    ''' FromUser and answers character 114 + ";". A missing user or router gets "Transfer failed!"
    ''' and the connection is closed.
    ''' </summary>
    Public Shared Function LocalFile_SendStart(ByVal uConnection As OMConnection, ByVal strData As String) As Boolean
        'connid|fileKey
        Dim get_data() As String = Split(strData, ";")(0).Split(New Char() {"|"c})
        Dim fileKey As String
        Dim objuser As LSUser
        Dim objfile_router As FileRouter = Nothing

        Try
            fileKey = get_data(1)
            objuser = CType(LSUserCollection.GetUser(CInt(get_data(0))), LSUser)
            If Not (objuser Is Nothing) Then objfile_router = objuser.GetFileRouter(fileKey)

            If Not (objfile_router Is Nothing) Then
                uConnection.Authenticated = True
                Dim cFileUser As New LSFileUser
                cFileUser.setConnection(uConnection)
                objfile_router.FromUser = cFileUser
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                ' Once this is set, LocalFile_AcceptResponse turns away further recipients.
                objfile_router.TransferStarted = True
                uConnection.Send(Convert.ToChar(114) + ";")
            Else
                uConnection.Send("Transfer failed!")
                uConnection.CloseConnection()
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                uConnection = Nothing
                Return False
            End If
            Return True
        Catch ex As Exception
            AppendFile("*** Error in LocalFile_SendStart: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Logs the message first. It is then delivered to the first local user whose user@host
    ''' matches; failing that, to a remote user with that user@host, or to a remote user with L_Id 0
    ''' whose display name matches regardless of case. Only when no one matches is it saved to disk.
    ''' </summary>
    Private Shared Sub Process_OfflineMessage(ByVal offMsg As OfflineMessage)
        Try
            Dim objUser() As User = LSUserCollection.GetUsers
            Dim objRUser() As User = LSUserCollection.GetRemoteUsers
            Dim reloadLocalUsers As Boolean = False
            Dim sdtls() As String = Split(offMsg.dest, "@")
            ' dest needs at least one "@", otherwise sdtls(1) throws and the message is neither
            ' delivered nor saved.
            Dim uhname As String = sdtls(0) + "@" + sdtls(1), bMsg() As Byte = offMsg.msg
            Dim sdisName As String = ""
            If sdtls.Length > 2 Then sdisName = LCase(sdtls(2))
            Dim objCUser As LSUser
            Dim objRmUser As RUser


            ' The log text is the packet after its first byte, up to the first "^".
            ChatLog(offMsg.suhname, offMsg.sdname, uhname, Split(BytesToString(bMsg, 1, bMsg.Length - 1), "^")(0))

            For I = LBound(objUser) To UBound(objUser)
                objCUser = CType(objUser(I), LSUser)
                If IsNothing(objCUser) = True Then
                    Continue For
                End If
                If (objCUser.User_Name + "@" + objCUser.Host_Name) = uhname Then
                    SendtoUser(objCUser.User_Id, bMsg)
                    Exit Sub
                End If
            Next
            For I = LBound(objRUser) To UBound(objRUser)
                objRmUser = CType(objRUser(I), RUser)
                If (objRmUser Is Nothing = False) Then
                    If (objRmUser.User_Name + "@" + objRmUser.Host_Name) = uhname Or (objRmUser.L_Id = 0 And LCase(objRmUser.Display_Name) = sdisName) Then
                        If objRmUser.L_Id = 0 Then
                            ' Remote users with L_Id 0 are addressed directly with "K"+User_Id and
                            ' the raw packet. Others go through their link server, "L"+L_Id, with
                            ' LSPack putting the User_Id first.
                            gCSCon.SendToCS(2, "K" & objRmUser.User_Id, EncToByte(bMsg))
                        Else
                            gCSCon.SendToCS(2, "L" & objRmUser.L_Id, EncToByte(LSPack(objRmUser.User_Id, bMsg)))
                        End If
                        Exit Sub
                    End If
                End If
            Next
            If Not reloadLocalUsers Then SaveOfflineMsg(offMsg.dest, bMsg)
        Catch ex As Exception
            AppendFile("*** Error in Process_OfflineMessage: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Layout is two bytes of destination length, high byte first, then the destination, then the
    ''' message. Destination "42" and a 10-byte message give 0, 2, '4', '2' and the 10 bytes, 14 in
    ''' all. Both lengths must fit in UInt16, or CUShort throws OverflowException.
    ''' </summary>
    Public Shared Function LSPack(ByVal dest As String, ByVal bmsg As Byte()) As Byte()
        Dim bDest() As Byte = StringToBytes(dest)
        Dim lenDest As UInt16 = CUShort(bDest.Length)
        Dim lenMsg As UInt16 = CUShort(bmsg.Length)
        Dim bData(lenDest + lenMsg + 1) As Byte
        Dim pos As UInt16 = 0

        bData(pos) = Convert.ToByte((lenDest And &HFF00) >> 8)
        pos += 1
        bData(pos) = Convert.ToByte(lenDest And &HFF)
        pos += 1

        Buffer.BlockCopy(bDest, 0, bData, pos, bDest.Length)
        pos += CUShort(bDest.Length)

        Buffer.BlockCopy(bmsg, 0, bData, pos, bmsg.Length)
        pos += CUShort(bmsg.Length)

        Return bData
    End Function

    ''' <summary>
    ''' Writes into a file named "om" + ddMMyyyyhhmmss + ".txt" in the user's folder. Calls in the
    ''' same second share a name, and so do calls twelve hours apart, since hh is a 12-hour field.
    ''' OpenWrite does not truncate, and Position moves to the end, so the message is appended.
    ''' _lock serializes the writers and is shared with id allocation.
    ''' </summary>
    Private Shared Sub SaveOfflineMsg(ByVal userNamehostName As String, ByVal msg() As Byte)
        Try
            If Not IsPlainFileName(userNamehostName) Then Exit Sub
            SyncLock _lock
                Dim udPath As String = gOFFLINEPATH + "\" + userNamehostName
                If System.IO.Directory.Exists(udPath) = False Then
                    System.IO.Directory.CreateDirectory(udPath)
                End If
                Dim fileName = udPath + "\om" + Format(Now, "ddMMyyyyhhmmss") + ".txt"
                Using fileStream As System.IO.FileStream = System.IO.File.OpenWrite(fileName)
                    fileStream.Position = fileStream.Length
                    fileStream.Write(msg, 0, msg.Length)
                End Using
            End SyncLock
        Catch ex As Exception
            AppendFile("*** Error in SaveOfflineMsg: " + ex.Message)
        End Try
    End Sub

    Public Shared Function GetOfflineUserDirectory(ByVal uhname As String, ByVal dname As String, ByRef path As String) As Boolean
        Dim pathDetails() As String
        Dim myPath As IO.DirectoryInfo
        Dim splitBy As String = "@"
        Try
            uhname = LCase(uhname)
            dname = LCase(dname)
            Dim diar1() As IO.DirectoryInfo = (New IO.DirectoryInfo(gOFFLINEPATH)).GetDirectories()
            Dim displayName As String
            For Each myPath In diar1
                If InStr(myPath.Name, splitBy) > 0 Then
                    pathDetails = Split(myPath.Name, splitBy)
                    displayName = ""
                    If pathDetails.Length > 2 Then
                        displayName = LCase(pathDetails(2))
                    End If
                    If LCase(pathDetails(0) + splitBy + pathDetails(1)) = uhname Or (displayName <> "" And dname <> "" And displayName = dname And (LCase(pathDetails(1)) = "chatserver" Or InStr(uhname, "@chatserver") > 0)) Then
                        path = path + gOFFLINEPATH + "\" + myPath.Name + vbLf
                    End If
                End If
            Next
            If path = "" Then Return False
            Return True
        Catch ex As Exception
            AppendFile("GetOfflineUserDirectory: " + ex.Message)
        End Try
    End Function

    Private Shared Sub CheckOfflineMsgForLU(ByVal u As LSUser)
        Try
            Dim splitBy As String = "@"
            Dim uname As String = u.User_Name + splitBy + u.Host_Name
            Dim path As String = ""
            If GetOfflineUserDirectory(uname, u.Display_Name, path) = False Then Exit Sub
            ' The piece after the trailing LF is empty and fails Directory.Exists, so it is
            ' skipped.
            For Each p As String In Split(path, vbLf)
                path = p
                If Not System.IO.Directory.Exists(path) Then Continue For
                If Not System.IO.Directory.Exists(path & "\File") Then SendOfflineMessage(path, u) : Continue For
                Dim diar1() As IO.FileInfo = (New IO.DirectoryInfo(path & "\File")).GetFiles("*.*")
                If diar1.Length = 0 Then SendOfflineMessage(path, u) : Continue For
                Dim msg As String
                Dim sndend As Boolean
                Dim count As Int16
                For Each file As IO.FileInfo In diar1
                    Try
                        Using fstream As IO.FileStream = file.OpenRead()
                            Dim dtlsp() As String = Split(file.Name, "@D@")
                            If dtlsp.Length > 1 Then
                                sndend = True
                                count += 1
                                ' Three files for user 5 on link server 2 give "O3~2~50".
                                Dim fileKey As String = "O" & diar1.Length & "~" & u.L_Id & "~" & u.User_Id & "0"
                                ' The router's callback, SendOfflineFileToLU, streams the file
                                ' once the user starts the transfer.
                                Dim fRouter As New FileRouter(u, fileKey, AddressOf SendOfflineFileToLU)
                                fRouter.FileName = path & "\File\" & file.Name
                                fRouter.LSUserFrom = u.User_Id
                                fRouter.RecipientCount = 1
                                u.AddFileSendQueue(fRouter)
                                ' dtlsp(1) = "F" is announced with character 36, and any other
                                ' value with character 39, which also carries dtlsp(1). Both carry
                                ' the stored length and the generated key.
                                If dtlsp(1) = "F" Then
                                    msg = Convert.ToChar(36).ToString() & gLINKSERVERID & "_" & dtlsp(0) + "^" + dtlsp(3) + "^" + fstream.Length.ToString + "^" + fileKey + "^" & dtlsp(2)
                                Else
                                    msg = Convert.ToChar(39).ToString() & gLINKSERVERID & "_" & dtlsp(0) + "^" + dtlsp(3) + "^" + fstream.Length.ToString + "^" + fileKey + "^^" + dtlsp(1) + "^" + dtlsp(2)
                                End If
                                SendtoUser(u.User_Id, StringToBytes(msg + ";"))
                            End If
                        End Using
                        ' Returns after the first announced file, so only one offline file is
                        ' pending at a time.
                        If sndend Then Exit Sub
                    Catch ex As Exception
                        AppendFile("CheckOfflineMsgForLU-File: " + ex.Message)
                    End Try
                Next
                ' No "@D@" file was found, so the folder is handled as text messages.
                If Not sndend Then SendOfflineMessage(path, u)
            Next
        Catch ex As Exception
            AppendFile("CheckOfflineMsgForLU: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends each *.txt file whole to the user, then deletes it. A chat-log entry is written unless
    ''' the first record has exactly five "^" fields. The sender is field 4 for fewer than ten
    ''' fields and field 7 otherwise. After all files are sent, the folder is deleted with
    ''' everything under it.
    ''' </summary>
    Private Shared Sub SendOfflineMessage(ByVal path As String, ByVal u As LSUser)
        Try
            Dim diar1() As IO.FileInfo = (New IO.DirectoryInfo(path)).GetFiles("*.txt")
            For Each file As IO.FileInfo In diar1

                Dim fstream As IO.FileStream = file.OpenRead
                Dim clen As Long
                Dim msg() As Byte
                Try
                    clen = fstream.Length
                    If clen > 0 Then
                        ReDim msg(clen - 1)
                        fstream.Read(msg, 0, clen)
                        Dim dw() As String = Split(Split(BytesToString(msg), ";")(0), "^")
                        Dim suhname As String
                        If dw.Length < 10 Then
                            suhname = dw(4)
                        Else
                            suhname = dw(7)
                        End If
                        ' Stops before the delete, so the undelivered file and the ones after it
                        ' stay on disk.
                        If Not SendtoUser(u.User_Id, msg) Then Exit Sub
                        If dw.Length <> 5 Then ChatLog(u.User_Name + "@" + u.Host_Name, suhname, u.Display_Name, dw(0))
                    End If
                Finally
                    fstream.Dispose()
                End Try
                file.Delete()
            Next
            ' The recursive delete also removes anything left in the "File" subfolder.
            System.IO.Directory.Delete(path, True)
        Catch ex As Exception
            AppendFile("SendOfflineMessage: " + ex.Message)
        End Try
    End Sub

#Region "File"

    ''' <summary>
    ''' Stores a file for an absent user. Data is "x^name^length^fileKey", and the target is
    ''' gOFFLINEPATH\toUserKey\File\Display_Name@D@name. An existing file of that name is deleted
    ''' first. A router with that FileName is queued on the sender, and character 38 + fileKey tells
    ''' the sender to start.
    ''' </summary>
    Private Shared Sub OfflineFileRequest(ByVal user As LSUser, ByVal toUserKey As String, ByVal data As Byte(), ByVal RequestSenderDelegate As FileRouter.MessageToSender)
        Try
            Dim dataString() As String = BytesToString(data).Split(New Char() {"^"c})
            Dim fileKey As String = dataString(3)
            ' VB's Or evaluates both checks. If either fails, the request ends with no reply.
            If Not IsPlainFileName(toUserKey) Or Not IsPlainFileName(user.Display_Name + "@D@" + dataString(1)) Then Exit Sub
            Dim objfile_router As New FileRouter(user, fileKey, RequestSenderDelegate)
            If Not System.IO.Directory.Exists(gOFFLINEPATH + "\" + toUserKey + "\File") Then
                System.IO.Directory.CreateDirectory(gOFFLINEPATH + "\" + toUserKey + "\File")
            End If
            objfile_router.LSUserFrom = user.User_Id
            System.IO.File.Delete(gOFFLINEPATH + "\" + toUserKey + "\File\" + user.Display_Name + "@D@" + dataString(1))
            objfile_router.FileName = gOFFLINEPATH + "\" + toUserKey + "\File\" + user.Display_Name + "@D@" + dataString(1)
            objfile_router.FileLength = CLng(dataString(2))
            user.AddFileSendQueue(objfile_router)

            user.Send(Convert.ToChar(38) + fileKey)
        Catch ex As Exception
            AppendFile("*** Error in OfflineFileRequest: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Callback for offline-file routers; on Start, dest is the recipient's User_Id. The file goes
    ''' out in 1019-byte FPack pieces through sendtoSingleUser, with a counter from 1, and is then
    ''' deleted and logged for the recipient. A read or send error is rethrown before the delete, so
    ''' the file stays. On Cancel, CheckOfflineMsgForLU offers the next item to s.
    ''' </summary>
    Private Shared Function SendOfflineFileToLU(ByVal s As User, ByVal from As User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As FileRouter.Transfer_Event) As Boolean

        Try
            If trans_event = Transfer_Event.Start Then
                Dim u As LSUser
                Dim objfile_router As FileRouter = Nothing
                Dim tFileName, dw() As String, clen As Long
                Dim Err As Boolean
                u = CType(LSUserCollection.GetUser(CInt(dest)), LSUser)

                If u Is Nothing Then Err = True
                objfile_router = u.GetFileRouter(fileKey)

                If objfile_router Is Nothing Then Err = True
                tFileName = objfile_router.FileName
                If Not System.IO.File.Exists(tFileName) Then Err = True

                If Err Then Exit Function

                ' Same piece size as ViewCentralLog's 1017 + 2.
                Dim len As Int32 = 1019
                Dim bMsg() As Byte
                Dim cnt As Integer
                Dim pos As Long = 1
                Try
                    Using fstream As New System.IO.FileStream(tFileName, IO.FileMode.Open)
                        fstream.Position = 0
                        Using bin As New System.IO.BinaryReader(fstream)
                            clen = bin.BaseStream.Length

                            For i As Long = 1 To clen \ len
                                bMsg = bin.ReadBytes(len)
                                objfile_router.sendtoSingleUser(FPack(bMsg, pos))
                                pos += 1
                            Next

                            If clen Mod len <> 0 Then
                                cnt = clen Mod len
                                ReDim bMsg(cnt - 1)
                                bMsg = bin.ReadBytes(cnt)
                                objfile_router.sendtoSingleUser(FPack(bMsg, pos))
                            End If
                        End Using
                    End Using
                Catch Ex As Exception
                    ' The file is kept for the next login.
                    Throw
                End Try

                If System.IO.File.Exists(tFileName) Then System.IO.File.Delete(tFileName)

                ' The log takes the file name from field 6 and the sender from field 0 of the
                ' stored name split at "@".
                dw = Split(IO.Path.GetFileName(tFileName), "@")
                Dim filemsg As String = String.Format("[File: {0} - {1}KB]", dw(6), clen)
                ThreadPool.QueueUserWorkItem(Sub(a) ChatLog(CType(a, LogMessage)), New LogMessage() With {.UserName = String.Format("{0}@{1}", u.User_Name, u.Host_Name), .FromName = dw(0), .ToName = u.Display_Name, .Message = filemsg})
            ElseIf trans_event = Transfer_Event.Cancel Then
                CheckOfflineMsgForLU(CType(s, LSUser))
            End If
        Catch ex As Exception
            AppendFile("*** Error in SendOfflineFileToLU: " + ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' msg is the file key. A key containing "|" belongs to a transfer elsewhere and is forwarded
    ''' to the chat server with character 124 and destination d. A local key deletes the stored
    ''' file, drops the router and runs CheckOfflineMsgForLU to offer what remains.
    ''' </summary>
    Private Shared Sub OfflineFileCancel(ByVal u As LSUser, ByVal msg As String, ByVal d As String)
        Try
            If InStr(msg, "|") > 0 Then
                gCSCon.SendToCS(5, d, Convert.ToChar(124) + msg)
                Exit Sub
            End If
            Dim objfile_router As FileRouter = Nothing
            objfile_router = u.GetFileRouter(msg)
            If objfile_router Is Nothing Then
                Exit Sub
            End If
            System.IO.File.Delete(objfile_router.FileName)
            u.RemoveFileSendQueue(msg)
            CheckOfflineMsgForLU(u)
        Catch ex As Exception
            AppendFile("*** Error in OfflineFileCancel: " + ex.Message)
        End Try
    End Sub

#End Region

#End Region

#Region "Recheck CSLink"

    ''' <summary>
    ''' Gives each local user the current gLINKSERVERID, keeps the first twelve Details fields and
    ''' appends the new "lid_uid", then sends character 4 + that id. The lists go out in a second
    ''' pass, so every list already holds the updated Details.
    ''' </summary>
    Public Shared Sub ReSendUserstoAll()
        Dim objUser() As User = LSUserCollection.GetUsers
        Try
            Dim CUser As LSUser
            Dim userList As String
            Dim I As Integer
            Dim dW() As String
            For I = 0 To UBound(objUser)
                CUser = CType(objUser(I), LSUser)
                If CUser Is Nothing = False Then
                    CUser.L_Id = gLINKSERVERID
                    dW = Split(CUser.Details, "^")
                    ' Assumes at least twelve fields. Fewer throws, and the Catch ends both
                    ' passes.
                    CUser.Details = String.Join("^", dW, 0, 12) & "^" & CUser.L_Id & "_" & CUser.User_Id
                    CUser.Send(Convert.ToChar(4) & CUser.L_Id & "_" & CUser.User_Id)
                End If
            Next
            For I = 0 To UBound(objUser)
                CUser = CType(objUser(I), LSUser)
                If CUser Is Nothing = False Then
                    userList = Collect_Local_Users(CUser.User_Id)
                    If userList <> "" Then CUser.Send(Convert.ToChar(12) + userList)
                End If
            Next
        Catch ex As Exception
            AppendFile("*** Error in ReSendUserstoAll: " + ex.Message)
        End Try
    End Sub

#End Region

End Class
