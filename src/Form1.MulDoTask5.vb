Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub MulDoTask5(ByVal Info As Object)
        Dim i As Long
        Dim a As Object
        Dim Ex2 As String
        Dim ST2, TF2, TF3 As String
        Dim TransStr1, TransStr2, TransStrAd As String
        Dim TransStr3 As String
        Dim BE1, BE2, BE3, BE4 As String
        Dim StartDiff, AC As Object
        Dim ExtName2, BFExtName, BFExtName2 As String
        Dim arr4() As String
        Dim id As Long
        Dim PerV As String
        Dim UseKeep As Boolean
        Dim LogoW1, LogoH1 As Long
        Dim FoundF, TRun As Boolean
        Dim FailVideo As Long
        Dim Ss As Object
        Dim TempName As Object
        Dim OutDir As String
        Dim NoTimeLogo As String = ""
        Dim NeedSing As Boolean = False
        Dim NeedSing2 As Boolean = False
        Dim WW, HH As String
        Dim FImage As String = ""
        Dim BaseName As Object
        Dim WEx1, HEx1 As String
        Dim PerV1 As String
        Dim FirstBit As String
        Dim PubDir As String
        Dim s3 As String
        Dim SRF, F1, F3, F4 As String
        Dim CutId As Long
        Dim VideoFile, VideoFile2 As Long
        Dim W1, H1 As Object
        Dim L1, L3, L4 As Object
        Dim Ts As Object
        Dim T As Date = Now
        Dim TM0 As Object
        Dim TmpDir, f7, f8 As String
        Dim t1, ID3, t2, t4 As Double
        Dim WEx As String
        Dim BeginEndFile, BeginEndFile2 As String
        Dim Logox, Logoy As Long
        Dim nn, Ts3, TsA, ST As String
        Dim Ar1 As Object
        Dim Dir3, DestDir As String
        PerV1 = ""
        FirstBit = "mp4"
        FoundF = True
        i = DoI
        UseKeep = ChKeep.Checked
        PubDir = ""
        CutId = 0
        VideoFile = 0
        VideoFile2 = 0
        BeginEndFile = ""
        BeginEndFile2 = ""
        WEx = ""
        ' Info is "*"-separated: row index, ad index, ad path, closing-ad index, closing-ad path,
        ' split time. It needs at least six fields, or indexing fails here before any error
        ' handler is active.
        arr4 = Split(Info, "*")
        CutId = CLng(Val(arr4(0)))
        VideoFile = CLng(Val(arr4(1)))
        BeginEndFile = arr4(2)
        VideoFile2 = CLng(Val(arr4(3)))
        BeginEndFile2 = arr4(4)
        WEx = arr4(5)
        RunCutOver(5) = False
        id = CutId
        WW = NewWW
        HH = NewHH
        Ss = Mid(DG.Rows(CInt(id)).Cells(1).Value, 2)
        BaseName = DG.Rows(CInt(id)).Cells(0).Value
        Ts = DG.Rows(CInt(id)).Cells(2).Value & BaseName & Ss
        If ChConv.Checked Then
            Ex2 = CmbOutConvTypeText
        Else
            Ex2 = LCase(Mid(Ss, 2))
        End If
        Dim VideoFName As String = CStr(Ts)
        Dim ForceSec As Boolean = False
        If InStr(".rmvb .rm", LCase(Ss)) <> 0 Then
            ForceSec = True
        End If
        ' Cells(3) holds the duration with a fraction after the last "."; the text before it is
        ' parsed as a time. The cell must contain a ".". Example: "00:45:10.20" with WEx
        ' "00:50:00" gives StartDiff -290.
        Pos = InStrRev(DG.Rows(CInt(id)).Cells(3).Value, ".")
        StartDiff = Strings.Left(DG.Rows(CInt(id)).Cells(3).Value, Pos - 1)
        AC = StartDiff
        StartDiff = CDate(StartDiff)
        StartDiff = DateDiff("s", CDate(WEx), StartDiff)
        ' TS1.Text and AC are compared as strings, so both need the same zero-padded hh:mm:ss
        ' form.
        If StartDiff <= 0 And TS1.Text >= AC And Not OmitPlay Then
            '全出,标题肯定少了前部,全月的片只出片尾
            DG.Rows(CInt(id)).Cells(4).Value = "起点异常，失败"
            RunCutOver(5) = True
            Exit Sub
        End If
        '强制重新取片长,因为有些文件不稳定
        If OmitPlay Then
            SaveSetting(AppTitle, "Default", "Cmd5", "V" & Ts)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd5", "")
            Loop While InStr(Pos, "V") <> 0
            SaveSetting(AppTitle, "Default", "Cmd5", "")
            DG.Rows(CInt(id)).Cells(3).Value = Pos
        End If

        TM0 = "00:00:00"

        PerV = " -ss " & TM0 & " -t " & WEx & " "

        ' From here to the end of the method any runtime error just moves on to the next
        ' statement, so a failed step shows up only later as a missing or empty file, a size check
        ' or a duration mismatch.
        On Error Resume Next
        Pos = InStrRev(BeginEndFile, "\")
        BE2 = Mid(BeginEndFile, Pos)
        BE1 = Strings.Left(BeginEndFile, Pos - 1)
        Pos = InStrRev(BeginEndFile2, "\")
        On Error Resume Next
        BE3 = Mid(BeginEndFile2, Pos)
        On Error Resume Next
        BE4 = Strings.Left(BeginEndFile2, Pos - 1)
        ExtName2 = CStr(InStrRev(Ts, "."))
        ExtName2 = LCase(Mid(Ts, ExtName2 + 1))
        BFExtName = CStr(InStrRev(BeginEndFile, "."))
        BFExtName = LCase(Mid(BeginEndFile, BFExtName + 1))
        BFExtName2 = CStr(InStrRev(BeginEndFile2, "."))
        BFExtName2 = LCase(Mid(BeginEndFile2, BFExtName2 + 1))
        Application.DoEvents()
55:
        ' One scratch folder per grid row under the drive root of StrDir, e.g. "D:\Thrs\7\", so
        ' rows never share intermediate files.
        Dim TmpD As String = Strings.Left(StrDir, 3) & "Thrs\" & CStr(id)
        If PathFileExists(TmpD) = 0 Then
            TmpD = Strings.Left(StrDir, 3) & "Thrs\" & CStr(id) & "\"
            MakeSureDirectoryPathExists(TmpD)
        End If
        TmpDir = Strings.Left(StrDir, 3) & "Thrs\" & CStr(id) & "\"
        PerV = " -q:v " & TQ.Value & " "
        If ChSize.Checked Then
            ' Part 1 is 0 to WEx and part 2 is WEx to the end, written as 1.ext and 2.ext. The ad
            ' goes to tmp.ext, so these three names must stay in step with the concat lists and
            ' the size checks.
            TransStr1 = "CutMedia -ss 00:00:00.000" & " -t " & WEx & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & Ss & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(TmpDir) & "1." & Ex2
            TransStr2 = "CutMedia -ss " & WEx & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & Ss & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(TmpDir) & "2." & Ex2
        Else
            TransStr1 = "CutMedia -ss 00:00:00.000" & " -t " & WEx & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & Ss & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " " & ShortPath(TmpDir) & "1." & Ex2
            TransStr2 = "CutMedia -ss " & WEx & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & Ss & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " " & ShortPath(TmpDir) & "2." & Ex2
        End If
        ' ChBE: the main video from WEx becomes 1.ext and the closing ad becomes 2.ext. ChE keeps
        ' only the part after WEx as 1.ext. ChB drops part 1. Otherwise, part 1 is dropped when
        ' TMid.Tag is 0 and part 2 when WEx is not before the duration.
        If ChBE.Checked Then
            TransStr1 = ""
            If ChSize.Checked Then
                TransStr2 = "CutMedia -ss " & WEx & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & Ss & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(TmpDir) & "1." & Ex2
            Else
                TransStr2 = "CutMedia -ss " & WEx & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & Ss & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " " & ShortPath(TmpDir) & "1." & Ex2
            End If
        ElseIf ChE.Checked Then
            TransStr1 = "CutMedia -ss " & WEx & ".000" & " -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & Ss & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & IIf(ChSize.Checked, " -s " & WW & ":" & HH, "") & " " & ShortPath(TmpDir) & "1." & Ex2
            TransStr2 = ""
        ElseIf ChB.Checked Then
            TransStr1 = ""
        Else
            '如果不是水印倒置播放,不左移则不叠加
            If TMid.Tag = 0 Then '0是左侧
                TransStr1 = ""
            End If
            a = DG.Rows(CInt(id)).Cells(3).Value
            If WEx >= a Then
                TransStr2 = ""
            End If
        End If
        Pos = InStrRev(BeginEndFile, "\")
        f7 = Strings.Left(BeginEndFile, Pos)
        f8 = Mid(BeginEndFile, Pos + 1)
        W1 = DG.Rows(CInt(id)).Cells(6).Value
        H1 = DG.Rows(CInt(id)).Cells(7).Value
        '时间,分数,真实时间,宽,高
        a = AdArr(CInt(VideoFile))
        a = Split(CStr(a), "|")

        If ChSize.Checked Then
            W1 = WW : H1 = HH
        End If

        If W1 <> WEx1 Or H1 <> HEx1 Then
            WEx1 = CStr(W1)
            HEx1 = CStr(H1)
            NeedSing = True '要加重后数据,否则可能未过标起点就加重
        Else
            NeedSing = False
        End If
        ' This comparison alone sets NeedSing. The ad is re-encoded when its width or height
        ' (fields 1 and 2 of the AdArr entry) or its extension differ from the output.
        If W1 <> a(1) Or H1 <> a(2) Or BFExtName <> Ex2.ToLower() Then
            NeedSing = True
        Else
            NeedSing = False
        End If

        If ChSize.Checked Then
            TransStrAd = "CutMedia -ss 00:00:00.000" & " -i """ & ShortPath(f7) & f8 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(TmpDir) & "tmp." & Ex2
        Else
            TransStrAd = "CutMedia -ss 00:00:00.000" & " -i """ & ShortPath(f7) & f8 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & W1 & ":" & H1 & " " & ShortPath(TmpDir) & "tmp." & Ex2
        End If
        If ChBE.Checked Then
            Pos = InStrRev(BeginEndFile2, "\")
            f7 = Strings.Left(BeginEndFile2, Pos)
            f8 = Mid(BeginEndFile2, Pos + 1)
            W1 = DG.Rows(CInt(id)).Cells(6).Value
            H1 = DG.Rows(CInt(id)).Cells(7).Value
            a = AdEArr(CInt(VideoFile2))
            a = Split(CStr(a), "|")

            If ChSize.Checked Then
                W1 = WW : H1 = HH
            End If

            If W1 <> WEx1 Or H1 <> HEx1 Then
                WEx1 = CStr(W1)
                HEx1 = CStr(H1)
                NeedSing2 = True '要加重后数据,否则可能未过标起点就加重
            Else
                NeedSing2 = False
            End If
            If W1 <> a(1) Or H1 <> a(2) Or (ChBE.Checked And BFExtName2 <> Ex2.ToLower() And BFExtName2 <> "") Then
                NeedSing2 = True
            Else
                NeedSing2 = False
            End If
            If ChSize.Checked Then
                TransStr3 = "CutMedia -ss 00:00:00.000" & " -i """ & ShortPath(f7) & f8 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & WW & ":" & HH & " " & ShortPath(TmpDir) & "2." & Ex2
            Else
                TransStr3 = "CutMedia -ss 00:00:00.000" & " -i """ & ShortPath(f7) & f8 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & PerV & " -s " & W1 & ":" & H1 & " " & ShortPath(TmpDir) & "2." & Ex2
            End If
        End If

        F1 = TmpDir & "1." & Ex2
        F3 = TmpDir & "2." & Ex2
        F4 = TmpDir & "tmp." & Ex2
        SRF = F1

        ST2 = TransStr1
        ST2 = Replace(ST2, "  ", " ")
        ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
        If ST2 <> "" Then
            ' Shell returns as soon as the process starts, so these encodes run side by side; the
            ' wait loop after them is the only thing that holds back the join until they finish.
            Shell(ST2, AppWinStyle.Hide)
        End If
        ST2 = TransStr2
        ST2 = Replace(ST2, "  ", " ")
        ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
        If ST2 <> "" Then
            Shell(ST2, AppWinStyle.Hide)
        End If
        TF2 = "CutMedia -i """ & ShortPath(DG.Rows(CInt(id)).Cells(2).Value) & BaseName & Ss & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(TmpDir) & "tmp.mp3"
        Shell(TF2, AppWinStyle.Hide)
        TF2 = "CutMedia -i """ & ShortPath(BE1) & BE2 & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(TmpDir) & "tmp1.mp3"
        Shell(TF2, AppWinStyle.Hide)

        If ChBE.Checked Then
            TF2 = "CutMedia -i """ & ShortPath(BE4) & BE3 & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(TmpDir) & "tmp2.mp3"
            Shell(TF2, AppWinStyle.Hide)
            ST2 = TransStr3
            ST2 = Replace(ST2, "  ", " ")
            ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
            Shell(TransStr3, AppWinStyle.Hide)
        End If

        If NeedSing Then
            ST2 = TransStrAd
            SRF = F4
            ST2 = Replace(ST2, "  ", " ")
            ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
            Shell(ST2, AppWinStyle.Hide)
        Else
            FileCopy(BeginEndFile, F4)
        End If

        ' Waits until CheckApplicationIsRunMe no longer reports CutMedia.exe, or until the summed
        ' size has not changed for more than 30 seconds. The size is compared as rounded text, so
        ' growth under 0.01 MB counts as no progress.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            nn = TmpDir & "1." & Ex2
            a = 0
            On Error Resume Next
            a = FileLen(nn)
            nn = TmpDir & "2." & Ex2
            On Error Resume Next
            a = a + FileLen(nn)
            nn = TmpDir & "tmp." & Ex2
            On Error Resume Next
            a = a + FileLen(nn)
            nn = TmpDir & "\tmp.mp3"
            On Error Resume Next
            a = a + FileLen(nn)
            nn = TmpDir & "\tmp1.mp3"
            On Error Resume Next
            a = a + FileLen(nn)
            ' Bytes to MB with two decimals, e.g. 3145728 + 1048576 bytes gives "4Mb".
            a = a / 1024
            a = a / 1024
            a = Math.Round(a, 2) & "Mb"
            DG.Rows(CInt(id)).Cells(4).Value = "预处理中" & a
            If PerV1 <> a Then
                PerV1 = CStr(a)
                T = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, T, Now)) > 30 Then Exit Do
            End If
        Loop
        Application.DoEvents()

        TRun = True
        ' Order of the "file" lines is the playback order: without ChBE it is part 1, ad, part 2,
        ' and with ChBE it is ad, main, closing ad.
        TF2 = "#这是待合并的媒体文件列表" & vbCrLf

        If ChBE.Checked Then
            TF2 = TF2 & "file '" & ShortPath(TmpDir) & "tmp." & Ex2 & "'" & vbCrLf
            TF2 = TF2 & "file '" & ShortPath(TmpDir) & "1." & Ex2 & "'" & vbCrLf
            TF2 = TF2 & "file '" & ShortPath(TmpDir) & "2." & Ex2 & "'" & vbCrLf
        Else
            '只在总长不为0时加入该部件
            If TransStr1 <> "" Then TF2 = TF2 & "file '" & ShortPath(TmpDir) & "1." & Ex2 & "'" & vbCrLf
            TF2 = TF2 & "file '" & ShortPath(TmpDir) & "tmp." & Ex2 & "'" & vbCrLf
            If TransStr2 <> "" Then TF2 = TF2 & "file '" & ShortPath(TmpDir) & "2." & Ex2 & "'" & vbCrLf
        End If

        ' The list is written as GB2312, and ShortPath keeps the listed paths free of spaces and
        ' non-ASCII names.
        WriteToFile(递归读取文件.TmpDir & "\list" & CStr(id) & ".txt", TF2, "GB2312")

        '前面已转好视频,下面仅是添加标志,拼合在一起

        '准备合并
        If UseKeep Then
            ' Mid(...,3) drops the drive letter and colon, so "D:\in\sub\" is rebuilt as PubOut &
            ' "\in\sub\".
            PubDir = Mid(CStr(DG.Rows(CInt(CutId)).Cells(2).Value), 3)
            '如果输出目录不存在
            Dir3 = PubOut & PubDir
            If PathFileExists(Dir3) = 0 Then
                Dir3 = PubOut & PubDir & "\"
                MakeSureDirectoryPathExists(Dir3)
            End If
        End If
        ' Clashing names get "_重名" plus hour, minute and second without padding, e.g. 9:05:07
        ' gives "957".
        If Dir(PubOut & PubDir & BaseName & "." & FirstBit) <> "" Then
            Ts3 = CStr(Now.Hour) & CStr(Now.Minute) & CStr(Now.Second)
            BaseName = BaseName & "_重名" & Ts3
        End If

        Dim LOut As String = ""
        If ChLogo.Checked Then
            Dim WW1 As Long, HH1 As Long
            If ChSize.Checked Then
                WW1 = CLng(WW) : HH1 = CLng(HH)
            Else
                WW1 = CLng(W1) : HH1 = CLng(H1)
            End If

            Dim Per As Double = 1
            ' A logo at least as wide or tall as the frame, or covering over 30% of its area, is
            ' scaled to 30% of the frame width. Example: 800x400 on 1280x720 covers 320000 >
            ' 276480, so Per = 384 / 800 = 0.48.
            If LogoW >= WW1 Or LogoH >= HH1 Or LogoW * LogoH > WW1 * HH1 * 0.3 Then
                Per = WW1 * 0.3 / LogoW
            End If

            NoTimeLogo = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & CStr(id) & "\", LogoW1, LogoH1, FImage, Per)
            ' 0 bottom-right, 1 top-right, 2 top-left, 3 bottom-left, 4 top-centre, 5
            ' bottom-centre. Any other value leaves the logo at 0,0. Centred x on 1280 with a 200
            ' wide logo is 540.
            Select Case PosLogo
                Case 0 '右下
                    Logox = WW1 - LogoW1 : Logoy = HH1 - LogoH1
                Case 1
                    Logox = WW1 - LogoW1 : Logoy = 0&
                Case 2
                    Logox = 0& : Logoy = 0&
                Case 3
                    Logox = 0& : Logoy = HH1 - LogoH1
                Case 4
                    Logox = CLng((WW1 - LogoW1) / 2&) : Logoy = 0&
                Case 5
                    Logox = CLng((WW1 - LogoW1) / 2&) : Logoy = HH1 - LogoH1
            End Select
            '这里只是为了让LOGO参与转码时的比特率设置保持一致
            LOut = " -i " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & CStr(id) & "\") & NoTimeLogo & " -filter_complex " & """" & "overlay=" & Logox & ":" & Logoy & ":1" & """ -b 350K"
            If NoTimeLogo = "" Then LOut = ""
        End If
        ' With a logo the join is written into the scratch folder and moved to the output folder
        ' afterwards; without one it is written straight to the output folder.
        If ChLogo.Checked Then
            ST2 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & CStr(id) & ".txt " & LOut & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & CStr(id) & "\") & BaseName & "." & FirstBit
            SRF = Strings.Left(StrDir, 3) & "Thrs\" & CStr(id) & "\" & BaseName & "." & FirstBit
            OutDir = Strings.Left(StrDir, 3) & "Thrs\" & CStr(id) & "\"
        Else
            ST2 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & CStr(id) & ".txt " & LOut & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & PubDir) & BaseName & "." & FirstBit
            SRF = PubOut & PubDir & BaseName & "." & FirstBit
            OutDir = PubOut & PubDir
        End If
        ST2 = Replace(ST2, "  ", " ")
        ST2 = Replace(ST2, " -f mpg ", " -f mpeg ")
        Shell(ST2, AppWinStyle.Hide)

        '声音补偿,起始段,结尾段
        '检查有声音是否合并对了
        If Not ChBE.Checked Then
            '声音合并
            On Error Resume Next
            FileCopy(TmpDir & "\tmp.mp3", TmpDir & "\M.mp3")
            PerV = " -ss 00:00:00 -t " & WEx & " "
            TF2 = ""
            TF3 = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                TF2 = "CutMedia -ss " & WEx & ".000" & " -i " & ShortPath(TmpDir) & "\M.mp3 -y " & ShortPath(TmpDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(TF2, AppWinStyle.Hide)
            Else
                If TransStr1 <> "" Then TF2 = "CutMedia " & PerV & " -i " & ShortPath(TmpDir) & "\M.mp3 -y " & ShortPath(TmpDir) & "tmp.mp3"
                If TransStr2 <> "" Then TF3 = "CutMedia -ss " & WEx & ".000" & " -i " & ShortPath(TmpDir) & "\M.mp3 -y " & ShortPath(TmpDir) & "tmp2.mp3"
                If TransStr1 <> "" Then Shell(TF2, AppWinStyle.Hide)
                If TransStr2 <> "" Then Shell(TF3, AppWinStyle.Hide)
            End If
        End If

        PerV1 = ""
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            a = 0
            On Error Resume Next
            a = a + FileLen(SRF)
            a = a / 1024
            a = a / 1024
            a = Math.Round(a, 2) & "Mb"
            DG.Rows(CInt(id)).Cells(4).Value = "视频合并中" & a
            If PerV1 <> a Then
                PerV1 = CStr(a)
                T = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, T, Now)) > 30 Then Exit Do
            End If
        Loop
        On Error Resume Next
        Kill(FImage)
        On Error Resume Next
        ' A part that was never produced is set to 10 so that its absence is not read as a
        ' failure; only a zero-length part fails the row.
        L1 = FileLen(TmpDir & "\1." & Ex2)
        If Dir(TmpDir & "\1." & Ex2) = "" Then
            L1 = 10
        End If
        On Error Resume Next
        L3 = FileLen(TmpDir & "\2." & Ex2)
        If Dir(TmpDir & "\2." & Ex2) = "" Then
            L3 = 10
        End If
        On Error Resume Next
        L4 = FileLen(TmpDir & "\tmp." & Ex2)
        If L1 = 0 Or L3 = 0 Or L4 = 0 Then
            FailVideo = FailVideo + 1&
            DG.Rows(CInt(id)).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            '加声音
            If ChSec.Checked Then
                TF2 = "#以下为待合并的音频列表" & vbCrLf
                If ChBE.Checked Then
                    TF2 = TF2 & "file '" & ShortPath(TmpDir) & "tmp1.mp3'" & vbCrLf
                    TF2 = TF2 & "file '" & ShortPath(TmpDir) & "tmp.mp3'" & vbCrLf
                    TF2 = TF2 & "file '" & ShortPath(TmpDir) & "tmp2.mp3'" & vbCrLf
                Else
                    ' Audio pieces are listed only when their video command was built (longer than
                    ' 10 characters) and the mp3 holds more than 5 bytes.
                    a = Len(TransStr1)
                    If a > 10 Then
                        If FileLen(TmpDir & "\tmp.mp3") > 5 Then
                            TF2 = TF2 & "file '" & ShortPath(TmpDir) & "tmp.mp3'" & vbCrLf
                        End If
                    End If
                    If FileLen(TmpDir & "\tmp1.mp3") > 5 Then
                        TF2 = TF2 & "file '" & ShortPath(TmpDir) & "tmp1.mp3'" & vbCrLf
                    End If
                    a = Len(TransStr2)
                    If a > 10 Then
                        If FileLen(TmpDir & "\tmp2.mp3") > 5 Then
                            TF2 = TF2 & "file '" & ShortPath(TmpDir) & "tmp2.mp3'" & vbCrLf
                        End If
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & CStr(id) & ".txt", TF2, "GB2312")

                ST = SRF
                TF2 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & CStr(id) & ".txt -y -q:a 0 " & ShortPath(TmpDir) & "m.mp3"
                Shell(TF2, AppWinStyle.Hide)
                PerV1 = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    a = 0
                    On Error Resume Next
                    a = a + FileLen(TmpDir & "m.mp3")
                    a = a / 1024
                    a = a / 1024
                    a = Math.Round(a, 2) & "Mb"
                    DG.Rows(CInt(id)).Cells(4).Value = "音频校验中" & a
                    If PerV1 <> a Then
                        PerV1 = CStr(a)
                        T = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, T, Now)) > 30 Then Exit Do
                    End If
                Loop

                SRF = ST
                TsA = SRF
                Pos = InStrRev(TsA, "\")
                TempName = "T" & Mid(TsA, Pos + 1)
                ' The rebuilt soundtrack is muxed with the joined video into a "T"-prefixed file.
                ' When it exists, the joined file is deleted and the new file renamed onto its name.
                TF2 = "CutMedia.exe -i " & ShortPath(TmpDir) & "m.mp3 -i " & ShortPath(Strings.Left(TsA, Pos)) & Mid(TsA, Pos + 1) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25  -q:v 0 " & ShortPath(Strings.Left(TsA, Pos)) & TempName
                Shell(TF2, AppWinStyle.Hide)
                PerV1 = ""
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
                    If PerV1 <> a Then
                        PerV1 = CStr(a)
                        T = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, T, Now)) > 30 Then Exit Do
                    End If
                Loop
                On Error Resume Next
                If Dir(Strings.Left(TsA, Pos) & TempName) <> "" Then Kill(TsA)
                On Error Resume Next
                Rename(ShortPath(Strings.Left(TsA, Pos)) & TempName, SRF)
            End If

            Dim P7 As String = ""
            If ChBE.Checked Then
                P7 = BeginEndFile2
            End If
