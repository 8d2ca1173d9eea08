Imports System.IO
Imports BELREDOR.OMCommon
Imports Xunit

''' <summary>
''' Files between users of two link servers, through the chat server's stand-in.
''' </summary>
Public Class ChatServerFileTests
    Private Shared ReadOnly Payload As String = FileTransferTests.Payload

    ''' <summary>
    ''' Two linked servers, ls1 (chat logs on) and ls2, with a logged in at ls1 and b at ls2; the
    ''' chat server's encryption, when given, is used for the data they relay.
    ''' </summary>
    Private Shared Sub WithTwoServers(ByVal job As Action(Of ServerHost, ServerHost, Client, Client), Optional ByVal encryption As String = "")
        Using hosts As New TestHosts, cs As New ChatServerHost("key1", encryption)
            Dim logs As String = Path.Combine(Path.GetTempPath(), "vl-logs-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(logs)
            Dim servers As New List(Of ServerHost)
            Try
                For Each h As TestHost In hosts.Hosts
                    servers.Add(New ServerHost(h, "CS=Y", "CSServer=" & h.Gateway & ":" & ChatServerHost.Port, "Access=" & modSettingEnc.EncryptStr("key1", "OM"), "ChatLog=True", "ChatLogPath=" & logs))
                    Dim last As ServerHost = servers.Last
                    Assert.True(LinkServerTests.WaitUntil(Function() last.Output.Contains("Status:Connected")))
                Next
                Using a As Client = Client.Login("a", "pc", servers(0).Host.Address), b As Client = Client.Login("b", "pc", servers(1).Host.Address)
                    a.WaitFor("2_1;")
                    job(servers(0), servers(1), a, b)
                End Using
            Finally
                servers.ForEach(Sub(s) s.Dispose())
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' a sends b a file, which b accepts and receives whole.
    ''' </summary>
    Private Shared Sub FileArrives(ByVal ls1 As ServerHost, ByVal ls2 As ServerHost, ByVal a As Client, ByVal b As Client)
        a.SendFrame("_2_1|1|fk1", 8, ChrW(14) & "1_1^file.bin^" & Payload.Length & "^fk1;")
        Assert.Contains(ChrW(14) & "1_1^file.bin^", b.WaitFor("fk1;"))
        Using recipient As New Client(ChrW(38) & "x|2_1|fk1", ls2.Host.Address)
            a.WaitFor(ChrW(38) & "fk1;")
            Using sender As New Client(ChrW(36) & "1|fk1", ls1.Host.Address)
                Threading.Thread.Sleep(300)
                sender.SendRaw(FileTransferTests.Frames(Payload))
                Assert.True(recipient.WaitClosed())
                Assert.Equal(Payload, FileTransferTests.Unframe(recipient.WaitFor("")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FileToAUserOfAnotherServerArrives()
        WithTwoServers(AddressOf FileArrives)
    End Sub

    <Fact>
    Public Sub SendersCancelCleansUpBothServers()
        WithTwoServers(Sub(ls1, ls2, a, b)
                           ' The first id listed (9) is no user of ls2: b still gets the request.
                           a.SendFrame("_2_9,1|1|fk1", 8, ChrW(14) & "1_1^file.bin^" & Payload.Length & "^fk1;")
                           Assert.Contains("file.bin", b.WaitFor("fk1;"))
                           Using recipient As New Client(ChrW(38) & "x|2_1|fk1", ls2.Host.Address)
                               a.WaitFor(ChrW(38) & "fk1;")
                               a.SendFrame("", 5, ChrW(110) & "fk1;")
                               Assert.True(recipient.WaitClosed())
                           End Using
                           Using sender As New Client(ChrW(36) & "1|fk1", ls1.Host.Address)
                               Assert.Equal("Transfer failed!", sender.WaitFor("!"))
                           End Using
                       End Sub)
    End Sub

    ''' <summary>
    ''' b leaves, a keeps a file for b at ls1, and b comes back at ls2: the file is offered there.
    ''' </summary>
    Private Shared Function OfflineFileOffered(ByVal ls1 As ServerHost, ByVal ls2 As ServerHost, ByVal a As Client, ByVal b As Client, ByRef kept As String) As Client
        b.Dispose()
        a.WaitFor(ChrW(82) & "2_1;")
        kept = FileTransferTests.UploadOfflineFile(ls1, a)
        Dim b2 As Client = Client.Login("b", "pc", ls2.Host.Address)
        Assert.Contains(ChrW(36) & "1_Da^doc.txt^" & Payload.Length & "^O1~2~10^id7;", b2.WaitFor("id7;"))
        Return b2
    End Function

    <Fact>
    Public Sub OfflineFileForARemoteUserIsSentWhenTheUserComes()
        WithTwoServers(Sub(ls1, ls2, a, b)
                           Dim kept As String = Nothing
                           Using b2 As Client = OfflineFileOffered(ls1, ls2, a, b, kept)
                               Using download As New Client(ChrW(38) & "x|2_1|O1~2~10", ls2.Host.Address)
                                   Assert.Equal(Payload, FileTransferTests.Unframe(download.WaitFor(Payload.Substring(2400))))
                               End Using
                           End Using
                           Assert.True(LinkServerTests.WaitUntil(Function() Not File.Exists(kept)))
                       End Sub)
    End Sub

    <Fact>
    Public Sub CancelledOfflineFileForARemoteUserIsDropped()
        WithTwoServers(Sub(ls1, ls2, a, b)
                           Dim kept As String = Nothing
                           Using b2 As Client = OfflineFileOffered(ls1, ls2, a, b, kept)
                               b2.SendFrame("L1", 5, ChrW(124) & "O1~2~10|2_1;")
                               Assert.True(LinkServerTests.WaitUntil(Function() Not File.Exists(kept)))
                           End Using
                       End Sub)
    End Sub

    ''' <summary>
    ''' a writes to b, so a's log holds a line; b views a's log and downloads it.
    ''' </summary>
    Private Shared Sub RemoteLogIsDownloaded(ByVal ls1 As ServerHost, ByVal ls2 As ServerHost, ByVal a As Client, ByVal b As Client)
        a.SendFrame("L2", 2, ChrW(0) & ChrW(1) & "1" & ChrW(1) & "logged line^x")
        b.WaitFor("logged line")
        Threading.Thread.Sleep(300)
        b.SendFrame("", 15, "1_1^T^fk9;")
        Assert.Contains(ChrW(39) & "1_1^admin.csv^", b.WaitFor("^T;"))
        Using download As New Client(ChrW(38) & "x|2_1|fk9", ls2.Host.Address)
            Assert.Contains("""logged line""", download.WaitFor("logged line"""))
        End Using
    End Sub

    <Fact>
    Public Sub RemoteLogIsViewedAndDownloaded()
        WithTwoServers(AddressOf RemoteLogIsDownloaded)
    End Sub

    ''' <summary>
    ''' With the chat server's custom key: a file and a log cross, and a later event (82) still
    ''' comes through.
    ''' </summary>
    <Fact>
    Public Sub WithACustomKeyFilesAndLogsCrossAndLaterEventsArrive()
        WithTwoServers(Sub(ls1, ls2, a, b)
                           FileArrives(ls1, ls2, a, b)
                           RemoteLogIsDownloaded(ls1, ls2, a, b)
                           b.Dispose()
                           Assert.Contains(ChrW(82) & "2_1;", a.WaitFor(ChrW(82) & "2_1;"))
                       End Sub, "X_custom")
    End Sub
End Class
