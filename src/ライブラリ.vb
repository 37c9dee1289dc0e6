' Shared helpers for the rest of the program: number and date conversion, substring extraction
' between markers, an HTTP GET that folds failures into an error string, and file and text
' utilities. Several helpers swallow exceptions and return a neutral value (-1, "" or Nothing) or
' write to the log through log1write instead of throwing, so callers check results rather than
' catch.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography

Module ライブラリ
    ''' <summary>
    ''' A "0x" prefix selects hex parsing, so "0x0400" gives 1024 and malformed hex gives -1.
    ''' Anything else goes through Val, so "1024" gives 1024 and non-numeric text gives 0.
    ''' </summary>
    Public Function h16_10(ByVal s As String) As Integer
        Dim h As Integer = 0
        s = trim8(s)
        If s.IndexOf("0x") = 0 Then
            Try
                If s.Length > 0 Then
                    h = Convert.ToInt32(s, 16)
                Else
                    h = -1
                End If
            Catch ex As Exception
                h = -1
            End Try
        Else
            h = Val(trim8(s))
        End If
        Return h
    End Function

    ''' <summary>
    ''' Counts seconds from 1970-01-01 00:00 with no time-zone conversion, so the result is on the
    ''' same clock as t. A difference outside Integer range is logged and replaced by now plus two
    ''' hours (7200 s).
    ''' </summary>
    Public Function time2unix(ByVal t As Date) As Integer
        Dim u As Integer = 0
        Try
            u = DateDiff("s", New Date(1970, 1, 1, 0, 0, 0), t)
        Catch ex As Exception
            log1write("【エラー】" & t & "のunixtimeへの変換に失敗しました。2時間後にセットしました。" & ex.Message)
            u = time2unix(Now) + (60 * 60 * 2)
        End Try
        Return u
    End Function

    ''' <summary>
    ''' Inverse of time2unix on the same clock; for example, 60 gives 1970-01-01 00:01:00. The
    ''' result is rebuilt from its date and time strings in the current culture.
    ''' </summary>
    Public Function unix2time(ByVal u As Integer) As Date
        Dim s As Date
        s = New Date(1970, 1, 1, 0, 0, 0, 0).AddSeconds(u)
        Return CDate(s.ToShortDateString & " " & s.ToLongTimeString)
    End Function

    ''' <summary>
    ''' Returns the text between the first findstr at or after startpos and the next endstr after
    ''' it. It returns "" when either is missing, when endstr starts past endpos, or on any
    ''' exception. For example, "&lt;a&gt;x&lt;/a&gt;" with "&lt;a&gt;" and "&lt;/a&gt;" gives "x".
    ''' strdat is only read.
    ''' </summary>
    Public Function Instr_pickup(ByRef strdat As String, ByVal findstr As String, ByVal endstr As String, Optional ByVal startpos As Integer = 0, Optional ByVal endpos As Integer = 2147483647)
        Dim i As Integer
        Dim j As Integer
        Dim res As String = ""

        Try
            i = strdat.IndexOf(findstr, startpos)
            j = strdat.IndexOf(endstr, i + findstr.Length)
            If i >= 0 And j > i And j <= endpos Then
                res = strdat.Substring(i + findstr.Length, j - i - findstr.Length)
            End If
        Catch ex As Exception
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Same idea with 1-based Mid/InStr positions: a startpos above 0 first drops the characters
    ''' before it, and 0 keeps the whole string.
    ''' </summary>
    Public Function Instr_pickup_old(ByVal strdat As String, ByVal findstr As String, ByVal endstr As String, ByVal startpos As Integer)
        Dim spos As Integer
        Dim epos As Integer
        Dim data_res As String = ""
        Dim data_len As Integer

        data_len = Len(strdat)
        If startpos > 0 Then strdat = Mid(strdat, startpos, data_len - startpos + 1)
        data_len = Len(strdat)
        spos = InStr(strdat, findstr)
        If spos > 0 Then
            strdat = Mid(strdat, spos + Len(findstr), data_len - spos + Len(findstr))
            epos = InStr(strdat, endstr)
            If epos > 0 Then
                data_res = Mid(strdat, 1, epos - 1)
            End If
        End If
        Return data_res
    End Function

    ''' <summary>
    ''' Issues a GET with a 12-second timeout and decodes the body with the given encoding name,
    ''' Shift_JIS by default.
    ''' </summary>
    Public Function Check_Exist_URL(ByVal url As String, Optional ByVal html_check_textcode As String = "") As String
        Dim result As String = ""
        Dim html_code As System.Text.Encoding
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), System.Net.HttpWebRequest)
        request.Timeout = 12000
        request.KeepAlive = False

        Dim html_data As String = ""
        Dim statusCode As Integer
        Dim statusDescription, realurl As String
        Dim response As HttpWebResponse = Nothing
        Dim resStrm As Stream

        Try
            response = CType(request.GetResponse, HttpWebResponse)
            If 0 < html_check_textcode.Length Then
                html_code = System.Text.Encoding.GetEncoding(html_check_textcode)      '指定
            Else
                html_code = System.Text.Encoding.GetEncoding("shift_jis")      '指定
            End If
            resStrm = response.GetResponseStream

            Dim sr As New System.IO.StreamReader(resStrm, html_code)
            html_data = sr.ReadToEnd()
            sr.Close()
            realurl = response.ResponseUri.ToString()
            statusCode = response.StatusCode
            statusDescription = response.StatusDescription
            response.Close()
        Catch ex As WebException
            ' HTTP error statuses arrive as a ProtocolError carrying the response; other failures,
            ' such as timeouts, leave statusCode at 0.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                Dim res As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                realurl = res.ResponseUri.ToString()
                statusCode = res.StatusCode
                statusDescription = res.StatusDescription
                res.Close()
            Else
                realurl = ""
                statusCode = 0
                statusDescription = ex.Message
            End If
        Finally
            If response IsNot Nothing Then response.Close()
        End Try

        ' Only a 200 yields the body; anything else becomes "[ERROR] " plus the code, for example
        ' "[ERROR] 404" or "[ERROR] 0".
        If statusCode = 200 Then
            result = html_data
        Else
            result = "[ERROR] " & statusCode
        End If
        Return result
    End Function

    ''' <summary>
    ''' Removes tabs, CR-LF pairs and double quotes as well as outer spaces, so a tab followed by
    ''' "0x10" in quotes becomes 0x10. A lone CR or LF stays.
    ''' </summary>
    Public Function trim8(ByVal s As String) As String
        s = Trim(s)
        s = s.Replace(vbTab, "").Replace(vbCrLf, "").Replace("""", "")
        s = Trim(s)
        Return s
    End Function

    ''' <summary>
    ''' Swaps each character Windows forbids in file names for a full-width or typographic
    ''' lookalike, so titles can become file names.
    ''' </summary>
    Public Function filenamefix(ByVal s As String) As String
        s = s.Replace("\", "￥")
        s = s.Replace("/", "／")
        s = s.Replace(":", "：")
        s = s.Replace("*", "＊")
        s = s.Replace("?", "？")
        s = s.Replace("""", ChrW(&H201D))
        s = s.Replace("<", "＜")
        s = s.Replace(">", "＞")
        s = s.Replace("|", "｜")
        Return s
    End Function

    ''' <summary>
    ''' Pads to two digits after Val, so 7 or "7" gives "07" and 12 gives "12".
    ''' </summary>
    Public Function keta2(ByVal s) As String
        Dim h As String = ""
        Dim i As Integer
        i = Val(s.ToString)
        If i < 10 Then
            h = "0" & i.ToString
        Else
            h = i.ToString
        End If
        Return h
    End Function

    ''' <summary>
    ''' Returns 1 or 0 so callers can test with &lt;= 0.
    ''' </summary>
    Public Function file_exist(ByVal path As String) As Integer
        If File.Exists(path) Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Returns Nothing when the file can't be read.
    ''' </summary>
    Public Function file2line(ByVal path As String, ByVal encode As String) As String()
        Try
            ' An unknown encoding name throws inside the Try as well, so it also yields Nothing.
            Return File.ReadAllLines(path, Encoding.GetEncoding(encode))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the file can't be read.
    ''' </summary>
    Public Function file2str(ByVal path As String, ByVal encode As String) As String
        Try
            Return File.ReadAllText(path, Encoding.GetEncoding(encode))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole file; a failure is logged instead of thrown.
    ''' </summary>
    Public Sub str2file(ByVal path As String, ByVal s As String, ByVal encode As String)
        Try
            File.WriteAllText(path, s, Encoding.GetEncoding(encode))
        Catch ex As Exception
            log1write(path & "の書き込みに失敗しました。" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts non-overlapping matches, since each search resumes after the previous match: "aaaa"
    ''' with "aa" gives 2.
    ''' </summary>
    Public Function countstr(ByVal html As String, ByVal s As String) As Integer
        Dim count As Integer = 0
        Dim i As Integer = 0
        i = html.IndexOf(s)
        Do While i >= 0
            count = count + 1
            i = html.IndexOf(s, i + s.Length)
        Loop
        Return count
    End Function
End Module
