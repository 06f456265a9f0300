' Turns one row of DG into a single video with a clip inserted. The main video is cut at CutPoint
' with the CutMedia tool, the intro clip from AdArr is re-encoded or copied, and the parts are
' joined through a concat list; under ChBE the intro goes first and an outro from AdEArr goes
' last. Every external step is started with Shell, which does not wait. Each is followed by a loop
' that pumps messages while CheckApplicationIsRunMe reports CutMedia.exe, shows progress in the
' row's Cells(4), and gives up after 30 seconds with no size change. Durations come from
' GetMediaTime.exe through the Cmd3 setting, and the final length is checked against the main
' video plus the inserted clips. Intermediate files live in a per-row Thrs folder, and the method
' reads and writes shared form state such as Pos, RunCutOver(3), NoOut and MyNext.
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports MediaJoin.通用
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub MulDoTask3(ByVal Info As Object)
        Dim KeepDir = False
        Dim i As Long
        Dim RowIndex As Long
        Dim AdIndex As Long
        Dim AdEIndex As Long
        Dim LPart1 As String
        Dim Part1Span As String
        Dim TmpApp As String = ""
        Dim StrTest As String
        Dim ArrLine() As String
        Dim AdPath As String
        Dim AdFile As String
        Dim AdEPath As String
        Dim AdEFile As String
        Dim ScaledName As String = ""
        Dim CmdLine As String
        Dim TmpLogo As String = ""
        Dim LIntro As String
        Dim LTail As String
        Dim OutFileNam1 As String
        Dim OutFileNam2 As String
        Dim IsReSet As Boolean
        Dim IntroPart As String
        Dim LastW As String
        Dim LastH As String
        Dim HandleOneCount As Long
        Dim WW As String
        Dim HH As String
        Dim ReEncode As Boolean
        Dim ReEncodeE As Boolean
        Dim IsSec As Boolean
        Dim MainExt As String
        Dim AdExt As String
        Dim AdEExt As String
        Dim CopyDest As String
        Dim ExtName As String
        Dim FileToFinal As String
        Dim TailSecs As Object
        Dim DurText As Object
        Dim JoinExt As String
        Dim IsRm As Boolean
        Dim QualArg As String
        Dim MainSecs As Double
        Dim AdSecs As Double
        Dim OutSecs As Double
        Dim AdESecs As Double
        Dim LenFail As Boolean
        Dim OutFile As String
        Dim TimeApp As String
        Dim SrcExt As Object
        Dim ListBody As String
        Dim Mp3Cmd1 As String
        Dim Mp3Cmd2 As String
        Dim LastSize As String
        Dim FailCount As Long
        Dim OutDir As String
        Dim FrameW, FrameH As Long
        Dim ScaledW, ScaledH As Long
        Dim RowDir As String
        Dim MirrorDir As String
        Dim SrcName As Object
        Dim SrcFull As Object
        Dim VideoW, VideoH As Object
        Dim OutFileT As Object
        Dim OutTFile As Object
        Dim CmpTmpFile As String
        Dim ClipDir As String
        Dim ClipName As String
        Dim LPart2 As String
        Dim LogoZoom As Double
        Dim A, AA, BB, MM As Object
        Dim LogoArg As String
        Dim CTexts As String
        Dim LogoLeft As Long
        Dim LogoTop As Long
        '
        Dim LastChange = Now()
        ' LastSize starts empty, so the first size read in a wait loop counts as a change and
        ' resets the 30-second stall timer; LastChange starts at the call time for the same
        ' reason.
        LastSize = ""
        ' JoinExt fixes the merged output's extension to mp4, whatever ExtName the intermediate
        ' parts use.
        JoinExt = "mp4"
        IsReSet = True
        i = DoI
        ' KeepDir copies ChKeep once at the start, though the final rename further down reads
        ' ChKeep.Checked again.
        KeepDir = ChKeep.Checked
        MirrorDir = ""
        RowIndex = 0
        AdIndex = 0
        AdEIndex = 0
        Dim AdClip As String = ""
        Dim AdEClip As String = ""
        Dim CutPoint As String = ""
        ' Info holds six "*"-separated fields: row, AdArr index, AdClip, AdEArr index,
        ' AdEClip, and the cut time CutPoint. Fewer fields throw here, because error skipping
        ' is not yet active.
        ArrLine = Split(Info, "*")
        ' Example: Info "5*0*D:\ad\a.mp4*1*D:\ad\b.mp4*00:00:40" gives row 5, intro record 0,
        ' outro record 1 and a cut at 40 seconds. Val turns a non-numeric index field into 0.
        RowIndex = Val(ArrLine(0))
        AdIndex = Val(ArrLine(1))
        AdClip = ArrLine(2)
        AdEIndex = Val(ArrLine(3))
        AdEClip = ArrLine(4)
        CutPoint = ArrLine(5)
        ' RunCutOver(3) stays False while this task runs. It is set back to True on two exit
        ' paths: the early one at the start-point check and the normal one at the end.
        RunCutOver(3) = False
        HandleOneCount = RowIndex
        WW = NewWW
        HH = NewHH
        ' Row cells used here: Cells(0) is the base name, Cells(1) from its second character on is
        ' the extension, and Cells(2) is the folder ending in "\". SrcFull is therefore folder,
        ' name and extension joined.
        SrcExt = Mid(DG.Rows(HandleOneCount).Cells(1).Value, 2)
        SrcName = DG.Rows(HandleOneCount).Cells(0).Value
        SrcFull = DG.Rows(HandleOneCount).Cells(2).Value & SrcName & SrcExt
        ' With ChConv the parts take CmbOutConvTypeText as their extension; otherwise ExtName
        ' drops the first character of SrcExt and lowercases it, so ".MP4" gives "mp4".
        If ChConv.Checked = True Then
            ExtName = CmbOutConvTypeText
        Else
            ExtName = LCase(Mid(SrcExt, 2))
        End If
        FileToFinal = SrcFull
        IsRm = False
        ' This is a substring test: ".rm", ".rmvb" and any shorter piece of that text set IsRm. An
        ' empty SrcExt sets it too, since InStr finds an empty string at position 1.
        If InStr(".rmvb .rm", LCase(SrcExt)) <> 0 Then
            IsRm = True
        End If
        ' Cells(3) holds the duration with a fractional part, and everything before the last "."
        ' is kept, so "00:01:30.45" gives "00:01:30". With no "." at all, Left gets length -1 and
        ' throws, because error skipping is not active yet.
        Pos = InStrRev(DG.Rows(HandleOneCount).Cells(3).Value, ".")
        TailSecs = VB.Left(DG.Rows(HandleOneCount).Cells(3).Value, Pos - 1)
        DurText = TailSecs
        TailSecs = CDate(TailSecs)
        ' Seconds from the cut point to the end: duration "00:01:30" and CutPoint "00:00:40" give
        ' 50. Zero or less means the cut is at or past the end.
        TailSecs = DateDiff("s", CDate(CutPoint), TailSecs)
        ' TS1.Text >= DurText compares the two values as strings.
        If TailSecs <= 0 And TS1.Text >= DurText And Not OmitPlay Then
            DG.Rows(HandleOneCount).Cells(4).Value = "起点异常，失败"
            RunCutOver(3) = True
            Exit Sub
        End If
        ' With OmitPlay the duration is measured instead. The source path is written to setting
        ' Cmd3 with a "V" prefix, GetMediaTime.exe is started, and the loop pumps messages for as
        ' long as Cmd3 still contains "V". The value left behind is stored in Cells(3), and the
        ' setting is then cleared.
        If OmitPlay = True Then
            SaveSetting(AppTitle, "Default", "Cmd3", "V" & SrcFull)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd3", "")
            Loop While InStr(Pos, "V")
            SaveSetting(AppTitle, "Default", "Cmd3", "")
            DG.Rows(HandleOneCount).Cells(3).Value = Pos
        End If
        Dim InPoint3 = "00:00:00"
        Part1Span = " -ss " & InPoint3 & " -t " & CutPoint & " "
        ' From here to the end of the method, any statement that throws is skipped and the next
        ' one runs. For example, a path with no backslash gives Pos 0, Left with length -1 throws,
        ' and AdPath keeps its earlier value.
        On Error Resume Next
        ' AdPath ends without the backslash and AdFile starts with it, so ShortPath(AdPath) &
        ' AdFile rebuilds the full path: "D:\ad\a.mp4" gives "D:\ad" and "\a.mp4".
        Pos = InStrRev(AdClip, "\")
        AdFile = Mid(AdClip, Pos)
        AdPath = VB.Left(AdClip, Pos - 1)
        Pos = InStrRev(AdEClip, "\")
        On Error Resume Next
        AdEFile = Mid(AdEClip, Pos)
        On Error Resume Next
        AdEPath = VB.Left(AdEClip, Pos - 1)
        ' MainExt first holds the position of the last "." and then the lowercased text after it,
        ' so "D:\x\a.MP4" gives "mp4". AdExt and AdEExt are found the same way for the two clips.
        MainExt = InStrRev(SrcFull, ".")
        MainExt = LCase(Mid(SrcFull, MainExt + 1))
        AdExt = InStrRev(AdClip, ".")
        AdExt = LCase(Mid(AdClip, AdExt + 1))
        AdEExt = InStrRev(AdEClip, ".")
        AdEExt = LCase(Mid(AdEClip, AdEExt + 1))
        Application.DoEvents()
55:
        ' Each row gets its own work folder on the drive root of StrDir: StrDir "D:\work\" and row
        ' 5 give "D:\Thrs\5\". Every intermediate file of this row lives there.
        If PathFileExists(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount) = 0 Then
            MakeSureDirectoryPathExists(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\")
        End If
        RowDir = VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\"
        ' QualArg passes TQ.Value as the -q:v setting to every cut and clip command.
        QualArg = " -q:v " & TQ.Value & " "
        ' Without ChBE or ChE, 1 holds the main clip from 0 to CutPoint and 2 holds the rest from
        ' CutPoint on. The blocks below may clear either command.
        If ChSize.Checked = True Then
            ' Both cuts use the same fixed video and audio bitrates, 44100 Hz audio and 25 fps, so
            ' that the parts can later be joined by concat. With ChSize each cut is also scaled to
            ' WW:HH. Paths pass through ShortPath.
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutPoint & " -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "1." & ExtName
            LPart2 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "2." & ExtName
        Else
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutPoint & " -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "1." & ExtName
            LPart2 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "2." & ExtName
        End If
        ' ChBE cuts only the tail into 1, leaving 2 for the AdEClip outro. ChE cuts only the tail
        ' into 1. ChB keeps only the tail in 2. Otherwise TMid.Tag 0 drops the head, and a cut
        ' point at or past the duration (compared as "hh:mm:ss" strings) drops the tail.
        If ChBE.Checked Then
            LPart1 = ""
            If ChSize.Checked Then
                LPart2 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "1." & ExtName
            Else
                LPart2 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "1." & ExtName
            End If
        Else
            If ChE.Checked Then
                LPart1 = "CutMedia -ss " & CutPoint & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & IIf(ChSize.Checked, " -s " & WW & ":" & HH, "") & " " & ShortPath(RowDir) & "1." & ExtName
                LPart2 = ""
            Else
                If ChB.Checked Then
                    LPart1 = ""
                Else
                    If TMid.Tag = 0 Then LPart1 = ""
                    A = DG.Rows(HandleOneCount).Cells(3).Value
                    If CutPoint >= A Then LPart2 = ""
                End If
            End If
        End If
        Pos = InStrRev(AdClip, "\")
        ' Unlike AdPath above, ClipDir keeps the trailing backslash and ClipName has none.
        ClipDir = VB.Left(AdClip, Pos)
        ClipName = Mid(AdClip, Pos + 1)
        ' VideoW and VideoH start as the main video's width and height from Cells(6) and Cells(7);
        ' with ChSize they become WW and HH.
        VideoW = DG.Rows(HandleOneCount).Cells(6).Value
        VideoH = DG.Rows(HandleOneCount).Cells(7).Value
        ' A becomes the intro's AdArr record split on "|".
        A = AdArr(AdIndex)
        A = Split(A, "|")
        If ChSize.Checked = True Then
            VideoW = WW
            VideoH = HH
        End If
        ' LastW and LastH remember the size used for the previous clip in this call.
        If VideoW <> LastW Or VideoH <> LastH Then
            LastW = VideoW
            LastH = VideoH
            ReEncode = True
        Else
            ReEncode = False
        End If
        ' Only this test decides ReEncode, because it overwrites the result of the test
        ' above. A(1) and A(2) are the width and height fields of the "|"-separated record in
        ' AdArr.
        If VideoW <> A(1) Or VideoH <> A(2) Or AdExt <> ExtName.ToLower Then
            ReEncode = True
        Else
            ReEncode = False
        End If
        ' LIntro writes the intro as tmp.ExtName, scaled either to WW:HH or to the main video's
        ' own size, so it matches parts 1 and 2.
        If ChSize.Checked = True Then
            LIntro = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "tmp." & ExtName
        Else
            LIntro = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & VideoW & ":" & VideoH & " " & ShortPath(RowDir) & "tmp." & ExtName
        End If
        If ChBE.Checked Then
            ' Under ChBE the same steps run for the outro AdEClip and its AdEArr record, and LTail
            ' writes the outro into slot 2.
            Pos = InStrRev(AdEClip, "\")
            ClipDir = VB.Left(AdEClip, Pos)
            ClipName = Mid(AdEClip, Pos + 1)
            VideoW = DG.Rows(HandleOneCount).Cells(6).Value
            VideoH = DG.Rows(HandleOneCount).Cells(7).Value
            A = AdEArr(AdEIndex)
            A = Split(A, "|")
            If ChSize.Checked = True Then
                VideoW = WW
                VideoH = HH
            End If
            If VideoW <> LastW Or VideoH <> LastH Then
                LastW = VideoW
                LastH = VideoH
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If
            ' The extension part of this test applies only when AdEExt is not empty; otherwise the
            ' outro is judged by width and height alone.
            If VideoW <> A(1) Or VideoH <> A(2) Or (ChBE.Checked And AdEExt <> ExtName.ToLower And Not AdEExt = "") Then
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If
            If ChSize.Checked = True Then
                LTail = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & ShortPath(RowDir) & "2." & ExtName
            Else
                LTail = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & VideoW & ":" & VideoH & " " & ShortPath(RowDir) & "2." & ExtName
            End If
        End If

        ' OutFileNam1, OutFileNam2 and IntroPart name the three video parts, 1, 2 and tmp, each
        ' with ExtName.
        OutFileNam1 = RowDir & "1." & ExtName
        OutFileNam2 = RowDir & "2." & ExtName
        IntroPart = RowDir & "tmp." & ExtName
        CmpTmpFile = OutFileNam1
        CmdLine = LPart1
        ' Each command gets one pass that turns double spaces into single ones, so four spaces end
        ' as two, and " -f mpg " is rewritten as " -f mpeg ". An empty command is not launched,
        ' which is how the branches above drop a part.
        CmdLine = Replace(CmdLine, "  ", " ")
        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
        If CmdLine <> "" Then
            ' Shell starts the command without waiting, so the cuts, the audio extractions and the
            ' intro run side by side until the wait loop below.
            Shell(CmdLine, AppWinStyle.Hide)
        End If
        CmdLine = LPart2
        CmdLine = Replace(CmdLine, "  ", " ")
        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
        If CmdLine <> "" Then
            Shell(CmdLine, AppWinStyle.Hide)
        End If
        ' The audio of the main video, the intro clip and, under ChBE, the outro is extracted to
        ' tmp.mp3, tmp1.mp3 and tmp2.mp3. These files feed the ChSec audio rebuild further down.
        TimeApp = "CutMedia -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & SrcName & SrcExt & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp.mp3"
        Shell(TimeApp, AppWinStyle.Hide)
        TimeApp = "CutMedia -i """ & ShortPath(AdPath) & AdFile & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp1.mp3"
        Shell(TimeApp, AppWinStyle.Hide)
        If ChBE.Checked Then
            TimeApp = "CutMedia -i """ & ShortPath(AdEPath) & AdEFile & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp2.mp3"
            Shell(TimeApp, AppWinStyle.Hide)
            CmdLine = LTail
            CmdLine = Replace(CmdLine, "  ", " ")
            CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
            ' LTail is launched here, also without waiting, alongside the other commands.
            Shell(LTail, AppWinStyle.Hide)
        End If
        ' When ReEncode is False, the intro already has the main video's size and extension, so a
        ' plain copy to tmp.ExtName is enough.
        If ReEncode Then
            CmdLine = LIntro
            CmpTmpFile = IntroPart
            CmdLine = Replace(CmdLine, "  ", " ")
            CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
            Shell(CmdLine, AppWinStyle.Hide)
        Else
            FileCopy(AdClip, IntroPart)
        End If
        ' Waits while CheckApplicationIsRunMe reports CutMedia.exe and shows the combined size of
        ' the five output files in Cells(4). For a missing file FileLen throws and that addition
        ' is skipped. If the total stays the same for over 30 seconds, the loop ends even while
        ' the tool still runs.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            CTexts = RowDir & "1." & ExtName
            A = 0
            On Error Resume Next
            A = FileLen(CTexts)
            CTexts = RowDir & "2." & ExtName
            On Error Resume Next
            A = A + FileLen(CTexts)
            CTexts = RowDir & "tmp." & ExtName
            On Error Resume Next
            A = A + FileLen(CTexts)
            CTexts = RowDir & "\tmp.mp3"
            On Error Resume Next
            A = A + FileLen(CTexts)
            CTexts = RowDir & "\tmp1.mp3"
            On Error Resume Next
            A = A + FileLen(CTexts)
            ' Bytes to MB, rounded to two places. For example, 3670016 bytes becomes "3.5Mb". From
            ' this point A holds a string, and that string is what gets compared with LastSize.
            A = A / 1024 / 1024
            A = Math.Round(A, 2) & "Mb"
            DG.Rows(HandleOneCount).Cells(4).Value = "预处理中" & A
            If LastSize <> A Then
                LastSize = A
                LastChange = Now()
            Else
                If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now())) > 30 Then
                    Exit Do
                End If
            End If
        Loop
        Application.DoEvents()

        ' IsSec is True from here until the cleanup near the end of the method.
        IsSec = True
        ' Concat order: with ChBE it is tmp (AdClip intro), 1 (main from the cut point), 2
        ' (AdEClip outro). Otherwise it is 1 (main head), tmp, 2 (main tail), so the clip is
        ' inserted at CutPoint. Head and tail appear only if their command was kept.
        ListBody = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked Then
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp." & ExtName & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "1." & ExtName & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "2." & ExtName & "'" & vbNewLine
        Else
            If LPart1 <> "" Then
                ListBody = ListBody & "file '" & ShortPath(RowDir) & "1." & ExtName & "'" & vbNewLine
            End If
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp." & ExtName & "'" & vbNewLine
            If LPart2 <> "" Then
                ListBody = ListBody & "file '" & ShortPath(RowDir) & "2." & ExtName & "'" & vbNewLine
            End If
        End If
        ' The list goes to TmpDir as list<row>.txt in GB2312 encoding, so each row keeps its own
        ' list.
        WriteToFile(TmpDir & "\list" & HandleOneCount & ".txt", ListBody, "GB2312")
        If KeepDir = True Then
            ' Keeps the source folder layout. Cells(2) "D:\in\x\" gives MirrorDir "\in\x\".
            MirrorDir = Mid(DG.Rows(RowIndex).Cells(2).Value, 3)
            If PathFileExists(PubOut & MirrorDir) = 0 Then
                MakeSureDirectoryPathExists(PubOut & MirrorDir & "\")
            End If
        End If
        ' If the target name already exists in the output folder, a suffix and the current time
        ' are appended without zero padding; 14:05:09 gives the digits "1459" after the suffix.
        If Dir(PubOut & MirrorDir & SrcName & "." & JoinExt) <> "" Then
            SrcName = SrcName & "_重名" & Now.Hour & Now.Minute & Now.Second
        End If
        LogoArg = ""
        If ChLogo.Checked = True Then
            If ChSize.Checked Then
                ' FrameW and FrameH are the frame the logo must fit: WW by HH when scaling,
                ' otherwise the main video's width and height.
                FrameW = CLng(WW)
                FrameH = CLng(HH)
            Else
                FrameW = CLng(VideoW)
                FrameH = CLng(VideoH)
            End If
            LogoZoom = 1
            ' Shrinks the logo if it is as wide or tall as the frame, or covers more than 30% of
            ' its area, so that it ends up 30% of the frame width. For example, frame 1280x720 and
            ' logo 800x400 give LogoZoom = 1280 * 0.3 / 800 = 0.48.
            If LogoW >= FrameW Or LogoH >= FrameH Or LogoW * LogoH > FrameW * FrameH * 0.3 Then
                LogoZoom = FrameW * 0.3 / LogoW
            End If
            ' ImageScale is given the row folder, ScaledW, ScaledH, TmpLogo and LogoZoom. Its
            ' result is the scaled logo's file name in that folder, and an empty result turns the
            ' logo off.
            ScaledName = ImageScale(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\", ScaledW, ScaledH, TmpLogo, LogoZoom)
            ' Offsets are for the logo's top-left corner. ScaledW and ScaledH are used as the scaled
            ' logo's width and height. Cases 4 and 5 centre it horizontally: (1280 - 384) / 2 =
            ' 448. Any other PosLogo value leaves 0,0.
            Select Case PosLogo
                Case 0 '右下
                    LogoLeft = FrameW - ScaledW
                    LogoTop = FrameH - ScaledH
                Case 1 '右上
                    LogoLeft = FrameW - ScaledW
                    LogoTop = 0
                Case 2 '左上
                    LogoLeft = 0
                    LogoTop = 0
                Case 3 '左下
                    LogoLeft = 0
                    LogoTop = FrameH - ScaledH
                Case 4
                    LogoLeft = (FrameW - ScaledW) / 2
                    LogoTop = 0
                Case 5
                    LogoLeft = (FrameW - ScaledW) / 2
                    LogoTop = FrameH - ScaledH
            End Select
            ' The logo is a second input laid over the concatenated video at LogoLeft:LogoTop;
            ' case 4 in the example above gives "overlay=448:0:1".
            LogoArg = " -i " & ShortPath(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\") & ScaledName & " -filter_complex ""overlay=" & LogoLeft & ":" & LogoTop & ":1"" -b 350K"
            If ScaledName = "" Then LogoArg = ""
        End If
        If ChLogo.Checked = True Then
            ' With a logo, the merge writes into the row folder and is moved to the output folder
            ' later; without one, it writes straight to PubOut & MirrorDir. CmpTmpFile names that
            ' file for the wait loop and the checks that follow.
            CmdLine = "CutMedia -f concat -i " & TmpDir & "\list" & HandleOneCount & ".txt " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\") & SrcName & "." & JoinExt
            CmpTmpFile = VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\" & SrcName & "." & JoinExt
            OutDir = VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\"
        Else
            CmdLine = "CutMedia -f concat -i " & TmpDir & "\list" & HandleOneCount & ".txt " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & MirrorDir) & SrcName & "." & JoinExt
            CmpTmpFile = PubOut & MirrorDir & SrcName & "." & JoinExt
            OutDir = PubOut & MirrorDir
        End If
        CmdLine = Replace(CmdLine, "  ", " ")
        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
        ' The merge is started without waiting, so the audio cuts below run at the same time.
        Shell(CmdLine, AppWinStyle.Hide)
        If Not ChBE.Checked Then
            On Error Resume Next
            ' M.mp3 keeps the main clip's full audio, so head and tail can be cut from it to match
            ' 1 and 2. Under ChE the tail goes to tmp.mp3, under ChB to tmp2.mp3.
            FileCopy(RowDir & "\tmp.mp3", RowDir & "\M.mp3")
            Part1Span = " -ss 00:00:00 -t " & CutPoint & " "
            Mp3Cmd1 = ""
            Mp3Cmd2 = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                ' Within this block only ChB or ChE reaches here. M.mp3 is cut from CutPoint to
                ' the end.
                Mp3Cmd1 = "CutMedia -ss " & CutPoint & ".000 -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(Mp3Cmd1, AppWinStyle.Hide)
            Else
                ' Otherwise the head, from 0 to CutPoint, goes to tmp.mp3 and the tail to
                ' tmp2.mp3. Each is cut only if its video part was kept, so the audio parts line
                ' up with the video list.
                If LPart1 <> "" Then
                    Mp3Cmd1 = "CutMedia " & Part1Span & " -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp.mp3"
                End If
                If LPart2 <> "" Then
                    Mp3Cmd2 = "CutMedia -ss " & CutPoint & ".000 -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp2.mp3"
                End If
                If LPart1 <> "" Then Shell(Mp3Cmd1, AppWinStyle.Hide)
                If LPart2 <> "" Then Shell(Mp3Cmd2, AppWinStyle.Hide)
            End If
        End If
        ' The same stall-detecting wait as above, now watching only the merged file CmpTmpFile.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            A = 0
            On Error Resume Next
            A = A + FileLen(CmpTmpFile)
            A = A / 1024 / 1024
            A = Math.Round(A, 2) & "Mb"
            DG.Rows(HandleOneCount).Cells(4).Value = "视频合并中" & A
            If LastSize <> A Then
                LastSize = A
                LastChange = Now()
            Else
                If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now())) > 30 Then
                    Exit Do
                End If
            End If
        Loop
        On Error Resume Next
        ' The scaled logo file is no longer needed once the merge has ended.
        Kill(TmpLogo)
        On Error Resume Next
        ' A missing part 1 or 2 counts as size 10, so a part dropped on purpose does not fail the
        ' row. Only an existing zero-length part, or a zero-length tmp, counts as failure and sets
        ' NoOut.
        AA = FileLen(RowDir & "\1." & ExtName)
        If Dir(RowDir & "\1." & ExtName) = "" Then AA = 10
        On Error Resume Next
        BB = FileLen(RowDir & "\2." & ExtName)
        If Dir(RowDir & "\2." & ExtName) = "" Then BB = 10
        On Error Resume Next
        MM = FileLen(RowDir & "\tmp." & ExtName)
        If AA = 0 Or BB = 0 Or MM = 0 Then
            FailCount = FailCount + 1
            DG.Rows(HandleOneCount).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            ' With ChSec the audio is rebuilt: the mp3 parts are concatenated into m.mp3, which is
            ' then combined with the merged video. Under ChBE the order is intro, main, outro.
            If ChSec.Checked = True Then
                ListBody = "#以下为待合并的音频列表" & vbNewLine
                If ChBE.Checked Then
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp1.mp3'" & vbNewLine
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp.mp3'" & vbNewLine
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp2.mp3'" & vbNewLine
                Else
                    ' Head and tail audio are listed only if their video command was kept (length
                    ' over 10) and the mp3 is over 5 bytes. The intro audio, tmp1.mp3, sits
                    ' between them.
                    A = Len(LPart1)
                    If A > 10 Then
                        If FileLen(RowDir & "\tmp.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp.mp3'" & vbNewLine
                    End If
                    If FileLen(RowDir & "\tmp1.mp3") > 5 Then
                        ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp1.mp3'" & vbNewLine
                    End If
                    A = Len(LPart2)
                    If A > 10 Then
                        If FileLen(RowDir & "\tmp2.mp3") > 5 Then
                            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp2.mp3'" & vbNewLine
                        End If
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & HandleOneCount & ".txt", ListBody, "GB2312")
                ' StrTest holds CmpTmpFile across the audio step and is restored after the loop.
                StrTest = CmpTmpFile
                TimeApp = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & HandleOneCount & ".txt -y -q:a 0 " & ShortPath(RowDir) & "m.mp3"
                Shell(TimeApp, AppWinStyle.Hide)
                LastSize = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    A = 0
                    On Error Resume Next
                    A = A + FileLen(RowDir & "m.mp3")
                    A = A / 1024 / 1024
                    A = Math.Round(A, 2) & "Mb"
                    DG.Rows(HandleOneCount).Cells(4).Value = "音频校验中" & A
                    If LastSize <> A Then
                        LastSize = A
                        LastChange = Now()
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now())) > 30 Then
                            Exit Do
                        End If
                    End If
                Loop
                CmpTmpFile = StrTest
                OutFile = CmpTmpFile
                Pos = InStrRev(OutFile, "\")
                ' The temporary output gets a "T" before the file name, so "D:\Thrs\5\a.mp4" gives
                ' "D:\Thrs\5\Ta.mp4". It is built from m.mp3 and the merged video, with h264 video
                ' and AAC audio.
                OutFileT = "T" & Mid(OutFile, Pos + 1)
                TimeApp = "CutMedia.exe -i " & ShortPath(RowDir) & "m.mp3 -i " & ShortPath(VB.Left(OutFile, Pos)) & Mid(OutFile, Pos + 1) & " " & _
                MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & _
                ShortPath(VB.Left(OutFile, Pos)) & OutFileT
                Shell(TimeApp, AppWinStyle.Hide)
                LastSize = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    OutTFile = VB.Left(OutFile, Pos) & OutFileT
                    A = 0
                    On Error Resume Next
                    A = A + FileLen(OutTFile)
                    A = A / 1024 / 1024
                    A = Math.Round(A, 2) & "Mb"
                    DG.Rows(HandleOneCount).Cells(4).Value = "视频校验中" & A
                    If LastSize <> A Then
                        LastSize = A
                        LastChange = Now()
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, LastChange, Now())) > 30 Then
                            Exit Do
                        End If
                    End If
                Loop
                On Error Resume Next
                ' The merged file is deleted only when the T file exists. The T file then takes
                ' its name, so CmpTmpFile again names the final merge.
                If Dir(VB.Left(OutFile, Pos) & OutFileT) <> "" Then Kill(OutFile)
                On Error Resume Next
                Rename(ShortPath(VB.Left(OutFile, Pos)) & OutFileT, CmpTmpFile)
            End If
            TmpApp = ""
            If ChBE.Checked Then TmpApp = AdEClip

