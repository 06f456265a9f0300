' Processes one grid row: it splits the row's source video at a cut point, inserts an ad clip
' (and, in one mode, a closing clip), joins the pieces with an optional logo overlay, and checks
' the length of the result. MulDoTask5 drives each stage by building CutMedia command lines and
' starting them with Shell. It then waits in polling loops that watch output file sizes and stop
' after 30 seconds without growth. Per-row data lives in the grid DG (folder, name, duration,
' target size, and status in Cells(4)) and in a work folder under Thrs\<row>; ad lengths and sizes
' come from AdArr and AdEArr. Durations come from GetMediaTime.exe through the registry value
' Cmd5, which is written before the launch and polled until it no longer holds the "V" request.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Info is a "*"-separated string of six fields: row index, ad index, ad file path, closing-ad
    ''' index, closing-ad path and cut point as hh:mm:ss. For example, "5*2*C:\ad\b.mp4*0**00:20:00"
    ''' gives CutId 5, AdNo 2, no closing clip, and a cut at 20 minutes.
    ''' </summary>
    Private Sub MulDoTask5(ByVal Info As Object)
        Dim i As Long
        Dim a As Object
        Dim PartExt As String
        Dim ST2, TF2, TF3 As String
        Dim TransStr1, TransStr2, TransStrAd As String
        Dim TransStr3 As String
        Dim AdPath, AdFile, AdEFile, AdEPath As String
        Dim TailSecs, DurText As Object
        Dim ExtName2, BFExtName, BFExtName2 As String
        Dim arr4() As String
        Dim id As Long
        Dim PerV As String
        Dim UseKeep As Boolean
        Dim ScaledW, ScaledH As Long
        Dim FoundF, TRun As Boolean
        Dim FailVideo As Long
        Dim SrcExt As Object
        Dim TempName As Object
        Dim OutDir As String
        Dim ScaledName As String = ""
        Dim ReEncode As Boolean = False
        Dim ReEncodeE As Boolean = False
        Dim WW, HH As String
        Dim ScaledFile As String = ""
        Dim BaseName As Object
        Dim LastW, LastH As String
        Dim LastSize As String
        Dim JoinExt As String
        Dim MirrorDir As String
        Dim CopyDest As String
        Dim JoinedFile, Part1File, Part2File, IntroPart As String
        Dim CutId As Long
        Dim AdNo, AdENo As Long
        Dim TargetW, TargetH As Object
        Dim L1, L3, L4 As Object
        Dim SrcFull As Object
        ' T holds the last moment a watched output size changed; each polling loop compares it
        ' with Now to detect a stall.
        Dim T As Date = Now
        Dim TM0 As Object
        Dim RowDir, ClipDir, ClipName As String
        Dim OutSecs, MainSecs, AdSecs, AdESecs As Double
        Dim CutPoint As String
        Dim BeginEndFile, BeginEndFile2 As String
        Dim Logox, Logoy As Long
        Dim nn, TsA, ST As String
        Dim Ar1 As Object
        Dim Dir3, DestDir As String
        LastSize = ""
        JoinExt = "mp4"
        FoundF = True
        i = DoI
        UseKeep = ChKeep.Checked
        MirrorDir = ""
        CutId = 0
        AdNo = 0
        AdENo = 0
        BeginEndFile = ""
        BeginEndFile2 = ""
        CutPoint = ""
        ' Fewer than six fields makes the indexing below fail; the error handler is not yet active
        ' at this point.
        arr4 = Split(Info, "*")
        CutId = CLng(Val(arr4(0)))
        AdNo = CLng(Val(arr4(1)))
        BeginEndFile = arr4(2)
        AdENo = CLng(Val(arr4(3)))
        BeginEndFile2 = arr4(4)
        CutPoint = arr4(5)
        ' RunCutOver(5) stays False while the row is being worked on and is set back to True at
        ' the early failure exit and at the end of the method.
        RunCutOver(5) = False
        id = CutId
        WW = NewWW
        HH = NewHH
        ' The first character of Cells(1) is dropped and the rest is appended straight to the base
        ' name, so it must begin with the dot. PartExt then drops that dot: ".MP4" gives "mp4".
        SrcExt = Mid(DG.Rows(CInt(id)).Cells(1).Value, 2)
        BaseName = DG.Rows(CInt(id)).Cells(0).Value
        SrcFull = DG.Rows(CInt(id)).Cells(2).Value & BaseName & SrcExt
        If ChConv.Checked Then
            PartExt = CmbOutConvTypeText
        Else
            PartExt = LCase(Mid(SrcExt, 2))
        End If
        Dim VideoFName As String = CStr(SrcFull)
        Dim ForceSec As Boolean = False
        If InStr(".rmvb .rm", LCase(SrcExt)) <> 0 Then
            ForceSec = True
        End If
        ' Cells(3) holds the duration with a fraction after the last "."; the text before it is
        ' parsed as a time. The cell must contain a ".". Example: "00:45:10.20" with CutPoint
        ' "00:50:00" gives TailSecs -290.
        Pos = InStrRev(DG.Rows(CInt(id)).Cells(3).Value, ".")
        TailSecs = Strings.Left(DG.Rows(CInt(id)).Cells(3).Value, Pos - 1)
        DurText = TailSecs
        TailSecs = CDate(TailSecs)
        TailSecs = DateDiff("s", CDate(CutPoint), TailSecs)
        ' TS1.Text and DurText are compared as strings, so both need the same zero-padded hh:mm:ss
        ' form.
        If TailSecs <= 0 And TS1.Text >= DurText And Not OmitPlay Then
            '全出,标题肯定少了前部,全月的片只出片尾
            DG.Rows(CInt(id)).Cells(4).Value = "起点异常，失败"
            RunCutOver(5) = True
            Exit Sub
        End If
        '强制重新取片长,因为有些文件不稳定
        If OmitPlay Then
            SaveSetting(AppTitle, "Default", "Cmd5", "V" & SrcFull)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd5", "")
            Loop While InStr(Pos, "V") <> 0
            SaveSetting(AppTitle, "Default", "Cmd5", "")
            DG.Rows(CInt(id)).Cells(3).Value = Pos
        End If

        TM0 = "00:00:00"

        PerV = " -ss " & TM0 & " -t " & CutPoint & " "

        ' From here on, On Error Resume Next covers the rest of the method, so any failing
        ' statement (missing file, bad index, failed kill or rename) is skipped and execution
        ' continues with the next line.
        On Error Resume Next
        Pos = InStrRev(BeginEndFile, "\")
        ' AdFile keeps the leading backslash and AdPath drops it, so AdPath & AdFile rebuilds the
        ' full path at the tmp1.mp3 extraction. Example: "C:\ad\b.mp4" gives "C:\ad" and "\b.mp4".
        AdFile = Mid(BeginEndFile, Pos)
        AdPath = Strings.Left(BeginEndFile, Pos - 1)
        Pos = InStrRev(BeginEndFile2, "\")
        On Error Resume Next
        AdEFile = Mid(BeginEndFile2, Pos)
        On Error Resume Next
        AdEPath = Strings.Left(BeginEndFile2, Pos - 1)
        ' Each variable first holds the position of the last dot and is then overwritten with the
        ' lowercased text after it, so "C:\v\Film.MP4" yields "mp4".
        ExtName2 = InStrRev(SrcFull, ".")
        ExtName2 = LCase(Mid(SrcFull, ExtName2 + 1))
        BFExtName = InStrRev(BeginEndFile, ".")
        BFExtName = LCase(Mid(BeginEndFile, BFExtName + 1))
        BFExtName2 = InStrRev(BeginEndFile2, ".")
        BFExtName2 = LCase(Mid(BeginEndFile2, BFExtName2 + 1))
        Application.DoEvents()
55:
        ' Work folder per row: the first three characters of StrDir (a drive root) plus "Thrs\"
        ' and the row index, so StrDir "E:\work" and row 7 give "E:\Thrs\7\". Files 1, 2 and tmp
        ' of each row live here, which keeps rows apart.
        Dim TmpD As String = Strings.Left(StrDir, 3) & "Thrs\" & id
        If PathFileExists(TmpD) = 0 Then
            TmpD = Strings.Left(StrDir, 3) & "Thrs\" & id & "\"
            MakeSureDirectoryPathExists(TmpD)
        End If
        RowDir = Strings.Left(StrDir, 3) & "Thrs\" & id & "\"
        ' This replaces the earlier -ss/-t value, so every part command gets the quality from TQ
        ' instead.
        PerV = " -q:v " & TQ.Value & " "
        If ChSize.Checked Then
            ' Part 1 is 0 to CutPoint and part 2 is CutPoint to the end, written as 1.ext and 2.ext. The ad
            ' goes to tmp.ext, so these three names must stay in step with the concat lists and
            ' the size checks.
            TransStr1 = "CutMedia -ss 00:00:00.000" & " -t " & CutPoint & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "1." & PartExt
            TransStr2 = "CutMedia -ss " & CutPoint & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "2." & PartExt
        Else
            TransStr1 = "CutMedia -ss 00:00:00.000" & " -t " & CutPoint & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " " & ShortPath(RowDir) & "1." & PartExt
            TransStr2 = "CutMedia -ss " & CutPoint & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " " & ShortPath(RowDir) & "2." & PartExt
        End If
        ' ChBE: the main video from CutPoint becomes 1.ext and the closing ad becomes 2.ext. ChE keeps
        ' only the part after CutPoint as 1.ext. ChB drops part 1. Otherwise, part 1 is dropped when
        ' TMid.Tag is 0 and part 2 when CutPoint is not before the duration.
        If ChBE.Checked Then
            TransStr1 = ""
            If ChSize.Checked Then
                TransStr2 = "CutMedia -ss " & CutPoint & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "1." & PartExt
            Else
                TransStr2 = "CutMedia -ss " & CutPoint & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " " & ShortPath(RowDir) & "1." & PartExt
            End If
        ElseIf ChE.Checked Then
            TransStr1 = "CutMedia -ss " & CutPoint & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & IIf(ChSize.Checked, " -s " & WW & ":" & HH, "") & " " & ShortPath(RowDir) & "1." & PartExt
            TransStr2 = ""
        ElseIf ChB.Checked Then
            TransStr1 = ""
        Else
            '如果不是水印倒置播放,不左移则不叠加
            If TMid.Tag = 0 Then '0是左侧
                TransStr1 = ""
            End If
            a = DG.Rows(CInt(id)).Cells(3).Value
            ' This is a string comparison: "00:50:00" >= "00:45:10.20" is True, so part 2 is
            ' dropped when the cut lies at or beyond the end. Both values need the same
            ' zero-padded form.
            If CutPoint >= a Then
                TransStr2 = ""
            End If
        End If
        Pos = InStrRev(BeginEndFile, "\")
        ' Unlike AdPath, ClipDir keeps its trailing backslash, so ClipDir & ClipName is the full
        ' ad path.
        ClipDir = Strings.Left(BeginEndFile, Pos)
        ClipName = Mid(BeginEndFile, Pos + 1)
        ' Cells(6) and Cells(7) give the frame size the ad is scaled to when ChSize is off. ChSize
        ' replaces them with NewWW and NewHH.
        TargetW = DG.Rows(CInt(id)).Cells(6).Value
        TargetH = DG.Rows(CInt(id)).Cells(7).Value
        '时间,分数,真实时间,宽,高
        a = AdArr(CInt(AdNo))
        a = Split(a, "|")

        If ChSize.Checked Then
            TargetW = WW : TargetH = HH
        End If

        If TargetW <> LastW Or TargetH <> LastH Then
            LastW = CStr(TargetW)
            LastH = CStr(TargetH)
            ReEncode = True '要加重后数据,否则可能未过标起点就加重
        Else
            ReEncode = False
        End If
        ' This comparison alone sets ReEncode. The ad is re-encoded when its width or height
        ' (fields 1 and 2 of the AdArr entry) or its extension differ from the output.
        If TargetW <> a(1) Or TargetH <> a(2) Or BFExtName <> PartExt.ToLower() Then
            ReEncode = True
        Else
            ReEncode = False
        End If

        ' The re-encoded ad goes to tmp.ext at the same size, rate and audio settings as the main
        ' parts, so the concat step can join them.
        If ChSize.Checked Then
            TransStrAd = "CutMedia -ss 00:00:00.000" & " -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "tmp." & PartExt
        Else
            TransStrAd = "CutMedia -ss 00:00:00.000" & " -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & TargetW & ":" & TargetH & " " & ShortPath(RowDir) & "tmp." & PartExt
        End If
        ' With ChBE, the closing clip is encoded into 2.ext. That name is free because the main
        ' video after CutPoint was moved to 1.ext above.
        If ChBE.Checked Then
            Pos = InStrRev(BeginEndFile2, "\")
            ClipDir = Strings.Left(BeginEndFile2, Pos)
            ClipName = Mid(BeginEndFile2, Pos + 1)
            TargetW = DG.Rows(CInt(id)).Cells(6).Value
            TargetH = DG.Rows(CInt(id)).Cells(7).Value
            a = AdEArr(CInt(AdENo))
            a = Split(a, "|")

            If ChSize.Checked Then
                TargetW = WW : TargetH = HH
            End If

            If TargetW <> LastW Or TargetH <> LastH Then
                LastW = CStr(TargetW)
                LastH = CStr(TargetH)
                ReEncodeE = True '要加重后数据,否则可能未过标起点就加重
            Else
                ReEncodeE = False
            End If
            ' An empty closing-clip extension does not by itself force a re-encode; only a size
            ' mismatch or a differing, non-empty extension does.
            If TargetW <> a(1) Or TargetH <> a(2) Or (ChBE.Checked And BFExtName2 <> PartExt.ToLower() And BFExtName2 <> "") Then
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If
            If ChSize.Checked Then
                TransStr3 = "CutMedia -ss 00:00:00.000" & " -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "2." & PartExt
            Else
                TransStr3 = "CutMedia -ss 00:00:00.000" & " -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & TargetW & ":" & TargetH & " " & ShortPath(RowDir) & "2." & PartExt
            End If
        End If

        ' JoinedFile starts as part 1, becomes tmp.ext when the ad is re-encoded, and is finally
        ' replaced by the concat output path. The size loops watch whichever file it names.
        Part1File = RowDir & "1." & PartExt
        Part2File = RowDir & "2." & PartExt
        IntroPart = RowDir & "tmp." & PartExt
        JoinedFile = Part1File

        ST2 = TransStr1
        ' The command templates contain runs of two spaces; one pass turns each pair into one, and
        ' " -f mpg " is rewritten as " -f mpeg ". An empty command means that part is skipped.
        ST2 = Replace(ST2, "  ", " ")
        ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
        If ST2 <> "" Then
            ' Shell returns at once, so the part encodes, audio extractions and ad encode all run
            ' at the same time until the first polling loop.
            Shell(ST2, AppWinStyle.Hide)
        End If
        ST2 = TransStr2
        ST2 = Replace(ST2, "  ", " ")
        ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
        If ST2 <> "" Then
            Shell(ST2, AppWinStyle.Hide)
        End If
        ' tmp.mp3 receives the full soundtrack of the source and tmp1.mp3 the soundtrack of the
        ' ad. Later audio steps cut and join these.
        TF2 = "CutMedia -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & SrcExt & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp.mp3"
        Shell(TF2, AppWinStyle.Hide)
        TF2 = "CutMedia -i """ & ShortPath(AdPath) & AdFile & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp1.mp3"
        Shell(TF2, AppWinStyle.Hide)

        If ChBE.Checked Then
            TF2 = "CutMedia -i """ & ShortPath(AdEPath) & AdEFile & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp2.mp3"
            Shell(TF2, AppWinStyle.Hide)
            ST2 = TransStr3
            ST2 = Replace(ST2, "  ", " ")
            ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
            Shell(TransStr3, AppWinStyle.Hide)
        End If

        If ReEncode Then
            ST2 = TransStrAd
            JoinedFile = IntroPart
            ST2 = Replace(ST2, "  ", " ")
            ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
            Shell(ST2, AppWinStyle.Hide)
        Else
            ' When no re-encode is needed, the ad file is copied unchanged to tmp.ext, so its name
            ' matches the concat list either way.
            FileCopy(BeginEndFile, IntroPart)
        End If

        ' Waits while CheckApplicationIsRunMe reports CutMedia.exe running. It sums the sizes of
        ' the part files, the ad file and two mp3 files; a missing file fails silently and adds
        ' nothing. The total is shown in MB: 3145728 bytes gives "3Mb". The loop exits if that
        ' text stays the same for more than 30 seconds.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            nn = RowDir & "1." & PartExt
            a = 0
            On Error Resume Next
            a = FileLen(nn)
            nn = RowDir & "2." & PartExt
            On Error Resume Next
            a = a + FileLen(nn)
            nn = RowDir & "tmp." & PartExt
            On Error Resume Next
            a = a + FileLen(nn)
            nn = RowDir & "\tmp.mp3"
            On Error Resume Next
            a = a + FileLen(nn)
            nn = RowDir & "\tmp1.mp3"
            On Error Resume Next
            a = a + FileLen(nn)
            a = a / 1024
            a = a / 1024
            ' From here on, a is text such as "12.5Mb", and LastSize compares this text, not a
            ' number.
            a = Math.Round(a, 2) & "Mb"
            DG.Rows(CInt(id)).Cells(4).Value = "预处理中" & a
            If LastSize <> a Then
                LastSize = CStr(a)
                T = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, T, Now)) > 30 Then Exit Do
            End If
        Loop
        Application.DoEvents()

        TRun = True
        ' The first line starts with "#" and holds only a note, so the join reads just the "file"
        ' lines that follow.
        TF2 = "#这是待合并的媒体文件列表" & vbCrLf

        ' With ChBE the order is opening ad, main video after the cut, then closing clip.
        ' Otherwise part 1, then the ad, then part 2, which places the ad at CutPoint.
        If ChBE.Checked Then
            TF2 = TF2 & "file '" & ShortPath(RowDir) & "tmp." & PartExt & "'" & vbCrLf
            TF2 = TF2 & "file '" & ShortPath(RowDir) & "1." & PartExt & "'" & vbCrLf
            TF2 = TF2 & "file '" & ShortPath(RowDir) & "2." & PartExt & "'" & vbCrLf
        Else
            '只在总长不为0时加入该部件
            If TransStr1 <> "" Then TF2 = TF2 & "file '" & ShortPath(RowDir) & "1." & PartExt & "'" & vbCrLf
            TF2 = TF2 & "file '" & ShortPath(RowDir) & "tmp." & PartExt & "'" & vbCrLf
            If TransStr2 <> "" Then TF2 = TF2 & "file '" & ShortPath(RowDir) & "2." & PartExt & "'" & vbCrLf
        End If

        ' The list name carries the row index, so rows running at the same time write separate
        ' lists in TmpDir.
        WriteToFile(递归读取文件.TmpDir & "\list" & id & ".txt", TF2, "GB2312")

        '前面已转好视频,下面仅是添加标志,拼合在一起

        '准备合并
        If UseKeep Then
            ' Mid(..., 3) removes the drive letter and colon, so source folder "D:\films\" yields
            ' "\films\", and the output folder mirrors it under PubOut.
            MirrorDir = Mid(CStr(DG.Rows(CInt(CutId)).Cells(2).Value), 3)
            '如果输出目录不存在
            Dir3 = PubOut & MirrorDir
            If PathFileExists(Dir3) = 0 Then
                Dir3 = PubOut & MirrorDir & "\"
                MakeSureDirectoryPathExists(Dir3)
            End If
        End If
        ' On a name clash, "_重名" plus the unpadded hour, minute and second is appended. At 9:05:07
        ' this adds "957", and the new BaseName is used for every later file name.
        If Dir(PubOut & MirrorDir & BaseName & "." & JoinExt) <> "" Then
            BaseName = BaseName & "_重名" & Now.Hour & Now.Minute & Now.Second
        End If

        Dim LogoArg As String = ""
        If ChLogo.Checked Then
            Dim FrameW As Long, FrameH As Long
            If ChSize.Checked Then
                FrameW = CLng(WW) : FrameH = CLng(HH)
            Else
                FrameW = CLng(TargetW) : FrameH = CLng(TargetH)
            End If

            Dim LogoZoom As Double = 1
            ' A logo at least as wide or tall as the frame, or covering over 30% of its area, is
            ' scaled to 30% of the frame width. Example: 800x400 on 1280x720 covers 320000 >
            ' 276480, so LogoZoom = 384 / 800 = 0.48.
            If LogoW >= FrameW Or LogoH >= FrameH Or LogoW * LogoH > FrameW * FrameH * 0.3 Then
                LogoZoom = FrameW * 0.3 / LogoW
            End If

            ' The scaled logo is written into the row work folder; the placement below uses
            ' ScaledW and ScaledH after this call.
            ScaledName = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & id & "\", ScaledW, ScaledH, ScaledFile, LogoZoom)
            ' Positions: 1 top right, 2 top left, 3 bottom left, 4 top centre, 5 bottom centre.
            ' Example for 4: frame 1280 and logo 384 give x = 448. Any other value leaves Logox
            ' and Logoy at 0.
            Select Case PosLogo
                Case 0 '右下
                    Logox = FrameW - ScaledW : Logoy = FrameH - ScaledH
                Case 1
                    Logox = FrameW - ScaledW : Logoy = 0&
                Case 2
                    Logox = 0& : Logoy = 0&
                Case 3
                    Logox = 0& : Logoy = FrameH - ScaledH
                Case 4
                    Logox = CLng((FrameW - ScaledW) / 2&) : Logoy = 0&
                Case 5
                    Logox = CLng((FrameW - ScaledW) / 2&) : Logoy = FrameH - ScaledH
            End Select
            '这里只是为了让LOGO参与转码时的比特率设置保持一致
            LogoArg = " -i " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & id & "\") & ScaledName & " -filter_complex " & """" & "overlay=" & Logox & ":" & Logoy & ":1" & """ -b 350K"
            ' With no scaled image name, the overlay arguments are dropped and the join runs
            ' without a logo.
            If ScaledName = "" Then LogoArg = ""
        End If
        ' With a logo, the joined file is written into the row work folder and moved to the output
        ' folder at the end. Without one, it goes straight to PubOut & MirrorDir.
        If ChLogo.Checked Then
            ST2 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & id & ".txt " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & id & "\") & BaseName & "." & JoinExt
            JoinedFile = Strings.Left(StrDir, 3) & "Thrs\" & id & "\" & BaseName & "." & JoinExt
            OutDir = Strings.Left(StrDir, 3) & "Thrs\" & id & "\"
        Else
            ST2 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & id & ".txt " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & MirrorDir) & BaseName & "." & JoinExt
            JoinedFile = PubOut & MirrorDir & BaseName & "." & JoinExt
            OutDir = PubOut & MirrorDir
        End If
        ST2 = Replace(ST2, "  ", " ")
        ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
        Shell(ST2, AppWinStyle.Hide)

        '声音补偿,起始段,结尾段
        '检查有声音是否合并对了
        If Not ChBE.Checked Then
            '声音合并
            On Error Resume Next
            ' M.mp3 keeps the full soundtrack so the cuts below can overwrite tmp.mp3. With ChB
            ' the tail after CutPoint goes to tmp2.mp3; with ChE it goes to tmp.mp3. Otherwise the
            ' head goes to tmp.mp3 and the tail to tmp2.mp3, each only when its video part exists.
            FileCopy(RowDir & "\tmp.mp3", RowDir & "\M.mp3")
            PerV = " -ss 00:00:00 -t " & CutPoint & " "
            TF2 = ""
            TF3 = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                TF2 = "CutMedia -ss " & CutPoint & ".000" & " -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(TF2, AppWinStyle.Hide)
            Else
                If TransStr1 <> "" Then TF2 = "CutMedia " & PerV & " -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp.mp3"
                If TransStr2 <> "" Then TF3 = "CutMedia -ss " & CutPoint & ".000" & " -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp2.mp3"
                If TransStr1 <> "" Then Shell(TF2, AppWinStyle.Hide)
                If TransStr2 <> "" Then Shell(TF3, AppWinStyle.Hide)
            End If
        End If

        LastSize = ""
        ' The same stall rule as above, now watching only the joined output.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            a = 0
            On Error Resume Next
            a = a + FileLen(JoinedFile)
            a = a / 1024
            a = a / 1024
            a = Math.Round(a, 2) & "Mb"
            DG.Rows(CInt(id)).Cells(4).Value = "视频合并中" & a
            If LastSize <> a Then
                LastSize = CStr(a)
                T = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, T, Now)) > 30 Then Exit Do
            End If
        Loop
        On Error Resume Next
        ' The scaled logo image is removed once the join has finished or stalled.
        Kill(ScaledFile)
        On Error Resume Next
        ' A part file that does not exist counts as 10 bytes, so a part that was never requested
        ' is not a failure. A part that exists with zero length marks the row as failed.
        L1 = FileLen(RowDir & "\1." & PartExt)
        If Dir(RowDir & "\1." & PartExt) = "" Then
            L1 = 10
        End If
        On Error Resume Next
        L3 = FileLen(RowDir & "\2." & PartExt)
        If Dir(RowDir & "\2." & PartExt) = "" Then
            L3 = 10
        End If
        On Error Resume Next
        L4 = FileLen(RowDir & "\tmp." & PartExt)
        If L1 = 0 Or L3 = 0 Or L4 = 0 Then
            FailVideo = FailVideo + 1&
            DG.Rows(CInt(id)).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            '加声音
            If ChSec.Checked Then
                TF2 = "#以下为待合并的音频列表" & vbCrLf
                If ChBE.Checked Then
                    TF2 = TF2 & "file '" & ShortPath(RowDir) & "tmp1.mp3'" & vbCrLf
                    TF2 = TF2 & "file '" & ShortPath(RowDir) & "tmp.mp3'" & vbCrLf
                    TF2 = TF2 & "file '" & ShortPath(RowDir) & "tmp2.mp3'" & vbCrLf
                Else
                    a = Len(TransStr1)
                    If a > 10 Then
                        If FileLen(RowDir & "\tmp.mp3") > 5 Then
                            TF2 = TF2 & "file '" & ShortPath(RowDir) & "tmp.mp3'" & vbCrLf
                        End If
                    End If
                    If FileLen(RowDir & "\tmp1.mp3") > 5 Then
                        TF2 = TF2 & "file '" & ShortPath(RowDir) & "tmp1.mp3'" & vbCrLf
                    End If
                    a = Len(TransStr2)
                    If a > 10 Then
                        If FileLen(RowDir & "\tmp2.mp3") > 5 Then
                            TF2 = TF2 & "file '" & ShortPath(RowDir) & "tmp2.mp3'" & vbCrLf
                        End If
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & id & ".txt", TF2, "GB2312")

                ST = JoinedFile
                ' File names are not case-sensitive on Windows, so m.mp3 here is the same file as
                ' the M.mp3 copy made above, and the joined audio overwrites it.
                TF2 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & id & ".txt -y -q:a 0 " & ShortPath(RowDir) & "m.mp3"
                Shell(TF2, AppWinStyle.Hide)
                LastSize = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    a = 0
                    On Error Resume Next
                    a = a + FileLen(RowDir & "m.mp3")
                    a = a / 1024
                    a = a / 1024
                    a = Math.Round(a, 2) & "Mb"
                    DG.Rows(CInt(id)).Cells(4).Value = "音频校验中" & a
                    If LastSize <> a Then
                        LastSize = CStr(a)
                        T = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, T, Now)) > 30 Then Exit Do
                    End If
                Loop

                ' JoinedFile is restored from ST. For "E:\Thrs\7\abc.mp4", TempName is "Tabc.mp4"
                ' in the same folder.
                JoinedFile = ST
                TsA = JoinedFile
                Pos = InStrRev(TsA, "\")
                TempName = "T" & Mid(TsA, Pos + 1)
                ' The rebuilt soundtrack is muxed with the joined video into a "T"-prefixed file.
                ' When it exists, the joined file is deleted and the new file renamed onto its name.
                TF2 = "CutMedia.exe -i " & ShortPath(RowDir) & "m.mp3 -i " & ShortPath(Strings.Left(TsA, Pos)) & Mid(TsA, Pos + 1) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25  -q:v 0 " & ShortPath(Strings.Left(TsA, Pos)) & TempName
                Shell(TF2, AppWinStyle.Hide)
                LastSize = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    Ar1 = Strings.Left(TsA, Pos) & TempName
                    a = 0
                    On Error Resume Next
                    a = a + FileLen(CStr(Ar1))
                    a = a / 1024
                    a = a / 1024
                    a = Math.Round(a, 2) & "Mb"
                    DG.Rows(CInt(id)).Cells(4).Value = "视频校验中" & a
                    If LastSize <> a Then
                        LastSize = CStr(a)
                        T = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, T, Now)) > 30 Then Exit Do
                    End If
                Loop
                On Error Resume Next
                ' The joined video is deleted only when the muxed T file exists. The rename then
                ' moves the T file onto the old name; if the mux produced nothing, the rename
                ' fails silently and the original join remains.
                If Dir(Strings.Left(TsA, Pos) & TempName) <> "" Then Kill(TsA)
                On Error Resume Next
                Rename(ShortPath(Strings.Left(TsA, Pos)) & TempName, JoinedFile)
            End If

            Dim P7 As String = ""
            If ChBE.Checked Then
                P7 = BeginEndFile2
            End If
66:
            ' The same registry handshake as at the start, now measuring the finished output.
            SaveSetting(AppTitle, "Default", "Cmd5", "V" & JoinedFile)
            Pos = InStrRev(JoinedFile, "\")
            CopyDest = Strings.Left(JoinedFile, Pos) & BaseName & SrcExt
            Pos = InStrRev(JoinedFile, "\")
            ' CopyDest ends up as the output folder plus the base name and source extension. On a
            ' length failure, the untouched source is copied there.
            CopyDest = PubOut & MirrorDir & BaseName & SrcExt
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd5", "")
            Loop While InStr(Pos, "V") <> 0
            SaveSetting(AppTitle, "Default", "Cmd5", "")
            ' Val stops at the first colon, so "01:02:03" gives 1*3600 + 2*60 + 3 = 3723. Mid(...,
            ' 7) also picks up any fraction, such as "03.20" giving 3.2.
            OutSecs = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            a = DG.Rows(CInt(id)).Cells(3).Value
            MainSecs = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            ' Field 0 of each ad entry is its length as hh:mm:ss. The closing clip's length counts
            ' only when ChBE is set.
            a = AdArr(CInt(AdNo))
            a = Split(a, "|")
            a = a(0)
            AdSecs = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            a = 0
            a = AdEArr(CInt(AdENo))
            a = Split(a, "|")
            a = a(0)
            AdESecs = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            If Not ChBE.Checked Then AdESecs = 0
            Dim LenFail As Boolean
            ' Example: output 3725 s, main 3600 s and ad 120 s leave a gap of 5. With Fail set to
            ' 3 the row fails, unless OmitPlay is set.
            If Math.Abs(OutSecs - MainSecs - AdSecs - AdESecs) >= Fail.Value And Not OmitPlay Then
                LenFail = True
            Else
                LenFail = False
            End If
            If LenFail Then '加过声音后再校验时间
                FailVideo = FailVideo + 1&
                DG.Rows(CInt(id)).Cells(4).Value = "失败，有输出，请人工校验"
                DestDir = PubOut & "失败集"
                If PathFileExists(DestDir) = 0 Then
                    DestDir = PubOut & "失败集\"
                    MakeSureDirectoryPathExists(DestDir)
                End If
                On Error Resume Next
                ' On failure, the joined output is deleted and the source is copied under its own
                ' extension to the output folder.
                Kill(JoinedFile)
                On Error Resume Next
                FileCopy(VideoFName, CopyDest)
            Else
                DG.Rows(CInt(id)).Cells(4).Value = "Ok"
            End If
            If ChLogo.Checked Or ChKeep.Checked Then
                On Error Resume Next
                ' Moves the joined file to PubOut & MirrorDir under BaseName.JoinExt, which is
                ' needed when the logo path left it in the row work folder. If the file was
                ' deleted above, the rename fails silently.
                Rename(JoinedFile, PubOut & MirrorDir & BaseName & "." & JoinExt)
            End If
        End If
        Application.DoEvents()
        TRun = False
        On Error Resume Next
        ' Removes "temp" files with the source extension and temp.avi from the work folder and the
        ' source folder; absent files are ignored.
        Kill(RowDir & "\" & "temp" & SrcExt)
        On Error Resume Next
        Kill(DG.Rows(CInt(id)).Cells(2).Value & "\" & "temp" & SrcExt)
        On Error Resume Next
        Kill(RowDir & "\" & "temp.avi")
        On Error Resume Next
        Kill(DG.Rows(CInt(id)).Cells(2).Value & "\" & "temp.avi")
        a = 1
        Application.DoEvents()
        ' Both flags are raised only after cleanup, so anything waiting on them sees the row as
        ' fully done.
        RunCutOver(5) = True
        MyNext = True
    End Sub
End Class
