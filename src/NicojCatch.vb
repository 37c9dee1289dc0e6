' Declares the program-wide state that every module reads and writes: settings loaded from
' NicojCatch.ini, the parsed reservation list, the station table, log text and icon flags, and a
' fixed pool of socket slots. The structures carry reservations, stations and received comments,
' and two of them implement IComparable so arrays of them can be sorted with Array.Sort.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography

Module 共通変数
    Public watcher As IO.FileSystemWatcher = Nothing
    Public reserve_list() As reservestructure
    Public next1, next2 As reservestructure
    ''' <summary>
    ''' read_ini sets this and logs a notice when the value is 1.
    ''' </summary>
    Public MEM_WRITE As Integer = 0
    Public Apri_END As Integer = 0

    Public icon_status As Integer = 0
    Public icon_blink As Integer = 1
    Public logtext1 As String = ""
    Public logtext1_temp As String = ""
    Public reservetxt_date As Date
    Public _reservetxt_watcher_update As Integer
    Public _reservetxt_check_update As Integer
    Public watcher_lastdate As Date
    '設定ファイルいらん値
    Public timer1count As Integer = 0
    Public timer1now As Integer = 0

    '共通設定
    Public testmode As Integer
    ''' <summary>
    ''' Used as a plain prefix: set_parameter appends "reserve.txt" directly, so the value needs its
    ''' trailing path separator.
    ''' </summary>
    Public reservetxt_path As String
    Public jklpath As String
    Public first_comment_on As Integer
    Public jkl_fullwrite As Integer
    Public margin_seconds As Integer
    Public margin_seconds_end As Integer
    Public edcb_flag13_ng() As Integer
    Public version_str As String = "NicoJcatch v2.18"

    Public Structure sidstructure
        Dim jkid As Integer
        Dim nid As Integer
        Dim sid As Integer
        Dim chiiki As String
        Dim jigyousha As String

        ''' <summary>
        ''' Compares sid with the argument's string form, so a string or number holding a sid
        ''' matches; an empty or Nothing argument returns False.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim jk_str As String = CStr(obj)
            If jk_str = "" Then Return False
            If Me.sid = jk_str Then
                Return True
            End If
            Return False
        End Function
    End Structure
    Public ch_list() As sidstructure

    'nicolive用
    Public ns_volume = 30
    Public ns(ns_volume) As nsstructure
    Public ns_e(ns_volume) As Integer
    Public past_comment As Integer = -10 'ニコニコ実況番組開始何秒前からコメント取得を始めるか

    Public Structure reservestructure
        Implements IComparable
        Dim startt As Integer
        Dim endt As Integer
        Dim jk_channel As String
        Dim jk_num As Integer
        Dim title As String
        Dim sid As Integer
        Dim uid As String
        Dim margin As Integer

        ''' <summary>
        ''' Orders by end time only, so Array.Sort puts the reservation that finishes first at index
        ''' 0.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            With CType(obj, reservestructure)
                Return endt.CompareTo(.endt)
            End With
        End Function
    End Structure

    Public Structure resustructure
        Implements IComparable
        Dim message As String
        Dim mtime As Integer
        Dim dtime As Date
        Dim user_id As String
        Dim xml As String

        ''' <summary>
        ''' Sorting uses mtime alone; dtime and message play no part.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            With CType(obj, resustructure)
                Return mtime.CompareTo(.mtime)
            End With
        End Function

        ''' <summary>
        ''' Matches when the argument's string form equals the stored xml, so a comment can be
        ''' looked up by its xml text.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim xml_write As String = CStr(obj)
            If xml_write = "" Then Return False
            If Me.xml = xml_write Then
                Return True
            End If
            Return False
        End Function
    End Structure

    'nicolive用
    Public Structure nsstructure
        Dim on1 As Integer
        Dim ns As System.Net.Sockets.NetworkStream
        Dim jk_number As Integer
        Dim startt As Integer
        Dim endt As Integer
        Dim sid As Integer
        Dim uid As String
        Dim title As String
        Dim jklfilename As String
        Dim MEM_data As String
    End Structure
End Module