66:
            ' Measures the output's duration with the same Cmd3 and GetMediaTime.exe exchange used
            ' for OmitPlay above.
            SaveSetting(AppTitle, "Default", "Cmd3", "V" & CmpTmpFile)
            Pos = InStrRev(CmpTmpFile, "\")
            ' CopyDest is the source's name with its original extension in the output folder. On a
            ' length failure, the source file is copied there unchanged.
            CopyDest = PubOut & MirrorDir & SrcName & SrcExt
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd3", "")
            Loop While InStr(Pos, "V")
            SaveSetting(AppTitle, "Default", "Cmd3", "")
            ' Parses "hh:mm:ss" field by field: Val reads up to the first colon, Mid(,4) starts at
            ' the minutes and Mid(,7) at the seconds. "00:01:30" gives 0 + 60 + 30 = 90.
            OutSecs = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            A = DG.Rows(HandleOneCount).Cells(3).Value
            MainSecs = Val(A) * 3600 + Val(Mid(A, 4)) * 60 + Val(Mid(A, 7))
            A = AdArr(AdIndex)
            A = Split(A, "|")
            A = A(0)
            ' Field 0 of each AdArr and AdEArr record is that clip's duration in the same format.
            AdSecs = Val(A) * 3600 + Val(Mid(A, 4)) * 60 + Val(Mid(A, 7))
            A = 0
            A = AdEArr(AdEIndex)
            A = Split(A, "|")
            A = A(0)
            AdESecs = Val(A) * 3600 + Val(Mid(A, 4)) * 60 + Val(Mid(A, 7))
            ' The outro's duration counts only under ChBE.
            If ChBE.Checked = False Then AdESecs = 0
            ' The row fails when the output differs from main plus intro plus outro by Fail.Value
            ' seconds or more. With main 90, intro 15 and no outro, an output of 103 differs by 2
            ' and passes when Fail.Value is 3. OmitPlay skips this test.
            If Math.Abs(OutSecs - MainSecs - AdSecs - AdESecs) >= Fail.Value And Not OmitPlay Then
                LenFail = True
            Else
                LenFail = False
            End If
            If LenFail Then
                FailCount = FailCount + 1
                DG.Rows(HandleOneCount).Cells(4).Value = "失败，有输出，请人工校验"
                ' Creates the failure folder under PubOut if it is missing, deletes the merged
                ' file, and copies the untouched source to CopyDest.
                If PathFileExists(PubOut & "失败集") = 0 Then
                    MakeSureDirectoryPathExists(PubOut & "失败集" & "\")
                End If
                On Error Resume Next
                Kill(CmpTmpFile)
                On Error Resume Next
                FileCopy(FileToFinal, CopyDest)
            Else
                DG.Rows(HandleOneCount).Cells(4).Value = "Ok"
            End If
            ' With a logo the merge sits in the row folder, so here it is renamed to PubOut &
            ' MirrorDir & SrcName.mp4. When the file already has that name, the rename throws and
            ' is skipped.
            If ChLogo.Checked = True Or ChKeep.Checked = True Then
                On Error Resume Next
                Rename(CmpTmpFile, PubOut & MirrorDir & SrcName & "." & JoinExt)
            End If
        End If
        Application.DoEvents()
        IsSec = False
        On Error Resume Next
        ' Removes files named temp with the source extension, and temp.avi, from the row folder
        ' and from the source folder; a missing file makes Kill throw and is skipped.
        Kill(RowDir & "\temp" & SrcExt)
        On Error Resume Next
        Kill(DG.Rows(HandleOneCount).Cells(2).Value & "\temp" & SrcExt)
        On Error Resume Next
        Kill(RowDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(HandleOneCount).Cells(2).Value & "\temp.avi")
        Application.DoEvents()
        ' RunCutOver(3) and MyNext are set to True only on this normal path at the end of the
        ' method.
        RunCutOver(3) = True
        MyNext = True
    End Sub

End Class