66:
            ' Same handshake as above, this time measuring the finished output.
            SaveSetting(AppTitle, "Default", "Cmd5", "V" & SRF)
            Pos = InStrRev(SRF, "\")
            s3 = Strings.Left(SRF, Pos) & BaseName & Ss
            Pos = InStrRev(SRF, "\")
            s3 = PubOut & PubDir & BaseName & Ss
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd5", "")
            Loop While InStr(Pos, "V") <> 0
            SaveSetting(AppTitle, "Default", "Cmd5", "")
            ' "hh:mm:ss" to seconds, e.g. "01:02:03" gives 3600 + 120 + 3 = 3723.
            t1 = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            a = DG.Rows(CInt(id)).Cells(3).Value
            ID3 = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            a = AdArr(CInt(VideoFile))
            a = Split(CStr(a), "|")
            a = a(0)
            t2 = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            a = 0
            a = AdEArr(CInt(VideoFile2))
            a = Split(CStr(a), "|")
            a = a(0)
            t4 = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            If Not ChBE.Checked Then t4 = 0
            Dim bbl As Boolean
            ' Expected length is the source duration plus the ad length, plus the closing ad only
            ' when ChBE is set. A gap of Fail.Value seconds or more fails the row, except when
            ' OmitPlay is set.
            If Math.Abs(t1 - ID3 - t2 - t4) >= Fail.Value And Not OmitPlay Then
                bbl = True
            Else
                bbl = False
            End If
            ' On failure the joined output is deleted and the untouched source is copied under its
            ' own name and extension into the output folder.
            If bbl Then '加过声音后再校验时间
                FailVideo = FailVideo + 1&
                DG.Rows(CInt(id)).Cells(4).Value = "失败，有输出，请人工校验"
                DestDir = PubOut & "失败集"
                If PathFileExists(DestDir) = 0 Then
                    DestDir = PubOut & "失败集\"
                    MakeSureDirectoryPathExists(DestDir)
                End If
                On Error Resume Next
                Kill(SRF)
                On Error Resume Next
                FileCopy(VideoFName, s3)
            Else
                DG.Rows(CInt(id)).Cells(4).Value = "Ok"
            End If
            If ChLogo.Checked Or ChKeep.Checked Then
                On Error Resume Next
                Rename(SRF, PubOut & PubDir & BaseName & "." & FirstBit)
            End If
        End If
        Application.DoEvents()
        TRun = False
        On Error Resume Next
        Kill(TmpDir & "\" & "temp" & Ss)
        On Error Resume Next
        Kill(DG.Rows(CInt(id)).Cells(2).Value & "\" & "temp" & Ss)
        On Error Resume Next
        Kill(TmpDir & "\" & "temp.avi")
        On Error Resume Next
        Kill(DG.Rows(CInt(id)).Cells(2).Value & "\" & "temp.avi")
        a = 1
        Application.DoEvents()
        ' These flags tell the caller the row is finished; the early exit above sets RunCutOver(5)
        ' as well.
        RunCutOver(5) = True
        MyNext = True
    End Sub
End Class
