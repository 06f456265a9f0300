' Stand-in for CutMedia.exe (an ffmpeg build): converts Windows-like paths and runs /usr/bin/ffmpeg.
Module CutMedia
    Function Main(args As String()) As Integer
        Dim a As New Collections.Generic.List(Of String)(args)
        Dim tempList As String = Nothing
        For i = 0 To a.Count - 1
            Dim isInput = i > 0 AndAlso a(i - 1) = "-i"
            Dim isOutput = i = a.Count - 1 AndAlso Not a(i).StartsWith("-")
            If isInput OrElse isOutput OrElse a(i).Contains("\") Then a(i) = UnixPath(a(i))
            ' Old-build syntax: libvo_aacenc is "aac" here; overlay's third value (old rgb flag) now means eof_action=endall.
            If a(i) = "libvo_aacenc" Then a(i) = "aac"
            If i > 0 AndAlso a(i - 1) = "-filter_complex" Then a(i) = Text.RegularExpressions.Regex.Replace(a(i), "^(overlay=[^:]+:[^:]+):1$", "$1")
        Next
        ' -f concat: rewrite the GB2312 list as UTF-8 with absolute paths and allow them with -safe 0.
        For i = 0 To a.Count - 3
            If a(i) = "-f" AndAlso a(i + 1) = "concat" Then
                Dim j = a.IndexOf("-i", i + 2)
                If j < 0 OrElse j + 1 >= a.Count Then Exit For
                tempList = Path.GetTempFileName()
                File.WriteAllText(tempList, ConvertList(a(j + 1)), New Text.UTF8Encoding(False))
                a(j + 1) = tempList
                a.InsertRange(j, {"-safe", "0"})
                Exit For
            End If
        Next
        Dim cmd As String = "-nostdin -hide_banner -loglevel error"
        For Each s In a
            cmd &= " """ & s.Replace("\", "\\").Replace("""", "\""") & """"
        Next
        Dim si As New ProcessStartInfo("/usr/bin/ffmpeg", cmd)
        si.UseShellExecute = False
        Dim p = Process.Start(si)
        p.WaitForExit()
        If tempList IsNot Nothing Then File.Delete(tempList)
        Return p.ExitCode
    End Function

    Function ConvertList(listFile As String) As String
        Dim sb As New Text.StringBuilder
        For Each line In File.ReadAllText(listFile, Text.Encoding.GetEncoding("GB2312")).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            Dim t = line.Trim()
            If t.StartsWith("file ") Then
                Dim f = t.Substring(5).Trim()
                If f.Length >= 2 AndAlso f.StartsWith("'") AndAlso f.EndsWith("'") Then f = f.Substring(1, f.Length - 2)
                t = "file '" & UnixPath(f).Replace("'", "'\''") & "'"
            End If
            sb.Append(t & vbLf)
        Next
        Return sb.ToString()
    End Function
End Module
