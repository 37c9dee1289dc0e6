''' <summary>
''' Checks comment recording against the JkServer comment service or a one-connection server from
''' TestFolder.ServeOnce. The first test drives the whole path by hand: it loads the ini, channel
''' list, parameters and reserve.txt, runs one manual timer tick, posts chats, then waits until the
''' .jkl index gets its m_count header. The other tests call Get_NicoJ_commnet or Get_NicoJ_entry
''' directly, with a host, a port, a thread, a channel and a window shifted back by 32400 seconds.
''' Together they check that the .txt file holds one chat per line, that the .jkl repeats those
''' lines under a header, that split reads and a burst of multibyte text lose nothing, and that a
''' failed lookup leaves its slot at -1.
''' </summary>
Public Class RecordingTests
    <Fact>
    Public Sub ReservationInItsWindowIsRecordedToTxtAndJkl()
        Dim t As New TestFolder()
        TestFolder.StartService()
        t.WriteIni("first_comment_on=1", "jkl_fullwrite=1", "MEM_WRITE=1")
        ' Starting 30 seconds ago and lasting 36, the recording is in its window now and ends
        ' within the 40-second wait below.
        t.Write("reserve.txt", TestFolder.OnAirLine("録画テスト", 1024, Now.AddSeconds(-30), 36))
        ch_sid_load()
        set_parameter()
        Dim f As New NicojCatch.Form1()
        ' These calls and one manual Tick take the place of the form's own startup, since the form
        ' is never shown.
        multi_init()
        f.read_reservetxt()
        TestFolder.Tick(f)
        TestFolder.WaitFor(Function() 共通変数.logtext1.Contains("ニコニコ実況コメントを取得中"), 15)
        Threading.Thread.Sleep(500)
        TestFolder.Post(1, "一つ目", "二つ目")
        ' The .jkl file gets m_count only once the recording has finished and its header is
        ' written.
        TestFolder.WaitFor(Function() Directory.GetFiles(t.Path, "*.jkl").Length = 1 AndAlso File.ReadAllText(Directory.GetFiles(t.Path, "*.jkl")(0)).Contains("m_count"), 40)

        Dim txt As String() = Directory.GetFiles(Path.Combine(t.Path, "jk1"), "*.txt")
        Assert.Single(txt)
        Dim lines As String() = File.ReadAllLines(txt(0))
        Assert.Equal(3, lines.Length)
        Assert.Contains("【ログ】", lines(0))
        Assert.Contains(">一つ目</chat>", lines(1))
        Assert.Contains(">二つ目</chat>", lines(2))
        Dim first_date As String = Instr_pickup(lines(1), "date=""", """")
        ' The .txt file is named after the first chat's date attribute.
        Assert.Equal(first_date & ".txt", Path.GetFileName(txt(0)))

        Dim jkl As String = Directory.GetFiles(t.Path, "*.jkl")(0)
        Assert.Contains("録画テスト [jk1]1024(", Path.GetFileName(jkl))
        Dim index As String() = File.ReadAllLines(jkl)
        ' m_count counts only the two chats, not the 【ログ】 line; m_start and m_end are the first
        ' and last chat dates.
        Assert.Equal("<channel=""jk1"" m_count=""2"" m_start=""" & first_date & """ m_end=""" & Instr_pickup(lines(2), "date=""", """") & """>", index(0))
        ' Below the header, the .jkl repeats the .txt lines unchanged.
        Assert.Equal(lines, index.Skip(1).Take(3).ToArray())
        Assert.Contains("メモリ上のコメントデータを書き出しました", 共通変数.logtext1)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ReconnectAfterFourAsksForTheNewThreadsLastComments()
        Dim t As New TestFolder()
        TestFolder.StartService()
        t.WriteIni()
        read_ini()
        ' Fifty comments come back in one burst, so characters fall across the socket reads.
        Dim texts As String() = Enumerable.Range(1, 50).Select(Function(i) "四時" & i & "　今夜の放送もとても面白かったですね、また来週も楽しみにしています。").ToArray()
        TestFolder.Post(7, texts)
        Threading.Thread.Sleep(500)
        Dim now_time As Integer = time2unix(Now) - 32400
        Get_NicoJ_commnet("四時", "localhost", JkServer.JkServer.XmlPort, JkServer.JkServer.ThreadOf(7, Now), "jk7", now_time - 60, now_time + 2, "", "1797390000.txt", 0, 0, 50)

        Dim lines As String() = File.ReadAllLines(Path.Combine(t.Path, "jk7", "1797390000.txt"))
        ' Each line is compared from its first '>' on, so the server-set no, vpos and date are
        ' ignored, but the order and the full text must match.
        Assert.Equal(texts.Select(Function(text) ">" & text & "</chat>"), lines.Select(Function(line) line.Substring(line.IndexOf(">"))))
    End Sub

    <Fact>
    Public Sub InMemoryModeADisconnectBeforeAnyCommentIsNoWriteError()
        Dim t As New TestFolder()
        t.WriteIni("MEM_WRITE=1")
        read_ini()
        Dim now_time As Integer = time2unix(Now) - 32400
        ' ServeOnce with no parts reads the thread request and hangs up before any chat; with no
        ' file name and MEM_WRITE=1, the call is expected to return "5".
        Assert.Equal("5", Get_NicoJ_commnet("切断", "127.0.0.1", TestFolder.ServeOnce(), "1", "jk1", now_time - 10, now_time + 60, "", "", 0, 0, 0))
    End Sub

    <Fact>
    Public Sub ChatsAreKeptWhenAReadEndsInsideAnEndTag()
        Dim t As New TestFolder()
        t.WriteIni()
        read_ini()
        Dim first As String = "<chat thread=""1"" no=""1"" date=""1797390000"">一つ目</chat>"
        Dim second As String = "<chat thread=""1"" no=""2"" date=""1797390000"">二つ目</chat>"
        ' The first read ends inside the first chat's "</chat>".
        Dim port As Integer = TestFolder.ServeOnce(first.Substring(0, 48), first.Substring(48) & vbNullChar & second & vbNullChar)
        Dim now_time As Integer = time2unix(Now) - 32400
        Get_NicoJ_commnet("分割", "127.0.0.1", port, "1", "jk1", now_time - 10, now_time + 60, "", "1797390000.txt", 0, 0, 0)

        ' Both chats come out whole, each on its own line, even though the first arrived in two
        ' packets 300 ms apart.
        Assert.Equal({first, second}, File.ReadAllLines(Path.Combine(t.Path, "jk1", "1797390000.txt")))
    End Sub

    <Fact>
    Public Sub FailedLookupLeavesTheSlotFailed()
        Dim t As New TestFolder()
        ' Starting and stopping a listener yields a loopback port that nothing listens on, so the
        ' getflv request sent through this proxy is refused.
        Dim closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closed.Start()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & CType(closed.LocalEndpoint, Net.IPEndPoint).Port)
        closed.Stop()
        Dim f As New NicojCatch.Form1()
        multi_init()
        Dim now_time As Integer = time2unix(Now) - 32400
        Dim slot As Integer = f.get_ns_number(1, now_time - 10, now_time + 2, 1024, "u1", "失敗")
        Get_NicoJ_entry("失敗", "jk1", now_time - 10, now_time + 2, "", "", slot)
        TestFolder.WaitFor(Function() 共通変数.logtext1.Contains("【取得失敗】"), 20)
        Threading.Thread.Sleep(500)
        ' The failed lookup leaves the slot's on1 at -1, and check_uid for its uid gives 0.
        Assert.Equal(-1, 共通変数.ns(slot).on1)
        Assert.Equal(0, f.check_uid("u1"))
        f.Dispose()
    End Sub
End Class
