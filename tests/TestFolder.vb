<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh working folder for one test: the program reads NicojCatch.ini, ch_sid.txt and
''' jkl_on.txt from the current folder, so each test runs in its own.
''' </summary>
Public Class TestFolder
    Public ReadOnly Path As String

    Public Sub New()
        Path = IO.Path.Combine(IO.Path.GetTempPath(), "nicojcatch-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path)
        File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ch_sid.txt"), IO.Path.Combine(Path, "ch_sid.txt"))
        Environment.CurrentDirectory = Path
        共通変数.logtext1 = ""
        共通変数.reserve_list = Nothing
        共通変数.edcb_flag13_ng = Nothing
        共通変数.past_comment = -10
    End Sub

    Public Sub Write(ByVal name As String, ByVal text As String, Optional ByVal encode As String = "shift_jis")
        File.WriteAllText(IO.Path.Combine(Path, name), text, Encoding.GetEncoding(encode))
    End Sub

    ''' <summary>
    ''' An ini whose folders are this one, with the given extra lines.
    ''' </summary>
    Public Sub WriteIni(ByVal ParamArray lines() As String)
        Write("NicojCatch.ini", "reservetxt_path=" & Path & "/" & vbCrLf & "nicojk_path=" & Path & "/" & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    ''' <summary>
    ''' A reserve.txt line with the fields the program reads and the rest blank.
    ''' </summary>
    Public Shared Function ReserveLine(ByVal day As String, ByVal time As String, ByVal length As String, ByVal title As String, ByVal station As String, ByVal sid As Integer, Optional ByVal flag As Integer = 1) As String
        Dim f(22) As String
        For i As Integer = 0 To 22
            f(i) = "0"
        Next
        f(0) = day : f(1) = time : f(2) = length : f(3) = title : f(4) = station : f(7) = sid.ToString() : f(12) = flag.ToString()
        Return String.Join(vbTab, f)
    End Function
End Class
