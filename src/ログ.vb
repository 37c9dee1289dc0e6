''' <summary>
''' Prepends a timestamped message to the shared log text, newest first.
''' </summary>
Module ログ
    Public Sub log1write(ByVal s As String)
        logtext1 = Now & " " & s & vbCrLf & logtext1
    End Sub
End Module
