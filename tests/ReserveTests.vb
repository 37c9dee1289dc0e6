''' <summary>
''' Checks read_reservetxt against six reserve.txt lines built with ReserveLine, after the channel
''' list and parameters are loaded; four lines are expected to become reserve_list entries, each
''' with its jk channel, margin-shifted start and end, and uid.
''' </summary>
Public Class ReserveTests
    ''' <summary>
    ''' Whole seconds since 1970 minus 32400, the form these tests give the program's times in; for
    ''' example, 1970-01-01 09:00 gives 0.
    ''' </summary>
    Private Shared Function Shifted(ByVal d As Date) As Integer
        Return CInt((d - New Date(1970, 1, 1)).TotalSeconds) - 32400
    End Function

    Private Shared Function Find(ByVal title As String) As reservestructure
        Return Array.Find(共通変数.reserve_list, Function(r) r.title = title)
    End Function

    <Fact>
    Public Sub ReadReservetxtMapsEachLineToItsChannel()
        Dim t As New TestFolder()
        t.WriteIni("margin_seconds=16", "margin_seconds_end=30")
        t.Write("reserve.txt", String.Join(vbCrLf, {
            TestFolder.ReserveLine("2030/01/05(土)", "21:00:00", "0:54:00", "ドラマ", "ＮＨＫ総合", 1024),
            TestFolder.ReserveLine("2030/01/06(日)", "19:00:00", "1:00:00", "ニュース", "BS日テレ", 141),
            TestFolder.ReserveLine("2030/01/07", "20:00:00", "0:30:00", "中継", "NHK総合1・東京", 291),
            TestFolder.ReserveLine("2030/01/07", "21:00:00", "0:30:00", "別局", "ＮＨＫ総合", 291),
            TestFolder.ReserveLine("2030/01/08", "22:00:00", "0:30:00", "除外", "テレビ東京", 1072, 5),
            TestFolder.ReserveLine("2030/13/45", "22:00:00", "0:30:00", "不正", "テレビ東京", 1072)}))
        ch_sid_load()
        set_parameter()
        Dim f As New NicojCatch.Form1()
        f.read_reservetxt()

        Assert.Equal(4, 共通変数.reserve_list.Length)
        Dim drama As reservestructure = Find("ドラマ")
        Assert.Equal("jk1", drama.jk_channel)
        Assert.Equal(1, drama.jk_num)
        Assert.Equal(Shifted(New Date(2030, 1, 5, 21, 0, 0)) - 16, drama.startt)
        Assert.Equal(Shifted(New Date(2030, 1, 5, 21, 54, 0)) + 30, drama.endt)
        ' The uid is the service id followed by the start in unshifted seconds, hence the 32400
        ' added back.
        Assert.Equal("1024" & (Shifted(New Date(2030, 1, 5, 21, 0, 0)) + 32400).ToString(), drama.uid)
        Assert.Equal("jk141", Find("ニュース").jk_channel)
        Assert.Equal("jk1", Find("中継").jk_channel)
        Assert.Equal("", Find("別局").jk_channel)
        Assert.Contains("6行目", 共通変数.logtext1)
        ' The announced next time is 21:00 less the 16 margin seconds.
        Assert.Contains("次の予約: [" & CStr(New Date(2030, 1, 5, 20, 59, 44)) & "] ドラマ", 共通変数.logtext1)
        f.Dispose()
    End Sub
End Class
