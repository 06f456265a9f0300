' Turns one grid row into an output video by running the external CutMedia.exe several times and
' polling the file system for progress. The Info string carries the row index, the intro and end
' clips and the cut point. The source is cut into numbered part files in a per-row work folder,
' and the intro clip is prepared as tmp. A concat list is then written in the order the chosen
' mode needs, and the parts are joined. Audio can be cut, rejoined and muxed back, and
' GetMediaTime.exe, reached through a registry value, supplies durations for the final length
' check.
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Processes one grid row: cuts the source at CutPoint, re-encodes the intro (and, with ChBE, the
    ''' outro) to the target size and container, joins the parts, can overlay a logo and rebuild the
    ''' audio, then checks the output duration. The UI stays responsive only through the DoEvents
    ''' calls in each wait loop.
    ''' </summary>
    Private Sub MulDoTask1(ByVal Info As Object)
        ' tStr1, TimeDif and the other Object locals hold strings, numbers and arrays in turn, so
        ' their type at any step depends on the last assignment.
        Dim tStr1 As Object
        Dim TailText As String
        Dim PartExt As String
        Dim CmdStr As String
        Dim LPart1 As String
        Dim LPart2 As String
        Dim LIntro As String
        Dim LTail As String = ""
        Dim StrMMg As String
        Dim ListBody As String
        Dim AdFile As String
        Dim AdEFile As String
        Dim AdPath As String
        Dim AdEPath As String
        Dim TimeDif As Object
        Dim DurText As Object
        Dim StrExt As String
        Dim StrExtO As String
        Dim StrExtE As String
        Dim LenFail As Boolean
        Dim ArrT() As String
        Dim i As Long
        Dim QualArg As String
        Dim Part1Span As String
        Dim ScaledH As Long
        Dim ScaledW As Long
        Dim FailTotal As Long
        Dim ReadyGo As Boolean
        Dim Mp3Cmd1 As String
        Dim Mp3Cmd2 As String
        Dim SrcExt As Object
        Dim LogoArg As String
        Dim TName As Object
        Dim SavePath As String
        Dim ReEncode As Boolean
        Dim ReEncodeE As Boolean
        Dim SizeH As String
        Dim SrcName As Object
        Dim SizeW As String
        Dim LastW As String
        Dim LastH As String
        Dim CopyDest As String
        Dim JoinedFile As String
        Dim StrMMg1 As String
        Dim StrMMg2 As String
        Dim IntroPart As String
        Dim FrameW As Long
        Dim FrameH As Long
        Dim VidW As Object
        Dim VidH As Object
        Dim NeedGo As Boolean
        Dim Len1 As Object
        Dim Len2 As Object
        Dim Len3 As Object
        Dim LogoZoom As Double
        Dim FullPath As Object
        Dim SrcFile As String
        Dim SsTime As Object
        Dim RowDir As String
        Dim ClipDir As String
        Dim ClipName As String
        Dim AdSecs As Double
        Dim OutSecs As Double
        Dim MainSecs As Double
        Dim AdESecs As Double
        Dim LogoX As Long
        Dim LogoY As Long
        Dim TmpStr As String
        Dim TStr As String
        Dim StrKeep As String
        Dim CheckPath As Object
        Dim TmpC As String
        ' Number of seconds a wait loop tolerates with no change in the reported size before it
        ' stops waiting, even while CutMedia.exe still runs.
        Const ExpiredTime As Integer = 30

        Dim ScaledName As String = ""
        Dim OFrom As String = ""
        Dim EFrom As String = ""
        Dim ScaledFile As String = ""
        Dim MStr As String = ""
        Dim LogoName As String = ""
        Dim IsC As Boolean = False
        Dim 时间戳 As DateTime = Now
        Dim LastSizeText As String = ""
        Dim JoinExt As String = "mp4"
        Dim IsFirst As Boolean = True
        Dim StartTime As Long = DoI
        Dim KeepDir As Boolean = ChKeep.Checked
        Dim MirrorDir As String = ""
        Dim RowNo As Long = 0
        Dim AdIdx As Long = 0
        Dim AdEIdx As Long = 0
        Dim AdClip As String = ""
        Dim AdEClip As String = ""
        Dim CutPoint As String = ""

        ' Info is star-separated: row index, intro index into AdArr, intro clip path, end index
        ' into AdEArr, end clip path and cut point, e.g. "3*0*<intro>*1*<end>*00:01:30".
        ArrT = Split(Info, "*")
        RowNo = Val(ArrT(0))
        AdIdx = Val(ArrT(1))
        AdClip = ArrT(2)
        AdEIdx = Val(ArrT(3))
        AdEClip = ArrT(4)
        CutPoint = ArrT(5)
        ' Cleared at the start so the row counts as running until one of the exits sets it back to
        ' True.
        RunCutOver(1) = False
        i = RowNo
        SizeW = NewWW
        SizeH = NewHH
        SrcExt = Mid(DG.Rows(i).Cells(1).Value, 2)
        SrcName = DG.Rows(i).Cells(0).Value
        ' Cell 2 holds the folder, cell 0 the base name and cell 1 the extension after its first
        ' character; SrcExt keeps its dot, as the Mid(SrcExt, 2) for PartExt shows.
        FullPath = DG.Rows(i).Cells(2).Value & SrcName & SrcExt
        If ChConv.Checked Then
            PartExt = CmbOutConvTypeText
        Else
            ' PartExt is the extension without its dot and names every part file in the work folder.
            PartExt = LCase(Mid(SrcExt, 2))
        End If
        SrcFile = FullPath
        NeedGo = False
        If InStr(".rmvb .rm", LCase(SrcExt)) <> 0 Then
            NeedGo = True
        End If
        ' Cell 3 holds the duration with a fractional part, and everything from the last dot on is
        ' dropped before CDate. Example: "00:05:00.12" gives "00:05:00", and with CutPoint
        ' "00:06:00" DateDiff returns -60, so the row fails unless OmitPlay is set.
        Pos = InStrRev(DG.Rows(i).Cells(3).Value, ".")
        TimeDif = Strings.Left(DG.Rows(i).Cells(3).Value, Pos - 1)
        DurText = TimeDif
        TimeDif = CDate(TimeDif)
        TimeDif = DateDiff("s", CDate(CutPoint), TimeDif)
        ' TS1.Text >= DurText is a string comparison, which orders correctly only when both are
        ' zero-padded times of equal width.
        If TimeDif <= 0 And TS1.Text >= DurText And OmitPlay = False Then
            DG.Rows(i).Cells(4).Value = "起点异常，失败"
            RunCutOver(1) = True
            Exit Sub
        End If
        ' With OmitPlay the source duration is fetched through GetMediaTime.exe and written to
        ' cell 3, after the start-point check has already used the old value.
        If OmitPlay Then
            ' Handshake with the helper: the request is the path prefixed with "V" in the Cmd1
            ' setting, and the loop polls until the stored value no longer contains "V", which is
            ' taken as the reply; the setting is then cleared for the next request.
            SaveSetting(AppTitle, "Default", "Cmd1", "V" & FullPath)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd1", "")
            Loop Until InStr(Pos, "V") = 0
            SaveSetting(AppTitle, "Default", "Cmd1", "")
            DG.Rows(i).Cells(3).Value = Pos
        End If
        SsTime = "00:00:00"
        ' Rebuilt later with the same span before the audio cut.
        Part1Span = " -ss " & SsTime & " -t " & CutPoint & " "
        On Error Resume Next
        ' If a clip path has no backslash, Pos is 0 and these Left and Mid calls raise errors that
        ' On Error Resume Next steps over, leaving those variables unassigned.
        Pos = InStrRev(AdClip, "\")
        ' AdFile keeps its leading backslash so that AdPath & AdFile rebuilds the full path.
        AdFile = Mid(AdClip, Pos)
        AdPath = Strings.Left(AdClip, Pos - 1)
        Pos = InStrRev(AdEClip, "\")
        On Error Resume Next
        AdEFile = Mid(AdEClip, Pos)
        On Error Resume Next
        AdEPath = Strings.Left(AdEClip, Pos - 1)
        ' StrExt first holds the position of the last dot and is then replaced by the lowercased
        ' text after it, e.g. "clip.MP4" gives "mp4"; StrExtO and StrExtE do the same for the
        ' intro and end clips.
        StrExt = InStrRev(FullPath, ".")
        StrExt = LCase(Mid(FullPath, StrExt + 1))
        StrExtO = InStrRev(AdClip, ".")
        StrExtO = LCase(Mid(AdClip, StrExtO + 1))
        StrExtE = InStrRev(AdEClip, ".")
        StrExtE = LCase(Mid(AdEClip, StrExtE + 1))
        Application.DoEvents()
55:
        ' Each row gets its own folder Thrs\<row> at the drive root taken from Left(StrDir, 3),
        ' such as "D:\"; all part, tmp and mp3 files for the row go there, so rows do not share
        ' file names.
        TmpC = Strings.Left(StrDir, 3) & "Thrs\" & i
        If PathFileExists(TmpC) = False Then
            TmpC = Strings.Left(StrDir, 3) & "Thrs\" & i & "\"
            MakeSureDirectoryPathExists(TmpC)
        End If
        RowDir = Strings.Left(StrDir, 3) & "Thrs\" & i & "\"
        ' TQ's value becomes the -q:v setting shared by every cut and intro command.
        QualArg = " -q:v " & TQ.Value & " "
        If ChSize.Checked Then
            ' LPart1 keeps 0..CutPoint and LPart2 keeps CutPoint..end. ".000" is appended, so CutPoint
            ' must be a whole-second time such as "00:01:30".
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutPoint & " -i " & QuoteArg(ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & SizeW & ":" & SizeH & " " & QuoteArg(ShortPath(RowDir) & "1." & PartExt)
            LPart2 = "CutMedia -ss " & CutPoint & ".000 -i " & QuoteArg(ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & SizeW & ":" & SizeH & " " & QuoteArg(ShortPath(RowDir) & "2." & PartExt)
        Else
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutPoint & " -i " & QuoteArg(ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & QuoteArg(ShortPath(RowDir) & "1." & PartExt)
            LPart2 = "CutMedia -ss " & CutPoint & ".000 -i " & QuoteArg(ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & QuoteArg(ShortPath(RowDir) & "2." & PartExt)
        End If
        ' The mode decides which main-video pieces exist. ChBE keeps only the part after CutPoint
        ' as 1, and the end clip later becomes 2. ChE writes the part after CutPoint as 1 and
        ' drops 2. ChB drops the head and leaves 2. Otherwise both halves are cut, the head is
        ' dropped when TMid.Tag is 0, and the tail is dropped when CutPoint is at or beyond the
        ' duration.
        If ChBE.Checked Then
            LPart1 = ""
            If ChSize.Checked Then
                LPart2 = "CutMedia -ss " & CutPoint & ".000 -i " & QuoteArg(ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & SizeW & ":" & SizeH & " " & QuoteArg(ShortPath(RowDir) & "1." & PartExt)
            Else
                LPart2 = "CutMedia -ss " & CutPoint & ".000 -i " & QuoteArg(ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & QuoteArg(ShortPath(RowDir) & "1." & PartExt)
            End If
        ElseIf ChE.Checked Then
            LPart1 = "CutMedia -ss " & CutPoint & ".000 -i " & QuoteArg(ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & IIf(ChSize.Checked, " -s " & SizeW & ":" & SizeH, "") & " " & QuoteArg(ShortPath(RowDir) & "1." & PartExt)
            LPart2 = ""
        Else
            If ChB.Checked = True Then
                LPart1 = ""
            Else
                If TMid.Tag = 0 Then LPart1 = ""
                tStr1 = DG.Rows(i).Cells(3).Value
                ' Another string comparison of times: CutPoint "00:06:00" against "00:05:00.12" is
                ' True, so no tail part is cut.
                If CutPoint >= tStr1 Then
                    LPart2 = ""
                End If
            End If
        End If
        ' ClipDir keeps its trailing backslash and ClipName has none, so ShortPath(ClipDir) &
        ' ClipName forms the intro path.
        Pos = InStrRev(AdClip, "\")
        ClipDir = Strings.Left(AdClip, Pos)
        ClipName = Mid(AdClip, Pos + 1)
        VidW = DG.Rows(i).Cells(6).Value
        VidH = DG.Rows(i).Cells(7).Value
        ' AdArr entries are "|"-separated, with the duration first and then width and height, as
        ' this comparison and the length check read them.
        tStr1 = AdArr(AdIdx)
        tStr1 = Split(tStr1, "|")
        ' With ChSize the target frame is the chosen size instead of the source's cells 6 and 7.
        If ChSize.Checked Then
            VidW = SizeW
            VidH = SizeH
        End If
        If VidW <> LastW Or VidH <> LastH Then
            LastW = VidW
            LastH = VidH
            ReEncode = True
        Else
            ReEncode = False
        End If
        ' Decides whether the intro is re-encoded into tmp or copied as is: a width, height or
        ' extension that differs from the target forces re-encoding. Example: target 1280x720 with
        ' PartExt "mp4" and an entry "00:00:15|1280|720" for an .mp4 clip gives False, so the file
        ' is just copied.
        If VidW <> tStr1(1) Or VidH <> tStr1(2) Or StrExtO <> PartExt.ToLower Then
            ReEncode = True
        Else
            ReEncode = False
        End If
        If ChSize.Checked Then
            LIntro = "CutMedia -ss 00:00:00.000 -i " & QuoteArg(ShortPath(ClipDir) & ClipName) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & SizeW & ":" & SizeH & " " & QuoteArg(ShortPath(RowDir) & "tmp." & PartExt)
        Else
            ' Without ChSize the intro is still scaled to the source frame, so all parts share one
            ' size for joining.
            LIntro = "CutMedia -ss 00:00:00.000 -i " & QuoteArg(ShortPath(ClipDir) & ClipName) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & VidW & ":" & VidH & " " & QuoteArg(ShortPath(RowDir) & "tmp." & PartExt)
        End If
        If ChBE.Checked Then
            Pos = InStrRev(AdEClip, "\")
            ClipDir = Strings.Left(AdEClip, Pos)
            ClipName = Mid(AdEClip, Pos + 1)
            VidW = DG.Rows(i).Cells(6).Value
            VidH = DG.Rows(i).Cells(7).Value
            tStr1 = AdEArr(AdEIdx)
            tStr1 = Split(tStr1, "|")
            If ChSize.Checked Then
                VidW = SizeW
                VidH = SizeH
            End If
            If VidW <> LastW Or VidH <> LastH Then
                LastW = VidW
                LastH = VidH
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If
            ' And binds tighter than Or, so the extension test counts only with ChBE checked and a
            ' non-empty end-clip extension, while a width or height mismatch counts on its own.
            If VidW <> tStr1(1) Or VidH <> tStr1(2) Or ChBE.Checked And StrExtE <> PartExt.ToLower And StrExtE <> "" Then
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If
            If ChSize.Checked Then
                ' The end clip is written as part 2, which follows the main part 1 in the ChBE
                ' list.
                LTail = "CutMedia -ss 00:00:00.000 -i " & QuoteArg(ShortPath(ClipDir) & ClipName) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & SizeW & ":" & SizeH & " " & QuoteArg(ShortPath(RowDir) & "2." & PartExt)
            Else
                LTail = "CutMedia -ss 00:00:00.000 -i " & QuoteArg(ShortPath(ClipDir) & ClipName) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & VidW & ":" & VidH & " " & QuoteArg(ShortPath(RowDir) & "2." & PartExt)
            End If
        End If
        ' JoinedFile starts as part 1 and is later reassigned to the intro file or to the joined
        ' output.
        StrMMg1 = RowDir & "1." & PartExt
        StrMMg2 = RowDir & "2." & PartExt
        IntroPart = RowDir & "tmp." & PartExt
        JoinedFile = StrMMg1
        CmdStr = LPart1
        ' Each command is normalized before it starts: double spaces collapse and "-f mpg" becomes
        ' "-f mpeg".
        CmdStr = Replace(CmdStr, "  ", " ")
        CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
        If CmdStr <> "" Then
            ' Shell starts the process and returns at once, so the head, tail, audio and intro
            ' jobs run side by side; the wait loop below is what waits for them.
            Shell(CmdStr, AppWinStyle.Hide)
        End If
        CmdStr = LPart2
        CmdStr = Replace(CmdStr, "  ", " ")
        CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
        If CmdStr <> "" Then
            Shell(CmdStr, AppWinStyle.Hide)
        End If
        ' Audio tracks are extracted as 44.1 kHz stereo mp3: the source to tmp.mp3, the intro clip
        ' to tmp1.mp3 and, with ChBE, the end clip to tmp2.mp3.
        StrMMg = "CutMedia -i " & QuoteArg(ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt) & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & QuoteArg(ShortPath(RowDir) & "tmp.mp3")
        Shell(StrMMg, AppWinStyle.Hide)
        StrMMg = "CutMedia -i " & QuoteArg(ShortPath(AdPath) & AdFile) & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & QuoteArg(ShortPath(RowDir) & "tmp1.mp3")
        Shell(StrMMg, AppWinStyle.Hide)
        If ChBE.Checked Then
            StrMMg = "CutMedia -i " & QuoteArg(ShortPath(AdEPath) & AdEFile) & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & QuoteArg(ShortPath(RowDir) & "tmp2.mp3")
            Shell(StrMMg, AppWinStyle.Hide)
            CmdStr = LTail
            CmdStr = Replace(CmdStr, "  ", " ")
            CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
            Shell(LTail, AppWinStyle.Hide)
        End If
        If ReEncode Then
            CmdStr = LIntro
            JoinedFile = IntroPart
            CmdStr = Replace(CmdStr, "  ", " ")
            CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
            Shell(CmdStr, AppWinStyle.Hide)
        Else
            ' FileCopy is synchronous, so a copied intro is complete before the wait starts.
            FileCopy(AdClip, IntroPart)
        End If
        ' Waits while CutMedia.exe is running and shows the total size of the parts in MB; FileLen
        ' errors for missing files are skipped, which leaves the sum so far. Example: 3,145,728
        ' bytes shows "3Mb". If that text stays the same for more than ExpiredTime seconds, the
        ' loop exits anyway.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            TmpStr = RowDir & "1." & PartExt
            tStr1 = 0
            On Error Resume Next
            tStr1 = FileLen(TmpStr)
            TmpStr = RowDir & "2." & PartExt
            On Error Resume Next
            tStr1 = tStr1 + FileLen(TmpStr)
            TmpStr = RowDir & "tmp." & PartExt
            On Error Resume Next
            tStr1 = tStr1 + FileLen(TmpStr)
            TmpStr = RowDir & "\tmp.mp3"
            On Error Resume Next
            tStr1 = tStr1 + FileLen(TmpStr)
            TmpStr = RowDir & "\tmp1.mp3"
            On Error Resume Next
            tStr1 = tStr1 + FileLen(TmpStr)
            tStr1 = tStr1 / 1024
            tStr1 = tStr1 / 1024
            tStr1 = Math.Round(tStr1, 2) & "Mb"
            DG.Rows(i).Cells(4).Value = "预处理中" & tStr1
            ' 时间戳 marks the last size change, so any new value restarts the timeout.
            If LastSizeText <> tStr1 Then
                LastSizeText = tStr1
                时间戳 = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, 时间戳, Now)) > ExpiredTime Then
                    Exit Do
                End If
            End If
        Loop

        Application.DoEvents()
        ReadyGo = True
        ' The list order is the order of the joined output. With ChBE it is intro, main and end
        ' clip. Otherwise it is head, intro and tail, and each part is listed only when its
        ' command was built.
        ListBody = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked Then
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp." & PartExt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "1." & PartExt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "2." & PartExt & "'" & vbNewLine
        Else
            If LPart1 <> "" Then
                ListBody = ListBody & "file '" & ShortPath(RowDir) & "1." & PartExt & "'" & vbNewLine
            End If
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp." & PartExt & "'" & vbNewLine
            If LPart2 <> "" Then
                ListBody = ListBody & "file '" & ShortPath(RowDir) & "2." & PartExt & "'" & vbNewLine
            End If
        End If
        ' One list per row, list<row>.txt in TmpDir, written as GB2312.
        WriteToFile(TmpDir & "\list" & i & ".txt", ListBody, "GB2312")
        If KeepDir Then
            ' Mid(..., 3) drops the drive letter and colon, so "D:\video\a\" becomes "\video\a\"
            ' under PubOut; without ChKeep MirrorDir stays empty and output goes straight to
            ' PubOut.
            MirrorDir = Mid(DG.Rows(RowNo).Cells(2).Value, 3)
            TmpC = PubOut & MirrorDir
            If PathFileExists(TmpC) = False Then
                TmpC = PubOut & MirrorDir & "\"
                MakeSureDirectoryPathExists(TmpC)
            End If
        End If
        ' On a name clash the time is appended without padding, e.g. at 14:05:09 the name gets
        ' "_重名1459".
        If Dir(PubOut & MirrorDir & SrcName & "." & JoinExt) <> "" Then
            SrcName = SrcName & "_重名" & Now.Hour & Now.Minute & Now.Second
        End If
        LogoArg = ""
        If ChLogo.Checked Then
            If ChSize.Checked Then
                FrameW = SizeW
                FrameH = SizeH
            Else
                FrameW = VidW
                FrameH = VidH
            End If
            LogoZoom = 1
            ' A logo that is as wide or as tall as the frame, or covers over 30% of its area, is
            ' shrunk to 30% of the frame width. Example: a 1280x720 frame has a limit of 276,480,
            ' so an 800x400 logo (320,000) gets LogoZoom 384/800 = 0.48.
            If LogoW >= FrameW Or LogoH >= FrameH Or LogoW * LogoH > FrameW * FrameH * 0.3 Then
                LogoZoom = FrameW * 0.3 / LogoW
            End If
            ' ScaledW, ScaledH and ScaledFile are read after this call as the scaled logo's size
            ' and path, and ScaledFile is deleted once the join finishes.
            ScaledName = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & i & "\", ScaledW, ScaledH, ScaledFile, LogoZoom)
            ' PosLogo picks the place: 0 bottom right, 1 top right, 2 top left, 3 bottom left, 4
            ' top centre, 5 bottom centre. Example: frame width 1280 and scaled width 384 give a
            ' centred X of 448.
            Select Case PosLogo
                Case 0
                    LogoX = FrameW - ScaledW
                    LogoY = FrameH - ScaledH
                Case 1
                    LogoX = FrameW - ScaledW
                    LogoY = 0
                Case 2
                    LogoX = 0
                    LogoY = 0
                Case 3
                    LogoX = 0
                    LogoY = FrameH - ScaledH
                Case 4
                    LogoX = (FrameW - ScaledW) / 2
                    LogoY = 0
                Case 5
                    LogoX = (FrameW - ScaledW) / 2
                    LogoY = FrameH - ScaledH
            End Select
            LogoArg = " -i " & QuoteArg(ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & i & "\") & ScaledName) & " -filter_complex ""overlay=" & LogoX & ":" & LogoY & ":1"" -b 350K"
            ' An empty ScaledName from ImageScale means no overlay is added.
            If ScaledName = "" Then LogoArg = ""
        End If
        ' With a logo the join writes into the row folder and the result is moved to PubOut at the
        ' end; without one it writes straight to PubOut & MirrorDir.
        If ChLogo.Checked Then
            CmdStr = "CutMedia -f concat -i " & QuoteArg(TmpDir & "\list" & i & ".txt") & " " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & QuoteArg(ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & i & "\") & SrcName & "." & JoinExt)
            JoinedFile = Strings.Left(StrDir, 3) & "Thrs\" & i & "\" & SrcName & "." & JoinExt
            SavePath = Strings.Left(StrDir, 3) & "Thrs\" & i & "\"
        Else
            CmdStr = "CutMedia -f concat -i " & QuoteArg(TmpDir & "\list" & i & ".txt") & " " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & QuoteArg(ShortPath(PubOut & MirrorDir) & SrcName & "." & JoinExt)
            JoinedFile = PubOut & MirrorDir & SrcName & "." & JoinExt
            SavePath = PubOut & MirrorDir
        End If
        CmdStr = Replace(CmdStr, "  ", " ")
        CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
        Shell(CmdStr, AppWinStyle.Hide)
        ' The source audio is cut at the same point as the video. The head overwrites tmp.mp3 and
        ' the tail goes to tmp2.mp3. In the B/E modes only the part after CutPoint is kept, in
        ' tmp2.mp3 for ChB and tmp.mp3 for ChE.
        If ChBE.Checked = False Then
            On Error Resume Next
            ' The whole source audio is copied to M.mp3 first, so the cuts read from it while
            ' tmp.mp3 is being overwritten.
            FileCopy(RowDir & "\tmp.mp3", RowDir & "\M.mp3")
            Part1Span = " -ss 00:00:00 -t " & CutPoint & " "
            Mp3Cmd1 = ""
            Mp3Cmd2 = ""
            ' ChBE is never checked inside this block, so only ChB or ChE take this branch.
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                Mp3Cmd1 = "CutMedia -ss " & CutPoint & ".000 -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(Mp3Cmd1, AppWinStyle.Hide)
            Else
                If LPart1 <> "" Then
                    Mp3Cmd1 = "CutMedia " & Part1Span & " -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp.mp3"
                End If
                If LPart2 <> "" Then
                    Mp3Cmd2 = "CutMedia -ss " & CutPoint & ".000 -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp2.mp3"
                End If
                If LPart1 <> "" Then
                    Shell(Mp3Cmd1, AppWinStyle.Hide)
                End If
                If LPart2 <> "" Then
                    Shell(Mp3Cmd2, AppWinStyle.Hide)
                End If
            End If
        End If
        LastSizeText = ""
        ' Waits for the join in the same way, tracking only the size of JoinedFile.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            tStr1 = 0
            On Error Resume Next
            tStr1 = tStr1 + FileLen(JoinedFile)
            tStr1 = tStr1 / 1024
            tStr1 = tStr1 / 1024
            tStr1 = Math.Round(tStr1, 2) & "Mb"
            DG.Rows(i).Cells(4).Value = "视频合并中" & tStr1
            If LastSizeText <> tStr1 Then
                LastSizeText = tStr1
                时间戳 = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, 时间戳, Now)) > ExpiredTime Then
                    Exit Do
                End If
            End If
        Loop
        On Error Resume Next
        Kill(ScaledFile)
        On Error Resume Next
        ' A missing part 1 or 2 counts as length 10, so a part the mode never made does not fail
        ' the row; only an existing empty part, or an empty intro, marks it as failed.
        Len1 = FileLen(RowDir & "\1." & PartExt)
        If Dir(RowDir & "\1." & PartExt) = "" Then Len1 = 10
        On Error Resume Next
        Len2 = FileLen(RowDir & "\2." & PartExt)
        If Dir(RowDir & "\2." & PartExt) = "" Then Len2 = 10
        On Error Resume Next
        Len3 = FileLen(RowDir & "\tmp." & PartExt)
        If Len1 = 0 Or Len2 = 0 Or Len3 = 0 Then
            FailTotal = FailTotal + 1
            DG.Rows(i).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            ' With ChSec the audio is rebuilt: the mp3 pieces are joined into m.mp3 in the same
            ' order as the video, then muxed with the joined video.
            If ChSec.Checked Then
                ListBody = "#以下为待合并的音频列表" & vbNewLine
                If ChBE.Checked Then
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp1.mp3'" & vbNewLine
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp.mp3'" & vbNewLine
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp2.mp3'" & vbNewLine
                Else
                    ' Len(LPart1) > 10 tests that a head command was built, and each mp3 is listed
                    ' only when it is larger than 5 bytes.
                    tStr1 = Len(LPart1)
                    If tStr1 > 10 Then
                        If FileLen(RowDir & "\tmp.mp3") > 5 Then
                            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp.mp3'" & vbNewLine
                        End If
                    End If
                    If FileLen(RowDir & "\tmp1.mp3") > 5 Then
                        ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp1.mp3'" & vbNewLine
                    End If
                    tStr1 = Len(LPart2)
                    If tStr1 > 10 Then
                        If FileLen(RowDir & "\tmp2.mp3") > 5 Then
                            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp2.mp3'" & vbNewLine
                        End If
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & i & ".txt", ListBody, "GB2312")
                StrKeep = JoinedFile
                StrMMg = "CutMedia -f concat -i " & QuoteArg(递归读取文件.TmpDir & "\list2" & i & ".txt") & " -y -q:a 0 " & ShortPath(RowDir) & "m.mp3"
                Shell(StrMMg, AppWinStyle.Hide)
                LastSizeText = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    tStr1 = 0
                    On Error Resume Next
                    tStr1 = tStr1 + FileLen(RowDir & "m.mp3")
                    tStr1 = tStr1 / 1024
                    tStr1 = tStr1 / 1024
                    tStr1 = Math.Round(tStr1, 2) & "Mb"
                    DG.Rows(i).Cells(4).Value = "音频校验中" & tStr1
                    If LastSizeText <> tStr1 Then
                        LastSizeText = tStr1
                        时间戳 = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, 时间戳, Now)) > ExpiredTime Then
                            Exit Do
                        End If
                    End If
                Loop
                JoinedFile = StrKeep
                TStr = JoinedFile
                Pos = InStrRev(TStr, "\")
                ' The muxed file gets a "T" prefix in the same folder, e.g. "clip.mp4" gives
                ' "Tclip.mp4", so it never overwrites its own input.
                TName = "T" & Mid(TStr, Pos + 1)
                ' Inputs are m.mp3 first and the joined video second, encoded with h264 and
                ' libvo_aacenc.
                StrMMg = "CutMedia.exe -i " & QuoteArg(ShortPath(RowDir) & "m.mp3") & " " & "-i " & QuoteArg(ShortPath(Strings.Left(TStr, Pos)) & Mid(TStr, Pos + 1)) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & QuoteArg(ShortPath(Strings.Left(TStr, Pos)) & TName)
                Shell(StrMMg, AppWinStyle.Hide)
                LastSizeText = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    CheckPath = Strings.Left(TStr, Pos) & TName
                    tStr1 = 0
                    On Error Resume Next
                    tStr1 = tStr1 + FileLen(CheckPath)
                    tStr1 = tStr1 / 1024
                    tStr1 = tStr1 / 1024
                    tStr1 = Math.Round(tStr1, 2) & "Mb"
                    DG.Rows(i).Cells(4).Value = "视频校验中" & tStr1
                    If LastSizeText <> tStr1 Then
                        LastSizeText = tStr1
                        时间戳 = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, 时间戳, Now)) > ExpiredTime Then
                            Exit Do
                        End If
                    End If
                Loop
                On Error Resume Next
                ' The joined file is deleted only when the muxed file exists; the muxed file is
                ' then copied over it and removed, so a failed mux leaves the joined file in
                ' place.
                If Dir(Strings.Left(TStr, Pos) & TName) <> "" Then Kill(TStr)
                On Error Resume Next
                FileCopy(Strings.Left(TStr, Pos) & TName, JoinedFile)
                On Error Resume Next
                Kill(Strings.Left(TStr, Pos) & TName)
            End If
            TailText = ""
            If ChBE.Checked = True Then TailText = AdEClip
66:
            ' Same registry handshake as before, this time asking GetMediaTime.exe for the
            ' output's duration.
            SaveSetting(AppTitle, "Default", "Cmd1", "V" & JoinedFile)
            Pos = InStrRev(JoinedFile, "\")
            ' CopyDest has the source's own extension, so on failure the untouched source is
            ' placed in the output folder under SrcName.
            CopyDest = PubOut & MirrorDir & SrcName & SrcExt
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd1", "")
            Loop Until InStr(Pos, "V") = 0
            SaveSetting(AppTitle, "Default", "Cmd1", "")
            ' Times are parsed as hours, minutes and seconds, with Val stopping at the first
            ' colon: "01:02:03.50" gives 1, 2 and 3.5, so 3723.5 seconds.
            OutSecs = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            tStr1 = DG.Rows(i).Cells(3).Value
            MainSecs = Val(tStr1) * 3600 + Val(Mid(tStr1, 4)) * 60 + Val(Mid(tStr1, 7))
            tStr1 = AdArr(AdIdx)
            tStr1 = Split(tStr1, "|")
            tStr1 = tStr1(0)
            AdSecs = Val(tStr1) * 3600 + Val(Mid(tStr1, 4)) * 60 + Val(Mid(tStr1, 7))
            tStr1 = 0
            tStr1 = AdEArr(AdEIdx)
            tStr1 = Split(tStr1, "|")
            tStr1 = tStr1(0)
            AdESecs = Val(tStr1) * 3600 + Val(Mid(tStr1, 4)) * 60 + Val(Mid(tStr1, 7))
            ' End-clip time counts only with ChBE.
            If ChBE.Checked = False Then AdESecs = 0
            ' The output fails when it differs from main plus intro plus end time by Fail.Value
            ' seconds or more. For example, main 300, intro 15, output 316 and Fail 2 give a
            ' difference of 1, which passes. OmitPlay skips the check.
            If Math.Abs(OutSecs - MainSecs - AdSecs - AdESecs) >= Fail.Value And OmitPlay = False Then
                LenFail = True
            Else
                LenFail = False
            End If
            If LenFail Then
                FailTotal = FailTotal + 1
                DG.Rows(i).Cells(4).Value = "失败，有输出成，请人工校验"
                TmpC = PubOut & "失败集"
                If PathFileExists(TmpC) = False Then
                    TmpC = PubOut & "失败集\"
                    MakeSureDirectoryPathExists(TmpC)
                End If
                On Error Resume Next
                ' On failure the output is deleted and the source is copied to CopyDest.
                Kill(JoinedFile)
                On Error Resume Next
                FileCopy(SrcFile, CopyDest)
            Else
                DG.Rows(i).Cells(4).Value = "Ok"
            End If
            If ChLogo.Checked Or ChKeep.Checked Then
                On Error Resume Next
                ' Moves the joined file to its final name under PubOut & MirrorDir; this matters
                ' with ChLogo, since the join then wrote into the row folder.
                Rename(JoinedFile, PubOut & MirrorDir & SrcName & "." & JoinExt)
            End If
        End If

        Application.DoEvents()
        ReadyGo = False
        On Error Resume Next
        ' Removes temp files in the row folder and the source folder, and errors for absent files
        ' are skipped.
        Kill(RowDir & "\temp" & SrcExt)
        On Error Resume Next
        Kill(DG.Rows(i).Cells(2).Value & "\temp" & SrcExt)
        On Error Resume Next
        Kill(RowDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(i).Cells(2).Value & "\temp.avi")

        Dim vn As Object = 1
        ' RunCutOver(1) = True marks the row as finished and MyNext = True follows it; the
        ' start-point failure exit sets only RunCutOver(1).
        RunCutOver(1) = True
        MyNext = True
    End Sub

    ''' <summary>
    ''' Wraps the value in double quotes so a path with spaces reaches CutMedia as one argument.
    ''' </summary>
    Private Function QuoteArg(ByVal value As String) As String
        Return """" & value & """"
    End Function

End Class
