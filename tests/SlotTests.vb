''' <summary>
''' Checks slot claiming in Form1.get_ns_number and the related checks against the shared ns and
''' ns_e arrays, which each TestFolder constructor replaces with fresh ones. Claim asks for a slot
''' on channel 1 from ten seconds ago to 100 seconds ahead; the answer is a slot index or a negative
''' code, which the tests pin down case by case.
''' </summary>
Public Class SlotTests
    Private ReadOnly f As New NicojCatch.Form1()
    Private ReadOnly now_time As Integer = time2unix(Now) - 32400

    Private Function Claim(ByVal sid As Integer, ByVal uid As String) As Integer
        Return f.get_ns_number(1, now_time - 10, now_time + 100, sid, uid, "番組" & uid)
    End Function

    <Fact>
    Public Sub GetNsNumberAnswers()
        Dim t As New TestFolder()
        Assert.Equal(0, Claim(1024, "u0"))
        Assert.Equal(1, 共通変数.ns(0).on1)
        ' Claiming the same uid again gives -3.
        Assert.Equal(-3, Claim(1024, "u0"))
        Claim(1024, "u1") : Claim(1024, "u2") : Claim(1024, "u3")
        ' Four slots already hold 1024, so a fifth uid on it gives -4, while service id 141 still
        ' gets slot 4.
        Assert.Equal(-4, Claim(1024, "u4"))
        Assert.Equal(4, Claim(141, "u4"))
        共通変数.ns(4).on1 = -1
        ' With that slot marked -1, the same claim gives -2.
        Assert.Equal(-2, Claim(141, "u4"))
        For i As Integer = 5 To 共通変数.ns_volume - 1
            Assert.Equal(i, Claim(2000 + i, "v" & i))
        Next
        ' Once every index below ns_volume is taken, the answer is -1.
        Assert.Equal(-1, Claim(3000, "w"))
    End Sub

    <Fact>
    Public Sub SlotsLongPastTheirEndAreReleased()
        Dim t As New TestFolder()
        共通変数.ns(0).on1 = 1
        共通変数.ns(0).uid = "old"
        共通変数.ns(0).title = "終わった番組"
        共通変数.ns(0).endt = now_time - 601
        共通変数.ns(1).on1 = -1
        共通変数.ns(1).endt = now_time - 590
        ' Slot 0 ended 601 seconds ago and is reused, with a log line; slot 1, failed and 590
        ' seconds past, is left as it is.
        Assert.Equal(0, Claim(1024, "new"))
        Assert.Equal("new", 共通変数.ns(0).uid)
        Assert.Equal(-1, 共通変数.ns(1).on1)
        Assert.Contains("終わった番組 は既に録画終了しているはずです", 共通変数.logtext1)
    End Sub

    <Fact>
    Public Sub CheckEndtLong2ExtendsRunningSlots()
        Dim t As New TestFolder()
        Claim(1024, "u0")
        Claim(1024, "u1")
        共通変数.reserve_list = New reservestructure() {New reservestructure With {.uid = "u0", .endt = now_time + 500, .title = "番組u1", .sid = 1024}}
        ' Both slots hold service id 1024, and the reservation's later end extends both ns_e
        ' entries.
        Assert.Equal(1, f.check_endt_long2(0))
        Assert.Equal(now_time + 500, 共通変数.ns_e(0))
        Assert.Equal(now_time + 500, 共通変数.ns_e(1))
        共通変数.reserve_list(0).title = "別の番組"
        共通変数.reserve_list(0).endt = now_time + 50
        ' Once the title no longer matches, 0 comes back and ns_e keeps its earlier end.
        Assert.Equal(0, f.check_endt_long2(0))
        Assert.Equal(now_time + 500, 共通変数.ns_e(0))
    End Sub

    <Fact>
    Public Sub CheckJklFileMatchesAJklOnLine()
        Dim t As New TestFolder()
        Dim name As String = "1216_21-番組 [jk1]1024(1797357682)1797390019.jkl"
        t.Write("jkl_on.txt", "1,1024,100,200,other.jkl" & vbCrLf & "1,1024,1000,2000," & name & vbCrLf, "UTF-8")
        ' Only the second jkl_on.txt line matches jk1 with the window 1000 to 2000; the .txt name
        ' is the digits after ')' in the .jkl name.
        Dim found As String() = CType(f.check_jkl_file("jk1", 1000, 2000, 1024), String())
        Assert.Equal(name, found(0))
        Assert.Equal("1797390019.txt", found(1))
        found = CType(f.check_jkl_file("jk2", 1000, 2000, 1024), String())
        Assert.Equal("", found(0))
    End Sub
End Class
