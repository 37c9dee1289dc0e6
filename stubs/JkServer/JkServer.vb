' Stand-in for the comment service, which can't be had here. It serves, on loopback ports,
' the getflv HTTP API (reached through http_proxy; it names the channel's thread and this
' comment socket) and the XML comment socket (a thread request gets the thread's stored chats
' and then each new one; a posted chat is numbered, dated, stored and sent to every connection
' on its thread). Each channel has its own thread, which changes at 04:00 each day.
' Start: mono JkServer.exe [http port, default 8080] [comment port, default 8081]
Public Module JkServer
    Public HttpPort As Integer
    Public XmlPort As Integer
    Private ReadOnly chats As New Dictionary(Of String, List(Of String))
    Private ReadOnly listeners As New Dictionary(Of String, List(Of NetworkStream))
    Private ReadOnly epoch As New Date(1970, 1, 1)

    Public Sub Main(ByVal args As String())
        Start(If(args.Length > 0, CInt(args(0)), 8080), If(args.Length > 1, CInt(args(1)), 8081))
        Console.WriteLine("getflv: http_proxy=http://127.0.0.1:" & HttpPort & "  comments: 127.0.0.1:" & XmlPort)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Port 0 takes a free port; HttpPort and XmlPort tell which.
    ''' </summary>
    Public Sub Start(ByVal http_port As Integer, ByVal xml_port As Integer)
        Dim http As New TcpListener(IPAddress.Loopback, http_port)
        Dim xml As New TcpListener(IPAddress.Loopback, xml_port)
        http.Start()
        xml.Start()
        HttpPort = CType(http.LocalEndpoint, IPEndPoint).Port
        XmlPort = CType(xml.LocalEndpoint, IPEndPoint).Port
        Serve(http, AddressOf Getflv)
        Serve(xml, AddressOf Comments)
    End Sub

    Private Sub Serve(ByVal listener As TcpListener, ByVal handler As Action(Of TcpClient))
        Dim accept As New Thread(
            Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim worker As New Thread(Sub() handler(client))
                    worker.IsBackground = True
                    worker.Start()
                Loop
            End Sub)
        accept.IsBackground = True
        accept.Start()
    End Sub

    ''' <summary>
    ''' The day's thread starts at 04:00; its id is that day's number since 1970 and the channel.
    ''' </summary>
    Public Function ThreadOf(ByVal channel As Integer, ByVal t As Date) As String
        Return ((t.AddHours(-4).Date - epoch).Days * 1000L + channel).ToString()
    End Function

    Private Sub Getflv(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim head As New StringBuilder()
            Dim buffer(4095) As Byte
            Do
                Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                If n <= 0 Then Exit Do
                head.Append(Encoding.ASCII.GetString(buffer, 0, n))
            Loop Until head.ToString().Contains(vbCrLf & vbCrLf)
            Dim m As Match = Regex.Match(head.ToString(), "^GET \S*getflv\?(\S*&)?v=jk(\d+)[&\s]")
            Dim body As String = "error=invalid_v"
            If m.Success Then
                body = "done=true&thread_id=" & ThreadOf(CInt(m.Groups(2).Value), Now) & "&ms=localhost&ms_port=" & XmlPort & "&http_port=" & HttpPort & "&channel_no=" & m.Groups(2).Value & "&"
            End If
            Dim answer As Byte() = Encoding.UTF8.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Length: " & Encoding.UTF8.GetByteCount(body) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body)
            stream.Write(answer, 0, answer.Length)
        End Using
    End Sub

    Private Sub Comments(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim joined As String = Nothing
        Dim pending As New List(Of Byte)
        Dim buffer(4095) As Byte
        Try
            Do
                Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                If n <= 0 Then Exit Do
                For i As Integer = 0 To n - 1
                    If buffer(i) <> 0 Then
                        pending.Add(buffer(i))
                        Continue For
                    End If
                    Dim element As String = Encoding.UTF8.GetString(pending.ToArray())
                    pending.Clear()
                    If element.TrimStart().StartsWith("<thread") Then
                        joined = Join(stream, element)
                    ElseIf element.TrimStart().StartsWith("<chat") Then
                        Post(element)
                    End If
                Next
            Loop
        Catch ex As Exception
        Finally
            If joined IsNot Nothing Then
                SyncLock chats
                    listeners(joined).Remove(stream)
                End SyncLock
            End If
            client.Close()
        End Try
    End Sub

    Private Function Attr(ByVal element As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(element, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    ''' <summary>
    ''' res_from below 0 asks for the last -res_from chats, above 0 for the chats from that number on.
    ''' </summary>
    Private Function Join(ByVal stream As NetworkStream, ByVal element As String) As String
        Dim thread As String = Attr(element, "thread")
        Dim res_from As Integer = CInt(Val(Attr(element, "res_from")))
        SyncLock chats
            Dim stored As List(Of String) = Stored_chats(thread)
            Send(stream, "<thread resultcode=""0"" thread=""" & thread & """ last_res=""" & stored.Count & """ ticket=""0x0"" revision=""1"" server_time=""" & CLng((Date.UtcNow - epoch).TotalSeconds) & """/>")
            Dim first As Integer = stored.Count
            If res_from < 0 Then first = Math.Max(0, stored.Count + res_from)
            If res_from > 0 Then first = res_from - 1
            For i As Integer = first To stored.Count - 1
                Send(stream, stored(i))
            Next
            listeners(thread).Add(stream)
        End SyncLock
        Return thread
    End Function

    Private Sub Post(ByVal element As String)
        Dim thread As String = Attr(element, "thread")
        Dim m As Match = Regex.Match(element, ">(.*)</chat>", RegexOptions.Singleline)
        If thread Is Nothing Or Not m.Success Then Exit Sub
        Dim now_utc As Date = Date.UtcNow
        Dim started As Date = epoch.AddDays(CLng(thread) \ 1000).AddHours(4)
        SyncLock chats
            Dim stored As List(Of String) = Stored_chats(thread)
            Dim chat As String = "<chat thread=""" & thread & """ no=""" & (stored.Count + 1) & """ vpos=""" & CLng((Now - started).TotalSeconds * 100) & """ date=""" & CLng((now_utc - epoch).TotalSeconds) & """"
            For Each name As String In {"mail", "user_id"}
                If Attr(element, name) IsNot Nothing Then chat &= " " & name & "=""" & Attr(element, name) & """"
            Next
            chat &= ">" & m.Groups(1).Value & "</chat>"
            stored.Add(chat)
            For Each listener As NetworkStream In listeners(thread).ToArray()
                Try
                    Send(listener, chat)
                Catch ex As Exception
                    listeners(thread).Remove(listener)
                End Try
            Next
        End SyncLock
    End Sub

    Private Function Stored_chats(ByVal thread As String) As List(Of String)
        If Not chats.ContainsKey(thread) Then
            chats(thread) = New List(Of String)
            listeners(thread) = New List(Of NetworkStream)
        End If
        Return chats(thread)
    End Function

    Private Sub Send(ByVal stream As NetworkStream, ByVal element As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes(element & vbNullChar)
        stream.Write(data, 0, data.Length)
    End Sub
End Module
