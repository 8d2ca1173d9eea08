Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Files between users of one server, and files kept for users who are away.
''' </summary>
Public Class FileTransferTests
    ''' <summary>
    ''' The payload is 2500 characters from the fixed seed 7, so every run and every test sharing it
    ''' sends the same data. 2500 also splits into three frames of 1000, 1000 and 500.
    ''' </summary>
    Friend Shared ReadOnly Payload As String = RandomText(2500)

    ''' <summary>
    ''' ISO-8859-1 maps each byte 0 to 255 to one character, so the text passes through Client's
    ''' Latin1 encoding unchanged.
    ''' </summary>
    Private Shared Function RandomText(ByVal length As Integer) As String
        Dim b(length - 1) As Byte
        Call New Random(7).NextBytes(b)
        Return Encoding.GetEncoding("ISO-8859-1").GetString(b)
    End Function

    ''' <summary>
    ''' What the sender's client sends: the data in frames of [2-byte length][3-byte position][data].
    ''' </summary>
    Friend Shared Function Frames(ByVal data As String) As String
        ' Each chunk of up to 1000 characters gets a header: high and low length bytes, two zeros,
        ' then the position counted from 1. For 2500 characters the headers are (3,232,0,0,1),
        ' (3,232,0,0,2) and (1,244,0,0,3), since 1000 = 3*256+232 and 500 = 1*256+244.
        Dim sb As New StringBuilder
        For i As Integer = 0 To data.Length - 1 Step 1000
            Dim part As String = data.Substring(i, Math.Min(1000, data.Length - i))
            sb.Append(ChrW(part.Length \ 256) & ChrW(part.Length Mod 256) & ChrW(0) & ChrW(0) & ChrW(i \ 1000 + 1) & part)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reverses Frames by reading each length, skipping the 5 header characters and appending the
    ''' data. A short last frame gives only what arrived, and fewer than 5 characters left end the
    ''' loop.
    ''' </summary>
    Friend Shared Function Unframe(ByVal received As String) As String
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i + 5 <= received.Length
            Dim n As Integer = AscW(received(i)) * 256 + AscW(received(i + 1))
            sb.Append(received.Substring(i + 5, Math.Min(n, received.Length - i - 5)))
            i += 5 + n
        End While
        Return sb.ToString
    End Function

    ''' <summary>
    ''' a offers the file to dest (flag 14); each recipient accepts on its own connection (113),
    ''' then a is told to begin (38) and sends on its own connection (37).
    ''' </summary>
    Private Shared Sub SendFile(ByVal a As Client, ByVal dest As String, ByVal recipients() As Client, ByVal ids() As Integer)
        ' The dest list, such as "2,3" or "0", is followed by "|1|k1". Each recipient accepts with
        ' 113, naming the sender 1 and its own id 1_<id>.
        a.SendFrame(dest & "|1|k1", 14, ChrW(14) & "1_1^file.bin^" & Payload.Length & "^k1;")
        Dim accepted As New List(Of Client)
        For i As Integer = 0 To recipients.Length - 1
            Assert.Contains("file.bin", recipients(i).WaitFor("file.bin"))
            accepted.Add(New Client(ChrW(113) & "1|1_" & ids(i) & "|k1"))
        Next
        Assert.Contains(ChrW(38) & "k1;", a.WaitFor(ChrW(38) & "k1;"))
        ' The server does not answer an accept, so the last one is given time to be taken first.
        Threading.Thread.Sleep(300)
        ' The sender connection (37) waits for 114 before sending all frames.
        Using sender As New Client(ChrW(37) & "1|k1")
            sender.WaitFor(ChrW(114) & ";")
            sender.SendRaw(Frames(Payload))
            For Each r As Client In accepted
                Assert.True(r.WaitClosed())
                ' After WaitClosed has read to the end, WaitFor("") returns the buffer at once,
                ' because every string contains "".
                Assert.Equal(Payload, Unframe(r.WaitFor("")))
                r.Dispose()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FileToSeveralUsersArrivesAtEach()
        Using host As New ServerHost(), a As Client = Client.Login("a"), b As Client = Client.Login("b"), c As Client = Client.Login("c")
            SendFile(a, "2,3", {b, c}, {2, 3})
        End Using
    End Sub

    <Fact>
    Public Sub FileToAllUsersArrivesAtEach()
        Using host As New ServerHost(), a As Client = Client.Login("a"), b As Client = Client.Login("b"), c As Client = Client.Login("c")
            ' The dest "0" makes the offer go to every other user, here b and c.
            SendFile(a, "0", {b, c}, {2, 3})
        End Using
    End Sub

    <Fact>
    Public Sub CancelEndsTheTransfer()
        Using host As New ServerHost(), a As Client = Client.Login("a"), b As Client = Client.Login("b")
            a.SendFrame("2|1|k1", 14, ChrW(14) & "1_1^file.bin^" & Payload.Length & "^k1;")
            b.WaitFor("file.bin")
            Using recipient As New Client(ChrW(113) & "1|1_2|k1")
                a.WaitFor(ChrW(38) & "k1;")
                ' a's cancel (111) closes the recipient's connection, and a sender connecting
                ' afterwards for k1 is refused.
                a.SendFrame("", 5, ChrW(111) & "k1;")
                Assert.True(recipient.WaitClosed())
            End Using
            Using sender As New Client(ChrW(37) & "1|k1")
                Assert.Equal("Transfer failed!", sender.WaitFor("!"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SenderLeavingEarlyGivesTheTransferUp()
        Using host As New ServerHost(), a As Client = Client.Login("a"), b As Client = Client.Login("b")
            a.SendFrame("2|1|k1", 14, ChrW(14) & "1_1^file.bin^" & Payload.Length & "^k1;")
            b.WaitFor("file.bin")
            Using recipient As New Client(ChrW(113) & "1|1_2|k1")
                a.WaitFor(ChrW(38) & "k1;")
                Using sender As New Client(ChrW(37) & "1|k1")
                    sender.WaitFor(ChrW(114) & ";")
                    ' Only the first 1000 characters are sent before the sender's connection
                    ' closes. a is then told 95 and the recipient's connection closes.
                    sender.SendRaw(Frames(Payload.Substring(0, 1000)))
                End Using
                Assert.Contains(ChrW(95) & "k1;", a.WaitFor(ChrW(95) & "k1;"))
                Assert.True(recipient.WaitClosed())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' a uploads a file for b, who is away (flag 18, then 37); it is kept under OfflineMessages.
    ''' </summary>
    Friend Shared Function UploadOfflineFile(ByVal host As ServerHost, ByVal a As Client) As String
        a.SendFrame("b@pc", 18, ChrW(18) & "x^F@D@id7@D@doc.txt^" & Payload.Length & "^ok1")
        a.WaitFor(ChrW(38) & "ok1;")
        Using sender As New Client(ChrW(37) & "1|ok1", host.Host.Address)
            sender.WaitFor(ChrW(114) & ";")
            sender.SendRaw(Frames(Payload))
            ' The server closes the upload connection once it has the whole file.
            Assert.True(sender.WaitClosed())
        End Using
        Dim kept As String = Path.Combine(host.Folder, "OfflineMessages", "b@pc", "File", "Da@D@F@D@id7@D@doc.txt")
        ' The file is read back as ISO-8859-1 so it compares character for character with the
        ' payload.
        Assert.Equal(Payload, File.ReadAllText(kept, Encoding.GetEncoding("ISO-8859-1")))
        Return kept
    End Function

    <Fact>
    Public Sub OfflineFileReachesTheAddresseeAtTheNextLogin()
        Using host As New ServerHost(), a As Client = Client.Login("a")
            a.SendFrame("..\x", 18, ChrW(18) & "x^F@D@id8@D@doc.txt^10^ok2")
            Dim kept As String = UploadOfflineFile(host, a)
            Assert.False(Directory.Exists(Path.Combine(host.Folder, "x")))
            Using b As Client = Client.Login("b")
                Dim offer As String = b.WaitFor("id7;")
                ' The offer (36) carries the sender's display name, size and the id O1~1~20, which
                ' the download connection (113) then names.
                Assert.Contains(ChrW(36) & "1_Da^doc.txt^" & Payload.Length & "^O1~1~20^id7;", offer)
                Using download As New Client(ChrW(113) & "2|1_2|O1~1~20")
                    ' The second WaitFor returns at once with the whole buffer, because the last
                    ' 100 characters have already arrived.
                    download.WaitFor(Payload.Substring(2400))
                    Assert.Equal(Payload, Unframe(download.WaitFor(Payload.Substring(2400))))
                End Using
            End Using
            Assert.True(LinkServerTests.WaitUntil(Function() Not Directory.Exists(Path.Combine(host.Folder, "OfflineMessages", "b@pc"))))
        End Using
    End Sub

    <Fact>
    Public Sub CancelledOfflineFileIsGoneAndTheNextItemFollows()
        Using host As New ServerHost(), a As Client = Client.Login("a")
            Dim kept As String = UploadOfflineFile(host, a)
            a.SendFrame("b@pc", 17, ChrW(53) & "note^x^y^z^Da^5^6^7;")
            ' Two GetDirectoryName calls lead from the kept file to the b@pc folder. GetFiles does
            ' not look into the File subfolder, so a count of 1 means the note has been stored.
            Assert.True(LinkServerTests.WaitUntil(Function() Directory.GetFiles(Path.GetDirectoryName(Path.GetDirectoryName(kept))).Length = 1))
            Using b As Client = Client.Login("b")
                b.WaitFor("id7;")
                ' Declining the offer (124) drops the kept file, and the next kept item, the note,
                ' follows.
                b.SendFrame("", 5, ChrW(124) & "O1~1~20;")
                Assert.Contains(ChrW(53) & "note^", b.WaitFor("note"))
            End Using
            Assert.False(File.Exists(kept))
        End Using
    End Sub
End Class
