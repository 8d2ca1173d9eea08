Imports System.Diagnostics
Imports BELREDOR.OMCommon
Imports Xunit

''' <summary>
''' The link to the chat server (its stand-in), and users of other link servers.
''' </summary>
Public Class ChatServerLinkTests
    Private Shared Function LinkTo(ByVal server As String, ByVal key As String) As String()
        Return {"CS=Y", "CSServer=" & server & ":" & ChatServerHost.Port, "Access=" & modSettingEnc.EncryptStr(key, "OM")}
    End Function

    Private Shared Function WaitForStatus(ByVal status As String, Optional ByVal seconds As Integer = 10) As String
        Dim deadline As Date = Now.AddSeconds(seconds)
        Dim s As String = ServerHost.Status()
        While s <> status AndAlso Now < deadline
            Threading.Thread.Sleep(200)
            s = ServerHost.Status()
        End While
        Return s
    End Function

    <Fact>
    Public Sub ConnectsToTheChatServerAndReportsEachStep()
        Using cs As New ChatServerHost("key1"), host As New ServerHost(LinkTo("127.0.0.1", "key1"))
            Assert.Equal("Running<D>Connected", WaitForStatus("Running<D>Connected"))
            Dim out As String = host.Output
            ' The full output is passed as the message, so a failing order check shows every
            ' status line the server wrote.
            Assert.True(out.IndexOf("Status:Connecting") < out.IndexOf("Status:Validating") AndAlso out.IndexOf("Status:Validating") < out.IndexOf("Status:Connected"), out)
        End Using
    End Sub

    <Fact>
    Public Sub WrongKeyIsRefusedAndLocalUsersAreServed()
        Using cs As New ChatServerHost("key1"), host As New ServerHost(LinkTo("127.0.0.1", "other"))
            ' Authentication fails, yet the server keeps running and a local login still gets its
            ' list (15) starting with its own id 1_1.
            Assert.Equal("Running<D>Err: Authentication Failed", WaitForStatus("Running<D>Err: Authentication Failed"))
            Using a As Client = Client.Login("a")
                Assert.StartsWith(ChrW(15) & "1_1^", a.WaitFor(ChrW(163)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WithoutChatServerItListensAndRetriesAfterAMinute()
        Using host As New ServerHost(LinkTo("127.0.0.1", "key1")), a As Client = Client.Login("a")
            ' No chat server exists yet, and a still logs in locally.
            Assert.Equal("Running<D>Err: Unable to Connect", WaitForStatus("Running<D>Err: Unable to Connect"))
            Using cs As New ChatServerHost("key1")
                Assert.Equal("Running<D>Connected", WaitForStatus("Running<D>Connected", 75))
                ' Once the link is up, the already logged in user a receives this notice carrying
                ' its own id.
                Assert.Contains(ChrW(4) & "1_1;", a.WaitFor(ChrW(4) & "1_1;"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ConnectsThroughASocks5Proxy()
        Dim proxy As Process = Process.Start(New ProcessStartInfo("microsocks", "-i 127.0.0.1 -p 11080 -u vl -P secret") With {.UseShellExecute = False})
        Try
            Dim cfg() As String = LinkTo("localhost", "key1").Concat({"Proxy=Y", "ProxyServer=127.0.0.1", "ProxyPort=11080", "ProxyUser=vl", "ProxyPw=" & modSettingEnc.EncryptStr("secret", "OM")}).ToArray
            Using cs As New ChatServerHost("key1"), host As New ServerHost(cfg)
                Assert.Equal("Running<D>Connected", WaitForStatus("Running<D>Connected"))
            End Using
        Finally
            proxy.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ALateServerGetsTheUsersAndRelayedDataIsEncrypted()
        Using hosts As New TestHosts, cs As New ChatServerHost("key1", "S")
            Dim h1 As TestHost = hosts.Hosts(0), h2 As TestHost = hosts.Hosts(1)
            Using ls1 As New ServerHost(h1, LinkTo(h1.Gateway, "key1")), a As Client = Client.Login("a", "pc", h1.Address)
                Assert.True(LinkServerTests.WaitUntil(Function() ls1.Output.Contains("Status:Connected")))
                Assert.Contains("^StandIn^S^", a.WaitFor(ChrW(163)))
                ' ls2 comes later: it hears of ls1 (133) and ls1 of it (134), and ls1 sends its users (132).
                Using ls2 As New ServerHost(h2, LinkTo(h2.Gateway, "key1"))
                    Assert.True(LinkServerTests.WaitUntil(Function() ls2.Output.Contains("Status:Connected")))
                    Threading.Thread.Sleep(500)
                    ' b, at ls2, finds a from ls1 in its list (13) with id 1_1, and a sees b as
                    ' 2_1. The id prefix tells the two servers apart.
                    Using b As Client = Client.Login("b", "pc", h2.Address)
                        Assert.Contains(ChrW(13) & "pc^x^a^Da^grp^online^a^b^c^d^e^f^1_1" & vbLf, b.WaitFor(ChrW(163)))
                        Assert.Contains("^b^Db^grp^online^a^b^c^d^e^f^2_1;", a.WaitFor("2_1;"))
                        a.SendFrame("", 1, ChrW(1) & "to everyone^x")
                        Assert.Contains(ChrW(1) & "to everyone^x", b.WaitFor("to everyone"))
                        ' Both a message to everyone (flag 1) and one addressed as "L2" reach b on
                        ' the other server through the chat server.
                        a.SendFrame("L2", 2, ChrW(0) & ChrW(1) & "1" & ChrW(1) & "to b^x")
                        Assert.Contains(ChrW(1) & "to b^x", b.WaitFor("to b^x"))
                    End Using
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UsersOfTwoLinkServersMeetTalkAndLeave()
        Using hosts As New TestHosts, cs As New ChatServerHost("key1")
            Dim h1 As TestHost = hosts.Hosts(0), h2 As TestHost = hosts.Hosts(1)
            Dim logs As String = IO.Path.Combine(IO.Path.GetTempPath(), "vl-logs-" & Guid.NewGuid.ToString("N"))
            IO.Directory.CreateDirectory(logs)
            Using ls1 As New ServerHost(h1, LinkTo(h1.Gateway, "key1").Concat({"ChatLog=True", "ChatLogPath=" & logs}).ToArray)
                Assert.True(LinkServerTests.WaitUntil(Function() ls1.Output.Contains("Status:Connected")))
                Using ls2 As New ServerHost(h2, LinkTo(h2.Gateway, "key1"))
                    Assert.True(LinkServerTests.WaitUntil(Function() ls2.Output.Contains("Status:Connected")))
                    Using a As Client = Client.Login("a", "pc", h1.Address), b As Client = Client.Login("b", "pc", h2.Address)
                        ' a hears of b's arrival as 61, carrying all 12 of b's login fields and
                        ' b's id at ls2.
                        Assert.Contains(ChrW(61) & "pc^x^b^Db^grp^online^a^b^c^d^e^f^2_1;", a.WaitFor("2_1;"))
                        ' b hears of a in its list (13) or, when a's login comes later, by itself (61).
                        Assert.Contains("pc^x^a^Da^grp^online^a^b^c^d^e^f^1_1", b.WaitFor("f^1_1"))

                        a.SendFrame("", 6, ChrW(6) & "1_1^busy;")
                        Assert.Contains(ChrW(7) & "1_1^busy;", b.WaitFor("busy"))
                        a.SendFrame("", 6, ChrW(8) & "1_1^Alice;")
                        Assert.Contains(ChrW(9) & "1_1^Alice;", b.WaitFor("Alice"))
                        a.SendFrame("", 1, ChrW(1) & "to everyone^x")
                        Assert.Contains(ChrW(1) & "to everyone^x", b.WaitFor("to everyone"))
                        a.SendFrame("L2", 2, ChrW(0) & ChrW(1) & "1" & ChrW(1) & "to b^x")
                        Assert.Contains(ChrW(1) & "to b^x", b.WaitFor("to b^x"))
                        ' What comes from the chat server is handled in its order.
                        Dim many As IEnumerable(Of Integer) = Enumerable.Range(10, 40)
                        ' Forty frames go in one write. Contains on the concatenation requires b
                        ' to get n10 to n49 back to back, in the order sent.
                        a.SendRaw(String.Concat(many.Select(Function(i) Client.Frame("L2", 2, ChrW(0) & ChrW(1) & "1" & ChrW(1) & "n" & i & "^x"))))
                        Assert.Contains(String.Concat(many.Select(Function(i) ChrW(1) & "n" & i & "^x")), b.WaitFor("n49^x"))

                        ' c is logged in nowhere when a writes. The message is kept and reaches c
                        ' when c logs in at ls2, a different server from a's.
                        a.SendFrame("c@pc", 17, ChrW(53) & "for c^x^y^z^Da^5^6^7;")
                        Threading.Thread.Sleep(500)
                        Using c As Client = Client.Login("c", "pc", h2.Address)
                            Assert.Contains(ChrW(53) & "for c^", c.WaitFor("for c"))
                        End Using

                        ' a's log holds what a sent to b, so the answer offers it as a file.
                        b.SendFrame("", 15, "1_1^T^fk9;")
                        ' On one server the answer to a view request is 118 (ChatLogTests); for a
                        ' log held at ls1 the answer is 39.
                        Assert.Contains(ChrW(39) & "1_1^admin.csv^", b.WaitFor("^T;"))
                    End Using
                    ' The servers take both logouts before the same users come again.
                    Threading.Thread.Sleep(500)
                    Using b As Client = Client.Login("b", "pc", h2.Address), a As Client = Client.Login("a", "pc", h1.Address)
                        b.WaitFor("^1_1;")
                        a.Dispose()
                        ' a's logout reaches b at the other server as 82 with a's id.
                        Assert.Contains(ChrW(82) & "1_1;", b.WaitFor(ChrW(82) & "1_1;"))
                        ls1.StopService()
                        ' Stopping ls1 reaches b as 19 followed by "1", which matches the prefix
                        ' of ls1's user ids.
                        Assert.Contains(ChrW(19) & "1;", b.WaitFor(ChrW(19) & "1;"))
                    End Using
                End Using
            End Using
        End Using
    End Sub
End Class
