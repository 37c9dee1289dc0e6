' Loads startup configuration. set_parameter checks that NicojCatch.ini exists, parses it through
' read_ini into the shared variables, checks for reserve.txt under reservetxt_path, and then fills
' defaults. read_ini returns how many recognised keys it met, and set_parameter needs at least
' two. ch_sid_load separately builds the station table ch_list from the tab-separated ch_sid.txt.
Imports System
Imports System.Net.Sockets
Imports System.Security.Cryptography

Module 初期設定

    Public Sub set_parameter()
        Dim t1 As String = ""
        Dim read_rc As Integer = 0

        'nicojk.ini読み込み
        If file_exist("NicojCatch.ini") <= 0 Then
            MsgBox("NicojCatch.iniが見つかりません。")
            Form1.Close()
        Else
            read_rc = read_ini()
            ' read_ini returns 0 for a missing or empty file, because False converts to 0, so that
            ' case also reports missing keys.
            If read_rc <= 1 Then
                MsgBox("NicojCatch.iniの項目が不足しています。")
                Form1.Close()
            End If
        End If
        If file_exist(共通変数.reservetxt_path & "reserve.txt") <= 0 Then t1 = t1 & "reserve.txtが見つかりません。"
        If t1.Length > 0 Then
            MsgBox(t1 & "NicojCatch.iniを確認してください。")
            Form1.Close()
        End If

        '初期値設定
        If 共通変数.edcb_flag13_ng Is Nothing Then
            ReDim Preserve 共通変数.edcb_flag13_ng(0)
            共通変数.edcb_flag13_ng(0) = 5
        Else
            If 共通変数.edcb_flag13_ng.Length = 0 Then
                ReDim Preserve 共通変数.edcb_flag13_ng(0)
                共通変数.edcb_flag13_ng(0) = 5
            End If
        End If
        ' read_ini stores the negated ini value, so ini -10 arrives here as 10 and is flipped to
        ' -10, matching ini 10.
        If 共通変数.past_comment > 0 Then
            共通変数.past_comment = 0 - 共通変数.past_comment
        End If
    End Sub

    Public Function read_ini() As Integer
        Dim inidat() As String
        Dim i, j As Integer
        Dim t1() As String
        Dim t2() As String
        Dim read_count As Integer = 0
        Dim t As String = ""

        inidat = file2line("NicojCatch.ini", "shift_jis")
        If inidat Is Nothing Then Return False
        If inidat.Length <= 0 Then Return False

        ' Each Shift_JIS line is trimmed with trim8 and cut at the first ";" or "#". So
        ' "margin_seconds = 30 ; note" yields the key margin_seconds and the value 30.
        For i = 0 To inidat.Length - 1
            inidat(i) = trim8(inidat(i))
            If inidat(i).IndexOf(";") >= 0 Then
                inidat(i) = inidat(i).Substring(0, inidat(i).IndexOf(";"))
            End If
            If inidat(i).IndexOf("#") >= 0 Then
                inidat(i) = inidat(i).Substring(0, inidat(i).IndexOf("#"))
            End If
            ' Everything after a second "=" in a line is dropped, and lines without "=" are
            ' skipped.
            t1 = inidat(i).Split("=")
            If t1 Is Nothing Then Continue For
            If t1.Length <= 1 Then Continue For
            For j = 0 To t1.Length - 1
                t1(j) = trim8(t1(j))
            Next
            ' Keys are matched case-sensitively; edcb_flag13_ng also accepts the spelling
            ' EDCB_flag13_NG. Each matched key counts once per occurrence, so a repeated key
            ' counts twice, and MEM_WRITE is not counted.
            Select Case t1(0)
                Case "nicojk_path"
                    jklpath = t1(1)
                    read_count = read_count + 1
                Case "reservetxt_path"
                    reservetxt_path = t1(1)
                    read_count = read_count + 1
                Case "first_comment_on"
                    first_comment_on = Val(t1(1))
                    read_count = read_count + 1
                Case "testmode"
                    testmode = Val(t1(1))
                    read_count = read_count + 1
                Case "jkl_fullwrite"
                    jkl_fullwrite = Val(t1(1))
                    read_count = read_count + 1
                Case "margin_seconds"
                    margin_seconds = Val(t1(1))
                    read_count = read_count + 1
                Case "margin_seconds_end"
                    margin_seconds_end = Val(t1(1))
                    read_count = read_count + 1
                Case "edcb_flag13_ng", "EDCB_flag13_NG"
                    ' Braces and parentheses are stripped before splitting, so "{5, 6}" becomes
                    ' entries 5 and 6, replacing any earlier list.
                    t1(1) = t1(1).Replace("{", "").Replace("}", "").Replace("(", "").Replace(")", "")
                    t2 = t1(1).Split(",")
                    If t2 Is Nothing Then
                    ElseIf t2.Length <= 0 Then
                    Else
                        ReDim Preserve edcb_flag13_ng(t2.Length - 1)
                        For j = 0 To t2.Length - 1
                            edcb_flag13_ng(j) = Val(trim8(t2(j)))
                        Next
                    End If
                    read_count = read_count + 1
                Case "past_comment"
                    past_comment = -Val(t1(1))
                    read_count = read_count + 1
                Case "icon_blink"
                    icon_blink = Val(t1(1))
                    read_count = read_count + 1
                Case "MEM_WRITE"
                    MEM_WRITE = Val(t1(1))
                    If MEM_WRITE = 1 Then
                        log1write("【メモリ記録】コメントデータはメモリ上に記録されスレッド終了後ファイルに書き込まれます")
                    End If
            End Select
        Next
        Return read_count
    End Function

    ''' <summary>
    ''' ch_sid.txt has one station a line: jkid, nid, sid, chiiki and jigyousha, tab-separated.
    ''' Numbers may be written as "0x0400" or "1024". An unreadable file leaves ch_list empty.
    ''' </summary>
    Public Sub ch_sid_load()
        ' Read as UTF-8, unlike the Shift_JIS ini.
        Dim lines() As String = file2line("ch_sid.txt", "UTF-8")
        Dim list As New List(Of sidstructure)
        If lines Is Nothing Then
            log1write("ch_sid.txtの読み込みに失敗しました。")
        Else
            For Each line As String In lines
                Dim h() As String = line.Split(CChar(vbTab))
                ' Lines with fewer than five tab fields, such as blank lines, are skipped; extra
                ' fields are ignored.
                If h.Length < 5 Then Continue For
                ' sidstructure is a value type, so each Add stores its own copy of ch.
                Dim ch As sidstructure
                ch.jkid = h16_10(h(0))
                ch.nid = h16_10(h(1))
                ch.sid = h16_10(h(2))
                ch.chiiki = trim8(h(3))
                ch.jigyousha = trim8(h(4))
                list.Add(ch)
            Next
        End If
        ' ch_list is replaced wholesale on every call.
        ch_list = list.ToArray()
    End Sub
End Module
