' Runs a tray-resident scheduler that reads reservations from reserve.txt and starts comment
' capture for each reservation whose time window contains the current time. Form1_Shown loads the
' file, starts a FileSystemWatcher and enables Timer1. The watcher only records a time stamp; the
' tick reloads the file once four seconds have passed since the last stamp, and falls back to
' once-a-minute polling when the watcher seems to have stopped. Each tick walks reserve_list,
' filters duplicates through check_endt_long2 and check_uid, and claims a free ns entry with
' get_ns_number before calling Get_NicoJ_entry. On closing, entries still inside their broadcast
' window are saved to jkl_on.txt, which check_jkl_file reads back to resume after a restart.
Imports System
Imports System.IO
Imports System.Threading
Imports System.Diagnostics
Public Class Form1
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The log is built newest first: every later entry is prepended, so the version line ends
        ' up at the bottom.
        logtext1 = version_str + vbCrLf
        Dim Ary() As System.Diagnostics.Process
        ' Any other process with the same process name counts, so a second copy closes itself.
        Ary = System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)
        If Ary.Length > 1 Then Close()

        multi_init()
        ch_sid_load()
        set_parameter()
        ' When no margin is configured, one is derived from the current second so that separate
        ' starts do not all use the same lead time. The result is always 1 to 20; for example,
        ' second 47 gives Int(15.67) + 1 = 16.
        If margin_seconds = 0 Then margin_seconds = CInt(Int(Second(Now) / 3) + 1)

        NotifyIcon1.Text = "NicoJcatch"

        ' Any positive testmode reveals the test button and the extra text box; get_ns_number
        ' additionally dumps its slot table when testmode is 2.
        If testmode > 0 Then
            Button1.Enabled = True
            Button1.Visible = True
            TextBox2.Enabled = True
            TextBox2.Visible = True
        End If
    End Sub

    Private Sub Form1_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The file's write time is read before the first load; it later seeds
        ' _reservetxt_watcher_update.
        reservetxt_date = IO.File.GetLastWriteTime(reservetxt_path + "reserve.txt")
        read_reservetxt()
        ' A stamp far in the future means no reload is pending. The tick's elapsed-time test stays
        ' negative until watcher_Changed sets a real time.
        watcher_lastdate = CDate("2038/01/01")
        start_watch_folders()
        ' A nonzero value marks the watcher as live. That keeps minute polling off and arms the
        ' hourly consistency check in Timer1_Tick.
        _reservetxt_watcher_update = time2unix(reservetxt_date) - 32400
        ' The timer is enabled last, so the first tick already sees the loaded list and the
        ' running watcher.
        Timer1.Enabled = True
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Reentrancy guard: a tick that arrives while the previous body is still running returns
        ' at once. The flag is cleared in the Finally, so a body that throws does not stop later
        ' ticks.
        If timer1now <> 0 Then
            Exit Sub
        End If
        timer1now = 1
        Try
            Dim jk_status As String = "", tmp_status As String = "", tooltip_text_ As String = ""
            Dim tt, now_time, t_unix As Integer, now_date As Date
            now_time = time2unix(Now) - 32400

            '【コメント取得中　timer】
            tt = 0

            ' tmp_status acts as the separator: it is empty before the first active entry and a
            ' newline after it, so tooltip lines are joined without a leading break.
            tmp_status = ""
            For tt = 0 To ns_volume - 1
                If ns(tt).on1 > 0 Then
                    jk_status += "jk" + ns(tt).jk_number.ToString + " "
                    tooltip_text_ += tmp_status + "[" + "jk" + ns(tt).jk_number.ToString + "] " + ns(tt).title
                    tmp_status = vbNewLine
                End If
            Next
            If jk_status.Length > 0 Then
                Label1.Text = "コメント取得中： " + jk_status

                ' With blinking on, the icon alternates between icon2 and icon3 on even and odd
                ' seconds. icon_status records that a capture icon is showing, so the idle branch
                ' swaps back to icon1 only once.
                If icon_blink = 1 Then
                    If Now.Second Mod 2 = 0 Then
                        NotifyIcon1.Icon = My.Resources.icon2
                    Else
                        NotifyIcon1.Icon = My.Resources.icon3
                    End If
                Else
                    NotifyIcon1.Icon = My.Resources.icon2
                End If
                icon_status = 1

                ' If the setter rejects the full multi-line tooltip, the space-separated jk list
                ' is tried instead. A list longer than 60 characters is cut to 58 plus "..",
                ' giving exactly 60, and a fixed text is the last fallback.
                Try
                    NotifyIcon1.Text = tooltip_text_
                Catch ex As Exception
                    Try
                        If jk_status.Length <= 60 Then
                            NotifyIcon1.Text = jk_status
                        Else
                            NotifyIcon1.Text = jk_status.Substring(0, 58) + ".."
                        End If
                    Catch ex2 As Exception
                        NotifyIcon1.Text = "NicoJcatch .."
                    End Try
                End Try

            ElseIf jk_status.Length = 0 Then
                Label1.Text = "待機中" + jk_status
                If icon_status = 1 Then
                    NotifyIcon1.Icon = My.Resources.icon1
                    icon_status = 0
                End If

            End If

            now_date = Now
            t_unix = time2unix(now_date) - 32400


            '監視が機能していない場合はタイマーによる更新チェックに移行する
            '毎時58分50秒
            If (Minute(now_date) = 58 And Second(now_date) = 50 AndAlso _reservetxt_watcher_update > 0) Then

                Dim reservetxt_lastwrite As Date = unix2time(32400), f_unix As Integer = 0
                If file_exist(reservetxt_path + "reserve.txt") = 1 Then
                    Try
                        reservetxt_lastwrite = IO.File.GetLastWriteTime(reservetxt_path + "reserve.txt")
                        f_unix = time2unix(reservetxt_lastwrite) - 32400
                    Catch ex As Exception

                    End Try
                End If
                ' A missing or unreadable file (f_unix 0), or a gap of more than 1800 s, switches
                ' to polling. For example, a last watcher event at 10:00 and a file written at
                ' 10:45 differ by 2700 s. The current stamp is stored in _reservetxt_check_update
                ' so that the first poll does not count it as a change.
                If f_unix = 0 Or Math.Abs(_reservetxt_watcher_update - f_unix) > 1800 Then
                    _reservetxt_watcher_update = 0
                    _reservetxt_check_update = f_unix
                    watcher_lastdate = now_date
                    log1write("【エラー】" + reservetxt_path + "reserve.txtは監視状態に無いようです。1分に1回の更新日時チェックに移行します。")
                    LabelError.Text = "【再起動推奨】reserve.txtは現在タイマーによる更新チェック中です"
                End If

            End If
            ' Polling runs once a minute, at second 25, and only while _reservetxt_watcher_update is 0.
            ' The next watcher event makes that value nonzero and ends polling.
            If (Second(now_date) = 25 AndAlso _reservetxt_watcher_update = 0) Then
                Dim reservetxt_lastwrite As Date = unix2time(32400), f_unix As Integer = 0
                If file_exist(reservetxt_path + "reserve.txt") = 1 Then
                    Try
                        reservetxt_lastwrite = IO.File.GetLastWriteTime(reservetxt_path + "reserve.txt")

                        f_unix = time2unix(reservetxt_lastwrite) - 32400
                    Catch ex As Exception

                    End Try
                End If
                ' A change is any write stamp different from the last one seen. Setting
                ' watcher_lastdate hands the reload to the four-second test below, just as a
                ' watcher event would.
                If f_unix > 0 And _reservetxt_check_update <> f_unix Then
                    '更新
                    _reservetxt_check_update = f_unix
                    watcher_lastdate = now_date
                    log1write("【更新日時チェック】ファイル " + reservetxt_path + "reserve.txt の更新を検知しました")
                    log1write("【再起動推奨】現在1分に1回の更新チェックをしています。再起動を推奨します。")
                    LabelError.Text = "【再起動推奨】reserve.txtは現在タイマーによる更新チェック中です"
                ElseIf f_unix = 0 Then
                    LabelError.Text = "【エラー】reserve.txtは存在していないようです。"
                End If
            End If
            'watcher_changedイベント発生時刻から4秒以上過ぎていたらreserve.txtを読み込み直す

            If time2unix(Now) - 32400 - (time2unix(watcher_lastdate) - 32400) >= 4 Then
                watcher_lastdate = CDate("2038/01/01")
                logtext1 = Now + " reserve.txtの変更を感知しました。ログ取得予約を更新します。" + vbNewLine + logtext1
                read_reservetxt()
            End If

            '放送時間内の予約があればコメント取得を開始する

            now_time = time2unix(Now) - 32400
            ' resume_files is cleared for each reservation so that a path found for one entry is
            ' never handed to the next.
            Dim resume_files() As String = New String(2) {}

            If reserve_list IsNot Nothing Then
                For tt = 0 To reserve_list.Length - 1
                    resume_files(0) = ""
                    resume_files(1) = ""

                    ' An empty jk_channel comes from TSID2jk when the service has no mapping, and
                    ' such reservations are never started.
                    If reserve_list(tt).jk_channel.Length > 0 And reserve_list(tt).jk_num > 0 Then

                        ' The window is half-open: capture may start at startt but not at endt
                        ' itself. Both bounds already include the margins added in
                        ' read_reservetxt.
                        If reserve_list(tt).startt <= now_time And now_time < reserve_list(tt).endt Then 'reserve_list(tt)放送時間内にある場合
                            ' check_endt_long2 must run before the slot is claimed. It extends the
                            ' end of running slots for the same uid and returns 1 when a different
                            ' uid with the same sid and title is already running, which blocks a
                            ' duplicate start.
                            Dim result_flag4 As Integer = check_endt_long2(tt)
                            If check_uid(reserve_list(tt).uid) = 1 And result_flag4 = 0 Then

                                resume_files = CType(check_jkl_file(reserve_list(tt).jk_channel, reserve_list(tt).startt, reserve_list(tt).endt, reserve_list(tt).sid), String())

                                ' Only -1 is logged here. The other negative results (-2 rewound
                                ' uid, -3 uid already recording, -4 four processes on the sid) are
                                ' skipped quietly, and get_ns_number does its own throttled
                                ' logging for them.
                                Dim result_ns As Integer = get_ns_number(reserve_list(tt).jk_num, reserve_list(tt).startt, reserve_list(tt).endt, reserve_list(tt).sid, reserve_list(tt).uid, reserve_list(tt).title) '番組テーブルに登録

                                If result_ns >= 0 Then
                                    ns(result_ns).jklfilename = resume_files(0)
                                    Get_NicoJ_entry(reserve_list(tt).title, reserve_list(tt).jk_channel, reserve_list(tt).startt, reserve_list(tt).endt, resume_files(0), resume_files(1), result_ns)
                                ElseIf result_ns = -1 Then
                                    logtext1 = Now + " 空いている録画スロットがありませんでした。" + vbNewLine + 共通変数.logtext1
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            'logtext1が変化している場合はviewを更新する

            If logtext1 <> logtext1_temp Then
                ' Because entries are prepended, keeping the first 50000 characters keeps the
                ' newest part of the log.
                If logtext1.Length > 50000 Then
                    logtext1 = logtext1.Substring(0, 50000)
                End If
                TextBox1.Text = 共通変数.logtext1
                TextBox1.Refresh()
                logtext1_temp = 共通変数.logtext1
            End If
        Finally
            timer1now = 0
        End Try
    End Sub
    Public Sub start_watch_folders()
        ' Only one watcher is ever created; a second call does nothing until stop_watch_folders
        ' clears it.
        If watcher IsNot Nothing Then
            Exit Sub
        End If
        watcher = New FileSystemWatcher
        watcher.Path = 共通変数.reservetxt_path
        ' Only last-write changes are reported, and Created is routed to the same handler, so
        ' replacing the file also counts as a change.
        watcher.NotifyFilter = IO.NotifyFilters.LastWrite

        watcher.Filter = "reserve.txt"
        ' The form is the SynchronizingObject, so watcher events run on the UI thread. Their
        ' updates to the label and the shared stamps therefore cannot interleave with a tick.
        watcher.SynchronizingObject = Me

        AddHandler watcher.Changed,
            AddressOf watcher_Changed
        AddHandler watcher.Created,
            AddressOf watcher_Changed
        watcher.EnableRaisingEvents = True
        log1write(reservetxt_path + "reserve.txtの監視を開始しました。")

    End Sub

    Private Sub watcher_Changed(ByVal source As Object,
        ByVal e As System.IO.FileSystemEventArgs)
        ' Only a time stamp is recorded here; the actual reload happens in Timer1_Tick four
        ' seconds later.
        watcher_lastdate = Now
        ' A nonzero value turns minute polling off again. The polling stamp and the restart
        ' warning are cleared because the watcher has proven to be alive.
        _reservetxt_watcher_update = time2unix(Now) - 32400

        If _reservetxt_check_update > 0 Then
            _reservetxt_check_update = 0
            LabelError.Text = "　"
        End If
    End Sub
    Public Sub stop_watch_folders()
        Try
            ' The watcher is disabled before it is disposed and set to Nothing, so
            ' start_watch_folders can create a fresh one. Any failure is logged, and the end
            ' message is written either way.
            watcher.EnableRaisingEvents = False
            watcher.Dispose()
            watcher = Nothing
        Catch ex As Exception
            log1write("reserve.txtの監視終了処理中にエラーが発生しました。" + ex.Message)
        End Try
        log1write("reserve.txtの監視を終了しました。")

    End Sub


    ''' <summary>
    ''' Returns 0 when any ns entry with this uid has on1 equal to 1 or -1, and 1 otherwise. An
    ''' empty table gives 1.
    ''' </summary>
    Public Function check_uid(ByVal uid As String) As Integer
        Dim ret As Integer = 1
        Dim ddd As Integer
        For ddd = 0 To ns_volume - 1
            If ns(ddd).uid = uid And ns(ddd).on1 = 1 Then
                ret = 0
            End If
            If ns(ddd).uid = uid And ns(ddd).on1 = -1 Then
                ret = 0
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' ns_e only grows. With a slot endt of 1000 and ns_e at 0, an endt of 1200 sets ns_e to 1200;
    ''' a later endt of 1100 changes nothing.
    ''' </summary>
    Public Sub check_endt_long(ByVal uid As String, ByVal endt As Integer)
        Dim ddd As Integer
        For ddd = 0 To ns_volume - 1
            If ns(ddd).uid = uid And (ns(ddd).on1 = 1 Or ns(ddd).on1 = -1) Then
                If endt > ns(ddd).endt And endt > ns_e(ddd) Then
                    ns_e(ddd) = endt
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Applies the same extension to entries with on1 of 1 or -1, either matched by uid or by sid
    ''' and title together. Only the sid-and-title match, where the uid differs, sets the result to
    ''' 1.
    ''' </summary>
    Public Function check_endt_long2(ByVal ri As Integer) As Integer
        'return 1:同一番組を取得中
        Dim ddd As Integer
        Dim result As Integer = 0

        Dim uid As String = reserve_list(ri).uid
        Dim endt As Integer = reserve_list(ri).endt
        Dim title As String = reserve_list(ri).title
        Dim sid As Integer = reserve_list(ri).sid

        For ddd = 0 To ns_volume - 1
            If ns(ddd).on1 = 1 Or ns(ddd).on1 = -1 Then
                'endt伸ばし対象
                If ns(ddd).uid = uid Then
                    If endt > ns(ddd).endt And endt > ns_e(ddd) Then
                        ns_e(ddd) = endt
                    End If
                ElseIf ns(ddd).sid = sid And ns(ddd).title = title Then
                    'uid違いだけど、実は重複予約していた場合
                    If endt > ns(ddd).endt And endt > ns_e(ddd) Then
                        ns_e(ddd) = endt
                    End If
                    result = 1
                End If
            End If
        Next
        Return result
    End Function
    Public Function get_ns_number( _
            ByVal jk_num As Integer, _
            ByVal startt As Integer, _
            ByVal endt As Integer, _
            ByVal sid As Integer, _
            ByVal uid As String, _
            ByVal title As String) As Integer
        'return 空きスレッド番号

        Dim ns_number As Integer = -1 '-1:空きスレッドなし
        Dim ddd As Integer
        Dim tmp_now_time As Integer

        tmp_now_time = time2unix(Now) - 32400

        '終了時刻から10分以上過ぎたコメント取得が残っている場合
        For ddd = 0 To ns_volume - 1
            ' First, entries still marked on1 more than 600 s after their endt are closed and
            ' freed, so that stale entries do not hold slots. A close that fails is ignored, and
            ' the slot is still set to 0.
            If ns(ddd).on1 <> 0 And tmp_now_time > ns(ddd).endt + 600 Then
                If ns(ddd).on1 = 1 Then
                    logtext1 = Now + " " + ns(ddd).title + " は既に録画終了しているはずです。プロセスを終了します。" + vbNewLine + logtext1
                Else
                    logtext1 = Now + " " + ns(ddd).title + " は録画失敗しています。プロセスを終了します。" + vbNewLine + logtext1
                End If
                Try
                    ns(ddd).ns.Close()
                Catch ex As Exception

                End Try
                ns(ddd).on1 = 0
            End If
        Next

        '同一uidが録画中なら弾く
        For ddd = 0 To ns_volume - 1
            If uid = ns(ddd).uid And ns(ddd).on1 = 1 Then
                ' Checks run on every tick but log only when the time mod 60 is 45, which limits
                ' the message to about once a minute.
                If tmp_now_time Mod 60 = 45 Then
                    logtext1 = Now + " " + ns(ddd).title + " と同一のuidを持つ予約が既に録画中です。" + vbNewLine + logtext1
                End If
                ns_number = -3
                Return ns_number
            End If
        Next


        '同一sidが既に4本録画中の場合は追加しない

        Dim tmp_MinimumEND As Integer = Integer.MaxValue
        Dim tmp_MinimumNum As Integer = -1
        Dim tmp_prockick_flag As Integer = 0
        ' Counts active entries on this sid and remembers the one with the earliest endt. That
        ' entry is used only to name the jk number in the message when the count reaches four.
        For ddd = 0 To ns_volume - 1
            If ns(ddd).on1 = 1 And ns(ddd).sid = sid Then
                If ns(ddd).endt < tmp_MinimumEND Then '最小endt
                    tmp_MinimumEND = ns(ddd).endt
                    tmp_MinimumNum = ddd
                End If
                tmp_prockick_flag += 1 '同一sidカウント
            End If
        Next

        If tmp_prockick_flag >= 4 And tmp_MinimumNum >= 0 Then
            If tmp_now_time Mod 60 = 45 Then
                logtext1 = Now + " サービスID:" + sid.ToString + " 放送局:jk" + ns(tmp_MinimumNum).jk_number.ToString + "はすでに4プロセスが録画中です。これ以上のプロセス追加はできません" + vbNewLine + logtext1
            End If

            ns_number = -4
            Return ns_number
        End If

        'uid巻き戻し弾き

        For ddd = 0 To ns_volume - 1
            ' An entry with this uid and on1 of -1 blocks a new start with -2. This check runs
            ' after the -3 and -4 checks, so those results take priority.
            If uid = ns(ddd).uid And ns(ddd).on1 = -1 Then
                ns_number = -2
                Exit For
            End If
        Next

        If ns_number = -2 Then
            Return ns_number
        Else
            '空番号チェック
            For ddd = 0 To ns_volume - 1
                ' The first entry with on1 of 0 is claimed by setting on1 to 1 and filling its
                ' fields. If the loop ends without a match, ns_number stays -1.
                If ns(ddd).on1 = 0 Then
                    ns(ddd).on1 = 1
                    ns(ddd).jk_number = jk_num
                    ns(ddd).startt = startt
                    ns(ddd).endt = endt
                    ns(ddd).sid = sid
                    ns(ddd).uid = uid
                    ns(ddd).title = title
                    ns(ddd).MEM_data = ""
                    ns_number = ddd
                    Exit For
                End If
            Next
            If testmode = 2 Then
                Try
                    For ddd = 0 To ns_volume - 1
                        logtext1 = "ns(" + ddd.ToString + ") = " + ns(ddd).on1.ToString + " " + _
                                               ns(ddd).jk_number.ToString + " " + _
                                               ns(ddd).startt.ToString + " " + _
                                               ns(ddd).endt.ToString + " " + _
                                               ns(ddd).sid.ToString + " " + _
                                               ns(ddd).uid + " " + _
                                               ns(ddd).title.Substring(0, 4) + vbNewLine + _
                                               logtext1
                    Next
                Catch ex As Exception

                Finally
                    ' These lines are prepended in the Finally, after the rows, so the log shows
                    ' the nsid line, the column header and the dashes above the rows.
                    logtext1 = "----------------------------------------------------------" + vbNewLine + logtext1
                    logtext1 = "      on1 jk     start       end   sid   uid title" + vbNewLine + logtext1
                    logtext1 = "■nsid = " + ns_number.ToString + vbNewLine + logtext1
                End Try
            End If
        End If
        Return ns_number
    End Function
    Public Sub read_reservetxt()
        Dim ddd, ddd3 As Integer
        ' next1 and next2 start at a value that works as "no upcoming reservation". The final test
        ' below relies on it.
        next1.startt = 2147400000
        next2.startt = 2147400000
        ' The file is read as shift_jis, one reservation per tab-separated line. Field 0 is the
        ' date, 1 the start time, 2 the h:m:s duration, 3 the title, 4 the station name, 7 the
        ' service id, 12 the value checked against edcb_flag13_ng, and 22 the margin.
        Dim q As String() = file2line(reservetxt_path + "reserve.txt", "shift_jis")

        Dim returnbuf, tmpbuf As String
        Dim tmp_duration As String
        Dim d1, d2 As Date
        returnbuf = ""
        d2 = Now
        Dim tmp_now_time As Integer = time2unix(d2) - 32400
        Dim flag13_ok As Integer

        ' When the file cannot be read, the method returns before reserve_list is cleared, so the
        ' previous list stays in use.
        If q Is Nothing Then
            '読み込めない場合
            logtext1 = Now + " reserve.txtの読み込みに失敗しました。" + vbNewLine + logtext1
            Exit Sub
        End If
        Dim wcnt As Integer = 0
        ' The list is rebuilt from this reading, so a file with no valid line leaves none.
        reserve_list = Nothing
        For ddd = 0 To q.Length - 1
            Dim s As String() = q(ddd).Split(CChar(vbTab))


            ' Text from the first "(" onward is dropped from the date field so that CDate can
            ' parse it.
            If s(0).IndexOf("(") >= 0 Then
                s(0) = s(0).Substring(0, s(0).IndexOf("("))
            End If
            Try
                d1 = CDate(s(0) + " " + s(1))

            Catch ex As Exception
                If (trim8(q(ddd)).Length > 0) Then
                    logtext1 = Now + " reserve.txt内に不正な日付がありエラーが発生しました。（reserve.txt " + (ddd + 1).ToString + "行目）[" + q(ddd) + "]" + vbNewLine + logtext1
                End If
                ' A date that fails to parse is replaced with this fixed value, whose time2unix
                ' stays under the 1000000000 threshold below, so the line is skipped. Blank lines
                ' are skipped without a log entry.
                d1 = CDate("1970/01/01 09:00:00")

            End Try

            If time2unix(d1) > 1000000000 Then
                tmp_duration = s(2)
                Dim t As String() = tmp_duration.Split(CChar(":"))

                ' The end time is the start plus the duration's hours, minutes and seconds. A
                ' duration that does not have exactly three parts is logged and the line is
                ' skipped.
                If t.Length = 3 Then
                    d2 = d1
                    d2 = d2.AddHours(CDbl(t(0)))
                    d2 = d2.AddMinutes(CDbl(t(1)))
                    d2 = d2.AddSeconds(CDbl(t(2)))


                    'uidはサービスIDと開始時間から作る
                    tmpbuf = s(7) + time2unix(d1).ToString

                    'flag13ngかチェック
                    flag13_ok = 1
                    ' A line whose field 12 equals any value in edcb_flag13_ng is left out of the
                    ' list.
                    If edcb_flag13_ng.Length > 0 Then
                        For ddd3 = 0 To edcb_flag13_ng.Length - 1
                            If Val(s(12)) = edcb_flag13_ng(ddd3) Then
                                flag13_ok = 0
                            End If
                        Next
                    End If

                    If flag13_ok = 1 Then

                        ReDim Preserve reserve_list(wcnt)
                        ' The station name is trimmed and converted to full-width before mapping,
                        ' because TSID2jk compares it with full-width station names.
                        reserve_list(wcnt).jk_channel = TSID2jk(s(7), StrConv(trim8(s(4)), VbStrConv.Wide, 0))
                        reserve_list(wcnt).jk_num = CInt(Val(reserve_list(wcnt).jk_channel.Replace("jk", "")))
                        ' The capture window is widened on both sides: startt moves earlier by
                        ' margin_seconds and endt later by margin_seconds_end. With margin_seconds
                        ' set to 16, a 20:00 start begins 16 s before 20:00 on the shared scale.
                        reserve_list(wcnt).startt = time2unix(d1) - 32400 - margin_seconds
                        reserve_list(wcnt).endt = time2unix(d2) - 32400 + margin_seconds_end
                        reserve_list(wcnt).title = filenamefix(s(3))
                        reserve_list(wcnt).sid = CInt(Val(s(7)))
                        reserve_list(wcnt).uid = tmpbuf
                        reserve_list(wcnt).margin = CInt(Val(s(22)))
                        ' next1 keeps the reservation with the earliest start still in the future;
                        ' it is shown in the log and the tooltip.
                        If reserve_list(wcnt).startt > tmp_now_time Then
                            If reserve_list(wcnt).startt < next1.startt Then
                                next1 = reserve_list(wcnt)
                            ElseIf reserve_list(wcnt).startt < next2.startt Then
                                next2 = reserve_list(wcnt)
                            End If
                        End If
                        wcnt += 1
                    End If
                Else
                    logtext1 = Now + " reserve.txt内に不正な時刻がありエラーが発生しました。（reserve.txt " + (ddd + 1).ToString + "行目）[" + q(ddd) + "]" + vbNewLine + logtext1
                End If

            End If
        Next
        If reserve_list IsNot Nothing AndAlso reserve_list.Length > 0 Then
            ' After reversing, lines from the end of the file come first, so Timer1_Tick offers
            ' them free slots first.
            Array.Reverse(reserve_list)
        End If

        If next1.startt > tmp_now_time And next1.startt < 2147400000 Then
            log1write("次の予約: [" + CStr(unix2time(next1.startt + 32400)) + "] " + next1.title)

            tmpbuf = "次の予約: " + unix2time(next1.startt + 32400).ToString("M/dd HH:mm") + " [" + next1.jk_channel + "] " + next1.title
            ' The tooltip text is limited to 60 characters plus "..", 62 in total. The setter is
            ' still guarded with a fixed fallback text.
            If tmpbuf.Length > 60 Then
                tmpbuf = tmpbuf.Substring(0, 60) + ".."
            End If
            Try
                NotifyIcon1.Text = tmpbuf
            Catch ex As Exception
                NotifyIcon1.Text = "NicoJcatch"
            End Try

        Else
            log1write("コメント取得予定はありません。" + next1.title)
            NotifyIcon1.Text = "NicoJcatch"

        End If

    End Sub

    Public Function check_jkl_file( _
        ByVal jk_channel As String, _
        ByVal startt As Integer, _
        ByVal endt As Integer, _
        ByVal sid As Integer) As Object
        'returnはString配列 0=.jklのフルパス 1=.txtのファイル名・拡張子
        Dim line2() As String
        Dim jk_number As Integer
        ' The returned array has three elements, and only indices 0 and 1 are filled; both are
        ' empty when nothing matches.
        Dim returnstr(2) As String
        returnstr(0) = ""
        returnstr(1) = ""
        Dim line As String

        ' jkl_on.txt is written at shutdown and read from the current directory. A line is used
        ' only when jk number, sid, startt and endt all match exactly, so a stale line matches
        ' only the same reservation. The start is compared without margin_seconds, which is picked
        ' anew at each start when unset.
        line2 = file2line("jkl_on.txt", "UTF-8")

        ' A channel that yields no positive jk number skips the file entirely.
        jk_number = CInt(Val(jk_channel.Replace("jk", "")))
        If jk_number > 0 AndAlso line2 IsNot Nothing Then
            For tt_ As Integer = 0 To line2.Length - 1


                line = line2(tt_)

                Dim h As String() = line.Split(CChar(","))
                Dim i As Integer

                ' A line is used only when it has exactly five comma-separated fields, so a path
                ' containing a comma never matches.
                If h IsNot Nothing AndAlso h.Length = 5 Then
                    If jk_number = Val(h(0)) And _
                       sid = Val(h(1)) And _
                       startt + margin_seconds = Val(h(2)) And _
                       endt = Val(h(3)) _
                      Then
                        returnstr(0) = Trim(h(4))
                        i = h(4).LastIndexOf("[")
                        Try
                            ' The text that Instr_pickup takes from the path, starting at the last
                            ' "[", is passed through Val, and the number becomes the .txt name.
                            ' Any exception leaves the name empty while the .jkl path is still
                            ' returned.
                            returnstr(1) = Val(Instr_pickup(h(4), ")", ".", i, Integer.MaxValue)).ToString + ".txt"
                        Catch ex As Exception
                            returnstr(1) = ""
                        End Try
                        Exit For
                    End If
                End If
            Next
        End If
        Return returnstr
    End Function

    Public Function TSID2jk(ByVal TSID As Object, ByVal jigyousha As String) As String
        'サービスIDと放送局名からjkチャンネル名を返す

        Dim return_jk As String = ""
        Dim j As Integer
        Dim y As Integer

        ' For these services, a mapping applies only when the full-width station name matches
        ' exactly. Otherwise TSID is replaced by a value that the lookup below is not expected to
        ' find, which yields an empty channel.
        Select Case TSID
            Case 291 'ＮＨＫ総合１・東京　               東京
                If jigyousha <> "ＮＨＫ総合１・東京" Then
                    TSID = 999999999
                End If

            Case 292 'ＮＨＫＥテレ東京　                 東京
                If jigyousha <> "ＮＨＫＥテレ東京" Then
                    TSID = 999999999
                End If
            Case 294 '日テレ１　                         東京
                If Not jigyousha = "日テレ１" Then
                    TSID = 999999999
                End If
            Case 295
                If Not jigyousha = "テレビ朝日" Then
                    TSID = 999999999
                End If
            Case 296
                If Not jigyousha = "ＴＢＳ１" Then
                    TSID = 999999999
                End If
            Case 297
                If Not jigyousha = "テレビ東京１" Then
                    TSID = 999999999
                End If
            Case 298
                If Not jigyousha = "フジテレビ" Then
                    TSID = 999999999
                End If
        End Select

        j = CInt(Val(TSID))


        ' An index of -1 sets y to -1. Only a positive jkid produces a "jkN" name; anything else
        ' returns an empty string.
        Dim i As Integer = Array.IndexOf(ch_list, j)
        If i >= 0 Then
            y = ch_list(i).jkid
        Else
            y = -1
        End If
        If y > 0 Then
            return_jk = "jk" + y.ToString
        End If
        Return return_jk
    End Function


    Private Sub ContextMenuStrip1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ContextMenuStrip1.MouseClick
        ' A click anywhere on the context menu closes the form and goes through Form1_FormClosing,
        ' including the confirmation prompt.
        Me.Close()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        ' Setting TopMost on and then off brings the restored window to the front without leaving
        ' it pinned above other windows.
        Me.TopMost = True
        Me.TopMost = False
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If WindowState = FormWindowState.Minimized Then
            ' A minimized form is hidden, so only the tray icon remains; double-clicking the icon
            ' shows it again.
            Me.Visible = False
        Else
            TextBox1.Height = Me.Height - 51
        End If
        Label1.Focus()
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim kick_ns_count As Integer = 0
            Dim tmp_now_time As Integer = time2unix(Now) - 32400

            Dim ddd As Integer
            Dim ddd2 As Integer
            For ddd = 0 To ns_volume - 1
                ' Only entries with on1 above 0 and an end time still in the future count as
                ' capture in progress.
                If ns(ddd).on1 > 0 And ns(ddd).endt > tmp_now_time Then
                    kick_ns_count += 1

                End If
            Next
            If kick_ns_count > 0 Then
                If System.Windows.Forms.MessageBox.Show("コメント取得中ですが終了してもよろしいですか？", "確認", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.No Then
                    ' Cancelling returns before anything is stopped or written, including the log
                    ' file at the end.
                    e.Cancel = True
                    Exit Sub
                End If
            End If

            stop_watch_folders()

            '実行中の番組をjkl_on.txtに書き出す

            Dim jkl_on As String = ""
            ' Slots within broadcast time are saved as jk,sid,start,endt,path lines (the start
            ' without margin_seconds) that
            ' check_jkl_file matches after a restart. When there are none, the existing file is
            ' left as it is.
            For ddd = 0 To ns_volume - 1
                If ns(ddd).on1 > 0 And tmp_now_time >= ns(ddd).startt And tmp_now_time < ns(ddd).endt Then
                    '番組時間中

                    jkl_on += ns(ddd).jk_number.ToString + "," _
                            + ns(ddd).sid.ToString + "," _
                            + (ns(ddd).startt + margin_seconds).ToString + "," _
                            + ns(ddd).endt.ToString + "," _
                            + ns(ddd).jklfilename + vbNewLine

                End If
            Next

            If jkl_on.Length > 0 Then
                ' The file is written to the current directory, which is where check_jkl_file
                ' reads it.
                str2file("jkl_on.txt", jkl_on, "UTF-8")
            End If

            Dim still_running As Integer = 0
            Label1.Text = "終了中.."
            Label1.Refresh()

            logtext1 = Now + "終了作業中です・・" + vbCrLf + 共通変数.logtext1
            TextBox1.Refresh()
            Apri_END = 1

            For ddd = 0 To ns_volume - 1
                If ns(ddd).on1 > 0 Then
                    Try
                        ' Close is requested on every active entry, and exceptions are ignored so
                        ' that one failure cannot block the rest of the shutdown.
                        ns(ddd).ns.Close()
                    Catch ex As Exception

                    End Try
                End If
            Next

            ' Waits in 100 ms steps, at most 111 times or about 11.1 s, until no entry still has
            ' on1 above 0.
            For ddd = 0 To 110
                still_running = 0
                For ddd2 = 0 To ns_volume - 1
                    If ns(ddd2).on1 > 0 Then
                        still_running = 1
                    End If
                Next
                If still_running = 0 Then
                    Exit For
                End If

                System.Threading.Thread.Sleep(100)
            Next
            NotifyIcon1.Visible = False
            NotifyIcon1.Dispose()

        Catch ex As Exception
            log1write("NicojCatch終了処理中にエラーが発生しました。" + ex.Message)
        End Try
        ' The log is saved even when shutdown threw, because this line sits outside the Try.
        str2file("NicojCatch.log", 共通変数.logtext1, "shift_jis")
    End Sub

End Class
