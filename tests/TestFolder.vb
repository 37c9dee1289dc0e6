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
        共通変数.first_comment_on = 0
        共通変数.jkl_fullwrite = 0
        共通変数.margin_seconds = 0
        共通変数.margin_seconds_end = 0
        共通変数.MEM_WRITE = 0
        共通変数.icon_blink = 1
        共通変数.Apri_END = 0
        共通変数.watcher = Nothing
        共通変数.ns = New nsstructure(共通変数.ns_volume) {}
        共通変数.ns_e = New Integer(共通変数.ns_volume) {}
    End Sub

    Private Shared service_started As Boolean

    ''' <summary>
    ''' Starts the comment-service stand-in once, on free ports, and points the program's getflv
    ''' requests at it as http_proxy does.
    ''' </summary>
    Public Shared Sub StartService()
        If Not service_started Then
            JkServer.JkServer.Start(0, 0)
            service_started = True
        End If
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & JkServer.JkServer.HttpPort)
    End Sub

    ''' <summary>
    ''' Posts a chat to the channel's current thread, as a viewer would.
    ''' </summary>
    Public Shared Sub Post(ByVal channel As Integer, ByVal ParamArray texts() As String)
        Using client As New Net.Sockets.TcpClient("127.0.0.1", JkServer.JkServer.XmlPort)
            For Each text As String In texts
                Dim data As Byte() = Encoding.UTF8.GetBytes("<chat thread=""" & JkServer.JkServer.ThreadOf(channel, Now) & """ mail=""184"" user_id=""tester"">" & text & "</chat>" & vbNullChar)
                client.GetStream().Write(data, 0, data.Length)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A comment server for one connection: it reads the thread request, sends each part as its
    ''' own packet, then closes. Returns its port.
    ''' </summary>
    Public Shared Function ServeOnce(ByVal ParamArray parts() As String) As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                    client.GetStream().Read(New Byte(199) {}, 0, 200)
                    For Each part As String In parts
                        Dim data As Byte() = Encoding.UTF8.GetBytes(part)
                        client.GetStream().Write(data, 0, data.Length)
                        Threading.Thread.Sleep(300)
                    Next
                End Using
                listener.Stop()
            End Sub)
        Return CType(listener.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    ''' <summary>
    ''' A reservation on the service id's channel from start, length seconds long.
    ''' </summary>
    Public Shared Function OnAirLine(ByVal title As String, ByVal sid As Integer, ByVal start As Date, ByVal length As Integer) As String
        Return ReserveLine(start.ToString("yyyy\/MM\/dd"), start.ToString("HH\:mm\:ss"), "0:" & (length \ 60).ToString("00") & ":" & (length Mod 60).ToString("00"), title, "", sid)
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer)
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Now < limit, "timed out")
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Runs one tick of Form1's timer, as the running program does each second.
    ''' </summary>
    Public Shared Sub Tick(ByVal f As NicojCatch.Form1)
        GetType(NicojCatch.Form1).GetMethod("Timer1_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, New Object() {f, EventArgs.Empty})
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
