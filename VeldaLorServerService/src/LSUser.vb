' Turns the byte stream of one local client connection into frames and dispatches them, and also
' defines a plain record class for users. Each OnReceived call appends to the _received buffer,
' and SplitData takes out every complete frame from the front and passes it at once to
' LSActions.ProcessData. A partial frame stays buffered for the next call, and ValidData limits
' how large the buffer may grow. When chat logging is on, selected frames are also queued to the
' thread pool, where LogData looks up names through LSUserCollection and writes ChatLog entries.
Imports BELREDOR.OMCommon
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports System.Threading

''' <summary>
''' A connected local client. Incoming bytes are reassembled into frames, and each frame is handed
''' to LSActions in the order it came.
''' </summary>
Public Class LSUser
    Inherits User

    Private _lId As Long
    Private _userId As Long
    Private _userName As String
    Private _hostName As String
    Private _displayName As String
    Private _groupName As String

    Private _fileKey As String
    Private _bolFile As Boolean
    Private _toConnection As System.Net.Sockets.NetworkStream
    Private _files As Hashtable
    Private _details As String
    ''' <summary>
    ''' Bytes received but not yet consumed as whole frames, carried across OnReceived calls;
    ''' Nothing when nothing is pending.
    ''' </summary>
    Private _received() As Byte

    ''' <summary>
    ''' One decoded frame. The same object goes to ProcessData and, as thread-pool state, to
    ''' LogData, which may run after parsing has moved on, so each frame gets its own instance.
    ''' </summary>
    Private Class LSMessage
        Public lUser As LSUser
        Public flag As UInt16
        Public dest As String
        Public data() As Byte
    End Class

    Public Sub New()
        MyBase.New()
        ' Files starts as an empty table rather than Nothing.
        _files = New Hashtable
    End Sub

    Public Property User_Name As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            _userName = value
        End Set
    End Property

    Public Property Host_Name As String
        Get
            Return _hostName
        End Get
        Set(ByVal value As String)
            _hostName = value
        End Set
    End Property

    Public Property Display_Name As String
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            _displayName = value
        End Set
    End Property

    Public Property Group_Name As String
        Get
            Return _groupName
        End Get
        Set(ByVal value As String)
            _groupName = value
        End Set
    End Property

    Public Property FileKey As String
        Get
            Return _fileKey
        End Get
        Set(ByVal value As String)
            _fileKey = value
        End Set
    End Property

    Public Property bolFile As Boolean
        Get
            Return _bolFile
        End Get
        Set(ByVal value As Boolean)
            _bolFile = value
        End Set
    End Property

    Public Property Files As Hashtable
        Get
            Return _files
        End Get
        Set(ByVal value As Hashtable)
            _files = value
        End Set
    End Property

    Public Property ToConnection As System.Net.Sockets.NetworkStream
        Get
            Return _toConnection
        End Get
        Set(ByVal value As System.Net.Sockets.NetworkStream)
            _toConnection = value
        End Set
    End Property

    Public Property Details As String
        Get
            Return _details
        End Get
        Set(value As String)
            _details = value
        End Set
    End Property

    Protected Overloads Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        SplitData(b)
    End Sub

    Protected Overloads Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As System.EventArgs)
        ' Connections with a FileKey set skip the offline processing.
        If FileKey = "" Then LSActions.Offline_Process(Me, False)
    End Sub

    Public Overrides Sub Send(ByVal b() As Byte)
        _userConnection.Send(b)
    End Sub

    Public Overloads Sub Send(ByVal s As String)
        ' Text gets a trailing ";" before conversion; the byte overload sends its array unchanged.
        _userConnection.Send(BELREDOR.OMCommon.StringToBytes(s & ";"))
    End Sub

    Private Sub SplitData(ByVal bData() As Byte)
        Dim nIndex As Integer = 0
        Dim nDestLen As UInt16 = 0
        Dim nDataLen As UInt16 = 0
        Dim nFrameLen As Integer = 0
        Dim lsMsg As LSMessage = Nothing

        Try
            ' New bytes are appended to any leftover partial frame, so a frame split across
            ' several receives is parsed once all of it has arrived.
            If _received Is Nothing Then
                _received = bData
            Else
                Dim oldLen As Integer = _received.Length
                ReDim Preserve _received(_received.Length + bData.Length - 1)
                Buffer.BlockCopy(bData, LBound(bData), _received, oldLen, bData.Length)
            End If

            ' Each pass decodes one frame from the buffer start: 2-byte big-endian destination
            ' length, destination text, 2-byte big-endian frame length, then one flag byte and
            ' frame length minus one data bytes. Example: 00 02 'L' '1' 00 03 05 AA BB gives dest
            ' "L1", frame length 3, flag 5, data AA BB, and 9 bytes consumed.
            Do
                lsMsg = New LSMessage

                nIndex = LBound(_received)

                ' A failed length check leaves the buffer as it is to wait for more bytes;
                ' ValidData drops it only once it is larger than one maximal frame.
                If _received.Length < nIndex + 2 Then
                    ValidData()
                    Exit Do
                End If

                nDestLen = _received(nIndex) * 256 Or _received(nIndex + 1)
                nIndex += 2

                If _received.Length < nIndex + CInt(nDestLen) + 2 Then
                    ValidData()
                    Exit Do
                End If

                lsMsg.dest = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(_received, nIndex, nDestLen)
                nIndex += nDestLen

                nFrameLen = _received(nIndex) * 256 Or _received(nIndex + 1)
                ' A zero frame length clears the whole buffer, including any bytes after it, and
                ' ends the pass.
                If nFrameLen = 0 Then
                    _received = Nothing
                    Exit Do
                End If

                If _received.Length < nIndex + 2 + nFrameLen Then
                    ValidData()
                    Exit Do
                End If

                ' The flag byte counts toward the frame length, so a frame length of 1 gives an
                ' empty data array.
                nDataLen = nFrameLen - 1
                nIndex += 2

                lsMsg.flag = _received(nIndex)
                nIndex += 1

                Dim data() As Byte

                ReDim data(nDataLen - 1)
                Buffer.BlockCopy(_received, nIndex, data, 0, nDataLen)
                nIndex += nDataLen

                lsMsg.data = data
                lsMsg.lUser = Me

                ' ProcessData runs on the receiving thread before the next frame is parsed, which
                ' keeps one client's frames in arrival order.
                ProcessData(lsMsg)
                ' Only flags 2, 3, 12 and 13 are considered. For an "L" destination the data
                ' starts with a 2-byte length and that many bytes, so 00 01 '7' xx puts the action
                ' byte at index 3; otherwise it is data(0). Action bytes 1, 52, 53, 58 and 60 are
                ' logged on a pool thread, so log writing does not hold up parsing.
                If modCommon.gCHATLOG Then
                    Select Case lsMsg.flag
                        Case 2, 3, 12, 13
                            If Left(lsMsg.dest, 1) = "L" Then
                                Dim index As Integer = 0
                                If data.Length >= 2 Then
                                    index += 2 + ((data(index) * 256) Or data(index + 1))
                                    If index < data.Length Then
                                        Select Case data(index)
                                            Case 1, 52, 53, 58, 60
                                                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf LogData, lsMsg)
                                        End Select
                                    End If
                                End If
                            ElseIf data.Length > 0 Then
                                Select Case data(0)
                                    Case 1, 52, 53, 58, 60
                                        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf LogData, lsMsg)
                                End Select

                            End If
                    End Select
                End If

                ' If the frame ended exactly at the buffer end the buffer is cleared; otherwise
                ' the rest is moved to a new array starting at 0, since every pass parses from the
                ' front.
                If nIndex = UBound(_received) + 1 Then
                    _received = Nothing
                    Exit Do
                Else
                    Dim tempReceived(UBound(_received) - nIndex) As Byte
                    Buffer.BlockCopy(_received, nIndex, tempReceived, 0, _received.Length - nIndex)
                    _received = tempReceived
                End If

            Loop

        Catch ex As Exception
            ' An exception in parsing or in ProcessData ends the pass; ValidData then applies its
            ' size limit to what is still buffered.
            ValidData()
        End Try


    End Sub

    ''' <summary>
    ''' Incomplete data is kept while it may still be one frame (2 + 65535 + 2 + 65535 bytes at
    ''' most). Beyond that it is logged and discarded. A Nothing buffer throws, and that is swallowed.
    ''' </summary>
    Private Sub ValidData()
        Try
            If _received.Length > 4 + 2 * CInt(UInt16.MaxValue) Then
                BELREDOR.OMCommon.AppendFile("LSUser.ValidData():" & _received.Length)
                _received = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ProcessData(ByVal m As LSMessage)
        LSActions.ProcessData(m.lUser, m.flag, m.dest, m.data)
    End Sub


    ''' <summary>
    ''' Writes chat log entries for one frame on a pool thread. It first finds the action byte and
    ''' text start and builds a relay key: dest "L3" with id "7" in the data gives "3_7", with the
    ''' action byte right after the id; dest "K9" gives "0_9"; any other dest keeps the action byte
    ''' at data(0) and text from index 1.
    ''' </summary>
    Private Sub LogData(ByVal m As LSMessage)
        Dim msg As String
        Dim actionFlag As UInt16
        Dim index As UInt16 = 1
        Dim length As UInt16 = 0
        Dim messageRelayId As String = ""
        Dim fromMessageRelayId As String = ""
        Dim relayNo As Integer


        actionFlag = m.data(0)
        ' Any exception, such as a failed lookup or data shorter than its length fields, is
        ' swallowed, so a bad frame only loses its log entry.
        Try
            Select Case Left(m.dest, 1)
                Case "L"
                    index = 0
                    length = m.data(index) * 256 Or m.data(index + 1)
                    index += 2
                    fromMessageRelayId = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(m.data, index, length)
                    index += length
                    actionFlag = m.data(index)
                    relayNo = Mid(m.dest, 2)
                    messageRelayId = relayNo & "_" & fromMessageRelayId
                    index += 1
                Case "K"
                    messageRelayId = "0_" & Mid(m.dest, 2)
            End Select

            Select Case actionFlag
                Case 1, 53, 60
                    ' The logged text is the part of the remaining bytes before the first "^".
                    msg = Split(BytesToString(m.data, index, m.data.Length - index), "^")(0)
                    Dim toUser As LSUser, rUser As RUser
                    ' A numeric dest is a local user id and the message is logged under both
                    ' sender and recipient; "L" and "K" dests give Val 0 and are logged for the
                    ' sender only, naming the relay user.
                    If Val(m.dest) > 0 Then
                        toUser = LSUserCollection.GetUser(Val(m.dest))
                        ChatLog(_userName & "@" & _hostName, _displayName, toUser.Display_Name, msg)
                        ChatLog(toUser.User_Name & "@" & toUser.Host_Name, _displayName, toUser.Display_Name, msg)
                    Else
                        rUser = LSUserCollection.GetRemoteUser(messageRelayId)
                        ChatLog(_userName & "@" & _hostName, _displayName, rUser.Display_Name, msg)
                    End If

                Case 52, 58
                    ' Here dest is a ";"-separated id list. With frame flag 2 or 3 recipients are
                    ' relay users: ids from the data for "L", the single relay key for "K", else
                    ' each listed id under relay 0. Other flags treat the ids as local users, each
                    ' getting their own entry.
                    Dim IDS() As String = Split(m.dest, ";")
                    Dim strDest As New System.Text.StringBuilder
                    Dim destUser As LSUser, rUser As RUser
                    msg = Split(BytesToString(m.data, index, m.data.Length - index), "^")(0)
                    If (m.flag = 2) Or (m.flag = 3) Then
                        If Left(m.dest, 1) = "L" Then
                            IDS = Split(fromMessageRelayId, ";")
                            For Each u As String In IDS
                                rUser = LSUserCollection.GetRemoteUser(relayNo & "_" & u)
                                strDest.Append(";" & rUser.Display_Name)
                            Next
                        ElseIf messageRelayId <> "" Then
                            rUser = LSUserCollection.GetRemoteUser(messageRelayId)
                            strDest.Append(";" & rUser.Display_Name)
                        Else
                            For Each u As String In IDS
                                rUser = LSUserCollection.GetRemoteUser("0_" & u)
                                strDest.Append(";" & rUser.Display_Name)
                            Next
                        End If
                    Else
                        For Each u As String In IDS
                            destUser = LSUserCollection.GetUser(Val(u))
                            strDest.Append(";" & destUser.Display_Name)
                            ChatLog(destUser.User_Name & "@" & destUser.Host_Name, _displayName, destUser.Display_Name, msg)
                        Next
                    End If
                    ' Each name was appended with a leading ";", so Substring(1) drops the first
                    ' one; the sender gets one entry naming all recipients.
                    ChatLog(_userName & "@" & _hostName, _displayName, strDest.ToString.Substring(1), msg)
            End Select
        Catch

        End Try


    End Sub

End Class

''' <summary>
''' Property holder for a user's identity, file state, filter settings and details, with no
''' behaviour of its own.
''' </summary>
Public Class RemoteUser
    Private mL_Id As Long
    Private mUser_Id As Long
    Private mUser_Name As String
    Private mEmail As String
    Private mDisplay_Name As String
    Private mGroup_Name As String
    Private mHost_Name As String

    Private mbolFile As Boolean = False
    Private mToUserSocket As Object
    Private mFiles As New Hashtable
    Private mFilterType As String
    Private mFilterUsers As String
    Private mDetails As String

    Public Property L_Id() As Long
        Get
            Return mL_Id
        End Get
        Set(ByVal value As Long)
            mL_Id = value
        End Set
    End Property

    Public Property User_Id() As Long
        Get
            Return mUser_Id
        End Get
        Set(ByVal value As Long)
            mUser_Id = value
        End Set
    End Property

    Public Property User_Name() As String
        Get
            Return mUser_Name
        End Get
        Set(ByVal value As String)
            mUser_Name = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return mEmail
        End Get
        Set(ByVal value As String)
            mEmail = value
        End Set
    End Property

    Public Property Host_Name() As String
        Get
            Return mHost_Name
        End Get
        Set(ByVal value As String)
            mHost_Name = value
        End Set
    End Property

    Public Property Display_Name() As String

        Get
            Return mDisplay_Name
        End Get

        Set(ByVal value As String)
            mDisplay_Name = value
        End Set

    End Property

    Public Property Group_Name() As String
        Get
            Return mGroup_Name
        End Get
        Set(ByVal value As String)
            mGroup_Name = value
        End Set

    End Property

    Public Property bolFile() As Boolean
        Get
            Return mbolFile
        End Get
        Set(ByVal value As Boolean)
            mbolFile = value
        End Set

    End Property

    Public Property Files() As Hashtable

        Get
            Return mFiles
        End Get

        Set(value As Hashtable)
            mFiles = value
        End Set
    End Property


    Public Property ToUserSocket() As Object

        Get
            Return mToUserSocket
        End Get
        Set(ByVal value As Object)
            mToUserSocket = value
        End Set

    End Property
    Public Property FilterType() As String

        Get
            Return mFilterType
        End Get

        Set(value As String)
            mFilterType = value
        End Set
    End Property

    Public Property FilterUsers() As String

        Get
            Return mFilterUsers
        End Get

        Set(value As String)
            mFilterUsers = value
        End Set
    End Property


    Public Property Details() As String

        Get
            Return mDetails
        End Get

        Set(value As String)
            mDetails = value
        End Set
    End Property

End Class
