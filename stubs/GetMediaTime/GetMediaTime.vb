' Stand-in for GetMediaTime.exe (MediaInfoT.dll reader): answers MediaJoin's registry requests using ffprobe.
Module GetMediaTime
    Const App As String = "MediaJoin", Sec As String = "Default"

    Sub Main()
        Dim v As String = GetSetting(App, Sec, "Cmd", "")
        If v = "Do" Then
            DoList()
            Store("Cmd", "Over")
        End If
        For Each k In New String() {"Cmd", "Cmd0", "Cmd1", "Cmd2", "Cmd3", "Cmd4", "Cmd5", "Cmd6", "Cmd7"}
            v = GetSetting(App, Sec, k, "")
            If v.StartsWith("V") Then
                Dim info = Probe(Mid(v, 2))
                Dim answer As String = If(info Is Nothing, "", Hms(info(0)))
                If GetSetting(App, Sec, k, "") = v Then Store(k, answer)
            End If
        Next
        ' Licence check: the stand-in always refuses.
        If GetSetting(App, Sec, "Reg", "").StartsWith("V") Then Store("Reg", "0")
    End Sub

    ' Sets a value as SaveSetting does. Mono keeps the values in one file that SaveSetting rewrites in
    ' place, and the program, polling it meanwhile, would read it empty; so the new file is written
    ' beside it and moved over it.
    Sub Store(name As String, value As String)
        Dim f = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".mono/registry/CurrentUser/software/vb and vba program settings", App.ToLower(), Sec.ToLower(), "values.xml")
        Dim x = Xml.Linq.XElement.Load(f)
        Dim e = x.Elements("value").FirstOrDefault(Function(v) v.Attribute("name").Value = name)
        If e Is Nothing Then
            e = New Xml.Linq.XElement("value", New Xml.Linq.XAttribute("name", name), New Xml.Linq.XAttribute("type", "string"))
            x.Add(e)
        End If
        e.Value = value
        File.WriteAllText(f & ".new", x.ToString())
        File.Replace(f & ".new", f, Nothing)
    End Sub

    ' Answers tmp.tmp: one "hh:mm:ss.fff|width|height|total" line per listed file.
    Sub DoList()
        Dim candidates = {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tmp.tmp"),
                          UnixPath(Left(Environ("windir"), 3) & "tmp\tmp.tmp")}
        Dim f As String = Nothing
        For Each c In candidates
            If File.Exists(c) AndAlso (f Is Nothing OrElse File.GetLastWriteTime(c) > File.GetLastWriteTime(f)) Then f = c
        Next
        If f Is Nothing Then Exit Sub
        Dim gb = Text.Encoding.GetEncoding("GB2312")
        Dim sb As New Text.StringBuilder
        For Each line In File.ReadAllText(f, gb).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            If line.Trim() = "" Then Continue For
            Dim info = Probe(line.Trim())
            If info IsNot Nothing Then
                sb.Append(Hms(info(0)) & "|" & info(1) & "|" & info(2) & "|" & Math.Round(CDbl(info(0)), 3).ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            sb.Append(vbCrLf)
        Next
        File.WriteAllText(f, sb.ToString(), gb)
    End Sub

    ' {seconds, width, height} of a media file via ffprobe, or Nothing when unreadable.
    Function Probe(p As String) As Object()
        Try
            Dim full = UnixPath(p)
            If Not File.Exists(full) Then Return Nothing
            Dim si As New ProcessStartInfo("ffprobe", "-v error -show_entries format=duration:stream=width,height -of default=nw=1 """ & full.Replace("\", "\\").Replace("""", "\""") & """")
            si.UseShellExecute = False
            si.RedirectStandardOutput = True
            Dim pr = Process.Start(si)
            Dim out = pr.StandardOutput.ReadToEnd()
            pr.WaitForExit()
            Dim dur As Double = -1, w As String = "", h As String = ""
            For Each l In out.Split(ChrW(10))
                Dim kv = l.Trim().Split("="c)
                If kv.Length <> 2 Then Continue For
                If kv(0) = "width" AndAlso w = "" Then w = kv(1)
                If kv(0) = "height" AndAlso h = "" Then h = kv(1)
                If kv(0) = "duration" Then Double.TryParse(kv(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dur)
            Next
            If dur < 0 Then Return Nothing
            Return New Object() {dur, w, h}
        Catch
            Return Nothing
        End Try
    End Function

    Function Hms(sec As Double) As String
        Dim ms As Long = CLng(Math.Round(sec * 1000))
        Return Format(ms \ 3600000, "00") & ":" & Format((ms \ 60000) Mod 60, "00") & ":" & Format((ms \ 1000) Mod 60, "00") & "." & Format(ms Mod 1000, "000")
    End Function
End Module
