' Processes one grid row by cutting the source video at a cut point, inserting a clip there, and
' joining the pieces into one output with the CutMedia tool. Under ChBE it instead places a clip
' before the part after the cut and a second clip at its end. Each CutMedia step is started with
' Shell, which returns at once, so progress is tracked by polling output sizes until CutMedia.exe
' stops or the sizes stall. Afterwards the audio track is optionally rebuilt, the output length is
' measured through a registry handshake with GetMediaTime.exe and checked against the expected
' sum, and a status is written to column 4. RunCutOver(0) is cleared at the start and set again on
' exit.
Imports MediaJoin.通用

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Info is a "*"-separated string of six fields: grid row, index into AdArr, path of the
    ''' inserted clip, index into AdEArr, path of the end clip and the cut point. An example is
    ''' "3*0*D:\ad\a.mp4*1*D:\ad\e.mp4*00:01:30". Everything else comes from the row's cells and the
    ''' form's check boxes.
    ''' </summary>
    Private Sub MulDoTask0(ByVal Info As Object)
        Dim LTail As String
        Dim NewLogoH, NewLogoW, FailTotal As Long
        Dim LastH, LastW As String
        Dim LogoX, LogoY As Long
        Dim TmpStr, TmpLen
        Dim TailText As String
        Dim PartExt As String
        Dim CmdLine, LPart1, LPart2, LIntro, TmpS, ListBody, AdFile, AdEFile, AdPath, AdEPath As String
        Dim TailSecs, CMDI, DurText
        Dim StrExt, AdExt, AdEExt As String
        Dim LenFail As Boolean
        Dim SArr() As String
        Dim i As Long
        Dim QualArg, Part1Span As String
        Dim Mp3Cmd1, Mp3Cmd2 As String
        Dim SrcExt
        Dim LogoArg As String
        Dim TmpName
        Dim AutoDir As String
        Dim ScaledName As String = ""
        Dim AdEMid As String = ""
        Dim AdMMid As String = ""
        Dim ReEncode As Boolean
        Dim ReEncodeE As Boolean
        Dim StrW, StrH As String
        Dim ScaledFile As String = ""
        Dim CLN As String = ""
        Dim CurVStr As String = ""
        Dim ChkState As Boolean = False
        Dim SrcName
        Dim TmpL2, TmpR, TmpTmp, JoinedFile, CopyDest As String
        Dim FrameH, FrameW As Long
        Dim TargetH, TargetW
        Dim IsRm As Boolean
        Dim Len1, Len2, Len3
        Dim LogoZoom As Double
        Dim SrcFull
        Dim StrPath$
        Dim RunMidCutOver As Boolean
        Dim LastChange As Date = Now
        Dim LastSizeText As String = ""
        Dim JoinExt As String = "mp4"
        Dim RunCutV As Boolean = True
        Dim TmpInt As Long = DoI
        Dim KeepDir As Boolean = ChKeep.Checked
        Dim MirrorDir As String = ""
        Dim LineNo As Long = 0
        Dim AdIndex As Long = 0
        Dim AdEIndex As Long = 0
        Dim StrBegin
        Dim WorkDir, ClipDir, ClipName As String
        Dim OutSecs, MainSecs, AdSecs, AdESecs As Double
        Dim AdClip As String = ""
        Dim AdEClip As String = ""
        Dim CutPoint As String = ""

        ' Info must hold at least six fields; fewer raise an index error at SArr(5), since no On
        ' Error is in force yet.
        SArr = Split(Info, "*")

        LineNo = Val(SArr(0))
        AdIndex = Val(SArr(1))
        AdClip = SArr(2)
        AdEIndex = Val(SArr(3))
        AdEClip = SArr(4)
        CutPoint = SArr(5)
        '加片头、片尾、广告
        RunCutOver(0) = False
        i = LineNo

        ' StrW and StrH, copied from NewWW and NewHH, are the forced output size, used only where
        ' ChSize is checked.
        StrW = NewWW
        StrH = NewHH
        ' SrcExt is appended straight after the file name, and PartExt below drops one more
        ' character from it, so it is expected to begin with the dot of the extension.
        SrcExt = Mid$(DG.Rows.Item(i).Cells(1).Value, 2)
        SrcName = DG.Rows.Item(i).Cells(0).Value
        SrcFull = DG.Rows.Item(i).Cells(2).Value & SrcName & SrcExt
        ' PartExt names the intermediate files 1., 2. and tmp. It is the chosen conversion type
        ' under ChConv, or else the source extension lowercased without its dot, so ".MP4" gives
        ' "mp4".
        If ChConv.Checked Then
            PartExt = CmbOutConvTypeText
        Else
            PartExt = LCase$(Mid$(SrcExt, 2))
        End If

        StrPath = SrcFull
        IsRm = False
        '以下根据后缀猜测是否是媒体文件
        If InStr(".rmvb .rm", LCase(SrcExt)) <> 0 Then
            IsRm = True
        End If

        ' Column 3 holds the duration with a fractional part, and the text before the last dot is
        ' kept, so "00:05:12.40" gives "00:05:12".
        Pos = InStrRev(DG.Rows.Item(i).Cells(3).Value, ".")

        TailSecs = Strings.Left(DG.Rows.Item(i).Cells(3).Value, Pos - 1)

        DurText = TailSecs
        TailSecs = CDate(TailSecs)

        ' TailSecs becomes the seconds from the cut point to the end: cut "00:01:30" with duration
        ' "00:05:12" gives 222. Zero or less means the cut is at or past the end.
        TailSecs = DateDiff("s", CDate(CutPoint), TailSecs)
        '********************************
        If TailSecs <= 0 And TS1.Text >= DurText And OmitPlay = False Then
            DG.Rows.Item(i).Cells(4).Value = "起点异常，失败"
            RunCutOver(0) = True
            Exit Sub
        End If

        ' With OmitPlay the duration is re-measured. The path, prefixed with "V", is stored in the
        ' Cmd0 setting and GetMediaTime.exe is started, then the loop yields until the setting no
        ' longer contains "V". The value left there becomes the row's duration, and the setting is
        ' cleared for the next run.
        If OmitPlay Then
            SaveSetting(AppTitle, "Default", "Cmd0", "V" & SrcFull)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd0", "")
            Loop Until InStr(Pos, "V") = 0
            SaveSetting(AppTitle, "Default", "Cmd0", "")
            DG.Rows.Item(i).Cells(3).Value = Pos
        End If

        StrBegin = "00:00:00"

        Part1Span = " -ss " & StrBegin & " -t " & CutPoint & " "
        ' From here on every runtime error is skipped and execution continues at the next
        ' statement, so failed commands and missing files show up only as absent or zero-length
        ' outputs checked later.
        On Error Resume Next
        ' AdFile keeps the leading backslash and AdPath drops it, so "D:\ad\a.mp4" splits into
        ' "D:\ad" and "\a.mp4", and ShortPath(AdPath) & AdFile rebuilds the full path.
        Pos = InStrRev(AdClip, "\")
        AdFile = Mid$(AdClip, Pos)
        AdPath = Strings.Left(AdClip, Pos - 1)
        Pos = InStrRev(AdEClip, "\")
        On Error Resume Next
        AdEFile = Mid$(AdEClip, Pos)
        On Error Resume Next
        AdEPath = Strings.Left(AdEClip, Pos - 1)
        ' These hold lowercase extensions without the dot, e.g. "D:\v\Clip.MP4" gives "mp4". AdExt
        ' and AdEExt are compared with PartExt to decide on re-encoding.
        StrExt = InStrRev(SrcFull, ".")
        StrExt = LCase$(Mid$(SrcFull, StrExt + 1))
        AdExt = InStrRev(AdClip, ".")
        AdExt = LCase$(Mid$(AdClip, AdExt + 1))
        AdEExt = InStrRev(AdEClip, ".")
        AdEExt = LCase$(Mid$(AdEClip, AdEExt + 1))

        Application.DoEvents()
55:
        ' The work folder is per row on the drive of StrDir, so with StrDir on drive D and row 3
        ' it is "D:\Thrs\3\". All intermediate files of this row live there.
        If PathFileExists(Strings.Left(StrDir, 3) & "Thrs\" & i) = 0 Then
            MakeSureDirectoryPathExists(Strings.Left(StrDir, 3) & "Thrs\" & i & "\")
        End If
        WorkDir = Strings.Left(StrDir, 3) & "Thrs\" & i & "\"
        QualArg = " -q:v " & TQ.Value & " "
        ' Part 1 runs from the start to the cut point and part 2 from the cut point to the end,
        ' both re-encoded at fixed bitrates, 25 fps and the TQ quality. ChSize adds scaling to
        ' StrW:StrH.
        If ChSize.Checked Then
            ' The cut point gets ".000" appended, so CutPoint must be whole seconds in
            ' hh:mm:ss.
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutPoint & " -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & SrcName & SrcExt & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "1." & PartExt
            LPart2 = "CutMedia -ss " & CutPoint & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & SrcName & SrcExt & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "2." & PartExt
        Else
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutPoint & " -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & SrcName & SrcExt & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(WorkDir) & "1." & PartExt
            LPart2 = "CutMedia -ss " & CutPoint & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & SrcName & SrcExt & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(WorkDir) & "2." & PartExt
        End If

        ' ChBE keeps only the part after the cut, written as 1., with one clip before it and the
        ' end clip after it. ChE keeps the part after the cut as 1. with the clip after it, and
        ' ChB keeps only part 2 with the clip before it. Otherwise the clip goes between 1. and 2.
        If ChBE.Checked Then
            LPart1 = ""
            If ChSize.Checked Then
                LPart2 = "CutMedia -ss " & CutPoint & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & SrcName & SrcExt & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "1." & PartExt
            Else
                LPart2 = "CutMedia -ss " & CutPoint & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & SrcName & SrcExt & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(WorkDir) & "1." & PartExt
            End If
        Else
            If ChE.Checked Then
                LPart1 = "CutMedia -ss " & CutPoint & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & SrcName & SrcExt & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & IIf(ChSize.Checked, " -s " & StrW & ":" & StrH, "") & " " & ShortPath(WorkDir) & "1." & PartExt
                LPart2 = ""
            Else
                If ChB.Checked Then
                    LPart1 = ""
                Else
                    ' TMid.Tag 0 drops the part before the cut, so the clip leads.
                    If TMid.Tag = 0 Then LPart1 = ""
                    TmpStr = DG.Rows.Item(i).Cells(3).Value
                    ' This is a string comparison, which orders zero-padded times correctly: a cut
                    ' of "00:06:00" against "00:05:12.40" drops part 2.
                    If CutPoint >= TmpStr Then LPart2 = ""
                End If
            End If
        End If

        ' ClipDir keeps the trailing backslash here and ClipName is the bare file name, the form
        ' LIntro and LTail expect.
        Pos = InStrRev(AdClip, "\")
        ClipDir = Strings.Left(AdClip, Pos)
        ClipName = Mid$(AdClip, Pos + 1)

        ' The target size defaults to the row's width and height in columns 6 and 7; ChSize
        ' replaces it with StrW and StrH.
        TargetW = DG.Rows(i).Cells(6).Value
        TargetH = DG.Rows(i).Cells(7).Value

        ' TmpStr holds first the AdArr entry and then its array of "|" fields. An empty entry
        ' fails the row at once.
        TmpStr = AdArr(AdIndex)

        If TmpStr = "" Then
            DG.Rows.Item(i).Cells(4).Value = "失败，广告视频异常"
            GoTo LineRight
        Else
            TmpStr = Split(TmpStr, "|")
        End If

        If ChSize.Checked Then
            TargetW = StrW
            TargetH = StrH
        End If

        If (TargetW <> LastW) Or (TargetH <> LastH) Then
            LastW = TargetW
            LastH = TargetH
            ReEncode = True
        Else
            ReEncode = False
        End If

        ' This test decides ReEncode. The inserted clip is re-encoded to tmp. when its stored
        ' width or height differs from the target, or its extension differs from the output
        ' container. In an AdArr entry, field 0 is the duration and fields 1 and 2 are width
        ' and height.
        If (TargetW <> TmpStr(1)) Or (TargetH <> TmpStr(2)) Or (AdExt <> PartExt.ToLower()) Then
            ReEncode = True
        Else
            ReEncode = False
        End If

        If ChSize.Checked Then
            ' The inserted clip is always scaled, to StrW:StrH under ChSize or to the row's size
            ' otherwise, so it matches the parts it is joined with. Its output is tmp.<PartExt>.
            LIntro = "CutMedia -ss 00:00:00.000 -i " & ControlChars.Quote & ShortPath(ClipDir) & ClipName & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "tmp." & PartExt
        Else
            LIntro = "CutMedia -ss 00:00:00.000 -i " & ControlChars.Quote & ShortPath(ClipDir) & ClipName & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " " & ShortPath(WorkDir) & "tmp." & PartExt
        End If

        ' Under ChBE the end clip goes through the same steps using AdEArr and AdEClip, and is
        ' written as 2.<PartExt> in place of the source's second part.
        If ChBE.Checked Then
            Pos = InStrRev(AdEClip, "\")
            ClipDir = Strings.Left(AdEClip, Pos)
            ClipName = Mid$(AdEClip, Pos + 1)

            TargetW = DG.Rows(i).Cells(6).Value
            TargetH = DG.Rows(i).Cells(7).Value

            TmpStr = AdEArr(AdEIndex)
            If TmpStr = "" Then
                DG.Rows.Item(i).Cells(4).Value = "失败，广告视频异常"
                GoTo LineRight
            Else
                TmpStr = Split(TmpStr, "|")
            End If

            If ChSize.Checked Then
                TargetW = StrW
                TargetH = StrH
            End If

            If (TargetW <> LastW) Or (TargetH <> LastH) Then
                LastW = TargetW
                LastH = TargetH
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If

            ' The extension test applies only when AdEExt is not empty, so an end clip without an
            ' extension is judged on size alone.
            If (TargetW <> TmpStr(1)) Or (TargetH <> TmpStr(2)) Or (ChBE.Checked And ((AdEExt <> PartExt.ToLower()) And (AdEExt <> ""))) Then
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If

            If ChSize.Checked Then
                LTail = "CutMedia -ss 00:00:00.000 -i " & ControlChars.Quote & ShortPath(ClipDir) & ClipName & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "2." & PartExt
            Else
                LTail = "CutMedia -ss 00:00:00.000 -i " & ControlChars.Quote & ShortPath(ClipDir) & ClipName & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " " & ShortPath(WorkDir) & "2." & PartExt
            End If
        End If

        ' JoinedFile starts at part 1 and is later set to the final output before the join is
        ' watched.
        TmpL2 = WorkDir & "1." & PartExt
        TmpR = WorkDir & "2." & PartExt
        TmpTmp = WorkDir & "tmp." & PartExt
        JoinedFile = TmpL2
        CmdLine = LPart1
        ' Each command has double spaces collapsed once and " -f mpg " spelled as " -f mpeg "
        ' before it runs. An empty command is skipped.
        CmdLine = Replace(CmdLine, "  ", " ")
        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
        If CmdLine <> "" Then
            ' Shell returns without waiting, so the parts, the audio extractions and the clip
            ' encoding below run at the same time. Only the wait loop after them holds the method
            ' back.
            Shell(CmdLine, AppWinStyle.Hide)
        End If
        CmdLine = LPart2
        CmdLine = Replace(CmdLine, "  ", " ")
        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")

        If CmdLine <> "" Then
            Shell(CmdLine, AppWinStyle.Hide)
        End If

        ' The audio of the source, the inserted clip and, under ChBE, the end clip is extracted to
        ' tmp.mp3, tmp1.mp3 and tmp2.mp3 as 44.1 kHz stereo 192k MP3 for the optional audio
        ' rebuild.
        TmpS = "CutMedia -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & SrcName & SrcExt & ControlChars.Quote & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(WorkDir) & "tmp.mp3"
        Shell(TmpS, AppWinStyle.Hide)

        TmpS = "CutMedia -i " & ControlChars.Quote & ShortPath(AdPath) & AdFile & ControlChars.Quote & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(WorkDir) & "tmp1.mp3"
        Shell(TmpS, AppWinStyle.Hide)

        If ChBE.Checked Then
            TmpS = "CutMedia -i " & ControlChars.Quote & ShortPath(AdEPath) & AdEFile & ControlChars.Quote & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(WorkDir) & "tmp2.mp3"
            Shell(TmpS, AppWinStyle.Hide)
            CmdLine = LTail
            CmdLine = Replace(CmdLine, "  ", " ")
            CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
            Shell(LTail, AppWinStyle.Hide)
        End If

        ' Without re-encoding, the clip is copied unchanged to tmp.<PartExt>, relying on its size
        ' and extension already matching.
        If ReEncode = True Then
            CmdLine = LIntro
            JoinedFile = TmpTmp
            CmdLine = Replace(CmdLine, "  ", " ")
            CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
            Shell(CmdLine, AppWinStyle.Hide)
        Else
            FileCopy(AdClip, WorkDir & "tmp." & PartExt)
        End If

        ' While CheckApplicationIsRunMe reports CutMedia.exe, the summed output size is shown in
        ' column 4. Bytes are divided by 1024 twice and rounded, so 3,407,872 bytes shows as
        ' 3.25Mb. The loop stops early once that text has been unchanged for more than 30 seconds.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            TmpTmp = WorkDir & "1." & PartExt

            TmpLen = 0
            On Error Resume Next
            TmpLen = FileLen(TmpTmp)

            TmpTmp = WorkDir & "2." & PartExt

            On Error Resume Next
            TmpLen = TmpLen + FileLen(TmpTmp)

            TmpTmp = WorkDir & "tmp." & PartExt

            On Error Resume Next
            TmpLen = TmpLen + FileLen(TmpTmp)

            TmpTmp = WorkDir & "\tmp.mp3"
            On Error Resume Next
            TmpLen = TmpLen + FileLen(TmpTmp)
            TmpTmp = WorkDir & "\tmp1.mp3"
            On Error Resume Next
            TmpLen = TmpLen + FileLen(TmpTmp)
            TmpLen = TmpLen / 1024
            TmpLen = TmpLen / 1024
            TmpLen = Math.Round(TmpLen, 2) & "Mb"
            DG.Rows.Item(i).Cells(4).Value = "预处理中" & TmpLen
            If LastSizeText <> TmpLen Then
                LastSizeText = TmpLen
                LastChange = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now)) > 30 Then Exit Do
            End If
        Loop

        Application.DoEvents()
        RunMidCutOver = True

        ' The concat list names the video pieces in play order, one "file '...'" line each after a
        ' "#" line. Under ChBE the order is tmp., 1., 2.; otherwise it is 1. when part 1 exists,
        ' then tmp., then 2. when part 2 exists.
        ListBody = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked Then
            ListBody = ListBody & "file '" & ShortPath(WorkDir) & "tmp." & PartExt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(WorkDir) & "1." & PartExt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(WorkDir) & "2." & PartExt & "'" & vbNewLine
        Else
            If LPart1 <> "" Then
                ListBody = ListBody & "file '" & ShortPath(WorkDir) & "1." & PartExt & "'" & vbNewLine
            End If
            ListBody = ListBody & "file '" & ShortPath(WorkDir) & "tmp." & PartExt & "'" & vbNewLine
            If LPart2 <> "" Then
                ListBody = ListBody & "file '" & ShortPath(WorkDir) & "2." & PartExt & "'" & vbNewLine
            End If
        End If

        ' The list is written in GB2312 to TmpDir as "list" plus the row, e.g. "list3.txt" for row
        ' 3.
        WriteToFile(递归读取文件.TmpDir & "\list" & i & ".txt", ListBody, "GB2312")

        If KeepDir Then
            ' Dropping the first two characters removes the drive letter and colon, so
            ' "D:\in\a\" is mirrored as PubOut & "\in\a\". Without ChKeep, MirrorDir stays empty
            ' and the output lands directly in PubOut.
            MirrorDir = Mid$(DG.Rows.Item(LineNo).Cells(2).Value, 3)
            If PathFileExists(PubOut & MirrorDir) = 0 Then
                MakeSureDirectoryPathExists(PubOut & MirrorDir & "\")
            End If
        End If

        ' On a name clash the time is appended without padding, so 9:05:07 adds "957". JoinExt
        ' fixes the final extension at mp4 whatever PartExt is.
        If Dir$(PubOut & MirrorDir & SrcName & "." & JoinExt) <> "" Then
            SrcName = SrcName & "_重名" & Now.Hour & Now.Minute & Now.Second
        End If
        LogoArg = ""
        If ChLogo.Checked Then
            If ChSize.Checked Then
                FrameW = StrW
                FrameH = StrH
            Else
                FrameW = TargetW
                FrameH = TargetH
            End If
            ' A logo at least as wide or tall as the frame, or covering more than 30% of its area,
            ' is scaled to 30% of the frame width. A 1400-pixel logo on a 1280x720 frame gets
            ' 384/1400, about 0.274.
            LogoZoom = 1
            If LogoW >= FrameW Or LogoH >= FrameH Or (LogoW * LogoH > FrameW * FrameH * 0.3) Then
                LogoZoom = FrameW * 0.3 / LogoW
            End If
            ' ImageScale works in the row's work folder. Its returned name and the NewLogoW,
            ' NewLogoH and ScaledFile values read afterwards serve as the scaled logo's name, size
            ' and path.
            ScaledName = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & i & "\", NewLogoW, NewLogoH, ScaledFile, LogoZoom)

            ' PosLogo 0 is bottom right, 1 top right, 2 top left, 3 bottom left, 4 top centre and
            ' 5 bottom centre. For a 1280x720 frame and a 200x100 logo, 0 gives 1080:620 and 4
            ' gives 540:0. Any other value leaves both at 0.
            Select Case PosLogo
                Case 0
                    LogoX = FrameW - NewLogoW
                    LogoY = FrameH - NewLogoH
                Case 1
                    LogoX = FrameW - NewLogoW
                    LogoY = 0
                Case 2
                    LogoX = 0
                    LogoY = 0
                Case 3
                    LogoX = 0
                    LogoY = FrameH - NewLogoH
                Case 4
                    LogoX = (FrameW - NewLogoW) / 2
                    LogoY = 0
                Case 5
                    LogoX = (FrameW - NewLogoW) / 2
                    LogoY = FrameH - NewLogoH
            End Select

            ' The logo image is a second input drawn with an overlay filter at LogoX:LogoY. With
            ' no scaled image the option is dropped and the join runs without a logo.
            LogoArg = " -i " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & i & "\") & ScaledName & " -filter_complex " & ControlChars.Quote & "overlay=" & LogoX & ":" & LogoY & ":1" & ControlChars.Quote & " -b 350K"
            If ScaledName = "" Then LogoArg = ""
        End If

        ' With a logo the joined file is written to the work folder and moved into PubOut at the
        ' end; without one it goes straight to PubOut plus MirrorDir. JoinedFile and AutoDir
        ' follow the chosen place.
        If ChLogo.Checked Then
            TmpS = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & i & ".txt " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ControlChars.Quote & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & i & "\") & SrcName & "." & JoinExt & ControlChars.Quote
            JoinedFile = Strings.Left(StrDir, 3) & "Thrs\" & i & "\" & SrcName & "." & JoinExt
            AutoDir = Strings.Left(StrDir, 3) & "Thrs\" & i & "\"
        Else
            TmpS = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & i & ".txt " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ControlChars.Quote & ShortPath(PubOut & MirrorDir) & SrcName & "." & JoinExt & ControlChars.Quote
            JoinedFile = PubOut & MirrorDir & SrcName & "." & JoinExt
            AutoDir = PubOut & MirrorDir
        End If
        TmpS = Replace(TmpS, "  ", " ")
        TmpS = Replace(TmpS, " -f mpg ", " -f mpeg ")
        Shell(TmpS, AppWinStyle.Hide)

        ' Outside ChBE the source audio is cut like the video so the audio list can mirror it.
        ' M.mp3 copies the full track, tmp.mp3 becomes the part before the cut and tmp2.mp3 the
        ' part after. Under ChB the part after the cut goes to tmp2.mp3, and under ChE to tmp.mp3.
        If ChBE.Checked = False Then
            On Error Resume Next
            FileCopy(WorkDir & "\tmp.mp3", WorkDir & "\M.mp3")
            Part1Span = " -ss 00:00:00 -t " & CutPoint & " "
            Mp3Cmd1 = ""
            Mp3Cmd2 = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                Mp3Cmd1 = "CutMedia -ss " & CutPoint & ".000 -i " & ShortPath(WorkDir) & "\M.mp3 -y " & ShortPath(WorkDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(Mp3Cmd1, AppWinStyle.Hide)
            Else
                If LPart1 <> "" Then Mp3Cmd1 = "CutMedia " & Part1Span & " -i " & ShortPath(WorkDir) & "\M.mp3 -y " & ShortPath(WorkDir) & "tmp.mp3"
                If LPart2 <> "" Then Mp3Cmd2 = "CutMedia -ss " & CutPoint & ".000 -i " & ShortPath(WorkDir) & "\M.mp3 -y " & ShortPath(WorkDir) & "tmp2.mp3"
                If LPart1 <> "" Then Shell(Mp3Cmd1, AppWinStyle.Hide)
                If LPart2 <> "" Then Shell(Mp3Cmd2, AppWinStyle.Hide)
            End If
        End If

        LastSizeText = ""

        ' Waits on the join with the same stall rule, watching only the size of JoinedFile.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            TmpLen = 0
            On Error Resume Next
            TmpLen = TmpLen + FileLen(JoinedFile)
            TmpLen = TmpLen / 1024
            TmpLen = TmpLen / 1024
            TmpLen = Math.Round(TmpLen, 2) & "Mb"
            DG.Rows.Item(i).Cells(4).Value = "视频合并中" & TmpLen
            If LastSizeText <> TmpLen Then
                LastSizeText = TmpLen
                LastChange = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now)) > 30 Then Exit Do
            End If
        Loop

        ' Removes the scaled logo image. ScaledFile stays empty when no logo was made, and that
        ' error is skipped.
        On Error Resume Next
        Kill(ScaledFile)
        On Error Resume Next
        ' A part that was never produced counts as 10 bytes, so only a zero-byte 1. or 2. file
        ' fails the row. A missing tmp file leaves Len3 unset, which compares equal to 0 and
        ' also fails the row.
        Len1 = FileLen(WorkDir & "\1." & PartExt)
        If Dir$(WorkDir & "\1." & PartExt) = "" Then Len1 = 10

        On Error Resume Next
        Len2 = FileLen(WorkDir & "\2." & PartExt)
        If Dir$(WorkDir & "\2." & PartExt) = "" Then Len2 = 10

        On Error Resume Next
        Len3 = FileLen(WorkDir & "\tmp." & PartExt)
        If Len1 = 0 Or Len2 = 0 Or Len3 = 0 Then
            FailTotal = FailTotal + 1
            DG.Rows.Item(i).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
            GoTo LineRight
        End If

        If ChSec.Checked = True Then
            ListBody = "#以下为待合并的音频列表" & vbNewLine
            If ChBE.Checked Then
                ListBody = ListBody & "file '" & ShortPath(WorkDir) & "tmp1.mp3'" & vbNewLine
                ListBody = ListBody & "file '" & ShortPath(WorkDir) & "tmp.mp3'" & vbNewLine
                ListBody = ListBody & "file '" & ShortPath(WorkDir) & "tmp2.mp3'" & vbNewLine
            Else
                ' A command string longer than ten characters counts as present. A piece of audio
                ' is listed only when its MP3 is over 5 bytes, keeping the audio order in line
                ' with the video list.
                TmpStr = Len(LPart1)
                If TmpStr > 10 Then
                    If FileLen(WorkDir & "\tmp.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(WorkDir) & "tmp.mp3'" & vbNewLine
                End If
                If FileLen(WorkDir & "\tmp1.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(WorkDir) & "tmp1.mp3'" & vbNewLine
                TmpStr = Len(LPart2)
                If TmpStr > 10 Then
                    If FileLen(WorkDir & "\tmp2.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(WorkDir) & "tmp2.mp3'" & vbNewLine
                End If
            End If
            ' The list goes to the list folder TmpDir and is named by row, so row 3 writes
            ' "list23.txt".
            WriteToFile(递归读取文件.TmpDir & "\list2" & i & ".txt", ListBody, "GB2312")
            ' JoinedFile is kept in TmpStr across the audio join and restored afterwards.
            TmpStr = JoinedFile
            ' The listed MP3s are joined into m.mp3 in the work folder and watched with the
            ' 30-second stall rule.
            TmpS = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & i & ".txt -y -q:a 0 " & ShortPath(WorkDir) & "m.mp3"
            Shell(TmpS, AppWinStyle.Hide)
            LastSizeText = ""
            Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                Application.DoEvents()
                TmpLen = 0
                On Error Resume Next
                TmpLen = TmpLen + FileLen(WorkDir & "m.mp3")
                TmpLen = TmpLen / 1024
                TmpLen = TmpLen / 1024
                TmpLen = Math.Round(TmpLen, 2) & "Mb"
                DG.Rows.Item(i).Cells(4).Value = "音频校验中" & TmpLen
                If LastSizeText <> TmpLen Then
                    LastSizeText = TmpLen
                    LastChange = Now
                Else
                    If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now)) > 30 Then Exit Do
                End If
            Loop
            JoinedFile = TmpStr
            TmpTmp = JoinedFile
            Pos = InStrRev(TmpTmp, "\")
            ' The rebuilt audio and the joined video are combined into a copy named with a "T"
            ' prefix, encoded as H.264 with AAC audio. For example, "D:\Thrs\3\clip.mp4" gives
            ' "D:\Thrs\3\Tclip.mp4".
            TmpName = "T" & Mid$(TmpTmp, Pos + 1)
            TmpS = "CutMedia.exe -i " & ShortPath(WorkDir) & "m.mp3 -i " & ControlChars.Quote & ShortPath(Strings.Left(TmpTmp, Pos)) & Mid$(TmpTmp, Pos + 1) & ControlChars.Quote & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & ControlChars.Quote & ShortPath(Strings.Left(TmpTmp, Pos)) & TmpName & ControlChars.Quote
            Shell(TmpS, AppWinStyle.Hide)
            LastSizeText = ""
            Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                Application.DoEvents()
                TmpStr = Strings.Left(TmpTmp, Pos) & TmpName
                TmpLen = 0
                On Error Resume Next
                TmpLen = TmpLen + FileLen(TmpStr)
                TmpLen = TmpLen / 1024
                TmpLen = TmpLen / 1024
                TmpLen = Math.Round(TmpLen, 2) & "Mb"
                DG.Rows.Item(i).Cells(4).Value = "视频校验中" & TmpLen
                If LastSizeText <> TmpLen Then
                    LastSizeText = TmpLen
                    LastChange = Now
                Else
                    If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now)) > 30 Then Exit Do
                End If
            Loop
            On Error Resume Next
            ' The joined file is deleted only when the T copy exists. The copy then takes its name
            ' and the T file is removed, so a missing T copy leaves the joined file in place.
            If Dir(Strings.Left(TmpTmp, Pos) & TmpName) <> "" Then Kill(TmpTmp)
            On Error Resume Next
            FileCopy(Strings.Left(TmpTmp, Pos) & TmpName, JoinedFile)
            On Error Resume Next
            Kill(Strings.Left(TmpTmp, Pos) & TmpName)
        End If

        TailText = ""
        If ChBE.Checked Then TailText = AdEClip
66:
        ' The output length is measured with the same Cmd0 handshake used for OmitPlay, and the
        ' reply is left in Pos.
        SaveSetting(AppTitle, "Default", "Cmd0", "V" & JoinedFile)
        Pos = InStrRev(JoinedFile, "\")
        CopyDest = PubOut & MirrorDir & SrcName & SrcExt

        Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
        Do
            Application.DoEvents()
            Pos = GetSetting(AppTitle, "Default", "Cmd0", "")
        Loop Until InStr(Pos, "V") = 0
        SaveSetting(AppTitle, "Default", "Cmd0", "")

        ' Times are read as hh:mm:ss with Val at positions 1, 4 and 7, so "00:05:42.10" gives
        ' 342.1 seconds. The row duration and field 0 of the AdArr and AdEArr entries are parsed
        ' the same way.
        OutSecs = Val(Pos) * 3600 + Val(Mid$(Pos, 4)) * 60 + Val(Mid$(Pos, 7))
        TmpStr = DG.Rows.Item(i).Cells(3).Value
        MainSecs = Val(TmpStr) * 3600 + Val(Mid$(TmpStr, 4)) * 60 + Val(Mid$(TmpStr, 7))
        TmpStr = AdArr(AdIndex)
        TmpStr = Split(TmpStr, "|")
        TmpStr = TmpStr(0)
        AdSecs = Val(TmpStr) * 3600 + Val(Mid$(TmpStr, 4)) * 60 + Val(Mid$(TmpStr, 7))
        TmpStr = 0
        TmpStr = AdEArr(AdEIndex)
        TmpStr = Split(TmpStr, "|")
        TmpStr = TmpStr(0)
        AdESecs = Val(TmpStr) * 3600 + Val(Mid$(TmpStr, 4)) * 60 + Val(Mid$(TmpStr, 7))
        ' Without ChBE the end clip adds nothing to the expected length.
        If ChBE.Checked = False Then AdESecs = 0
        ' The row fails when the measured length differs from main plus clip lengths by Fail.Value
        ' seconds or more. Main 312, clip 30 and output 340 differ by 2, which passes with a
        ' tolerance of 3. OmitPlay turns this check off.
        If (Math.Abs(OutSecs - MainSecs - AdSecs - AdESecs) >= Fail.Value) And OmitPlay = False Then
            LenFail = True
        Else
            LenFail = False
        End If
        ' On a length failure the 失败集 folder under PubOut is created and the joined output is
        ' deleted. The untouched source is then copied to PubOut plus MirrorDir under the row's
        ' name and original extension.
        If LenFail Then
            FailTotal = FailTotal + 1
            DG.Rows.Item(i).Cells(4).Value = "失败，有输出，请人工校验"

            If PathFileExists(PubOut & "失败集") = 0 Then
                MakeSureDirectoryPathExists(PubOut & "失败集\")
            End If

            On Error Resume Next
            On Error Resume Next
            Kill(JoinedFile)
            On Error Resume Next
            FileCopy(StrPath, CopyDest)
        Else
            DG.Rows.Item(i).Cells(4).Value = "Ok"
        End If
        ' With a logo the joined file sits in the work folder and is moved here to its place under
        ' PubOut.
        If ChLogo.Checked Or ChKeep.Checked Then
            On Error Resume Next
            Rename(JoinedFile, PubOut & MirrorDir & SrcName & "." & JoinExt)
        End If
' Every path except the early start-point exit reaches this label, including failures that jump
' here with GoTo. Temp files named "temp" plus the source extension, and temp.avi, are removed
' from the work folder and the source folder.
LineRight:
        Application.DoEvents()
        RunMidCutOver = False
        On Error Resume Next
        Kill(WorkDir & "\temp" & SrcExt)
        On Error Resume Next
        Kill(DG.Rows.Item(i).Cells(2).Value & "\temp" & SrcExt)
        On Error Resume Next
        Kill(WorkDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows.Item(i).Cells(2).Value & "\temp.avi")
        CMDI = 1
        ' RunCutOver(0), cleared at the start, is set again here and on the early exit, while
        ' MyNext is set only on this path.
        RunCutOver(0) = True
        Application.DoEvents()
        RunCutOver(0) = True
        MyNext = True
    End Sub

End Class
