' Stand-in for Windows explorer.exe: reports what it was asked to show, on stdout and in ./explorer.log.
Module Explorer
    Sub Main(args As String())
        Dim line As String = "explorer: " & String.Join(" ", args)
        Console.WriteLine(line)
        File.AppendAllText("explorer.log", line & vbLf)
    End Sub
End Module
