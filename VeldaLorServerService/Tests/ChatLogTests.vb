Imports System.IO
Imports Xunit

''' <summary>
''' Chat logs written as CSV under ChatLogPath\yyyyMMdd, viewed, downloaded and cleared.
''' </summary>
Public Class ChatLogTests
    Private Shared Function NewLogFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "vl-logs-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Function LogOf(ByVal folder As String, ByVal user As String) As String
        Dim f As String = Path.Combine(folder, Now.ToString("yyyyMMdd"), user & "@pc.csv")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    <Fact>
    Public Sub MessagesAndFilesAreLoggedViewedDownloadedAndCleared()
        Dim logs As String = NewLogFolder()
        Using host As New ServerHost("Mode=C", "ChatLog=True", "ChatLogPath=" & logs), a As Client = Client.Login("a"), b As Client = Client.Login("b"), c As Client = Client.Login("c")
            ' The three messages differ in how they are addressed: flag 12 to id "2", flag 13 to
            ' the list "2;3", and flag 17 to the name c@pc.
            a.SendFrame("2", 12, ChrW(1) & "private^x")
            a.SendFrame("2;3", 13, ChrW(52) & "to both^x")
            a.SendFrame("c@pc", 17, ChrW(53) & "offline^x^y^z^Da^5^6^7;")
            Assert.True(LinkServerTests.WaitUntil(Function() LogOf(logs, "b").Contains("to both") AndAlso LogOf(logs, "b").Contains("private") AndAlso LogOf(logs, "c").Contains("to both")))
            ' Each CSV line is quoted and comma-joined as sender display name, recipients and
            ' text. A ";" id list becomes display names ("2;3" gives "Db;Dc"), and a name address
            ' is kept as written ("c@pc").
            Assert.Contains("""Da"",""Db"",""private""", LogOf(logs, "a"))
            Assert.Contains("""Da"",""Db;Dc"",""to both""", LogOf(logs, "a"))
            Assert.Contains("""Da"",""c@pc"",""offline""", LogOf(logs, "a"))
            Assert.Contains("""Da"",""Db"",""private""", LogOf(logs, "b"))
            a.SendFrame("2|1|k1", 14, ChrW(14) & "1_1^file.bin^10^k1;")
            b.WaitFor("file.bin")
            Using accept As New Client(ChrW(113) & "1|1_2|k1")
                ' Only the offer and b's accept on its own connection (113) have happened, with no
                ' file data sent. The size 10 from the offer is logged as "10KB".
                Assert.True(LinkServerTests.WaitUntil(Function() LogOf(logs, "a").Contains("""Da"",""Db"",""[File: file.bin - 10KB]""") AndAlso LogOf(logs, "b").Contains("[File: file.bin - 10KB]")))
            End Using

            Dim day As String = Path.Combine(logs, Now.ToString("yyyyMMdd"), "b@pc.csv")
            ' A download that no view asked for is refused.
            Using unasked As New Client(ChrW(119) & "2|T;")
                Assert.Equal("Transfer failed!", unasked.WaitFor("!"))
            End Using
            b.Clear()
            b.SendFrame("", 15, "2^T^fk9;")
            Dim size As Long = 25 + New FileInfo(day).Length
            Assert.Contains(ChrW(118) & "2^admin.csv^" & size & "^fk9^T;", b.WaitFor("fk9^T;"))
            Using download As New Client(ChrW(119) & "2|T;")
                Dim got As String = download.WaitFor("private^x")
                got = download.WaitFor("to both""" & vbCrLf)
                Assert.Contains("""" & Now.ToString("MMM dd,yy", Globalization.CultureInfo.InvariantCulture) & ""","" "","" "","" """ & vbCrLf, got)
                Assert.Equal(size + 10, got.Length)
            End Using

            b.SendFrame("", 5, ChrW(120) & "1|A;")
            b.SendFrame("", 5, ChrW(120) & "2|A;")
            Assert.True(LinkServerTests.WaitUntil(Function() Not File.Exists(day)))
            Assert.True(File.Exists(Path.Combine(logs, Now.ToString("yyyyMMdd"), "a@pc.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub NothingIsLoggedInLiteModeOrWithoutAPath()
        Dim logs As String = NewLogFolder()
        ' Two setups: lite mode with logging off, and logging on but pointed at a folder that was
        ' never created. In both, the message must still reach b.
        For Each cfg As String() In {New String() {"Mode=L", "ChatLog=False", "ChatLogPath=" & logs}, New String() {"Mode=C", "ChatLog=True", "ChatLogPath=" & logs & "-missing"}}
            Using host As New ServerHost(cfg), a As Client = Client.Login("a"), b As Client = Client.Login("b")
                a.SendFrame("2", 12, ChrW(1) & "private^x")
                b.WaitFor("private")
                b.ReadAll()
            End Using
        Next
        Assert.Empty(Directory.GetFileSystemEntries(logs))
    End Sub
End Class
