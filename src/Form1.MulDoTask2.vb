' Processes one grid row: the external CutMedia tool cuts the source clip at a cut point and
' prepares an intro clip, and optionally an ending clip. The pieces are joined through a concat
' list file, with an optional logo overlay and an optional rebuilt audio track. The output is then
' checked by comparing its duration with the sum of the parts. Every CutMedia job is started with
' Shell and not awaited. Wait loops poll for CutMedia.exe and show growing file sizes in the row's
' status cell. Duration lookups go through GetMediaTime.exe, which reads and writes the "Cmd2"
' registry setting.
Imports System.IO
Imports MediaJoin.递归读取文件

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' RunCutOver(2) is cleared on entry and set again before the early return and at the normal
    ''' end. MyNext is set only at the normal end. AdArr and AdEArr entries are "|"-separated, with
    ''' the duration in field 0 and the width and height in fields 1 and 2.
    ''' </summary>
    Private Sub MulDoTask2(ByVal Info As Object)
        Dim Tmp As Object
        Dim EndFile As String
        Dim AdENo, AdNo As Long
        Dim Fmt, CmdLine, LPart1, LPart2, LIntro As String
        Dim LTail As String
        Dim SMP4, ListBody, AdFile, AdEFile, AdPath, CmpJpg As String
        Dim TailSecs, c, DurText As Object
        Dim MainExt, AdExt, AdEExt As String
        Dim LenFail As Boolean
        Dim TILM() As String
        Dim ii As Long
        Dim Ready As Boolean
        Dim QualArg, Part1Span As String
        Dim Keep As Boolean
        Dim ScaledH As Long
        Dim Lem1, Lem3 As String
        Dim ScaledW As Long
        Dim SP1 As Boolean
        Dim AddError As Long
        Dim Already As Boolean
        Dim Mp3Cmd1, Mp3Cmd2 As String
        Dim SrcExt As Object
        Dim OverLayCmd As String
        Dim TOut As Object
        Dim OutDir As String
        Dim ScaledName, LogoPos1, Inf As String
        Dim NeedRun As Boolean
        Dim NeedRunE As Boolean
        Dim DstH As String
        Dim LogoFile As String
        Dim SrcName As Object
        ' LastW and LastH are locals, so they start empty on every call.
        Dim DstW, LastH, LastDisp, OutExt, LastW, MirrorDir, CopyDest, OutMp4, Part1File, Part2File, IntroPart As String
        Dim TR As Long
        Dim TargetH, TargetW As Object
        Dim IsRm As Boolean
        Dim P0, P1 As Object
        Dim LogoZoom As Double
        Dim SrcPath As Object
        Dim F3 As String
        ' LastChange is the stall timer shared by all four wait loops. A loop ends when no
        ' CutMedia.exe is found, or when its size text has not changed for more than 30 seconds.
        Dim LastChange As DateTime = Now
        Dim BeginAt, P2 As Object
        Dim RowDir, ClipDir, ClipName As String
        Dim OutSecs, MainSecs, AdSecs, AdESecs As Double
        Dim CutPoint, AdClip, AdEClip As String
        Dim OverLayX, OverLayY As Long
        Dim SS, OutFile As String
        Dim CheckFile As Object
        ScaledName = ""
        LogoPos1 = ""
        Inf = ""
        LogoFile = ""
        Lem1 = ""
        Lem3 = ""
        Ready = False
        LastDisp = ""
        OutExt = "mp4"
        SP1 = True
        ' ii is replaced by the row number from Info before any grid cell is read.
        ii = DoI
        Keep = ChKeep.Checked
        MirrorDir = ""
        TR = 0
        AdNo = 0
        AdENo = 0
        AdClip = ""
        AdEClip = ""
        CutPoint = ""
        ' Info holds six "*"-separated fields: grid row, AdArr index, intro path, AdEArr index,
        ' ending path, and the cut point. Fewer fields throw here, because no error handling
        ' is active yet.
        TILM = Split(Info, "*")
        TR = Val(TILM(0))
        AdNo = Val(TILM(1))
        AdClip = TILM(2)
        AdENo = Val(TILM(3))
        AdEClip = TILM(4)
        CutPoint = TILM(5)
        RunCutOver(2) = False
        ii = TR
        DstW = NewWW
        DstH = NewHH
        ' SrcExt is cell 1 without its first character, and the full path is cell 2 & name &
        ' SrcExt, so cell 2 must end in a backslash. Without conversion, Fmt drops one more
        ' character: a SrcExt of ".mp4" gives Fmt "mp4".
        SrcExt = Mid(DG.Rows(ii).Cells(1).Value, 2)
        SrcName = DG.Rows(ii).Cells(0).Value
        SrcPath = DG.Rows(ii).Cells(2).Value & SrcName & SrcExt
        If ChConv.Checked Then
            Fmt = CmbOutConvTypeText
        Else
            Fmt = LCase(Mid(SrcExt, 2))
        End If
        F3 = SrcPath
        IsRm = False
        If InStr(".rmvb .rm", LCase(SrcExt)) <> 0 Then
            IsRm = True
        End If
        ' Cell 3 must contain a "." (for example "00:02:05.500"). With no dot, Pos is 0 and
        ' Left(..., -1) throws. DurText keeps the text "00:02:05" for the string comparison below.
        Pos = InStrRev(DG.Rows(ii).Cells(3).Value, ".")
        TailSecs = Strings.Left(DG.Rows(ii).Cells(3).Value, Pos - 1)
        DurText = TailSecs
        TailSecs = CDate(TailSecs)
        ' A duration cell of "00:02:05.500" and a cut point of "00:01:30" give DurText "00:02:05"
        ' and TailSecs 35.
        TailSecs = DateDiff("s", CDate(CutPoint), TailSecs)
        ' TailSecs is the seconds from the cut point to the clip's end. Zero or less means the cut is at
        ' or past the end.
        If (TailSecs <= 0) And (TS1.Text >= DurText) And (Not OmitPlay) Then
            ' The row fails here only when all three conditions hold. TS1.Text and DurText are
            ' compared as strings, which orders fixed-width hh:mm:ss text correctly.
            DG.Rows(ii).Cells(4).Value = "起点异常，失败"
            RunCutOver(2) = True
            Exit Sub
        End If
        If OmitPlay Then
            ' The helper handshake works like this: "V" plus the path is written to Cmd2,
            ' GetMediaTime.exe is started, and the setting is polled until it no longer contains
            ' "V". What remains is taken as the duration text, and the key is then cleared. The
            ' new duration is used by the later checks, not by the cut-point test above.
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
        Part1Span = " -ss " & BeginAt & " -t " & CutPoint & " "
        ' From here on, a failing statement is skipped and the next one runs. For example, a clip
        ' path with no backslash leaves AdFile and AdPath unset instead of stopping the method.
        On Error Resume Next
        Pos = InStrRev(AdClip, "\")
        AdFile = Mid(AdClip, Pos)
        AdPath = Strings.Left(AdClip, Pos - 1)
        Pos = InStrRev(AdEClip, "\")
        On Error Resume Next
        AdEFile = Mid(AdEClip, Pos)
        On Error Resume Next
        CmpJpg = Strings.Left(AdEClip, Pos - 1)
        MainExt = InStrRev(SrcPath, ".")
        ' MainExt is first the position of the last dot and then the lowercased text after it, so
        ' "x.MP4" gives "mp4". AdExt and AdEExt are derived the same way.
        MainExt = LCase(Mid(SrcPath, MainExt + 1))

        AdExt = InStrRev(AdClip, ".")
        AdExt = LCase(Mid(AdClip, AdExt + 1))

        AdEExt = InStrRev(AdEClip, ".")
        AdEExt = LCase(Mid(AdEClip, AdEExt + 1))
        Application.DoEvents()
55:
        ' Each row gets a scratch folder on the drive root of StrDir, named after the row index: a
        ' StrDir of "D:\work\" with row 5 gives "D:\Thrs\5\".
        If PathFileExists(Strings.Left(StrDir, 3) & "Thrs\" & ii) = 0 Then
            MakeSureDirectoryPathExists(Strings.Left(StrDir, 3) & "Thrs\" & ii & "\")
        End If
        RowDir = Strings.Left(StrDir, 3) & "Thrs\" & ii & "\"

        QualArg = " -q:v " & TQ.Value & " "
        If (ChSize.Checked) Then
            ' CutPoint must be plain hh:mm:ss, because ".000" is appended to it. "00:01:30" becomes
            ' "-ss 00:01:30.000". LPart1 writes the part before the cut to 1.fmt, and LPart2
            ' writes the part after it to 2.fmt.
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutPoint & " -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & SrcName & SrcExt & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & DstW & ":" & DstH & " " & ShortPath(RowDir) & "1." & Fmt
            LPart2 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & SrcName & SrcExt & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & DstW & ":" & DstH & " " & ShortPath(RowDir) & "2." & Fmt
        Else
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutPoint & " -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & SrcName & SrcExt & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "1." & Fmt
            LPart2 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & SrcName & SrcExt & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "2." & Fmt
        End If
        ' The mode flags decide which pieces of the source are cut. ChBE and ChE keep only the
        ' part after the cut, as 1.fmt. ChB keeps the part after the cut as 2.fmt. Otherwise the
        ' part before the cut is dropped when TMid.Tag is 0, and the part after it is dropped when
        ' the cut point is not before the duration.
        If ChBE.Checked Then
            LPart1 = ""
            If (ChSize.Checked) Then
                ' Under ChBE the part after the cut takes the name 1.fmt, and the ending clip is
                ' written to 2.fmt by LTail.
                LPart2 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & SrcName & SrcExt & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & DstW & ":" & DstH & " " & ShortPath(RowDir) & "1." & Fmt
            Else
                LPart2 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & SrcName & SrcExt & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "1." & Fmt
            End If
        ElseIf ChE.Checked Then
            ' ChE keeps only the after-cut part, as 1.fmt, scaled like the intro when ChSize is
            ' checked.
            LPart1 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & SrcName & SrcExt & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & IIf(ChSize.Checked, " -s " & DstW & ":" & DstH, "") & " " & ShortPath(RowDir) & "1." & Fmt
            LPart2 = ""
        ElseIf ChB.Checked Then
            LPart1 = ""
        Else
            If TMid.Tag = 0 Then LPart1 = ""
            Tmp = DG.Rows(ii).Cells(3).Value
            ' This is a string comparison, so "00:02:05" >= "00:02:05.500" is False and the part
            ' after the cut is kept.
            If CutPoint >= Tmp Then LPart2 = ""
        End If
        Pos = InStrRev(AdClip, "\")
        ClipDir = Strings.Left(AdClip, Pos)
        ClipName = Mid(AdClip, Pos + 1)
        ' The target size is the row's own size from cells 6 and 7, or DstW by DstH when ChSize is
        ' checked.
        TargetW = DG.Rows(ii).Cells(6).Value
        TargetH = DG.Rows(ii).Cells(7).Value
        Tmp = AdArr(AdNo)
        Tmp = Split(Tmp, "|")
        If ChSize.Checked Then
            TargetW = DstW
            TargetH = DstH
        End If
        If (TargetW <> LastW) Or (TargetH <> LastH) Then
            LastW = TargetW
            LastH = TargetH
            NeedRun = True
        Else
            NeedRun = False
        End If
        If (TargetW <> Tmp(1)) Or (TargetH <> Tmp(2)) Or (AdExt <> Fmt.ToLower()) Then
            NeedRun = True
        Else
            NeedRun = False
        End If
        If ChSize.Checked Then
            ' The intro is written to tmp.fmt at the target size, with the same rate, bitrate and
            ' quality settings as the cut parts, so the concat step can join them.
            LIntro = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & DstW & ":" & DstH & " " & ShortPath(RowDir) & "tmp." & Fmt
        Else
            LIntro = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " " & ShortPath(RowDir) & "tmp." & Fmt
        End If
        If ChBE.Checked Then
            Pos = InStrRev(AdEClip, "\")
            ClipDir = Strings.Left(AdEClip, Pos)
            ClipName = Mid(AdEClip, Pos + 1)
            TargetW = DG.Rows(ii).Cells(6).Value
            TargetH = DG.Rows(ii).Cells(7).Value
            Tmp = AdEArr(AdENo)
            Tmp = Split(Tmp, "|")
            If ChSize.Checked Then
                TargetW = DstW
                TargetH = DstH
            End If
            If (TargetW <> LastW) Or (TargetH <> LastH) Then
                LastW = TargetW
                LastH = TargetH
                NeedRunE = True
            Else
                NeedRunE = False
            End If
            ' The ending's test goes to its own NeedRunE, so the intro's NeedRun is kept. An
            ' ending without an extension does not force a run.
            If (TargetW <> Tmp(1)) Or (TargetH <> Tmp(2)) Or (ChBE.Checked And AdEExt <> Fmt.ToLower() And AdEExt <> "") Then
                NeedRunE = True
            Else
                NeedRunE = False
            End If
            If ChSize.Checked Then
                LTail = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & DstW & ":" & DstH & " " & ShortPath(RowDir) & "2." & Fmt
            Else
                LTail = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y " & "-b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " " & ShortPath(RowDir) & "2." & Fmt
            End If
        End If
        Part1File = RowDir & "1." & Fmt
        Part2File = RowDir & "2." & Fmt
        IntroPart = RowDir & "tmp." & Fmt

        OutMp4 = Part1File
        CmdLine = LPart1

        ' Each command has doubled spaces collapsed and " -f mpg " rewritten to " -f mpeg " before
        ' it runs.
        CmdLine = Replace(CmdLine, "  ", " ")
        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
        If CmdLine <> "" Then
            Shell(CmdLine, AppWinStyle.Hide)
        End If
        CmdLine = LPart2
        CmdLine = Replace(CmdLine, "  ", " ")
        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
        If CmdLine <> "" Then
            Shell(CmdLine, AppWinStyle.Hide)
        End If

        ' The audio of the source is extracted to tmp.mp3 and the intro's audio to tmp1.mp3. Under
        ' ChBE, the ending's audio goes to tmp2.mp3.
        SMP4 = "CutMedia -i """ & ShortPath(DG.Rows(ii).Cells(2).Value) & SrcName & SrcExt & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp.mp3"
        Shell(SMP4, AppWinStyle.Hide)
        SMP4 = "CutMedia -i """ & ShortPath(AdPath) & AdFile & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp1.mp3"
        Shell(SMP4, AppWinStyle.Hide)
        If ChBE.Checked Then
            SMP4 = "CutMedia -i """ & ShortPath(CmpJpg) & AdEFile & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp2.mp3"
            Shell(SMP4, AppWinStyle.Hide)
            CmdLine = LTail
            CmdLine = Replace(CmdLine, "  ", " ")
            CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
            Shell(LTail, AppWinStyle.Hide)
        End If
        If NeedRun Then
            CmdLine = LIntro
            OutMp4 = IntroPart
            CmdLine = Replace(CmdLine, "  ", " ")
            CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
            Shell(CmdLine, AppWinStyle.Hide)
        Else
            FileCopy(AdClip, IntroPart)
        End If
        ' While waiting, the status cell shows the combined size of the pieces in MB. Because
        ' errors are skipped, a file that does not exist yet adds nothing. For example, 3,145,728
        ' bytes in total shows as "3Mb".
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            CmpJpg = RowDir & "1." & Fmt
            Tmp = 0
            On Error Resume Next
            Tmp = FileLen(CmpJpg)
            CmpJpg = RowDir & "2." & Fmt
            On Error Resume Next
            Tmp = Tmp + FileLen(CmpJpg)
            CmpJpg = RowDir & "tmp." & Fmt
            On Error Resume Next
            Tmp = Tmp + FileLen(CmpJpg)
            CmpJpg = RowDir & "\tmp.mp3"
            On Error Resume Next
            Tmp = Tmp + FileLen(CmpJpg)
            CmpJpg = RowDir & "\tmp1.mp3"
            On Error Resume Next
            Tmp = Tmp + FileLen(CmpJpg)
            Tmp = Tmp / 1024
            Tmp = Tmp / 1024
            Tmp = Math.Round(Tmp, 2) & "Mb"
            DG.Rows(ii).Cells(4).Value = "预处理中" & Tmp
            If LastDisp <> Tmp Then
                LastDisp = Tmp
                LastChange = Now()
            Else
                If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now())) > 30 Then Exit Do
            End If
        Loop
        Application.DoEvents()
        Already = True
        ' The concat list is in play order. Without ChBE the AdClip intro lands at the cut point
        ' (before, tmp, after). With ChBE the order is intro, clip from the cut, ending.
        ListBody = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked Then
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp." & Fmt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "1." & Fmt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "2." & Fmt & "'" & vbNewLine
        Else
            If (LPart1 <> "") Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "1." & Fmt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp." & Fmt & "'" & vbNewLine
            If (LPart2 <> "") Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "2." & Fmt & "'" & vbNewLine
        End If
        WriteToFile(递归读取文件.TmpDir & "\list" & ii & ".txt", ListBody, "GB2312")
        If Keep Then
            ' MirrorDir is the source folder without its first two characters, so "D:\videos\a\"
            ' becomes "\videos\a\". The source tree is recreated under PubOut.
            MirrorDir = Mid(DG.Rows(TR).Cells(2).Value, 3)
            If (PathFileExists(PubOut & MirrorDir) = 0) Then
                MakeSureDirectoryPathExists(PubOut & MirrorDir & "\")
            End If
        End If

        ' An existing output name gets "_重名" plus the unpadded hour, minute and second, so 9:05:07
        ' gives "957". SrcName also names CopyDest later.
        If Dir(PubOut & MirrorDir & SrcName & "." & OutExt, FileAttribute.Normal) <> "" Then
            SrcName = SrcName & "_重名" & Now().Hour & Now().Minute & Now().Second
        End If
        OverLayCmd = ""
        If ChLogo.Checked Then
            Dim PICW, PICH As Long
            ' The frame size used for the logo is the same size the pieces were encoded at.
            If ChSize.Checked Then
                PICW = DstW
                PICH = DstH
            Else
                PICW = TargetW
                PICH = TargetH
            End If
            LogoZoom = 1
            ' The logo keeps its size unless it is at least as wide or tall as the frame, or
            ' covers more than 30% of its area. In those cases it is scaled to 30% of the frame
            ' width: PICW 1280 and LogoW 800 give LogoZoom 0.48, about 384 px.
            If (LogoW >= PICW) Or (LogoH >= PICH) Or (LogoW * LogoH > PICW * PICH * 0.3) Then
                LogoZoom = PICW * 0.3 / LogoW
            End If
            ' ScaledW and ScaledH are read below as the scaled logo size.
            ScaledName = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & ii & "\", ScaledW, ScaledH, LogoFile, LogoZoom)
            ' The position is the frame minus the scaled logo: a PICW of 1280 and a ScaledW of 384
            ' put the right-hand corners at X 896.
            Select Case PosLogo
                Case 0  '右下角
                    OverLayX = PICW - ScaledW
                    OverLayY = PICH - ScaledH
                Case 1 '右上角
                    OverLayX = PICW - ScaledW
                    OverLayY = 0
                Case 2 '左上角
                    OverLayX = 0
                    OverLayY = 0
                Case 3 '左下角
                    OverLayX = 0
                    OverLayY = PICH - ScaledH
                Case 4 '顶部
                    ' The Double result is rounded when it is stored in a Long, using banker's
                    ' rounding: (1280 - 385) / 2 = 447.5 becomes 448.
                    OverLayX = (PICW - ScaledW) / 2
                    OverLayY = 0
                Case 5 '底部
                    OverLayX = (PICW - ScaledW) / 2
                    OverLayY = PICH - ScaledH
            End Select
            ' The scaled logo becomes a second input with an overlay filter at the chosen corner.
            ' If ImageScale returned no name, the overlay is dropped.
            OverLayCmd = " -i " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & ii & "\") & ScaledName & " -filter_complex " & """" & "overlay=" & OverLayX & ":" & OverLayY & ":1" & """" & " -b 350K"
            If ScaledName = "" Then OverLayCmd = ""
        End If
        If ChLogo.Checked Then
            ' With a logo, the joined video goes to the row folder and is moved to PubOut later.
            ' Without one, it is written straight to PubOut & MirrorDir.
            CmdLine = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & ii & ".txt " & OverLayCmd & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & ii & "\") & SrcName & "." & OutExt
            OutMp4 = Strings.Left(StrDir, 3) & "Thrs\" & ii & "\" & SrcName & "." & OutExt
            OutDir = Strings.Left(StrDir, 3) & "Thrs\" & ii & "\"
        Else
            CmdLine = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & ii & ".txt " & OverLayCmd & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & MirrorDir) & SrcName & "." & OutExt
            OutMp4 = PubOut & MirrorDir & SrcName & "." & OutExt
            OutDir = PubOut & MirrorDir
        End If

        CmdLine = Replace(CmdLine, "  ", " ")
        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
        Shell(CmdLine, AppWinStyle.Hide)
        ' Outside ChBE, the full source audio is copied to M.mp3 and cut at the cut point. The
        ' part before the cut goes to tmp.mp3 and the part after it to tmp2.mp3, matching the
        ' order of the video list. Under ChB the after-cut audio goes to tmp2.mp3, and under ChE
        ' to tmp.mp3.
        If (ChBE.Checked = False) Then
            On Error Resume Next
            FileCopy(RowDir & "\tmp.mp3", RowDir & "\M.mp3")
            Part1Span = " -ss 00:00:00 -t " & CutPoint & " "
            Mp3Cmd1 = ""
            Mp3Cmd2 = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                Mp3Cmd1 = "CutMedia -ss " & CutPoint & ".000 -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(Mp3Cmd1, AppWinStyle.Hide)
            Else
                If (LPart1 <> "") Then
                    Mp3Cmd1 = "CutMedia " & Part1Span & " -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp.mp3"
                End If
                If (LPart2 <> "") Then
                    Mp3Cmd2 = "CutMedia -ss " & CutPoint & ".000 -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp2.mp3"
                End If
                If LPart1 <> "" Then Shell(Mp3Cmd1, AppWinStyle.Hide)
                If LPart2 <> "" Then Shell(Mp3Cmd2, AppWinStyle.Hide)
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
                LastChange = Now()
            Else
                If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now())) > 30 Then Exit Do
            End If
        Loop
        On Error Resume Next
        Kill(LogoFile)
        On Error Resume Next
        ' A missing 1.fmt or 2.fmt counts as 10 bytes, so a piece that was never cut does not fail
        ' the row. Only an existing empty piece or an empty intro does.
        P0 = FileLen(RowDir & "\1." & Fmt)
        If Dir(RowDir & "\1." & Fmt, FileAttribute.Normal) = "" Then P0 = 10
        On Error Resume Next
        P1 = FileLen(RowDir & "\2." & Fmt)
        If Dir(RowDir & "\2." & Fmt, FileAttribute.Normal) = "" Then P1 = 10
        On Error Resume Next
        P2 = FileLen(RowDir & "\tmp." & Fmt)
        If (P0 = 0) Or (P1 = 0) Or (P2 = 0) Then
            AddError = AddError + 1
            DG.Rows(ii).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            ' With ChSec, the audio pieces are joined in play order into m.mp3 and muxed with the
            ' joined video. The result replaces the video file.
            If ChSec.Checked Then
                ListBody = "#以下为待合并的音频列表" & vbNewLine
                If ChBE.Checked Then
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp1.mp3" & "'" & vbNewLine
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp.mp3" & "'" & vbNewLine
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp2.mp3" & "'" & vbNewLine
                Else
                    ' A piece is listed only when its cut command was built (longer than 10
                    ' characters) and its mp3 is larger than 5 bytes.
                    Tmp = Len(LPart1)
                    If Tmp > 10 Then
                        If FileLen(RowDir & "\tmp.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp.mp3" & "'" & vbNewLine
                    End If
                    If FileLen(RowDir & "\tmp1.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp1.mp3" & "'" & vbNewLine
                    Tmp = Len(LPart2)
                    If Tmp > 10 Then
                        If FileLen(RowDir & "\tmp2.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp2.mp3" & "'" & vbNewLine
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & ii & ".txt", ListBody, "GB2312")
                SS = OutMp4
                SMP4 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & ii & ".txt -y -q:a 0 " & ShortPath(RowDir) & "m.mp3"
                Shell(SMP4, AppWinStyle.Hide)
                LastDisp = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    Tmp = 0
                    On Error Resume Next
                    Tmp = Tmp + FileLen(RowDir & "m.mp3")
                    Tmp = Tmp / 1024
                    Tmp = Tmp / 1024
                    Tmp = Math.Round(Tmp, 2) & "Mb"
                    DG.Rows(ii).Cells(4).Value = "音频校验中" & Tmp
                    If LastDisp <> Tmp Then
                        LastDisp = Tmp
                        LastChange = Now()
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now())) > 30 Then Exit Do
                    End If
                Loop
                OutMp4 = SS
                OutFile = OutMp4
                Pos = InStrRev(OutFile, "\")
                TOut = "T" & Mid(OutFile, Pos + 1)
                ' The mux writes "T" plus the output name next to the output: "D:\Thrs\5\clip.mp4"
                ' gives "D:\Thrs\5\Tclip.mp4". Video is encoded with h264 and audio with
                ' libvo_aacenc.
                SMP4 = "CutMedia.exe -i " & ShortPath(RowDir) & "m.mp3 -i " & ShortPath(Strings.Left(OutFile, Pos)) & Mid(OutFile, Pos + 1) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(OutFile, Pos)) & TOut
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
                        LastChange = Now()
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now())) > 30 Then Exit Do
                    End If
                Loop
                On Error Resume Next
                ' The original output is deleted only if the muxed file exists. The muxed file is
                ' then copied over it and removed.
                If Dir(Strings.Left(OutFile, Pos) & TOut) <> "" Then Kill(OutFile)
                On Error Resume Next
                FileCopy(Strings.Left(OutFile, Pos) & TOut, OutMp4)
                On Error Resume Next
                Kill(Strings.Left(OutFile, Pos) & TOut)
            End If
            EndFile = ""
            If ChBE.Checked Then EndFile = AdEClip
66:
            SaveSetting(AppTitle, "Default", "Cmd2", "V" & OutMp4)
            Pos = InStrRev(OutMp4, "\")
            CopyDest = PubOut & MirrorDir & SrcName & SrcExt
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do While True
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd2", "")
                If InStr(Pos, "V") = 0 Then Exit Do
            Loop
            SaveSetting(AppTitle, "Default", "Cmd2", "")
            ' The duration text is read field by field: "00:02:40.120" gives 0 * 3600 + 2 * 60 +
            ' Val("40.120") = 160.12 seconds.
            OutSecs = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            Tmp = DG.Rows(ii).Cells(3).Value '00:00:00.000
            MainSecs = Val(Tmp) * 3600 + Val(Mid(Tmp, 4)) * 60 + Val(Mid(Tmp, 7))
            Tmp = AdArr(AdNo)
            Tmp = Split(Tmp, "|")
            Tmp = Tmp(0) '00:00:00
            AdSecs = Val(Tmp) * 3600 + Val(Mid(Tmp, 4)) * 60 + Val(Mid(Tmp, 7))
            Tmp = 0
            Tmp = AdEArr(AdENo)
            Tmp = Split(Tmp, "|")
            Tmp = Tmp(0)
            AdESecs = Val(Tmp) * 3600 + Val(Mid(Tmp, 4)) * 60 + Val(Mid(Tmp, 7))
            ' The ending's duration is read in every case, but it counts only under ChBE.
            If (Not ChBE.Checked) Then AdESecs = 0
            ' A row fails when the output's duration differs from the source, intro and ending
            ' together by at least Fail.Value. For example, 125.5 + 10 against 135.2 differs by
            ' 0.3, which passes with a Fail.Value of 2.
            If (Math.Abs(OutSecs - MainSecs - AdSecs - AdESecs) >= Fail.Value) And (Not OmitPlay) Then
                LenFail = True
            Else
                LenFail = False
            End If
            If LenFail Then
                AddError = AddError + 1
                DG.Rows(ii).Cells(4).Value = "失败，有输出，请人工校验"
                If (PathFileExists(PubOut & "失败集") = 0) Then
                    MakeSureDirectoryPathExists(PubOut & "失败集\")
                End If
                On Error Resume Next
                ' On a length failure, the output is deleted and the unchanged source file is
                ' copied to PubOut & MirrorDir under SrcName.
                Kill(OutMp4)
                On Error Resume Next
                FileCopy(F3, CopyDest)
            Else
                DG.Rows(ii).Cells(4).Value = "Ok"
            End If
            If ChLogo.Checked Or ChKeep.Checked Then
                On Error Resume Next
                ' The output is moved into the mirrored folder under PubOut. When the file is
                ' already there, or was deleted above, the error is skipped.
                Rename(OutMp4, PubOut & MirrorDir & SrcName & "." & OutExt)
            End If
        End If
        Application.DoEvents()
        Already = False
        On Error Resume Next
        ' Leftover temp files are removed from the row folder and the source folder, and any
        ' missing file is ignored.
        Kill(RowDir & "\temp" & SrcExt)
        On Error Resume Next
        Kill(DG.Rows(ii).Cells(2).Value & "\temp" & SrcExt)
        On Error Resume Next
        Kill(RowDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(ii).Cells(2).Value & "\temp.avi")
        c = 1
        Application.DoEvents()
        ' Setting RunCutOver(2) and MyNext tells the code outside this method that the row is
        ' finished.
        RunCutOver(2) = True
        MyNext = True
    End Sub
End Class
