Imports System.Windows.Forms

''' <summary>
''' Form1 shown and left to its own timer, as the running program is.
''' </summary>
Public Class FormTests
    ''' <summary>
    ''' Closes Form1, answering its question with Yes; returns whether it asked.
    ''' </summary>
    Private Shared Function CloseAnsweringYes(ByVal f As NicojCatch.Form1) As Boolean
        ' asked is set only from the timer's Tick handler, which runs on this thread when messages
        ' are pumped, so it can turn True only while something inside f.Close(), such as a modal
        ' form, is pumping them.
        Dim asked As Boolean = False
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick,
            Sub()
                For Each open As Form In Application.OpenForms
                    ' Setting DialogResult on a form shown with ShowDialog closes it and hands Yes
                    ' back to the code that showed it; Exit For stops at the first form with that
                    ' title.
                    If open.Text = "確認" Then
                        asked = True
                        open.DialogResult = DialogResult.Yes
                        Exit For
                    End If
                Next
            End Sub
        answer.Start()
        f.Close()
        ' Disposing stops the timer, so it cannot answer a question shown later in another test.
        answer.Dispose()
        Return asked
    End Function

    <Fact>
    Public Sub ChangedReservetxtIsReloaded()
        Dim t As New TestFolder()
        t.WriteIni()
        t.Write("reserve.txt", "")
        Dim f As New NicojCatch.Form1()
        f.Show()
        ' WaitFor pumps messages with DoEvents between checks, which lets the shown form's timer
        ' run inside this test.
        TestFolder.WaitFor(Function() 共通変数.logtext1.Contains("reserve.txtの監視を開始しました"), 10)
        TestFolder.WaitFor(Function() f.Label1.Text = "待機中", 5)
        ' With an empty reserve.txt the tray tooltip is the plain program name.
        Assert.Equal("NicoJcatch", f.NotifyIcon1.Text)
        t.Write("reserve.txt", TestFolder.ReserveLine("2030/01/05", "21:00:00", "0:54:00", "次の番組", "ＮＨＫ総合", 1024))
        TestFolder.WaitFor(Function() 共通変数.logtext1.Contains("reserve.txtの変更を感知しました"), 15)
        ' The tooltip shows the line's 21:00 start as 20:59, the date as month/day, and service id
        ' 1024 as jk1.
        Assert.Equal("次の予約: 1/05 20:59 [jk1] 次の番組", f.NotifyIcon1.Text)
        TestFolder.WaitFor(Function() f.TextBox1.Text.Split(CChar(vbCr))(0).Contains("次の予約: ["), 5)
        ' Emptying the file again must bring the plain tooltip back and leave reserve_list
        ' Nothing, not an empty array.
        t.Write("reserve.txt", "")
        TestFolder.WaitFor(Function() f.NotifyIcon1.Text = "NicoJcatch", 15)
        Assert.Null(共通変数.reserve_list)
        f.Close()
    End Sub

    <Fact>
    Public Sub ReloadGoesOnAfterATickThatThrew()
        Dim t As New TestFolder()
        t.WriteIni()
        ' A line with only four tab-separated fields, fewer than the 23 that ReserveLine writes;
        ' the tick that reads it is expected to throw.
        t.Write("reserve.txt", "2030/01/05" & vbTab & "21:00:00" & vbTab & "0:54:00" & vbTab & "短い行")
        ' The form is never shown here, so the test loads the channel list and parameters itself
        ' and runs the timer's handler through TestFolder.Tick.
        ch_sid_load()
        set_parameter()
        Dim f As New NicojCatch.Form1()
        共通変数.watcher_lastdate = Now.AddSeconds(-5)
        ' Tick invokes the handler by reflection, so its exception arrives wrapped in a
        ' TargetInvocationException; ThrowsAny accepts that derived type where Throws(Of
        ' Exception) would not.
        Assert.ThrowsAny(Of Exception)(Sub() TestFolder.Tick(f))
        t.Write("reserve.txt", TestFolder.ReserveLine("2030/01/05", "21:00:00", "0:54:00", "次の番組", "", 1024))
        共通変数.watcher_lastdate = Now.AddSeconds(-5)
        TestFolder.Tick(f)
        ' One entry after the second tick shows that the earlier exception did not stop later
        ' reloads.
        Assert.Single(共通変数.reserve_list)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ClosingWhileRecordingAsksAndSavesJklOnAndLog()
        Dim t As New TestFolder()
        TestFolder.StartService()
        t.WriteIni("margin_seconds=3")
        ' The reservation began 30 seconds ago and runs 120, so it is already inside its window
        ' when the form starts.
        t.Write("reserve.txt", TestFolder.OnAirLine("録画中", 1040, Now.AddSeconds(-30), 120))
        Dim f As New NicojCatch.Form1()
        f.Show()
        TestFolder.WaitFor(Function() 共通変数.logtext1.Contains("ニコニコ実況コメントを取得中"), 15)
        ' Service id 1040 is expected to record on jk4, and the label keeps a trailing space.
        TestFolder.WaitFor(Function() f.Label1.Text = "コメント取得中： jk4 ", 5)
        Assert.Equal("[jk4] 録画中", f.NotifyIcon1.Text)
        ' Gives the recording connection time to join the thread before the chat is posted.
        Threading.Thread.Sleep(500)
        TestFolder.Post(4, "終了前")
        ' Waits until the first slot has its .jkl name before copying the slot for the assertions.
        TestFolder.WaitFor(Function() 共通変数.ns(0).jklfilename <> "", 10)
        Dim slot As nsstructure = 共通変数.ns(0)

        Assert.True(CloseAnsweringYes(f))
        ' The first jkl_on.txt line is the channel number, service id, the slot's start plus the 3
        ' seconds of margin_seconds, its end and the .jkl name, the same five-field form the
        ' restart test writes.
        Assert.Equal(String.Join(",", 4, 1040, slot.startt + 3, slot.endt, slot.jklfilename), File.ReadAllLines(Path.Combine(t.Path, "jkl_on.txt"))(0))
        ' The log is read as Shift_JIS, the encoding TestFolder.Write also uses by default.
        Dim log As String = File.ReadAllText(Path.Combine(t.Path, "NicojCatch.log"), Encoding.GetEncoding("shift_jis"))
        Assert.Contains("終了作業中です", log)
        Assert.Contains("【取得開始】録画中", log)
        Assert.EndsWith("NicoJcatch v2.18" & vbCrLf, log)
        ' The comment file in jk4 is named by the digits between the last ')' and the following
        ' '.' of the .jkl name, like 1797390000 in the restart test's name.
        Assert.Contains(">終了前</chat>", File.ReadAllText(Path.Combine(t.Path, "jk4", Instr_pickup(slot.jklfilename, ")", ".", slot.jklfilename.LastIndexOf("[")) & ".txt")))
    End Sub

    <Fact>
    Public Sub RestartWithinTheWindowResumesIntoTheSameFiles()
        Dim t As New TestFolder()
        TestFolder.StartService()
        t.WriteIni()
        ' Starting 30 seconds ago and lasting 36, the reservation ends about six seconds into the
        ' test.
        Dim start As Date = Now.AddSeconds(-30)
        t.Write("reserve.txt", TestFolder.OnAirLine("再開", 1064, start, 36))
        ' Milliseconds are dropped so the name and jkl_on.txt hold whole seconds; 32400 is taken
        ' off, as everywhere these tests pass a time to the program.
        Dim start_unix As Integer = time2unix(New Date(start.Year, start.Month, start.Day, start.Hour, start.Minute, start.Second)) - 32400
        Dim jkl As String = "1216_03-再開 [jk5]1064(" & start_unix & ")1797390000.jkl"
        ' jkl_on.txt records the unfinished recording with start_unix + 36 as its end.
        t.Write("jkl_on.txt", String.Join(",", 5, 1064, start_unix, start_unix + 36, jkl) & vbCrLf, "UTF-8")
        Directory.CreateDirectory(Path.Combine(t.Path, "jk5"))
        ' A comment file and a .jkl header left by that earlier run; the program is expected to
        ' append to both rather than start new ones.
        t.Write("jk5/1797390000.txt", "<chat thread=""1"" no=""1"" vpos=""0"" date=""1797390000"">前回</chat>" & vbCrLf, "UTF-8")
        t.Write(jkl, "<channel=""jk5"">" & vbCrLf, "UTF-8")
        Dim f As New NicojCatch.Form1()
        f.Show()
        TestFolder.WaitFor(Function() 共通変数.logtext1.Contains("ニコニコ実況コメントを取得中"), 15)
        Assert.Contains("【取得再開】" & jkl & " 1797390000.txt", 共通変数.logtext1)
        Threading.Thread.Sleep(500)
        TestFolder.Post(5, "再開後")
        ' m_count appears once the recording ends and the .jkl header line is rewritten with its
        ' counts.
        TestFolder.WaitFor(Function() File.ReadAllText(Path.Combine(t.Path, jkl)).Contains("m_count"), 40)

        Dim lines As String() = File.ReadAllLines(Path.Combine(t.Path, "jk5", "1797390000.txt"))
        ' Two lines (the earlier 前回 chat and the new one), an m_count of 2 and a single .jkl file
        ' show that the run resumed into the existing files.
        Assert.Equal(2, lines.Length)
        Assert.Contains(">再開後</chat>", lines(1))
        Assert.StartsWith("<channel=""jk5"" m_count=""2"" m_start=""1797390000""", File.ReadAllLines(Path.Combine(t.Path, jkl))(0))
        Assert.Single(Directory.GetFiles(t.Path, "*.jkl"))
        f.Close()
    End Sub
End Class
