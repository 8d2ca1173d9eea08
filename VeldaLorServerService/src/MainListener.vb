' Starts the server process and keeps its network links alive. Start reads ls.cfg into global
' settings, opens a named pipe served on a background thread, chooses the listen address, and then
' either listens at once or first connects to the chat server. In the chat-server case,
' ChatServer_StatusChange drives what follows: it starts listening, runs a 60-second one-shot
' retry timer after failures and a 5-minute repeating timer while connected. The shared _LSStatus
' and _CSStatus strings are set along these paths and read by the pipe thread.
Imports BELREDOR.OMCommon
Imports BELREDOR.OMSockets
Imports System.Threading
Imports System.Timers


Friend Class MainListener
    Private Shared _anonyConnections As BELREDOR.OMSockets.AnonymousConnections
    ''' <summary>
    ''' Also the guard that makes LSListen act only once and tells EndListen whether there is
    ''' anything to shut down.
    ''' </summary>
    Private Shared _listener As Listener

    Private Shared _pipeThread As System.Threading.Thread
    Private Shared _hPipe As Integer
    Private Shared _sw As System.IO.StreamWriter
    Private Shared _csTimer As Timers.Timer
    Private Shared _csNoOperationTimer As Timers.Timer
    Private Shared _LSStatus As String = "", _CSStatus As String = ""
    ''' <summary>
    ''' Set when the retry timer fires; together with _csReConnFirstTime it picks the follow-up
    ''' after a successful connect.
    ''' </summary>
    Private Shared _csReConnect As Boolean
    Private Shared _csReConnFirstTime As Boolean = True

    Public Shared Sub Start()
        Try
            _anonyConnections = New BELREDOR.OMSockets.AnonymousConnections
            LSUserCollection.Init()
            ConfigOpt.Initialize(Environment.CurrentDirectory & "\ls.cfg")

            If Not System.IO.Directory.Exists(modCommon.gOFFLINEPATH & "\OfflineMessages") Then
                System.IO.Directory.CreateDirectory(modCommon.gOFFLINEPATH & "\OfflineMessages")
            End If
            ' The global path is extended in place, so a second Start would append the folder name
            ' again.
            modCommon.gOFFLINEPATH = modCommon.gOFFLINEPATH & "\OfflineMessages"

            modCommon.gPack = New BELREDOR.OMCommon.Packet("<PACKET_KEY_PLACEHOLDER>", "<PACKET_SECRET_PLACEHOLDER>")
            ' Standalone mode is on when Mode is "C" or missing, "C" being its default.
            gSTANDALONESERVER = ConfigOpt.GetOption("Mode", "C") = "C"
            Dim dwPipeMode As Integer
            Dim dwOpenMode As Integer
            Dim u8PipeName As String
            Dim connectionIP As String

            ' ====== Port for Internal Connect ==============
            Try
                dwPipeMode = 6
                dwOpenMode = &H80000003

                u8PipeName = "\\.\pipe\VeldaLorLS"
                ' The handle stays in _hPipe for PipeServer; an exception here is only printed and
                ' startup continues.
                _hPipe = CreateNamedPipe(u8PipeName, dwOpenMode, dwPipeMode, 10, 10000, 2000, 10000, System.IntPtr.Zero)

                _pipeThread = New System.Threading.Thread(AddressOf PipeServer)
                _pipeThread.Start()
            Catch ex As Exception
                System.Console.WriteLine(ex.Message)
            End Try
            modCommon.gLINKSERVERID = 1
            modCommon.gNETWORKADDR = String.Empty

            connectionIP = ConfigOpt.GetOption("IP", "")
            modCommon.gCOMPANYNAME = modSettingEnc.DecryptStr(ConfigOpt.GetOption("CompanyName", ""), "OM")
            modCommon.gOMREGID = modSettingEnc.DecryptStr(ConfigOpt.GetOption("OMRegID", ""), "OM")

            modCommon.gCHATLOG = CType(ConfigOpt.GetOption("ChatLog", "False"), Boolean)
            modCommon.gCHATLOGPATH = ConfigOpt.GetOption("ChatLogPath", "")
            ' With an empty or missing ChatLogPath logging is switched off, so LSUser queues no
            ' log work.
            If modCommon.gCHATLOGPATH = "" Or System.IO.Directory.Exists(modCommon.gCHATLOGPATH) = False Then
                modCommon.gCHATLOG = False
            End If

            Dim hostAddresses As System.Net.IPAddress()

            hostAddresses = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName)

            For Each ip As System.Net.IPAddress In hostAddresses
                If (ip.ToString <> "0.0.0.0" And ip.ToString <> "127.0.0.1") AndAlso (connectionIP.Length = 0 Or connectionIP = ip.ToString) Then
                    modCommon.gNETWORKADDR = ip.ToString()
                    Exit For
                End If
            Next

            If modCommon.gNETWORKADDR.Length = 0 Then modCommon.gNETWORKADDR = hostAddresses(0).ToString

            System.Console.WriteLine("Listen IP: " & modCommon.gNETWORKADDR)

            ' With IP set to ALL nothing matches, so the fallback address is printed, then
            ' replaced by ALL, which LSListen turns into IPAddress.Any.
            If UCase(connectionIP) = "ALL" Then
                modCommon.gNETWORKADDR = "ALL"
            End If

            ' At most 32 work items of the pool (offline messages, logs) run at once and the rest
            ' wait.
            System.Threading.ThreadPool.SetMinThreads(4, 4)
            System.Threading.ThreadPool.SetMaxThreads(32, 32)

            ' With CS=Y listening starts later, from ChatServer_StatusChange, once the connect
            ' succeeds or fails.
            If ConfigOpt.GetOption("CS", "") = "Y" Then
                modCommon.gCSLINK = True
                LSConfigure.Server = ConfigOpt.GetOption("CSServer", "")

                LSConfigure.LicenseKey = modSettingEnc.DecryptStr(ConfigOpt.GetOption("Access", ""), "OM")
                LSConfigure.EncryptType = ConfigOpt.GetOption("EncType", "")
                ' Type C decrypts a custom key from EncText and S uses a fixed key; other values
                ' leave CustomEncryptKey unchanged.
                If LSConfigure.EncryptType.Trim = "C" Then
                    LSConfigure.CustomEncryptKey = modSettingEnc.DecryptStr(ConfigOpt.GetOption("EncText", ""), "OM")
                ElseIf LSConfigure.EncryptType.Trim = "S" Then
                    LSConfigure.CustomEncryptKey = "<DEFAULT_ENCRYPT_KEY_PLACEHOLDER>"
                End If

                LSConfigure.UseProxy = ConfigOpt.GetOption("Proxy", "") = "Y"
                If LSConfigure.UseProxy Then
                    LSConfigure.ProxyServer = ConfigOpt.GetOption("ProxyServer", "")
                    ' A missing or non-numeric ProxyPort gives Val 0, replaced by 1180.
                    LSConfigure.ProxyPort = Val(ConfigOpt.GetOption("ProxyPort", "1180"))
                    If LSConfigure.ProxyPort = 0 Then LSConfigure.ProxyPort = 1180
                    LSConfigure.ProxyUname = ConfigOpt.GetOption("ProxyUser", "")
                    LSConfigure.ProxyPwd = modSettingEnc.DecryptStr(ConfigOpt.GetOption("ProxyPw", ""), "OM")
                End If

                modCommon.gCSCon = New CSConnection
                AddHandler modCommon.gCSCon.ChatServer_StatusChange, AddressOf ChatServer_StatusChange
                modCommon.gCSCon.Connect()
            Else
                LSListen()
            End If
        Catch ex As System.Exception
            AppendFile("*** Error in StartServer: " & ex.Message)
            Throw ex
        End Try
    End Sub

    Private Shared Sub LSListen()
        Try
            ' Later calls from further status events return here once a listener exists.
            If _listener IsNot Nothing Then
                Exit Sub
            End If

            _listener = New WinListener

            Dim ip As System.Net.IPAddress

            If modCommon.gNETWORKADDR <> "ALL" Then
                ip = System.Net.IPAddress.Parse(modCommon.gNETWORKADDR)
            Else
                ip = System.Net.IPAddress.Any
            End If

            _listener.StartListen(New System.Net.IPEndPoint(ip, Constants.LINK_SERVER_PORT), AddressOf LSActions.ProcessAnonymousData, Nothing, False)
            _LSStatus = "Running"
            BroadCastToUsers()
        Catch ex As System.Exception
            _LSStatus = "Error:" & ex.Message
            System.Console.WriteLine("Error:" & ex.Message)
            ' Once _listener is assigned, EndListen shuts down and ends the process, so a failed
            ' bind stops the server.
            EndListen()
        End Try
    End Sub

    ''' <summary>
    ''' Serves one pipe client at a time: the client sends a 4-byte Integer count and gets up to
    ''' that many bytes of "LSStatus&lt;D&gt;CSStatus", cut at 1023 characters;
    ''' "Running&lt;D&gt;Connected" is 19 bytes, so a request of 100 returns 19. A count of 0 ends
    ''' the loop and the thread.
    ''' </summary>
    Private Shared Sub PipeServer()
        Dim szBuf(10) As Byte
        Dim dwToRead As Integer
        Try

            Do
                ConnectNamedPipe(_hPipe, 0)
                Dim dwRead As Integer = 0
                szBuf = System.Text.Encoding.ASCII.GetBytes(Left((_LSStatus & "<D>" & _CSStatus), 1023))
                ReadFile(_hPipe, dwToRead, Len(dwToRead), dwRead, 0)

                If dwToRead > szBuf.Length Then dwToRead = szBuf.Length

                WriteFile(_hPipe, szBuf(0), dwToRead, dwRead, 0)
                FlushFileBuffers(_hPipe)
                DisconnectNamedPipe(_hPipe)
            Loop Until dwToRead = 0
        Catch ex As Exception
            AppendFile("*** Error in PipeServer: " & ex.Message)
        End Try

    End Sub

    Private Shared Sub ChatServer_StatusChange(ByVal s As CSConnection.CS_Status, ByVal details As String)
        Select Case s
            Case CSConnection.CS_Status.CONNECTING
                _CSStatus = "Connecting"
            Case CSConnection.CS_Status.CONNECTED
                _CSStatus = "Validating"
            Case CSConnection.CS_Status.SUCCESS
                _CSStatus = "Connected"
                CSNoOperationTimerStart()
                If _csTimer IsNot Nothing Then
                    _csTimer.Stop()
                    _csTimer.Enabled = False
                End If
                LSListen()
                ' The first success ever does neither; a timer retry that succeeds before any
                ' earlier success resends users on a pool thread; one after an earlier success
                ' sends code 125 to group 0.
                If _csReConnect = True And _csReConnFirstTime = True Then
                    _csReConnect = False
                    ThreadPool.QueueUserWorkItem(Sub() LSActions.ReSendUserstoAll())
                ElseIf _csReConnect = True And _csReConnFirstTime = False Then
                    LSActions.SendGroupMsg(0, StringToBytes(Convert.ToChar(125) & ";"))
                End If
                _csReConnFirstTime = False

            Case CSConnection.CS_Status.AUTHENTICATION_FAILED
                _CSStatus = details
                ' An authentication failure starts listening but no retry timer.
                LSListen()

            Case CSConnection.CS_Status.CONNECTION_FAILED
                _CSStatus = "Err: Unable to Connect"
                CSStopNoOperationTimer()

                LSListen()
                CSTimerStart()

            Case CSConnection.CS_Status.DISCONNECTED
                ' When _CSStatus contains "Err", as after a connection failure that already
                ' started the retry timer, a disconnect changes nothing.
                If InStr(_CSStatus, "Err") = 0 Then
                    _CSStatus = "Disconnected"
                    CSStopNoOperationTimer()
                    CSTimerStart()
                End If

        End Select
        Console.WriteLine("Chat Server Status:" & _CSStatus)
    End Sub

    ''' <summary>
    ''' Each call makes a new one-shot 60-second timer; _csTimer holds the latest.
    ''' </summary>
    Private Shared Sub CSTimerStart()
        _csTimer = New Timers.Timer()
        _csTimer.Enabled = True
        _csTimer.AutoReset = False
        _csTimer.Interval = 60 * 1000
        AddHandler _csTimer.Elapsed, AddressOf CSTimerElapsed

    End Sub

    Private Shared Sub CSTimerElapsed()
        Try
            _csReConnect = True
            _csTimer.Stop()
            _csTimer.Enabled = False
            ' The result returns through ChatServer_StatusChange; an exception from Connect is
            ' swallowed.
            gCSCon.Connect()
        Catch
        End Try

    End Sub

    Private Shared Sub CSStopNoOperationTimer()
        If _csNoOperationTimer IsNot Nothing Then
            _csNoOperationTimer.Stop()
            _csNoOperationTimer.Enabled = False
            System.Console.WriteLine("No Operation Stopped: " & Now())
        End If
    End Sub

    ''' <summary>
    ''' Repeats every 300000 ms, sending code 5 with character 121 to the chat server; started on
    ''' each successful connect and stopped on failure or disconnect.
    ''' </summary>
    Private Shared Sub CSNoOperationTimerStart()
        _csNoOperationTimer = New Timers.Timer()
        _csNoOperationTimer.Enabled = True
        _csNoOperationTimer.AutoReset = True
        _csNoOperationTimer.Interval = 5 * 60 * 1000
        System.Console.WriteLine("No Operation Start: " & Now())
        AddHandler _csNoOperationTimer.Elapsed, AddressOf CSNoOperationTimerElapsed
    End Sub

    Private Shared Sub CSNoOperationTimerElapsed()
        Try
            System.Console.WriteLine("No Operation: " & Now)
            gCSCon.SendToCS(5, "", Convert.ToChar(121))
        Catch
        End Try
    End Sub

    Public Shared Sub EndListen()
        ' Each shutdown step runs even if an earlier one fails, ending with exit code 0.
        On Error Resume Next
        If _listener Is Nothing Then Exit Sub

        _listener.EndListen()

        If gCSCon IsNot Nothing Then
            gCSCon.CloseConnection()
        End If

        BELREDOR.OMSockets.AnonymousConnections.Dispose()

        _listener = Nothing
        _anonyConnections = Nothing

        LSUserCollection.Dispose()
        _pipeThread.Abort()
        Environment.Exit(0)

    End Sub

    Private Shared Sub BroadCastToUsers()
        Try
            Dim msg() As Byte = StringToBytes(Convert.ToChar(18))

            Using udpClient As System.Net.Sockets.UdpClient = New System.Net.Sockets.UdpClient()
                udpClient.Send(msg, msg.Length, ConfigOpt.GetOption("BroadcastIP", "255.255.255.255"), 14110)
            End Using

        Catch ex As Exception
            System.Console.WriteLine("***Error in BroadCastLSConnect:" & ex.Message)
        End Try
    End Sub
End Class
