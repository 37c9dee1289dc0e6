''' <summary>
''' Checks how settings and the channel list are loaded into the shared 共通変数 fields: set_parameter
''' from NicojCatch.ini, read_ini on a short or missing ini, and ch_sid_load from the ch_sid.txt
''' that each TestFolder copies in.
''' </summary>
Public Class StartupTests
    <Fact>
    Public Sub SetParameterReadsTheIniValues()
        Dim t As New TestFolder()
        ' The ini mixes a trailing "; comment", a braced list and an unknown key; the asserts
        ' below expect the comment to be dropped and the list to be read as {5, 6}.
        t.WriteIni("first_comment_on=1 ; comment", "jkl_fullwrite=1", "margin_seconds=16", "margin_seconds_end=30", "EDCB_flag13_NG={5, 6}", "past_comment=-20", "icon_blink=0", "MEM_WRITE=1", "unknown_key=3")
        t.Write("reserve.txt", "")
        ch_sid_load()
        set_parameter()
        ' Folder paths keep the trailing '/' that WriteIni writes.
        Assert.Equal(t.Path & "/", 共通変数.reservetxt_path)
        Assert.Equal(t.Path & "/", 共通変数.jklpath)
        Assert.Equal(1, 共通変数.first_comment_on)
        Assert.Equal(1, 共通変数.jkl_fullwrite)
        Assert.Equal(16, 共通変数.margin_seconds)
        Assert.Equal(30, 共通変数.margin_seconds_end)
        Assert.Equal(New Integer() {5, 6}, 共通変数.edcb_flag13_ng)
        Assert.Equal(-20, 共通変数.past_comment)
        Assert.Equal(0, 共通変数.icon_blink)
        Assert.Equal(1, 共通変数.MEM_WRITE)
        Assert.Contains("【メモリ記録】", 共通変数.logtext1)
    End Sub

    <Fact>
    Public Sub DefaultsWhenKeysAreLeftOut()
        Dim t As New TestFolder()
        t.WriteIni("past_comment=15")
        t.Write("reserve.txt", "")
        set_parameter()
        Assert.Equal(New Integer() {5}, 共通変数.edcb_flag13_ng)
        ' A positive past_comment is stored negated, and a missing EDCB_flag13_NG gives {5}.
        Assert.Equal(-15, 共通変数.past_comment)
    End Sub

    <Fact>
    Public Sub TooFewKeysAreCountedAsTooFew()
        Dim t As New TestFolder()
        t.Write("NicojCatch.ini", "testmode=0" & vbCrLf & "MEM_WRITE=0" & vbCrLf & "no value line" & vbCrLf)
        ' An ini with two keys and a line without '=' gives 1; no ini at all gives 0.
        Assert.Equal(1, read_ini())
        File.Delete(Path.Combine(t.Path, "NicojCatch.ini"))
        Assert.Equal(0, read_ini())
    End Sub

    <Fact>
    Public Sub ChannelListComesFromChSidTxt()
        Dim t As New TestFolder()
        ch_sid_load()
        Dim nhk As sidstructure = Array.Find(共通変数.ch_list, Function(c) c.sid = 1024)
        Assert.Equal(1, nhk.jkid)
        Assert.Equal(&H7FE0, nhk.nid)
        Assert.Equal("東京", nhk.chiiki)
        File.Delete(Path.Combine(t.Path, "ch_sid.txt"))
        ch_sid_load()
        ' Without ch_sid.txt the list is empty, not Nothing, and the log names the file.
        Assert.Empty(共通変数.ch_list)
        Assert.Contains("ch_sid.txt", 共通変数.logtext1)
    End Sub
End Class
