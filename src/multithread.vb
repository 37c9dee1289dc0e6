' Fetches live comments for one scheduled recording on a background thread and saves them to
' per-channel text files, along with a header file. multi_init must run first so that
' Get_NicoJ_entry can start Get_NicoJ_multi asynchronously. MyCallback runs when that call
' finishes and rewrites the header with a comment count and the first and last dates.
' Get_NicoJ_multi loops: Get_NicoJ_ip asks the HTTP API for a server, port and thread, then
' Get_NicoJ_commnet streams chats over TCP until the end time, a disconnect or the 4:00 cutover,
' and the loop reconnects after growing waits. Progress is prepended to the shared logtext1, and
' per-recording state lives in the shared ns and ns_e arrays indexed by nsid.
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Text


Module マルチスレッド


    ''' <summary>
    ''' The signature matches Get_NicoJ_multi, so BeginInvoke and EndInvoke carry its seven
    ''' arguments and its "code&lt;&gt;-&lt;&gt;jkl name" string result.
    ''' </summary>
    Public Delegate Function ThreadMethodDelegate( _
        ByVal title As String, _
        ByVal jk_channel As String, _
        ByVal startt As Integer, _
        ByVal endt As Integer, _
        ByVal jklfilename As String, _
        ByVal filename As String, _
        ByVal nsid As Integer _
            ) As String

    ' デリゲートへの参照はクラス スコープで保持しておく必要があります。
    Private threadMethodDelegateInstance As ThreadMethodDelegate

    '*****************************************************************************************
    ' 呼び出し先の関数を指すデリゲートを作成します。
    '*****************************************************************************************
    Public Sub multi_init()
        ' Get_NicoJ_entry and MyCallback both use this instance, so calling either before
        ' multi_init finds it Nothing.
        threadMethodDelegateInstance = AddressOf Get_NicoJ_multi

    End Sub

    ''' <summary>
    ''' Returns at once while the fetch runs on a pool thread. The BeginInvoke state packs channel,
    ''' start, end and nsid joined by "&lt;&gt;-&lt;&gt;", e.g.
    ''' "jk1&lt;&gt;-&lt;&gt;1000&lt;&gt;-&lt;&gt;2000&lt;&gt;-&lt;&gt;3", which MyCallback splits
    ''' back apart because it cannot see the original arguments.
    ''' </summary>
    Public Sub Get_NicoJ_entry(ByVal title As String, ByVal jk_channel As String, ByVal startt As Integer, ByVal endt As Integer, ByVal jklfilename As String, ByVal filename As String, ByVal nsid As Integer)

        threadMethodDelegateInstance.BeginInvoke(title, jk_channel, startt, endt, jklfilename, filename, nsid, AddressOf MyCallback, jk_channel + "<>-<>" + startt.ToString() + "<>-<>" + endt.ToString() + "<>-<>" + nsid.ToString)


    End Sub


    ''' <summary>
    ''' Drives reconnects for one recording until endt passes, 12 passes (encount 0 to 11) are used
    ''' up, or Apri_END is set. It returns "1" when done, "-1" when the last pass could not connect,
    ''' "-2" when the last connection ended with a text, or "-3" when it finished without a jkl
    ''' name. Each code is followed by "&lt;&gt;-&lt;&gt;" and the jkl file name.
    ''' </summary>
    Private Function Get_NicoJ_multi(ByVal title As String, ByVal jk_channel As String, ByVal startt As Integer, ByVal endt As Integer, ByVal jklfilename As String, ByVal filename As String, ByVal nsid As Integer) As String
        Dim i As Integer
        Dim encount As Integer = 0
        Dim j As Integer
        Dim retryflag As Integer
        Dim err1 As Integer = 0

        Dim errcode As Integer = -1

        Dim old_thread As String = ""

        ' Non-empty names mean a resumed fetch. The names are passed ByRef to Get_NicoJ_commnet,
        ' so names set on the first connection are reused by every reconnect in this call.
        If filename.Length > 0 Or jklfilename.Length > 0 Then
            logtext1 = Now & " [" & jk_channel & "] " & "【取得再開】" & jklfilename & " " & filename & " " & vbCrLf & logtext1
        End If

        Dim result As String = "0"
        ' now_time and endt are compared on the same shifted scale: nine hours (32400 s) are
        ' subtracted here and in Get_NicoJ_commnet.
        Dim now_time As Integer = time2unix(Now) - (60 * 60 * 9)
        Dim check_cut4 As Integer = 0
        Dim check_cut4_2 As Integer = 0
        Dim past_comment As Integer = 0
        Dim first_thread As String = ""
        Dim ms_thread As String = ""
        Dim ms_url As String = ""
        Dim ms_port As Integer
        logtext1 = Now & " [" & jk_channel & "] " & "【取得開始】" & title & " のニコニコ実況コメントを取得します" & vbCrLf & logtext1

        encount = 0
        Do
            If encount > 0 Then
                logtext1 = Now & " [" & jk_channel & "] " & encount + 1 & "回目の接続を試みています" & vbCrLf & logtext1
            End If

            ' Runs once per call, after a thread was seen and the clock reads 4:00. It waits 401
            ' sleeps of 100 ms (about 40 s) before asking for the new thread, and asks for the
            ' last 50 comments on the next resumed connection. At 4:01 only the 50-comment request
            ' is set.
            If check_cut4_2 = 0 And first_thread.Length > 0 And Hour(Now) = 4 And Minute(Now) = 0 Then
                check_cut4_2 = 1
                logtext1 = Now & " [" & jk_channel & "] " & "次スレッドの準備ができるまで待機しています" & vbCrLf & logtext1
                For i = 0 To 20 * 20
                    System.Threading.Thread.Sleep(100)
                Next

                past_comment = 50
            ElseIf check_cut4_2 = 0 And first_thread.Length > 0 And Hour(Now) = 4 And Minute(Now) = 1 Then
                check_cut4_2 = 1
                past_comment = 50
            End If

            err1 = Get_NicoJ_ip(jk_channel, ms_url, ms_port, ms_thread)
            ' Test mode 2 dumps the thread-tracking state around the 4:00 cutover.
            If testmode = 2 And Hour(Now) = 4 And Minute(Now) <= 1 Then
                logtext1 = "=========================" & vbCrLf & logtext1
                logtext1 = "check_cut4 = " & check_cut4 & vbCrLf & logtext1
                logtext1 = "取得_thread = " & ms_thread & vbCrLf & logtext1
                logtext1 = "4時前_thread = " & old_thread & vbCrLf & logtext1
                logtext1 = "first_thread = " & first_thread & vbCrLf & logtext1
                logtext1 = "errcode = " & errcode & vbCrLf & logtext1
                logtext1 = "err1 = " & err1 & vbCrLf & logtext1
                logtext1 = Now & vbCrLf & logtext1
                logtext1 = "[" & jk_channel & "]" & vbCrLf & logtext1
                logtext1 = title & vbCrLf & logtext1
                logtext1 = "=========================" & vbCrLf & logtext1
            End If
            ' In the two minutes from 4:00, a thread number equal to one already used counts as a
            ' failure, so the loop waits and asks again. This covers the number seen after the 4
            ' o'clock cut flagged by check_cut4, or after a code 7 whose thread matches. And binds
            ' tighter than Or, so the two cases are alternatives.
            If err1 = 1 And first_thread.Length > 0 And Hour(Now) = 4 And Minute(Now) <= 1 And (check_cut4 = 1 And first_thread = ms_thread Or errcode = 7 And first_thread = old_thread And old_thread = ms_thread) Then
                logtext1 = Now & " [" & jk_channel & "] " & "【スレッド取得】" & "thread = " & ms_thread & " " & "4時過ぎにもかかわらず旧スレッド番号が送られてきました。" & vbCrLf & logtext1
                err1 = 0
            End If

            If err1 = 1 Then
                If first_thread.Length = 0 Then
                    first_thread = ms_thread
                End If
                ' The backlog request is cleared after one use so that later reconnects do not
                ' fetch it again.
                old_thread = Get_NicoJ_commnet(title, ms_url, ms_port, ms_thread, jk_channel, startt, endt, jklfilename, filename, nsid, check_cut4, past_comment)
                past_comment = 0
                ' The result is "code" or "code:text". For example, "7:123" gives errcode 7 and
                ' old_thread "123", while "1" gives errcode 1 and an empty old_thread. A non-empty
                ' old_thread after the last pass makes the final result "-2".
                If old_thread.IndexOf(":") > 0 Then
                    errcode = Val(old_thread)
                    old_thread = old_thread.Substring(old_thread.IndexOf(":") + 1)
                Else
                    errcode = Val(old_thread)
                    old_thread = ""
                End If
            End If

            ' ns_e may hold a later end time; adopting it keeps the loop reconnecting through an
            ' extended broadcast.
            If ns_e(nsid) > endt Then
                endt = ns_e(nsid)
            End If

            ' Waits before the next pass. The first three passes wait 61 × 100 ms (about 6 s).
            ' Later passes wait 60×(encount−1)+1 sleeps, e.g. encount 3 gives 121 sleeps (about 12
            ' s) and encount 10 gives 541 (about 54 s). There is no wait after the last permitted
            ' pass.
            If encount < 11 And now_time < endt And Apri_END = 0 Then
                If err1 = 0 Then
                    logtext1 = Now & " [" & jk_channel & "] " & "ニコニコ実況サーバーへの接続に失敗しました。" & " " & vbCrLf & logtext1
                End If
                If encount < 3 Then
                    For j = 0 To 2 * 30
                        System.Threading.Thread.Sleep(100)
                    Next
                Else
                    retryflag = 6 * ((encount - 1) * 10)
                    For j = 0 To retryflag
                        System.Threading.Thread.Sleep(100)
                    Next
                End If
            End If
            now_time = time2unix(Now) - (60 * 60 * 9)
            ' encount counts every pass, successful connections included, so the total number of
            ' connections is capped.
            encount += 1
        Loop While encount <= 11 And now_time < endt And Apri_END = 0
        ' err1 holds only the last pass's result, so a run whose final reconnect failed is
        ' reported as "-1" even if comments were fetched earlier.
        If err1 = 0 Then

            logtext1 = Now & " [" & jk_channel & "] " & "【取得失敗】" & title & " " & "ニコニコ実況サーバーに接続できませんでした。" & vbCrLf & err1 & vbCrLf & logtext1

            result = "-1"
            ns(nsid).on1 = -1
        ElseIf old_thread.Length > 0 Then

            logtext1 = Now & " [" & jk_channel & "] " & "【取得失敗】" & title & " " & "コメント取得中にエラーが発生しました。 " & vbCrLf & old_thread & vbCrLf & logtext1
            result = "-2"
            ns(nsid).on1 = -1
        ElseIf jklfilename.Length = 0 Then
            logtext1 = Now & " [" & jk_channel & "] " & "【取得完了】" & title & " " & "コメントが1件もありませんでした。" & vbCrLf & logtext1

            result = "-3"
        Else
            logtext1 = Now & " [" & jk_channel & "] " & "【取得完了】" & title & " " & "のコメント取得が完了しました。" & vbCrLf & logtext1
            result = "1"

        End If
        ' -1 marks a failure and is kept; any other status goes back to 0.
        If ns(nsid).on1 >= 0 Then
            ns(nsid).on1 = 0
        End If


        result = result & "<>-<>" & jklfilename
        Return result
    End Function

    Public Function Get_NicoJ_ip(ByRef jk_channel As String, ByRef ms_url As String, ByRef ms_port As Integer, ByRef ms_thread As String) As Integer
        Dim result As Integer = 1
        Dim dataStr1 As String = ""

        Dim tm As DateTime = Now()
        ' Concatenates the hour, minute and second, e.g. 4:05:09 gives "459". It is sent as ntemp
        ' so that repeated requests differ.
        Dim ntemp As String = CStr(Hour(tm)) & CStr(Minute(tm)) & CStr(Second(tm))
        Try
            '１回目のpostリクエスト（スレッド番号を取得）

            dataStr1 = Check_Exist_URL("http://jk.nicovideo.jp/api/getflv?v=" & jk_channel & "&ntemp=" & ntemp, "UTF-8")
            ms_url = Instr_pickup(dataStr1, "&ms=", "&", , )
            ms_port = Val(Instr_pickup(dataStr1, "&ms_port=", "&", , ))
            ms_thread = Instr_pickup(dataStr1, "thread_id=", "&", , )
        Catch e As Exception
            result = 0

            logtext1 = Now & " [" & jk_channel & "] " & e.Message & vbCrLf & logtext1

        End Try

        ' In test mode 2 the raw response is logged for diagnosis.
        If ms_url = "127.0.0.1" Or ms_port = 0 Or ms_thread Is Nothing Then
            If testmode = 2 Then
                logtext1 = Now & "==================" & vbCrLf & logtext1
                logtext1 = Now & dataStr1 & vbCrLf & logtext1
                logtext1 = Now & "thread = " & ms_thread & vbCrLf & logtext1
                logtext1 = Now & "==================" & vbCrLf & logtext1
            End If
            result = 0
        End If
        Return result
    End Function

    ''' <summary>
    ''' Opens one TCP connection, requests the thread and streams chats into files until endt,
    ''' Apri_END, a read timeout or a server close. jklfilename, filename and check_cut4 are ByRef
    ''' so the caller's loop keeps them. Results: "1" finished with a file or app ending; "2"
    ''' finished with no comments; "5" early disconnect; "7:thread" the server left the thread;
    ''' "4:message" error after connecting; "10:message" or "11" connect failure.
    ''' </summary>
    Public Function Get_NicoJ_commnet(ByVal title As String, ByVal ms_url As String, ByVal ms_port As Integer, ByVal ms_thread As String, ByVal jk_channel As String, ByVal startt As Integer, ByVal endt As Integer, ByRef jklfilename As String, ByRef filename As String, ByVal nsid As Integer, ByRef check_cut4 As Integer, ByVal pastcomme As Integer) As String
        Dim allxmlstr As String
        Dim result As String = ""
        ' A fresh start requests the shared default backlog. Once a file name exists, only the
        ' caller's pastcomme is used, otherwise none, so the default backlog is not requested
        ' again on reconnect. Like the default, it is sent negative: the last pastcomme comments.
        Dim past_comment As Integer = 共通変数.past_comment
        If filename.Length > 0 Or jklfilename.Length > 0 Then
            If pastcomme > 0 Then
                past_comment = 0 - pastcomme
            Else
                past_comment = 0
            End If
        End If
        Dim err2 As String = ""
        Dim err1 As Integer = 0
        Dim nsjk As Integer = Val(jk_channel.Replace("jk", ""))
        Dim now_time As Integer = time2unix(Now)
        Dim sisokutime2 As DateTime = Now
        Dim comesta As Integer = 0
        Dim serverName As String
        Dim sendxml As String

        Dim old_thread As String = ""
        Dim port As Integer
        Dim thread As String = ""
        Dim check_cut4_2 As Integer = 0
        Dim str_next As String = ""
        allxmlstr = ""
        thread = ms_thread
        serverName = ms_url
        port = ms_port
        ' res_from carries the backlog count, e.g. pastcomme 50 on a reconnect gives
        ' res_from="-50".
        sendxml = String.Format("<thread thread=""{0}"" version=""20061206"" res_from=""" + past_comment.ToString + """ /> ", thread)


        Try
            Dim sender As New TcpClient(serverName, port)
            ns(nsid).ns = sender.GetStream()

            logtext1 = Now & " [" & jk_channel & "] " & "ニコニコ実況サーバー(thread=" & thread & ")に接続しました" & vbCrLf & logtext1

            Dim WByte As [Byte]() = Encoding.UTF8.GetBytes(sendxml)
            ' The format string ends in "/> ", so the last byte is the trailing space; overwriting
            ' it with 0 ends the request with a NUL byte.
            WByte(WByte.Length - 1) = 0 '/0を付加する

            ns(nsid).ns.Write(WByte, 0, WByte.Length)
            logtext1 = Now & " [" & jk_channel & "] " & "ニコニコ実況コメントを取得中.." & vbCrLf & logtext1
            Dim buffer As [Byte]()
            Dim bytesRead As Integer
            Dim byteData As String
            Dim dataSplit As String()
            Dim one_line As String
            Dim errflag As String
            Dim result_end2 As DateTime
            Dim timesta2 As Integer
            Dim result_str2 As String = ""
            Dim result_str As String
            Dim errcode As Integer
            Dim encount As Integer
            ' One decoder for the whole connection keeps a character whose bytes fall across two
            ' reads; 2049 bytes decode to at most 2050 characters.
            Dim utf8 As Decoder = Encoding.UTF8.GetDecoder()
            Dim chars(2049) As Char
            Try

                '接続成功だった場合？
                comesta = 1

                ' comesta was set to 1 just above, so errors from here on are reported as
                ' disconnects rather than connect failures.
                Do
                    sisokutime2 = Now
                    now_time = time2unix(sisokutime2) - (60 * 60 * 9)
                    ' New Byte(2048) holds 2049 bytes. Only the bytesRead bytes are decoded.
                    buffer = New [Byte](2048) {}
                    ' timesta2 is 04:01:20 of the current day on the shifted scale.
                    timesta2 = time2unix(sisokutime2.Year & "/" & sisokutime2.Month & "/" & sisokutime2.Day & " " & "04:00:00") - (60 * 60 * 9) + 60 + 20
                    If check_cut4 = 1 Then
                        ns(nsid).ns.ReadTimeout = (endt - now_time + 10) * 1000
                    Else

                        ' If the broadcast spans 04:01:00 and it is now before 04:01:20, the read
                        ' is cut off at 04:01:20; at 03:59:00, for example, the timeout is 140000
                        ' ms. The resulting exception ends this connection so the caller
                        ' reconnects to the new thread. Otherwise a read may wait until 10 s past
                        ' endt. After a 4 o'clock cut, check_cut4 skips this branch.
                        If startt < timesta2 - 20 And endt > timesta2 And now_time < timesta2 Then
                            ns(nsid).ns.ReadTimeout = (timesta2 - now_time) * 1000
                        Else
                            ns(nsid).ns.ReadTimeout = (endt - now_time + 10) * 1000
                        End If
                    End If
                    ' Read blocks for up to ReadTimeout, and a timeout throws into the inner
                    ' Catch. A result of 0 means the server closed the connection.
                    bytesRead = ns(nsid).ns.Read(buffer, 0, buffer.Length)

                    If bytesRead = 0 Then Exit Do

                    ' A marker goes after every </chat> so Split yields one complete chat per
                    ' piece. A trailing incomplete piece is kept in str_next and prepended to the
                    ' next read before the markers go in, so a </chat> split between two reads
                    ' gets one too; only the last such piece survives.
                    byteData = New String(chars, 0, utf8.GetChars(buffer, 0, bytesRead, chars, 0)).Replace(vbNullChar, "")
                    byteData = (str_next & byteData).Replace("</chat>", "</chat><>-■=<>")

                    str_next = ""
                    dataSplit = Split(byteData, "<>-■=<>")
                    result_str2 = ""
                    errflag = ""
                    result_str = ""
                    For Each one_line In dataSplit
                        one_line = Trim(one_line)
                        '行の終了が</chat>の場合（1行完成した場合）
                        If one_line.IndexOf("<chat") >= 0 And one_line.IndexOf("</chat>") > 0 Then
                            result_str = "<chat" & Instr_pickup(one_line, "<chat", "</chat>", , ) & "</chat>"
                            result_str2 = result_str2 & errflag & OnReceiveChat(result_str)
                            errflag = vbCrLf
                        ElseIf one_line.Length > 0 Then
                            str_next = one_line

                        End If

                    Next one_line
                    '結果（コメント付きのschedule+コメント）が有ればファイル名とファイル内容をセット
                    If result_str2.Length > 0 Then
                        ' The first batch with a date attribute names the files. filename starts
                        ' as that date plus ".txt", and if it is numeric, dummy_jklfile creates
                        ' the jkl header file. filename is then re-derived from the text between
                        ' ")" and "." after the jkl name's last "[", e.g.
                        ' "...[jk61]291(1335399000)3.jkl" gives "3.txt".
                        If filename.Length = 0 And result_str2.IndexOf("date=""") >= 0 Then
                            filename = Instr_pickup(result_str2, "date=""", """", 0, ) & ".txt"
                            If Val(filename) > 0 Then
                                jklfilename = dummy_jklfile(jk_channel, title, startt, endt, result_str2, nsid)
                                errcode = jklfilename.LastIndexOf("[")
                                If errcode > 0 Then
                                    filename = Instr_pickup(jklfilename, ")", ".", errcode, ) & ".txt"
                                End If

                                ns(nsid).jklfilename = jklfilename
                                ' When first_comment_on is 1, a synthetic first chat line is added
                                ' before the real ones; MyCallback subtracts it from the count.
                                If first_comment_on = 1 Then
                                    result_str2 = dummy_first_xml(jk_channel, title, startt, endt, result_str2, nsid) & vbCrLf & result_str2
                                End If
                            End If
                        End If
                        allxmlstr = allxmlstr & result_str2 & vbCrLf
                        ' Buffered chats are flushed once they pass 3800 characters. On failure
                        ' the buffer is kept and retried at the next flush. With MEM_WRITE on,
                        ' write_comment only appends to ns(nsid).MEM_data.
                        If allxmlstr.Length > 3800 Then
                            errcode = write_comment(jk_channel, filename, allxmlstr, nsid)
                            If errcode = 1 Then
                                allxmlstr = ""
                            End If
                        End If

                        If testmode = 1 Then

                            logtext1 = Now & "[" & jk_channel & "] " & result_str2 & vbCrLf & logtext1
                        End If
                    Else
                        ' A leave_thread with reason "2" means the server moved off this thread.
                        ' Its number is kept and returned as "7:thread" so Get_NicoJ_multi can
                        ' spot that stale number on reconnect.
                        If byteData.IndexOf("<leave_thread thread=") >= 0 And byteData.IndexOf(" reason=""2""/>") > 0 Then
                            old_thread = Instr_pickup(byteData, "_thread thread=""", """ reason", , )

                        End If
                        ' In test mode, batches that hold no chats and are neither view_counter
                        ' nor thread replies are logged.
                        If testmode > 0 And byteData.IndexOf("<view_counter") < 0 And byteData.IndexOf("<thread") < 0 Then
                            logtext1 = "================" & vbCrLf & logtext1
                            logtext1 = byteData & vbCrLf & logtext1
                            logtext1 = Now & "エラー：有効なコメントが取得出来ませんでした。" & vbCrLf & logtext1

                            logtext1 = "================" & vbCrLf & logtext1
                        End If
                    End If

                    '接続後、終了時間を超える放送時間だった場合の処理
                    If ns_e(nsid) > endt Then
                        endt = ns_e(nsid)

                        logtext1 = Now & " [" & jk_channel & "] " & "終了時間が延長されました" & vbCrLf & logtext1

                    End If
                Loop While ns(nsid).ns.CanRead = True _
                   And now_time < endt _
                   And Apri_END = 0 And check_cut4_2 = 0

            Catch ex As Exception
                ' A read failure before endt keeps its message as err2, unless it falls within 100
                ' s of 04:01:00, where the forced timeout is expected. A timeout at 04:01:20, for
                ' example, is 20 s off and is not recorded.
                now_time = time2unix(Now) - (60 * 60 * 9)

                result_end2 = Now
                If now_time < endt Then


                    timesta2 = time2unix(result_end2.Year & "/" & result_end2.Month & "/" & result_end2.Day & " " & "04:00:00") - (60 * 60 * 9) + 60
                    If Math.Abs(now_time - timesta2) >= 100 Then

                        err2 = ex.Message
                    End If
                End If

            Finally
                Try
                    ' An exception from closing the stream is ignored so that the client still
                    ' gets closed.
                    ns(nsid).ns.Close()
                Catch ex As Exception
                End Try

                sender.Close()
                sisokutime2 = Now
                ' timesta2 is now 04:00:00. If the broadcast spans it and the connection ended
                ' within 60 s after it, check_cut4 is set. The caller then rejects the old thread
                ' number, and later reads wait until endt.
                timesta2 = time2unix(sisokutime2.Year & "/" & sisokutime2.Month & "/" & sisokutime2.Day & " " & "04:00:00") - (60 * 60 * 9)
                If startt < timesta2 And endt > timesta2 Then
                    If now_time - timesta2 >= 0 And now_time - timesta2 < 60 Then
                        check_cut4 = 1
                    End If
                End If
            End Try

            now_time = time2unix(Now) - (60 * 60 * 9)
            ' Final flush, up to 10 attempts. Each failure is followed by 11 sleeps of 100 ms
            ' (about 1.1 s), and ten failures set err2.
            If allxmlstr.Length > 0 And filename.Length > 0 Then
                errcode = 0
                Do
                    err1 = write_comment(jk_channel, filename, allxmlstr, nsid)
                    If err1 = 0 Then
                        errcode = errcode + 1
                        encount = 0
                        Do
                            System.Threading.Thread.Sleep(100)
                            encount += 1
                        Loop Until encount > 10
                    Else
                        allxmlstr = ""
                    End If
                Loop While errcode < 10 And err1 = 0
                If errcode = 10 Then
                    err2 = "ファイルの書き出しに失敗しました。"
                End If
            End If
            ' With no file name yet no comment has come, so there is nothing to write.
            If MEM_WRITE = 1 And filename.Length > 0 Then
                ' Passing nsid -1 makes write_comment skip memory mode, so the whole in-memory
                ' copy goes to disk with the same ten-attempt retry; the copy is then emptied.
                errcode = 0
                Do
                    err1 = write_comment(jk_channel, filename, ns(nsid).MEM_data, -1)
                    If err1 = 0 Then
                        errcode = errcode + 1
                        encount = 0
                        Do
                            System.Threading.Thread.Sleep(100)
                            encount += 1
                        Loop Until encount > 10
                    Else
                        allxmlstr = ""
                    End If
                Loop While errcode < 10 And err1 = 0
                If errcode = 10 Then
                    err2 = "メモリからファイルへの書き出しに失敗しました。"
                Else
                    log1write("[" & jk_channel & "] " & filename & "にメモリ上のコメントデータを書き出しました")
                End If
                ns(nsid).MEM_data = ""
            End If

        Catch ex As Exception

            logtext1 = Now & " [" & jk_channel & "] " & "エラーが発生しました[B]。" & ex.Message & vbCrLf & logtext1
            err2 = ex.Message

        End Try

        ' And binds tighter than Or, so Apri_END = 1 yields "1" whatever the other tests give.
        If comesta = 1 And now_time >= endt And filename.Length > 0 Or Apri_END = 1 Then
            result = "1"
        ElseIf comesta = 1 And now_time >= endt And filename.Length = 0 Then
            result = "2"

        ElseIf comesta = 1 And now_time < endt Then
            If check_cut4_2 = 1 Then
                result = "3"

                logtext1 = Now & " [" & jk_channel & "] " & "午前4時を過ぎたため一旦切断されました。" & vbCrLf & logtext1

            ElseIf old_thread.Length > 0 Then
                result = "7:" + old_thread

                logtext1 = Now & " [" & jk_channel & "] " & "スレッド刷新　ニコニコ側から切断されました。" & vbCrLf & logtext1


            ElseIf err2.Length > 0 Then
                result = "4:" + err2

                logtext1 = Now & " [" & jk_channel & "] " & "エラーが発生しました。" & err2 & vbCrLf & logtext1

            Else
                result = "5"

                logtext1 = Now & " [" & jk_channel & "] " & "接続を一旦切断しました。" & vbCrLf & logtext1

            End If
        ElseIf comesta = 0 Then
            ' Reached when the TcpClient or its stream could not be created; the outer Catch has
            ' put the message in err2.
            If err2.Length > 0 Then
                result = "10:" + err2 + " 接続に失敗しました。(e10)"

                logtext1 = Now & " [" & jk_channel & "] " & "接続に失敗しました。" & err2 & vbCrLf & logtext1

            Else
                result = "11"

                logtext1 = Now & " [" & jk_channel & "] " & "接続に失敗しました。" & vbCrLf & logtext1

            End If
        End If

        Get_NicoJ_commnet = result
    End Function

    ''' <summary>
    ''' Turns CRLF and bare LF into the "&amp;#13;&amp;#10;" entity pair so each chat stays on one
    ''' text line. CRLF is replaced first, so it becomes one pair rather than two.
    ''' </summary>
    Public Function OnReceiveChat(ByVal receiveData As String) As String
        receiveData = receiveData.Replace(vbCrLf, "&#13;&#10;")
        receiveData = receiveData.Replace(vbLf, "&#13;&#10;")
        Return receiveData
    End Function


    '*****************************************************************************************
    ' AsyncCallback デリゲートにより EndInvoke を呼び出し、
    ' デリゲート先のメソッドから何らかの値を返している場合、その値を取得します。
    '*****************************************************************************************
    Private Sub MyCallback(ByVal ar As IAsyncResult)
        ' AsyncState is the string packed in Get_NicoJ_entry. Missing pieces leave the defaults:
        ' an empty channel and 0 for the numbers, so slot 0 of ns is used.
        Dim sp As String = ar.AsyncState.ToString
        Dim spd(10) As String
        Dim jk_channel As String = ""
        Dim startt As Integer
        Dim endt As Integer
        Dim nsid As Integer
        Dim nsid2 As String
        ' AsyncCallbackデリゲートのパラメータに
        ' スレッドメソッドのパラメータが入ります。
        spd = Split(sp, "<>-<>")
        If spd.Length > 0 Then
            jk_channel = spd(0)
            If spd.Length > 1 Then
                startt = Val(spd(1))
                If spd.Length > 2 Then
                    endt = Val(spd(2))
                    If spd.Length > 3 Then
                        nsid = Val(spd(3))
                    End If
                End If
            End If
        End If


        ' EndInvokeにより、呼び出し先の戻り値が返ります。
        Dim jklfilename As String = ""

        ' EndInvoke blocks until the fetch returns its "code<>-<>jkl name" string. Any exception,
        ' including one thrown inside Get_NicoJ_multi, is swallowed and leaves jklfilename empty,
        ' so no header is rewritten.
        Try
            ' スレッド処理が終了していない場合、
            ' スレッドメソッドが終了するまで処理をブロックします。

            Dim result As String = threadMethodDelegateInstance.EndInvoke(ar)
            Dim spd2(10) As String

            spd2 = Split(result, "<>-<>")
            If spd2.Length > 0 Then
                nsid2 = Val(spd2(0))
                If spd2.Length > 1 Then
                    jklfilename = spd2(1)
                End If
            End If

        Catch ex As Exception
        End Try
        ' The txt name is rebuilt from the jkl name as in Get_NicoJ_commnet: the text between its
        ' last ")" and the following ".", e.g. "...(1335399000)3.jkl" gives "3.txt".
        If jklfilename.Length > 0 Then
            If testmode = 2 Then

                logtext1 = Now & " [" & jk_channel & "]" & "■ jklファイルにコメントを追記します。" & "jklfilename=" & jklfilename & "]" & vbCrLf & logtext1
            End If

            Dim dotp As Integer = jklfilename.LastIndexOf(")")
            If dotp > 0 Then

                Dim txtfilename As String = Instr_pickup(jklfilename, ")", ".", dotp, ) & ".txt"
                If Val(txtfilename) > 0 Then


                    Dim textvalue As String = file2str(jklpath & jk_channel & "\" & txtfilename, "UTF-8")
                    ' Each chat carries one date attribute, so counting those gives the comment
                    ' count. The synthetic first chat is taken off and the count is clamped at 0.
                    Dim comment_count As Integer = countstr(textvalue, "date=""")
                    If first_comment_on = 1 Then
                        comment_count -= 1
                    End If
                    If comment_count < 0 Then
                        comment_count = 0
                    End If

                    Dim fast_date As String = Instr_pickup(textvalue, "date=""", """", , )
                    '                                               date="1336698750"
                    Dim last_date As String = ""
                    ' The last date attribute gives m_end; if the only one sits at index 0, m_end
                    ' stays empty.
                    Dim iti As Integer = textvalue.LastIndexOf("date=""")
                    If iti > 0 Then
                        last_date = Instr_pickup(textvalue, "date=""", """", iti, )
                    End If
                    ' jkl_fullwrite 0 writes just the header line, and 1 writes the header
                    ' followed by all comments; any other value writes the text file's contents
                    ' unchanged.
                    If jkl_fullwrite = 0 Then
                        textvalue = "<channel=""" + jk_channel + """ m_count=""" + comment_count.ToString + """ m_start=""" + fast_date + """ m_end=""" + last_date + """>" + vbCrLf
                    ElseIf jkl_fullwrite = 1 Then
                        textvalue = "<channel=""" + jk_channel + """ m_count=""" + comment_count.ToString + """ m_start=""" + fast_date + """ m_end=""" + last_date + """>" + vbCrLf + textvalue

                    End If

                    str2file(jklpath & jklfilename, textvalue, "UTF-8")
                Else
                    If testmode = 2 Then

                        logtext1 = Now & " [" & jk_channel & "]" & "■ jklファイル追記　txtファイル抜き出しに失敗しました。" & "jklfilename=" & jklfilename & "]" & vbCrLf & logtext1
                    End If
                End If

            Else
                If testmode = 2 Then

                    logtext1 = Now & " [" & jk_channel & "]" & "■ jklファイル追記　jklファイル名が規定通りではありませんでした。" & "jklfilename=" & jklfilename & "]" & vbCrLf & logtext1
                End If
            End If

        Else
            If testmode = 2 Then

                logtext1 = Now & " [" & jk_channel & "]" & "■ jklファイル追記　jklファイル名が取得出来ませんでした。" & vbCrLf & logtext1
            End If
        End If

        Dim now_time As Integer = time2unix(Now) - (60 * 60 * 9)
        ' Both branches set a status other than -1 back to 0. Channel names not starting with "jk"
        ' also get a log line.
        If jk_channel.IndexOf("jk") = 0 Then
            Dim ns_channel As Integer = Val(jk_channel.Replace("jk", ""))
            If ns(nsid).on1 >= 0 Then
                ns(nsid).on1 = 0
            End If
        Else

            logtext1 = Now & " [" & jk_channel & "] " & "のスレッドが異常終了しました" & vbCrLf & logtext1


            If ns(nsid).on1 >= 0 Then
                ns(nsid).on1 = 0
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the next free number after txtfilename's, e.g. "5.txt" gives "6.txt" unless 6.txt
    ''' exists, then 7, and so on. It stops after at most 10 steps, returning the tenth candidate
    ''' even if it exists. A non-positive number is returned unchanged with ".txt".
    ''' </summary>
    Public Function creatre_newtxtfilename(ByVal txtfilename As String, ByVal jk_channel As String) As String
        Dim result As String = ""
        Dim itt As Integer = Val(txtfilename)
        Dim endc As Integer = 0
        If itt > 0 Then
            Do
                itt = itt + 1
                endc = endc + 1
            Loop While file_exist(jklpath & jk_channel & "\" & itt.ToString & ".txt") = 1 And endc < 10
        End If
        result = itt.ToString & ".txt"
        Return result

    End Function


    ''' <summary>
    ''' Steps the number by 5 until no "&lt;n&gt;.txt" exists in the channel folder, e.g. 3 becomes
    ''' 8 when 3.txt exists. A String plus an Integer adds numerically here, so "3" + 5 is stored
    ''' back as "8".
    ''' </summary>
    Public Function check_txtfile(ByVal jk_channel As String, ByVal filename_no As String) As String
        Do While file_exist(jklpath & jk_channel & "\" & filename_no & ".txt") = 1

            filename_no = filename_no + 5
        Loop
        Return filename_no
    End Function

    '*****************************************************************************************
    '       ファイルが保存できた場合は１、失敗は0を返す
    '*****************************************************************************************
    Public Function write_comment(ByVal jk_channel As String, ByVal filename As String, ByVal allxmlstr As String, ByVal nsid As Integer) As Integer


        Dim result As Integer = 0
        ' nsid < 0 forces a disk write even in memory mode; this is how Get_NicoJ_commnet writes
        ' MEM_data out. Disk writes append in UTF-8 and create the channel folder if it is
        ' missing. The function returns 1 on success and 0 on failure.
        If MEM_WRITE = 0 Or nsid < 0 Then
            Dim err1 As Integer = 0
            If Directory.Exists(jklpath & jk_channel & "\") = False Then
                Try
                    Directory.CreateDirectory(jklpath & jk_channel & "\")
                Catch ex As Exception
                    err1 = 1

                End Try

            End If
            If err1 = 0 Then
                Try
                    Using writer As New StreamWriter(jklpath & jk_channel & "\" & filename, True, Encoding.GetEncoding("UTF-8"))
                        writer.Write(allxmlstr)

                    End Using

                    result = 1
                Catch ex As Exception
                    result = 0
                End Try
            Else

                logtext1 = Now & " [" & jk_channel & "] " & jk_channel & "フォルダ作成に失敗しました。" & vbCrLf & logtext1

            End If
        Else
            ' In memory mode the text is appended to the slot's buffer and always counted as
            ' written.
            ns(nsid).MEM_data = ns(nsid).MEM_data & allxmlstr

            result = 1

        End If

        Return result
    End Function

    ''' <summary>
    ''' Creates the jkl header file for a recording and returns its name, in the form MMDD_HH-title
    ''' [channel]sid(startt+margin_seconds)N.jkl. The name is returned even if the write fails.
    ''' </summary>
    Public Function dummy_jklfile(ByVal jk_channel As String, ByVal title As String, ByVal startt As Integer, ByVal endt As Integer, ByVal allxmlstr As String, ByVal nsid As Integer) As String

        Dim jklfilename As String


        ' Cuts the text after the first ">" that follows channel=", so the date below is read from
        ' that part only.
        Dim dotp As Integer = allxmlstr.IndexOf("channel=""")
        If dotp >= 0 Then
            dotp = allxmlstr.IndexOf(">", dotp)
            allxmlstr = allxmlstr.Substring(0, dotp + 1) + vbCrLf
        End If

        ' Adds back the 32400 s (nine hours) that the other functions subtract, giving the MMDD_HH
        ' part of the name.
        Dim datetimesta As DateTime = unix2time(startt + 32400)
        Dim txtfilename As Integer = Val(Instr_pickup(allxmlstr, "date=""", """", 0, ))

        ' A sid from 291 to 298 bumps the number by one before check_txtfile finds a free one.
        If ns(nsid).sid > 290 And ns(nsid).sid < 299 Then
            txtfilename = txtfilename + 1
        End If


        txtfilename = check_txtfile(jk_channel, txtfilename)

        jklfilename = ""
        Dim writer As StreamWriter = Nothing
        Dim err100 As Integer
        jklfilename = keta2(datetimesta.Month.ToString) + keta2(datetimesta.Day.ToString) + "_" + keta2(datetimesta.Hour.ToString) + "-" + title + " [" + jk_channel + "]" + ns(nsid).sid.ToString + "(" + (startt + margin_seconds).ToString + ")" + txtfilename.ToString + ".jkl"

        allxmlstr = "<channel=""" + jk_channel + """>" + vbCrLf
        '                   0426_07-先取り 前スレ検証確認枠 (本編含む) [jk61]291(1335399000)3.ts
        err100 = 0

        Try


            ' Opened with append set to False, so an existing file of that name is replaced by the
            ' single header line.
            writer = New StreamWriter(jklpath & jklfilename, False, Encoding.GetEncoding("UTF-8"))
            writer.Write(allxmlstr)

            writer.Close()

            err100 = 1
        Catch ex As Exception
            err100 = 0
        Finally
            If writer IsNot Nothing Then writer.Close()
        End Try


        Return jklfilename
    End Function


    ''' <summary>
    ''' Builds a placeholder chat with the first chat's thread and date and mail "shita". Its text
    ''' names the start time, title, channel, sid and the range from startt + margin_seconds to endt
    ''' − margin_seconds_end. Get_NicoJ_commnet places it before the first batch.
    ''' </summary>
    Public Function dummy_first_xml(ByVal jk_channel As String, ByVal title As String, ByVal startt As Integer, ByVal endt As Integer, ByVal s As String, ByVal nsid As Integer) As String
        Dim result_str4 As String

        Dim date1 As String = Instr_pickup(s, "date=""", """", 0, )
        Dim thread As String = Instr_pickup(s, "thread=""", """", 0, )
        result_str4 = "<chat abone=""1"" thread=""" + thread + """ no="""" vpos="""" date=""" + date1 + """ mail=""shita"" user_id=""NicoJcatch"">【ログ】" + CStr(unix2time(startt + 32400 + margin_seconds)) + " " + title + " [" + jk_channel + "]" + ns(nsid).sid.ToString + "(" + (startt + margin_seconds).ToString + "-" + (endt - margin_seconds_end).ToString + ")</chat>"
        Return result_str4
    End Function


End Module
