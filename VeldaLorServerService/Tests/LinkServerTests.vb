Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Start and stop, the status pipe, login, messages, presence and offline messages, each against the
''' running server with scripted clients.
''' </summary>
Public Class LinkServerTests

    ''' <summary>
    ''' Polls every 50 ms for up to 5 s. The condition is evaluated once more after the loop, so one
    ''' that turns true right at the deadline still counts.
    ''' </summary>
    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(5)
        While Not condition() AndAlso Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Return condition()
    End Function

    <Fact>
    Public Sub StartsListensAnnouncesAndStops()
        ' Binding UDP 14110 before the host starts means its announcement cannot be missed.
        ' Receive throws after 15 s if nothing comes.
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 14110))
            udp.Client.ReceiveTimeout = 15000
            Dim host As New ServerHost()
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Assert.Equal(New Byte() {18}, udp.Receive(remote))
                Assert.True(Directory.Exists(Path.Combine(host.Folder, "OfflineMessages")))
                Assert.True(host.StopService())
                ' After StopService, connecting to 14221, the port Client uses, must fail with
                ' SocketException.
                Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", 14221).Close())
            Finally
                ' Dispose sits in Finally rather than Using, because the host is stopped inside
                ' the Try.
                host.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StatusPipeAnswersTheServerStatus()
        Using host As New ServerHost()
            ' With no chat server link, nothing follows the "<D>" separator.
            Assert.Equal("Running<D>", ServerHost.Status())
        End Using
    End Sub

    <Fact>
    Public Sub LoginListsUsersAndLogoutTellsTheOthers()
        Using host As New ServerHost(), a As Client = Client.Login("alice")
            Dim reply As String = a.WaitFor(ChrW(163))
            ' The first user's reply (15) starts with its own id 1_1.
            Assert.StartsWith(ChrW(15) & "1_1^1^0^0^;", reply)
            Using b As Client = Client.Login("bob")
                ' bob's list (12) holds alice's 12 login fields and id, each entry ending in vbLf
                ' and the list ending in ";". alice hears of bob (2) as 1_2, and of bob's logout
                ' as 3.
                Assert.Contains(ChrW(12) & "pc^x^alice^Dalice^grp^online^a^b^c^d^e^f^1_1" & vbLf & ";", b.WaitFor(ChrW(163)))
                Assert.Contains(ChrW(2) & "pc^x^bob^Dbob^grp^online^a^b^c^d^e^f^1_2;", a.WaitFor(ChrW(2)))
            End Using
            Assert.Contains(ChrW(3) & "1_2;", a.WaitFor(ChrW(3)))
        End Using
    End Sub

    <Fact>
    Public Sub SecondLoginOfTheSameUserPushesTheFirstOut()
        Using host As New ServerHost(), first As Client = Client.Login("alice"), second As Client = Client.Login("alice")
            ' The first alice gets 3 with "S" and is disconnected. The second alice's login reply
            ' has no list (12) at all.
            Assert.Contains(ChrW(3) & "S;", first.WaitFor("S;"))
            Assert.True(first.WaitClosed())
            Assert.DoesNotContain(CStr(ChrW(12)), second.ReadAll())
        End Using
    End Sub

    <Fact>
    Public Sub MessagesReachExactlyTheirAddressees()
        Using host As New ServerHost(), a As Client = Client.Login("a"), b As Client = Client.Login("b"), c As Client = Client.Login("c")
            ' ReadAll and Clear drop the login traffic, so later checks see only these messages.
            a.ReadAll() : b.ReadAll() : c.Clear()
            b.Clear()
            a.SendFrame("", 1, ChrW(1) & "to all^x")
            Assert.Contains("to all", b.WaitFor("to all"))
            Assert.Contains("to all", c.WaitFor("to all"))
            a.SendFrame("2", 12, ChrW(1) & "to b^x")
            a.SendFrame("2;3", 13, ChrW(52) & "to b and c^x")
            Assert.Contains("to b and c", c.WaitFor("to b and c"))
            Assert.Contains("to b^x", b.WaitFor("to b^x"))
            ' ReadAll gives c half a second in which anything meant only for b would have shown
            ' up.
            Assert.DoesNotContain("to b^x", c.ReadAll())
            Assert.DoesNotContain("to", a.ReadAll().Replace(ChrW(2), ""))
        End Using
    End Sub

    <Fact>
    Public Sub AFrameSplitAcrossReadsIsJoinedAndTwoInOneAreBothTaken()
        Using host As New ServerHost(), a As Client = Client.Login("a"), b As Client = Client.Login("b")
            ' A hand-built frame: dest length 0,1, dest "2", then frame length 0,9, which is flag
            ' 12 plus the 8 characters of ChrW(1) & "split^x". This write stops after "sp"; the
            ' rest comes 300 ms later together with two whole frames of length 7.
            a.SendRaw(ChrW(0) & ChrW(1) & "2" & ChrW(0) & ChrW(9) & ChrW(12) & ChrW(1) & "sp")
            Threading.Thread.Sleep(300)
            a.SendRaw("lit^x" & ChrW(0) & ChrW(1) & "2" & ChrW(0) & ChrW(7) & ChrW(12) & ChrW(1) & "one^x" & ChrW(0) & ChrW(1) & "2" & ChrW(0) & ChrW(7) & ChrW(12) & ChrW(1) & "two^x")
            Assert.Contains(ChrW(1) & "split^x", b.WaitFor("split^x"))
            Assert.Contains(ChrW(1) & "one^x", b.WaitFor("one^x"))
            Assert.Contains(ChrW(1) & "two^x", b.WaitFor("two^x"))
            ' Many frames in one read keep their order, and a frame over 2 KB may come in two reads.
            Dim many As IEnumerable(Of Integer) = Enumerable.Range(10, 40)
            a.SendRaw(String.Concat(many.Select(Function(i) Client.Frame("2", 12, ChrW(1) & "n" & i & "^x"))))
            Assert.Contains(String.Concat(many.Select(Function(i) ChrW(1) & "n" & i & "^x")), b.WaitFor("n49^x"))
            ' The data is 3003 characters, so the frame length is 3004 (11*256+188). Splitting at
            ' 2500 cuts the data in the middle.
            Dim big As String = Client.Frame("2", 12, ChrW(1) & New String("b"c, 3000) & "^x")
            a.SendRaw(big.Substring(0, 2500))
            Threading.Thread.Sleep(300)
            a.SendRaw(big.Substring(2500))
            Assert.Contains(ChrW(1) & New String("b"c, 3000) & "^x", b.WaitFor("b^x"))
        End Using
    End Sub

    <Fact>
    Public Sub PresenceChangesAreStoredAndPassedOn()
        Using host As New ServerHost(), a As Client = Client.Login("a"), b As Client = Client.Login("b")
            a.SendFrame("", 6, ChrW(6) & "1_1^busy;")
            ' On one server, 6 is passed on unchanged.
            Assert.Contains(ChrW(6) & "1_1^busy;", b.WaitFor("busy"))
            a.SendFrame("", 6, ChrW(8) & "1_1^Alice Smith;")
            a.SendFrame("", 6, ChrW(54) & "1_1^Sales;")
            a.SendFrame("", 6, ChrW(10) & "1_1^at lunch;")
            b.WaitFor("at lunch")
            Using c As Client = Client.Login("c")
                ' c's login list shows the stored changes: display name from 8, group from 54,
                ' status from 6 and the text from 10 in place of field a.
                Assert.Contains("pc^x^a^Alice Smith^Sales^busy^at lunch^b^c^d^e^f^1_1" & vbLf, c.WaitFor(ChrW(163)))
            End Using
            b.Clear()
            b.SendFrame("", 5, ChrW(4) & ";")
            ' Asking again with 4 brings back the same stored entry as 5.
            Assert.Contains(ChrW(5) & "pc^x^a^Alice Smith^Sales^busy^at lunch^b^c^d^e^f^1_1" & vbLf, b.WaitFor("at lunch"))
        End Using
    End Sub

    <Fact>
    Public Sub OfflineMessagesAreDeliveredNowOrAtTheNextLogin()
        Using host As New ServerHost(), a As Client = Client.Login("a")
            Using b As Client = Client.Login("b")
                a.SendFrame("b@pc", 17, ChrW(53) & "now^x^y^z^Da^5^6^7;")
                Assert.Contains(ChrW(53) & "now^", b.WaitFor("now"))
            End Using
            ' Waiting for b's logout (3) ensures the next messages find b away.
            a.WaitFor(ChrW(3) & "1_2;")
            ' The others hear of b's leaving just before the server drops b from its users.
            Threading.Thread.Sleep(300)
            a.SendFrame("..\x@pc", 17, ChrW(53) & "astray^x^y^z^Da^5^6^7;")
            a.SendFrame("b@pc", 17, ChrW(53) & "later^x^y^z^Da^5^6^7;")
            Dim kept As String = Path.Combine(host.Folder, "OfflineMessages", "b@pc")
            ' Exactly one kept file is expected, the "later" message.
            Assert.True(WaitUntil(Function() Directory.Exists(kept) AndAlso Directory.GetFiles(kept).Length = 1))
            Using b As Client = Client.Login("b")
                Assert.Contains(ChrW(53) & "later^", b.WaitFor("later"))
            End Using
            ' The b@pc folder is removed once its messages have been delivered.
            Assert.True(WaitUntil(Function() Not Directory.Exists(kept)))
            Assert.False(Directory.Exists(Path.Combine(host.Folder, "x@pc")))
        End Using
    End Sub
End Class
