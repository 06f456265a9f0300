Imports System.IO
Imports MediaJoin.递归读取文件

Partial Public Class Form1
    Inherits Form

    Private Sub MulDoTask2(ByVal Info As Object)
        Dim Tmp As Object
        Dim EndFile As String
        Dim TE, TM As Long
        Dim Fmt, AdImg1, RetMp4, RetMp42, MidMp4 As String
        Dim EndMp4 As String
        Dim SMP4, AlreadyW, F, TmpMovies, F2, CmpJpg As String
        Dim F0, c, TMZL As Object
        Dim JpgMp3, ZhExt, m As String
        Dim bNeedRun As Boolean
        Dim TILM() As String
        Dim ii As Long
        Dim Ready As Boolean
        Dim F4, F1 As String
        Dim Keep As Boolean
        Dim ScaleY As Long
        Dim Lem1, Lem3 As String
        Dim ScaleX As Long
        Dim SP1 As Boolean
        Dim AddError As Long
        Dim Already As Boolean
        Dim YE, ADE As String
        Dim S As Object
        Dim OverLayCmd As String
        Dim TOut As Object
        Dim OutDir As String
        Dim TmpCmpJpg, LogoPos1, Inf As String
        Dim NeedRun As Boolean
        Dim NeedRunE As Boolean
        Dim DstH As String
        Dim LogoFile As String
        Dim S1 As Object
        Dim DstW, Tag, LastDisp, OutExt, Tag2, LnkT3, RunCut, OutMp4, Logo1, Logo3, LogoPos3 As String
        Dim TR As Long
        Dim OutW, OutH As Object
        Dim IsRm As Boolean
        Dim P0, P1 As Object
        Dim LEM As Double
        Dim SrcPath As Object
        Dim F3 As String
        Dim MyError As DateTime = Now
        Dim BeginAt, P2 As Object
        Dim DirD, y, zlw As String
        Dim TNM, TMS, YDS, YES As Double
        Dim Me0, Zh, Zh1 As String
        Dim OverLayX, OverLayY As Long
        Dim SS, OutFile As String
        Dim CheckFile As Object
        TmpCmpJpg = ""
        LogoPos1 = ""
        Inf = ""
        LogoFile = ""
        Lem1 = ""
        Lem3 = ""
        Ready = False
        LastDisp = ""
        OutExt = "mp4"
        SP1 = True
        ii = DoI
        Keep = ChKeep.Checked
        LnkT3 = ""
        TR = 0
        TM = 0
        TE = 0
        Zh = ""
        Zh1 = ""
        Me0 = ""
        ' Info holds six "*"-separated fields: grid row, AdArr index, intro path, AdEArr index,
        ' ending path, and the cut point Me0. Fewer fields throw here, because no error handling
        ' is active yet.
        TILM = Split(Info, "*")
        TR = Val(TILM(0))
        TM = Val(TILM(1))
        Zh = TILM(2)
        TE = Val(TILM(3))
        Zh1 = TILM(4)
        Me0 = TILM(5)
        ' Cleared while this row runs. Both exits set it back to True. An exception thrown before
        ' On Error Resume Next leaves it False.
        RunCutOver(2) = False
        ii = TR
        DstW = NewWW
        DstH = NewHH
        S = Mid(DG.Rows(ii).Cells(1).Value, 2)
        S1 = DG.Rows(ii).Cells(0).Value
        SrcPath = DG.Rows(ii).Cells(2).Value & S1 & S
        If ChConv.Checked Then
            Fmt = CmbOutConvTypeText
        Else
            Fmt = LCase(Mid(S, 2))
        End If
        F3 = SrcPath
        IsRm = False
        If InStr(".rmvb .rm", LCase(S)) <> 0 Then
            IsRm = True
        End If
        ' Cell 3 must contain a "." (for example "00:02:05.500"). With no dot, Pos is 0 and
        ' Left(..., -1) throws. TMZL keeps the text "00:02:05" for the string comparison below.
        Pos = InStrRev(DG.Rows(ii).Cells(3).Value, ".")
        F0 = Strings.Left(DG.Rows(ii).Cells(3).Value, Pos - 1)
        TMZL = F0
        F0 = CDate(F0)
        F0 = DateDiff("s", CDate(Me0), F0)
        ' F0 is the seconds from the cut point to the clip's end. Zero or less means the cut is at
        ' or past the end.
        If (F0 <= 0) And (TS1.Text >= TMZL) And (Not OmitPlay) Then
            DG.Rows(ii).Cells(4).Value = "起点异常，失败"
            RunCutOver(2) = True
            Exit Sub
        End If
        ' Registry handshake with GetMediaTime.exe. It writes "V" plus the path, then polls until
        ' the value no longer contains "V". The value is then taken as the duration. The loop has
        ' no time limit.
        If OmitPlay Then
            SaveSetting(AppTitle, "Default", "Cmd2", "V" & SrcPath)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do While True
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd2", "")
                If InStr(Pos, "V") = 0 Then Exit Do
            Loop
            SaveSetting(AppTitle, "Default", "Cmd2", "")
            DG.Rows(ii).Cells(3).Value = Pos
        End If
        BeginAt = "00:00:00"
        F1 = " -ss " & BeginAt & " -t " & Me0 & " "
        ' From here on, every runtime error is skipped and execution continues with the next
        ' statement, for the rest of this method. A failed assignment leaves its variable
        ' unchanged rather than stopping the row.
        On Error Resume Next
        Pos = InStrRev(Zh, "\")
        F = Mid(Zh, Pos)
        F2 = Strings.Left(Zh, Pos - 1)
        Pos = InStrRev(Zh1, "\")
        On Error Resume Next
        TmpMovies = Mid(Zh1, Pos)
        On Error Resume Next
        CmpJpg = Strings.Left(Zh1, Pos - 1)
        JpgMp3 = InStrRev(SrcPath, ".")
        JpgMp3 = LCase(Mid(SrcPath, JpgMp3 + 1))

        ZhExt = InStrRev(Zh, ".")
        ZhExt = LCase(Mid(Zh, ZhExt + 1))

        m = InStrRev(Zh1, ".")
        m = LCase(Mid(Zh1, m + 1))
        Application.DoEvents()
55:
        ' The work folder is on the drive of StrDir, one per grid row. For StrDir "D:\clips\" and
        ' row 4 it is "D:\Thrs\4\". This needs StrDir to start with a drive root.
        If PathFileExists(Strings.Left(StrDir, 3) & "Thrs\" & ii) = 0 Then
            MakeSureDirectoryPathExists(Strings.Left(StrDir, 3) & "Thrs\" & ii & "\")
        End If
        DirD = Strings.Left(StrDir, 3) & "Thrs\" & ii & "\"

        F4 = " -q:v " & TQ.Value & " "
        If (ChSize.Checked) Then
            ' Me0 must be plain hh:mm:ss, because ".000" is appended to it. "00:01:30" becomes
            ' "-ss 00:01:30.000". RetMp4 writes the part before the cut to 1.fmt, and RetMp42
            ' writes the part after it to 2.fmt.
            RetMp4 = "CutMedia -ss 00:00:00.000 -t " & Me0 & " -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & S1 & S & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " -s " & DstW & ":" & DstH & " " & ShortPath(DirD) & "1." & Fmt
            RetMp42 = "CutMedia -ss " & Me0 & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & S1 & S & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " -s " & DstW & ":" & DstH & " " & ShortPath(DirD) & "2." & Fmt
        Else
            RetMp4 = "CutMedia -ss 00:00:00.000 -t " & Me0 & " -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & S1 & S & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " " & ShortPath(DirD) & "1." & Fmt
            RetMp42 = "CutMedia -ss " & Me0 & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & S1 & S & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " " & ShortPath(DirD) & "2." & Fmt
        End If
        ' With ChBE, 2.fmt is reserved for the ending piece. The after-cut part is therefore
        ' written as 1.fmt, and the before-cut part is dropped.
        If ChBE.Checked Then
            RetMp4 = ""
            If (ChSize.Checked) Then
                RetMp42 = "CutMedia -ss " & Me0 & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & S1 & S & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " -s " & DstW & ":" & DstH & " " & ShortPath(DirD) & "1." & Fmt
            Else
                RetMp42 = "CutMedia -ss " & Me0 & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & S1 & S & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " " & ShortPath(DirD) & "1." & Fmt
            End If
        ElseIf ChE.Checked Then
            ' ChE keeps only the after-cut part, as 1.fmt, scaled like the intro when ChSize is
            ' checked.
            RetMp4 = "CutMedia -ss " & Me0 & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & S1 & S & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & IIf(ChSize.Checked, " -s " & DstW & ":" & DstH, "") & " " & ShortPath(DirD) & "1." & Fmt
            RetMp42 = ""
        ElseIf ChB.Checked Then
            RetMp4 = ""
        Else
            If TMid.Tag = 0 Then RetMp4 = ""
            Tmp = DG.Rows(ii).Cells(3).Value
            ' This compares as text, which orders correctly only while both values use zero-padded
            ' hh:mm:ss.
            If Me0 >= Tmp Then RetMp42 = ""
        End If
        Pos = InStrRev(Zh, "\")
        y = Strings.Left(Zh, Pos)
        zlw = Mid(Zh, Pos + 1)
        ' Column 6 supplies the first number after -s and column 7 the second. With ChSize both
        ' are replaced by DstW and DstH, in that order.
        OutH = DG.Rows(ii).Cells(6).Value
        OutW = DG.Rows(ii).Cells(7).Value
        Tmp = AdArr(TM)
        Tmp = Split(Tmp, "|")
        If ChSize.Checked Then
            OutH = DstW
            OutW = DstH
        End If
        If (OutH <> Tag2) Or (OutW <> Tag) Then
            Tag2 = OutH
            Tag = OutW
            NeedRun = True
        Else
            NeedRun = False
        End If
        ' Only this test decides NeedRun. The intro is re-encoded into tmp.fmt when field 1 or 2
        ' of its AdArr entry, or its extension, differs from the output.
        If (OutH <> Tmp(1)) Or (OutW <> Tmp(2)) Or (ZhExt <> Fmt.ToLower()) Then
            NeedRun = True
        Else
            NeedRun = False
        End If
        If ChSize.Checked Then
            MidMp4 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(y) & zlw & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " -s " & DstW & ":" & DstH & " " & ShortPath(DirD) & "tmp." & Fmt
        Else
            MidMp4 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(y) & zlw & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " -s " & OutH & ":" & OutW & " " & ShortPath(DirD) & "tmp." & Fmt
        End If
        If ChBE.Checked Then
            Pos = InStrRev(Zh1, "\")
            y = Strings.Left(Zh1, Pos)
            zlw = Mid(Zh1, Pos + 1)
            OutH = DG.Rows(ii).Cells(6).Value
            OutW = DG.Rows(ii).Cells(7).Value
            Tmp = AdEArr(TE)
            Tmp = Split(Tmp, "|")
            If ChSize.Checked Then
                OutH = DstW
                OutW = DstH
            End If
            If (OutH <> Tag2) Or (OutW <> Tag) Then
                Tag2 = OutH
                Tag = OutW
                NeedRunE = True
            Else
                NeedRunE = False
            End If
            ' The ending's test goes to its own NeedRunE, so the intro's NeedRun is kept. An
            ' ending without an extension does not force a run.
            If (OutH <> Tmp(1)) Or (OutW <> Tmp(2)) Or (ChBE.Checked And m <> Fmt.ToLower() And m <> "") Then
                NeedRunE = True
            Else
                NeedRunE = False
            End If
            If ChSize.Checked Then
                EndMp4 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(y) & zlw & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " -s " & DstW & ":" & DstH & " " & ShortPath(DirD) & "2." & Fmt
            Else
                EndMp4 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(y) & zlw & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & F4 & " -s " & OutH & ":" & OutW & " " & ShortPath(DirD) & "2." & Fmt
            End If
        End If
        Logo1 = DirD & "1." & Fmt
        Logo3 = DirD & "2." & Fmt
        LogoPos3 = DirD & "tmp." & Fmt

        OutMp4 = Logo1
        AdImg1 = RetMp4

        AdImg1 = Replace(AdImg1, "  ", " ")
        AdImg1 = Replace(AdImg1, " -f mpg ", " -f mpeg ")
        ' An empty command means that piece is skipped. Shell does not wait, so all these jobs run
        ' at the same time.
        If AdImg1 <> "" Then
            Shell(AdImg1, AppWinStyle.Hide)
        End If
        AdImg1 = RetMp42
        AdImg1 = Replace(AdImg1, "  ", " ")
        AdImg1 = Replace(AdImg1, " -f mpg ", " -f mpeg ")
        If AdImg1 <> "" Then
            Shell(AdImg1, AppWinStyle.Hide)
        End If

        SMP4 = "CutMedia -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & S1 & S & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(DirD) & "tmp.mp3"
        Shell(SMP4, AppWinStyle.Hide)
        SMP4 = "CutMedia -i """ & ShortPath(F2) & F & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(DirD) & "tmp1.mp3"
        Shell(SMP4, AppWinStyle.Hide)
        If ChBE.Checked Then
            SMP4 = "CutMedia -i """ & ShortPath(CmpJpg) & TmpMovies & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(DirD) & "tmp2.mp3"
            Shell(SMP4, AppWinStyle.Hide)
            AdImg1 = EndMp4
            AdImg1 = Replace(AdImg1, "  ", " ")
            AdImg1 = Replace(AdImg1, " -f mpg ", " -f mpeg ")
            Shell(EndMp4, AppWinStyle.Hide)
        End If
        If NeedRun Then
            AdImg1 = MidMp4
            OutMp4 = LogoPos3
            AdImg1 = Replace(AdImg1, "  ", " ")
            AdImg1 = Replace(AdImg1, " -f mpg ", " -f mpeg ")
            Shell(AdImg1, AppWinStyle.Hide)
        Else
            FileCopy(Zh, LogoPos3)
        End If
        ' The wait ends when CheckApplicationIsRunMe no longer reports CutMedia.exe. It also ends
        ' when the displayed size has not changed for more than 30 seconds, even if a job is still
        ' running. The size is the total of the work files in MB: 1572864 bytes shows as "1.5Mb".
        ' A missing file adds nothing.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            CmpJpg = DirD & "1." & Fmt
            Tmp = 0
            On Error Resume Next
            Tmp = FileLen(CmpJpg)
            CmpJpg = DirD & "2." & Fmt
            On Error Resume Next
            Tmp = Tmp + FileLen(CmpJpg)
            CmpJpg = DirD & "tmp." & Fmt
            On Error Resume Next
            Tmp = Tmp + FileLen(CmpJpg)
            CmpJpg = DirD & "\tmp.mp3"
            On Error Resume Next
            Tmp = Tmp + FileLen(CmpJpg)
            CmpJpg = DirD & "\tmp1.mp3"
            On Error Resume Next
            Tmp = Tmp + FileLen(CmpJpg)
            Tmp = Tmp / 1024
            Tmp = Tmp / 1024
            Tmp = Math.Round(Tmp, 2) & "Mb"
            DG.Rows(ii).Cells(4).Value = "预处理中" & Tmp
            If LastDisp <> Tmp Then
                LastDisp = Tmp
                MyError = Now()
            Else
                If Math.Abs(DateDiff(DateInterval.Second, MyError, Now())) > 30 Then Exit Do
            End If
        Loop
        Application.DoEvents()
        Already = True
        ' The concat list is in play order. Without ChBE the Zh clip lands at the cut point
        ' (before, tmp, after). With ChBE the order is intro, clip from the cut, ending.
        AlreadyW = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked Then
            AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "tmp." & Fmt & "'" & vbNewLine
            AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "1." & Fmt & "'" & vbNewLine
            AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "2." & Fmt & "'" & vbNewLine
        Else
            If (RetMp4 <> "") Then AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "1." & Fmt & "'" & vbNewLine
            AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "tmp." & Fmt & "'" & vbNewLine
            If (RetMp42 <> "") Then AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "2." & Fmt & "'" & vbNewLine
        End If
        WriteToFile(递归读取文件.TmpDir & "\list" & ii & ".txt", AlreadyW, "GB2312")
        If Keep Then
            LnkT3 = Mid(DG.Rows(TR).Cells(2).Value, 3)
            If (PathFileExists(PubOut & LnkT3) = 0) Then
                MakeSureDirectoryPathExists(PubOut & LnkT3 & "\")
            End If
        End If

        ' An existing output name gets "_重名" plus the unpadded hour, minute and second, so 9:05:07
        ' gives "957". S1 also names RunCut later.
        If Dir(PubOut & LnkT3 & S1 & "." & OutExt, FileAttribute.Normal) <> "" Then
            LastDisp = Now().Hour & Now().Minute & Now().Second
            S1 = S1 & "_重名" & LastDisp
        End If
        OverLayCmd = ""
        If ChLogo.Checked Then
            Dim PICW, PICH As Long
            If ChSize.Checked Then
                PICW = DstW
                PICH = DstH
            Else
                PICW = OutH
                PICH = OutW
            End If
            LEM = 1
            ' The logo keeps its size unless it is at least as wide or tall as the frame, or
            ' covers more than 30% of its area. In those cases it is scaled to 30% of the frame
            ' width: PICW 1280 and LogoW 800 give LEM 0.48, about 384 px.
            If (LogoW >= PICW) Or (LogoH >= PICH) Or (LogoW * LogoH > PICW * PICH * 0.3) Then
                LEM = PICW * 0.3 / LogoW
            End If
            ' ScaleX and ScaleY are read below as the scaled logo size.
            TmpCmpJpg = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & ii & "\", ScaleX, ScaleY, LogoFile, LEM)
            Select Case PosLogo
                Case 0  '右下角
                    OverLayX = PICW - ScaleX
                    OverLayY = PICH - ScaleY
                Case 1 '右上角
                    OverLayX = PICW - ScaleX
                    OverLayY = 0
                Case 2 '左上角
                    OverLayX = 0
                    OverLayY = 0
                Case 3 '左下角
                    OverLayX = 0
                    OverLayY = PICH - ScaleY
                Case 4 '顶部
                    ' Assigning to Long rounds half to even, so (1280 - 383) / 2 = 448.5 becomes
                    ' 448. A PosLogo outside 0 to 5 leaves the logo at 0:0.
                    OverLayX = (PICW - ScaleX) / 2
                    OverLayY = 0
                Case 5 '底部
                    OverLayX = (PICW - ScaleX) / 2
                    OverLayY = PICH - ScaleY
            End Select
            OverLayCmd = " -i " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & ii & "\") & TmpCmpJpg & " -filter_complex " & """" & "overlay=" & OverLayX & ":" & OverLayY & ":1" & """" & " -b 350K"
            If TmpCmpJpg = "" Then OverLayCmd = ""
        End If
        ' With a logo, the joined file is built in the work folder and renamed into PubOut at the
        ' end. Without one, it is written straight to PubOut.
        If ChLogo.Checked Then
            AdImg1 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & ii & ".txt " & OverLayCmd & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & ii & "\") & S1 & "." & OutExt
            OutMp4 = Strings.Left(StrDir, 3) & "Thrs\" & ii & "\" & S1 & "." & OutExt
            OutDir = Strings.Left(StrDir, 3) & "Thrs\" & ii & "\"
        Else
            AdImg1 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & ii & ".txt " & OverLayCmd & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & LnkT3) & S1 & "." & OutExt
            OutMp4 = PubOut & LnkT3 & S1 & "." & OutExt
            OutDir = PubOut & LnkT3
        End If

        AdImg1 = Replace(AdImg1, "  ", " ")
        AdImg1 = Replace(AdImg1, " -f mpg ", " -f mpeg ")
        Shell(AdImg1, AppWinStyle.Hide)
        ' The source audio is copied to M.mp3 and then split at the cut point, into tmp.mp3 before
        ' the cut and tmp2.mp3 after it.
        If (ChBE.Checked = False) Then
            On Error Resume Next
            FileCopy(DirD & "\tmp.mp3", DirD & "\M.mp3")
            F1 = " -ss 00:00:00 -t " & Me0 & " "
            YE = ""
            ADE = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                YE = "CutMedia -ss " & Me0 & ".000 -i " & ShortPath(DirD) & "\M.mp3 -y " & ShortPath(DirD) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(YE, AppWinStyle.Hide)
            Else
                If (RetMp4 <> "") Then
                    YE = "CutMedia " & F1 & " -i " & ShortPath(DirD) & "\M.mp3 -y " & ShortPath(DirD) & "tmp.mp3"
                End If
                If (RetMp42 <> "") Then
                    ADE = "CutMedia -ss " & Me0 & ".000 -i " & ShortPath(DirD) & "\M.mp3 -y " & ShortPath(DirD) & "tmp2.mp3"
                End If
                If RetMp4 <> "" Then Shell(YE, AppWinStyle.Hide)
                If RetMp42 <> "" Then Shell(ADE, AppWinStyle.Hide)
            End If
        End If
        LastDisp = ""

        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            Tmp = 0
            On Error Resume Next
            Tmp = Tmp + FileLen(OutMp4)
            Tmp = Tmp / 1024
            Tmp = Tmp / 1024
            Tmp = Math.Round(Tmp, 2) & "Mb"
            DG.Rows(ii).Cells(4).Value = "视频合并中" & Tmp
            If LastDisp <> Tmp Then
                LastDisp = Tmp
                MyError = Now()
            Else
                If Math.Abs(DateDiff(DateInterval.Second, MyError, Now())) > 30 Then Exit Do
            End If
        Loop
        On Error Resume Next
        Kill(LogoFile)
        On Error Resume Next
        ' A piece that does not exist counts as 10 bytes, so only an empty file marks the row
        ' failed. P2 has no such fallback: a missing tmp.fmt leaves it unset, which compares equal
        ' to 0.
        P0 = FileLen(DirD & "\1." & Fmt)
        If Dir(DirD & "\1." & Fmt, FileAttribute.Normal) = "" Then P0 = 10
        On Error Resume Next
        P1 = FileLen(DirD & "\2." & Fmt)
        If Dir(DirD & "\2." & Fmt, FileAttribute.Normal) = "" Then P1 = 10
        On Error Resume Next
        P2 = FileLen(DirD & "\tmp." & Fmt)
        If (P0 = 0) Or (P1 = 0) Or (P2 = 0) Then
            AddError = AddError + 1
            DG.Rows(ii).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            If ChSec.Checked Then
                AlreadyW = "#以下为待合并的音频列表" & vbNewLine
                If ChBE.Checked Then
                    AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "tmp1.mp3" & "'" & vbNewLine
                    AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "tmp.mp3" & "'" & vbNewLine
                    AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "tmp2.mp3" & "'" & vbNewLine
                Else
                    Tmp = Len(RetMp4)
                    If Tmp > 10 Then
                        ' Audio files of 5 bytes or less are left out of the list. Length above 10
                        ' means that cut command was not empty.
                        If FileLen(DirD & "\tmp.mp3") > 5 Then AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "tmp.mp3" & "'" & vbNewLine
                    End If
                    If FileLen(DirD & "\tmp1.mp3") > 5 Then AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "tmp1.mp3" & "'" & vbNewLine
                    Tmp = Len(RetMp42)
                    If Tmp > 10 Then
                        If FileLen(DirD & "\tmp2.mp3") > 5 Then AlreadyW = AlreadyW & "file '" & ShortPath(DirD) & "tmp2.mp3" & "'" & vbNewLine
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & ii & ".txt", AlreadyW, "GB2312")
                SS = OutMp4
                SMP4 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & ii & ".txt -y -q:a 0 " & ShortPath(DirD) & "m.mp3"
                Shell(SMP4, AppWinStyle.Hide)
                LastDisp = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    Tmp = 0
                    On Error Resume Next
                    Tmp = Tmp + FileLen(DirD & "m.mp3")
                    Tmp = Tmp / 1024
                    Tmp = Tmp / 1024
                    Tmp = Math.Round(Tmp, 2) & "Mb"
                    DG.Rows(ii).Cells(4).Value = "音频校验中" & Tmp
                    If LastDisp <> Tmp Then
                        LastDisp = Tmp
                        MyError = Now()
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, MyError, Now())) > 30 Then Exit Do
                    End If
                Loop
                OutMp4 = SS
                OutFile = OutMp4
                Pos = InStrRev(OutFile, "\")
                TOut = "T" & Mid(OutFile, Pos + 1)
                ' The rebuilt audio is muxed with the joined video into a "T"-prefixed file in the
                ' same folder. That file then replaces the joined file under its own name.
                SMP4 = "CutMedia.exe -i " & ShortPath(DirD) & "m.mp3 -i " & ShortPath(Strings.Left(OutFile, Pos)) & Mid(OutFile, Pos + 1) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(OutFile, Pos)) & TOut
                Shell(SMP4, AppWinStyle.Hide)
                LastDisp = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    CheckFile = Strings.Left(OutFile, Pos) & TOut
                    Tmp = 0
                    On Error Resume Next
                    Tmp = Tmp + FileLen(CheckFile)
                    Tmp = Tmp / 1024
                    Tmp = Tmp / 1024
                    Tmp = Math.Round(Tmp, 2) & "Mb"
                    DG.Rows(ii).Cells(4).Value = "视频校验中" & Tmp
                    If LastDisp <> Tmp Then
                        LastDisp = Tmp
                        MyError = Now()
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, MyError, Now())) > 30 Then Exit Do
                    End If
                Loop
                On Error Resume Next
                If Dir(Strings.Left(OutFile, Pos) & TOut) <> "" Then Kill(OutFile)
                On Error Resume Next
                FileCopy(Strings.Left(OutFile, Pos) & TOut, OutMp4)
                On Error Resume Next
                Kill(Strings.Left(OutFile, Pos) & TOut)
            End If
            EndFile = ""
            If ChBE.Checked Then EndFile = Zh1
66:
            SaveSetting(AppTitle, "Default", "Cmd2", "V" & OutMp4)
            Pos = InStrRev(OutMp4, "\")
            RunCut = PubOut & LnkT3 & S1 & S
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do While True
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd2", "")
                If InStr(Pos, "V") = 0 Then Exit Do
            Loop
            SaveSetting(AppTitle, "Default", "Cmd2", "")
            ' Val stops at ":", so "00:02:05.500" gives 0*3600 + 2*60 + 5.5 = 125.5 seconds.
            TNM = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            Tmp = DG.Rows(ii).Cells(3).Value '00:00:00.000
            TMS = Val(Tmp) * 3600 + Val(Mid(Tmp, 4)) * 60 + Val(Mid(Tmp, 7))
            Tmp = AdArr(TM)
            Tmp = Split(Tmp, "|")
            Tmp = Tmp(0) '00:00:00
            YDS = Val(Tmp) * 3600 + Val(Mid(Tmp, 4)) * 60 + Val(Mid(Tmp, 7))
            Tmp = 0
            Tmp = AdEArr(TE)
            Tmp = Split(Tmp, "|")
            Tmp = Tmp(0)
            YES = Val(Tmp) * 3600 + Val(Mid(Tmp, 4)) * 60 + Val(Mid(Tmp, 7))
            If (Not ChBE.Checked) Then YES = 0
            ' The expected length is source + intro (field 0 of the AdArr entry) + ending (AdEArr,
            ' only with ChBE). Example: 125.5 + 10 = 135.5 expected against 134 actual is a
            ' difference of 1.5, which passes when Fail is 2.
            If (Math.Abs(TNM - TMS - YDS - YES) >= Fail.Value) And (Not OmitPlay) Then
                bNeedRun = True
            Else
                bNeedRun = False
            End If
            If bNeedRun Then
                AddError = AddError + 1
                DG.Rows(ii).Cells(4).Value = "失败，有输出，请人工校验"
                If (PathFileExists(PubOut & "失败集") = 0) Then
                    MakeSureDirectoryPathExists(PubOut & "失败集\")
                End If
                On Error Resume Next
                Kill(OutMp4)
                On Error Resume Next
                ' On failure the joined output is deleted. The untouched source is copied to the
                ' output folder under the output name with the source extension.
                FileCopy(F3, RunCut)
            Else
                DG.Rows(ii).Cells(4).Value = "Ok"
            End If
            If ChLogo.Checked Or ChKeep.Checked Then
                On Error Resume Next
                Rename(OutMp4, PubOut & LnkT3 & S1 & "." & OutExt)
            End If
        End If
        Application.DoEvents()
        Already = False
        On Error Resume Next
        Kill(DirD & "\temp" & S)
        On Error Resume Next
        Kill(DG.Rows(ii).Cells(2).Value & "\temp" & S)
        On Error Resume Next
        Kill(DirD & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(ii).Cells(2).Value & "\temp.avi")
        c = 1
        Application.DoEvents()
        ' Together with MyNext, this tells the caller the row is finished. The early exit sets
        ' only RunCutOver(2).
        RunCutOver(2) = True
        MyNext = True
    End Sub
End Class
