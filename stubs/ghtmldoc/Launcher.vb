' Stand-in for HTMLDOC's Windows program ghtmldoc.exe, which can't be run here: a launcher that runs
' Debian's htmldoc with the arguments it is given, their backslashes turned into slashes, --datadir
' pointed at htmldoc's own data.
Module Launcher

    Function Main(ByVal Arguments() As String) As Integer
        Dim Passed As New List(Of String)
        For i As Integer = 0 To Arguments.Length - 1
            Dim Argument As String = Arguments(i).Replace("\", "/")
            If i > 0 AndAlso Arguments(i - 1) = "--datadir" Then Argument = "/usr/share/htmldoc"
            Passed.Add(Argument)
        Next
        Dim Info As New ProcessStartInfo("htmldoc", String.Join(" ", Passed.Select(AddressOf Quote))) With {.UseShellExecute = False}
        Using Htmldoc As Process = Process.Start(Info)
            Htmldoc.WaitForExit()
            Return Htmldoc.ExitCode
        End Using
    End Function

    Private Function Quote(ByVal Argument As String) As String
        Return """" & Argument.Replace("""", "\""") & """"
    End Function

End Module
