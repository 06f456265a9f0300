' Runs one queued job from the form's grid: it cuts a source video at a given time and joins an
' intro clip, and optionally an outro clip, to the pieces. It can also add a logo overlay and
' rebuild the audio track, and all media work is done by launching CutMedia commands in the
' background. Each batch of commands is followed by a polling loop that shows the growing file
' size in status cell 4 until CutMedia.exe is gone or the size has not changed for 30 seconds.
' Pieces go in a per-row folder named Thrs\<row> on the drive of StrDir. The joined result is then
' measured through GetMediaTime.exe, using the "Cmd4" setting, and checked against the expected
' total length. RunCutOver(4) and MyNext are set at the end to tell the caller the job has
' finished.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Info is one "*"-separated string: row index, intro index into AdArr, intro path, outro index
    ''' into AdEArr, outro path, and the cut time as hh:mm:ss. All six fields must be present,
    ''' because indexes 0 to 5 are read without checks.
    ''' </summary>
    Private Sub MulDoTask4(ByVal Info As Object)
        Dim DurText As Object
        Dim a As Object, b As String
        Dim i, AdNo, TmpI As Long
        Dim Cmd2, Part1File, Part2File, CmdPre1, LPart1, LPart2 As String
        Dim AdENo As Long, TailSecs, tmp3 As Object, Tmp4 As String
        Dim MyGoOn, MyKeep As Boolean
        Dim StrArr() As String
        Dim MyInex As Long
        Dim MyInFlag As Boolean
        Dim wm, ScaledFile, ProcStr, ProcStr2, MirrorDir As String
        Dim LogoS1 As String
        Dim JoinExt, NewW, NewH As String
        Dim TTT As DateTime
        ' TTT is the time of the last size change, and the polling loops use it to detect a stall.
        TTT = Now
        wm = ""
        ScaledFile = ""
        ProcStr = ""
        ProcStr2 = ""
        JoinExt = "mp4"
        MyGoOn = True
        i = DoI
        MyKeep = ChKeep.Checked
        MirrorDir = ""
        TmpI = 0
        AdNo = 0
        AdENo = 0
        MyInFlag = False
        Dim StrDate As Object

        Dim RowDir As String
        Dim Part1Span As String
        Dim AdClip As String
        Dim AdEClip As String
        Dim AdEPath, AdEFile As String
        Dim ClipDir, ClipName As String
        Dim OutName As String
        Dim LastSize As String
        Dim CopyDest As String
        Dim ListBody As String
        LastSize = ""

        AdClip = ""
        AdEClip = ""
        Dim VidT As Long
        Dim StrCut As String
        StrCut = ""
        Dim PartExt, SrcFull As String
        Dim LTail As String
        Dim fC As Object, mF As Object
        Dim StrF As Object
        Dim LastW As String, LastH As String, ReEncode As Boolean, ReEncodeE As Boolean
        Dim tmp1 As Object
        Dim Mp3Cmd1, Mp3Cmd2 As String
        Dim StrLogoShort As String = ""
        Dim LogoLeft As Long, LogoTop As Long

        LogoS1 = ""

        StrArr = Split(Info, "*")
        TmpI = Val(StrArr(0))
        AdNo = Val(StrArr(1))
        AdClip = StrArr(2)
        AdENo = Val(StrArr(3))
        AdEClip = StrArr(4)
        StrCut = StrArr(5)
        ' Cleared here and set again on both exit paths, the early failure and the normal end, so
        ' the caller can wait on it.
        RunCutOver(4) = False
        MyInex = TmpI
        NewW = NewWW
        NewH = NewHH

        ' The source path is cell 2, cell 0 and cell 1 minus its first character, joined with no
        ' separator added. A cell 1 of "_.mp4" gives SrcExt ".mp4" and, without conversion, PartExt
        ' "mp4".
        Dim SrcExt As String = DG.Rows(MyInex).Cells(1).Value
        SrcExt = Mid(SrcExt, 2)
        Dim SrcName As String = DG.Rows(MyInex).Cells(0).Value
        SrcFull = DG.Rows(MyInex).Cells(2).Value & SrcName & SrcExt


        Dim PathE As String
        PathE = SrcFull
        ' PartExt names every intermediate piece (1, 2 and tmp). Because of this, the intro check
        ' at the ReEncode test compares against it, not against the source extension.
        If ChConv.Checked = True Then
            PartExt = CmbOutConvTypeText
        Else
            PartExt = LCase(Mid(SrcExt, 2))
        End If

        Dim IsRm As Boolean = False

        If InStr(".rmvb .rm", LCase(SrcExt)) <> 0 Then IsRm = True


        ' Cell 3 holds the duration with a fraction. Everything from the last "." on is cut off
        ' before CDate, so the cell must contain a dot. TailSecs becomes the seconds from the cut
        ' point to the end.
        Pos = InStrRev(DG.Rows(MyInex).Cells(3).Value, ".")
        TailSecs = Strings.Left(DG.Rows(MyInex).Cells(3).Value, Pos - 1)
        DurText = TailSecs
        TailSecs = CDate(TailSecs)

        ' For example, a duration cell of "00:10:00.25" becomes "00:10:00", and a cut of
        ' "00:12:00" gives TailSecs = -120.
        TailSecs = DateDiff("s", CDate(StrCut), TailSecs)

        ' TS1.Text and DurText are compared as text, so both need the same zero-padded hh:mm:ss
        ' layout.
        If (TailSecs <= 0) And (TS1.Text >= DurText) And (OmitPlay = False) Then

            ' Failure status; the job stops before any folder or file is created.
            DG.Rows(MyInex).Cells(4).Value = "起点异常，失败"
            RunCutOver(4) = True
            Exit Sub '完成任务4
        End If
        ' Handshake with GetMediaTime.exe through the "Cmd4" setting. "V" plus the path is
        ' written, the external program is started, and the loop waits until the value no longer
        ' contains "V". The value read back is then stored as the duration and the setting is
        ' cleared.
        If OmitPlay = True Then
            SaveSetting(AppTitle, "Default", "Cmd4", "V" & SrcFull)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd4", "")
            Loop While InStr(Pos, "V") <> 0
            SaveSetting(AppTitle, "Default", "Cmd4", "")
            DG.Rows(MyInex).Cells(3).Value = Pos
        End If

        StrDate = "00:00:00"
        ' This head span is rebuilt with the same value before the audio cuts, so the value set
        ' here does not reach any command by itself.
        Part1Span = " -ss " & StrDate & " -t " & StrCut & " "


        Dim AdFile, AdPath As String
        On Error Resume Next
        ' The file name keeps its leading backslash, so ShortPath(folder) & name rebuilds the
        ' path. "C:\a\b.mp4" gives AdPath "C:\a" and AdFile "\b.mp4".
        Pos = InStrRev(AdClip, "\")
        AdFile = Mid(AdClip, Pos)
        AdPath = Strings.Left(AdClip, Pos - 1)

        Pos = InStrRev(AdEClip, "\")
        ' If the outro path has no backslash, Pos is 0 and Left with length -1 raises an error. On
        ' Error Resume Next skips it and leaves AdEPath as it was.
        On Error Resume Next
        AdEFile = Mid(AdEClip, Pos)
        On Error Resume Next
        AdEPath = Strings.Left(AdEClip, Pos - 1)

        Dim StrDotExt, StrDotExt1, StrDotExt2 As String
        ' Each extension is the lowercased text after the last dot, such as "mp4" from
        ' "C:\v\a.MP4". StrDotExt2 is empty when no outro path is given, and the outro re-encode
        ' test relies on that.
        StrDotExt = InStrRev(SrcFull, ".") '文件后缀 分割点
        StrDotExt = LCase(Mid(SrcFull, StrDotExt + 1))
        StrDotExt1 = InStrRev(AdClip, ".") '文件后缀 分割点
        StrDotExt1 = LCase(Mid(AdClip, StrDotExt1 + 1))

        StrDotExt2 = InStrRev(AdEClip, ".") '文件后缀 分割点
        StrDotExt2 = LCase(Mid(AdEClip, StrDotExt2 + 1))


        Application.DoEvents()
        Dim DirPath4 As String
55:
        ' PathFileExists is tested on the folder without a trailing backslash. The creation call
        ' gets the backslash, so the last folder level is made too.
        DirPath4 = Strings.Left(StrDir, 3) & "Thrs\" & MyInex
        If PathFileExists(DirPath4) = 0 Then
            DirPath4 = Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\"
            MakeSureDirectoryPathExists(DirPath4)
        End If


        RowDir = Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\"

        Dim QualArg As String
        QualArg = " -q:v " & TQ.Value & " "
        ' LPart1 cuts the head, from 0 for StrCut seconds, into 1.ext. LPart2 cuts everything from
        ' StrCut on into 2.ext. ChSize adds a forced frame size.
        If ChSize.Checked = True Then
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & StrCut & " -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & NewW & ":" & NewH & " " & ShortPath(RowDir) & "1." & PartExt
            LPart2 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & NewW & ":" & NewH & " " & ShortPath(RowDir) & "2." & PartExt
        Else
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & StrCut & " -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "1." & PartExt
            LPart2 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "2." & PartExt
        End If
        ' Modes. ChBE puts intro, then main from the cut, then outro. ChE puts main from the cut,
        ' then the intro. ChB puts the intro, then main from the cut. The default puts head,
        ' intro, then tail. An empty command means that piece is not produced and is left out of
        ' the join list.
        If ChBE.Checked = True Then
            LPart1 = ""
            If ChSize.Checked = True Then
                LPart2 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & NewW & ":" & NewH & " " & ShortPath(RowDir) & "1." & PartExt
            Else
                LPart2 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & ShortPath(RowDir) & "1." & PartExt
            End If
        ElseIf ChE.Checked = True Then
            LPart1 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & SrcName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & IIf(ChSize.Checked, " -s " & NewW & ":" & NewH, "") & " " & ShortPath(RowDir) & "1." & PartExt
            LPart2 = ""
        ElseIf ChB.Checked = True Then
            LPart1 = ""
        Else
            ' In the default mode, a TMid.Tag of 0 drops the head. The tail is dropped when the
            ' cut time is not before the duration text; this is a string comparison, so both need
            ' the same hh:mm:ss layout.
            If TMid.Tag = 0 Then
                LPart1 = ""
            End If
            a = DG.Rows(MyInex).Cells(3).Value
            If StrCut >= a Then LPart2 = ""
        End If

        Pos = InStrRev(AdClip, "\")
        ' Unlike AdPath above, ClipDir keeps its trailing backslash, so the bare file name is
        ' appended after it.
        ClipDir = Strings.Left(AdClip, Pos)
        ClipName = Mid(AdClip, Pos + 1)

        Dim TargetW As Object, TargetH As Object
        TargetW = DG.Rows(MyInex).Cells(6).Value
        TargetH = DG.Rows(MyInex).Cells(7).Value

        ' An AdArr entry is "duration|width|height". Fields 1 and 2 are compared with the target
        ' size here, and field 0 is read later for the length check.
        a = AdArr(AdNo)

        a = Split(a, "|")

        If ChSize.Checked = True Then
            TargetW = NewW
            TargetH = NewH
        End If

        ' Only the second test below decides ReEncode. The intro is re-encoded to tmp when its
        ' stored width, height or extension differs from the target.
        If TargetW <> LastW Or TargetH <> LastH Then
            LastW = TargetW
            LastH = TargetH
            ReEncode = True
        Else
            ReEncode = False
        End If
        If TargetW <> a(1) Or TargetH <> a(2) Or StrDotExt1 <> PartExt.ToLower() Then
            ReEncode = True
        Else
            ReEncode = False
        End If

        Dim LIntro As String
        If ChSize.Checked = True Then
            LIntro = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & NewW & ":" & NewH & " " & ShortPath(RowDir) & "tmp." & PartExt
        Else
            ' Without ChSize, the intro is still scaled to the source row's width and height
            ' (cells 6 and 7), so all pieces share one frame size for the join.
            LIntro = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " " & ShortPath(RowDir) & "tmp." & PartExt
        End If


        If ChBE.Checked = True Then
            Pos = InStrRev(AdEClip, "\")
            ClipDir = Strings.Left(AdEClip, Pos)
            ClipName = Mid(AdEClip, Pos + 1)

            TargetW = DG.Rows(MyInex).Cells(6).Value
            TargetH = DG.Rows(MyInex).Cells(7).Value

            a = AdEArr(AdENo)

            a = Split(a, "|")

            If ChSize.Checked = True Then
                TargetW = NewW
                TargetH = NewH
            End If

            If TargetW <> LastW Or TargetH <> LastH Then
                LastW = TargetW
                LastH = TargetH
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If
            If TargetW <> a(1) Or TargetH <> a(2) Or (ChBE.Checked And StrDotExt2 <> PartExt.ToLower() And StrDotExt2 <> "") Then
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If

            If ChSize.Checked = True Then
                ' In ChBE mode the main part is written to 1.ext, so the outro can take 2.ext. The
                ' join list then reads tmp, 1 and 2 in that order.
                LTail = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & NewW & ":" & NewH & " " & ShortPath(RowDir) & "2." & PartExt
            Else
                LTail = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " " & ShortPath(RowDir) & "2." & PartExt
            End If

        End If
        Part1File = RowDir & "1." & PartExt
        Part2File = RowDir & "2." & PartExt
        Dim IntroPart As String
        IntroPart = RowDir & "tmp." & PartExt

        OutName = Part1File

        Cmd2 = LPart1
        Cmd2 = Replace(Cmd2, "  ", " ")
        Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")

        ' Shell returns at once. The two cuts, the audio extractions and the intro step therefore
        ' run side by side, and only the polling loop below waits for them.
        If Cmd2 <> "" Then Shell(Cmd2, AppWinStyle.Hide)

        Cmd2 = LPart2
        Cmd2 = Replace(Cmd2, "  ", " ")
        Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")

        If Cmd2 <> "" Then Shell(Cmd2, AppWinStyle.Hide)

        ' Audio is extracted as 44.1 kHz stereo mp3: the whole main track to tmp.mp3, the intro to
        ' tmp1.mp3 and, with ChBE, the outro to tmp2.mp3. These files are only joined when ChSec
        ' is checked.
        CmdPre1 = "CutMedia -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & SrcName & SrcExt & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp.mp3"
        Shell(CmdPre1, AppWinStyle.Hide)

        CmdPre1 = "CutMedia -i """ & ShortPath(AdPath) & AdFile & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp1.mp3"
        Shell(CmdPre1, AppWinStyle.Hide)

        If ChBE.Checked = True Then
            CmdPre1 = "CutMedia -i """ & ShortPath(AdEPath) & AdEFile & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(RowDir) & "tmp2.mp3"
            Shell(CmdPre1, AppWinStyle.Hide)

            Cmd2 = LTail
            Cmd2 = Replace(Cmd2, "  ", " ")
            Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")
            Shell(LTail, AppWinStyle.Hide)
        End If

        If ReEncode = True Then
            Cmd2 = LIntro

            OutName = IntroPart
            Cmd2 = Replace(Cmd2, "  ", " ")
            Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")
            Shell(Cmd2, AppWinStyle.Hide)
        Else
            ' When the intro already matches the target size and extension, it is copied as is to
            ' tmp.ext and not re-encoded.
            FileCopy(AdClip, IntroPart)
        End If
        ' The loop ends when no CutMedia.exe is running, or when the summed size of the pieces has
        ' stayed the same for more than 30 seconds. Files that do not exist yet add nothing,
        ' because their FileLen error is skipped.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")


            Application.DoEvents()


            b = RowDir & "1." & PartExt
            a = 0
            On Error Resume Next
            a = FileLen(b)

            b = RowDir & "2." & PartExt
            On Error Resume Next
            a = a + FileLen(b)

            b = RowDir & "tmp." & PartExt
            On Error Resume Next
            a = a + FileLen(b)

            b = RowDir & "\tmp.mp3"
            On Error Resume Next
            a = a + FileLen(b)

            b = RowDir & "\tmp1.mp3"
            On Error Resume Next
            a = a + FileLen(b)
            a = a / 1024
            a = a / 1024

            ' The size is shown in megabytes with two decimals. For example, 5,242,880 bytes shows
            ' as "5Mb", and that text is also the value compared for the stall test.
            a = Math.Round(a, 2) & "Mb"
            DG.Rows(MyInex).Cells(4).Value = "预处理中" & a

            If LastSize <> a Then
                LastSize = a
                TTT = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, TTT, Now)) > 30 Then
                    Exit Do
                End If
            End If

        Loop
        Application.DoEvents()

        Dim OutDir As String
        Dim OutVidS, LenFail As Boolean

        OutVidS = True
        ' The join list uses the concat list format: one file '<path>' line per piece, in playback
        ' order, after a leading comment line.
        ListBody = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked = True Then
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp." & PartExt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "1." & PartExt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "2." & PartExt & "'" & vbNewLine
        Else
            If LPart1 <> "" Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "1." & PartExt & "'" & vbNewLine
            ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp." & PartExt & "'" & vbNewLine
            If LPart2 <> "" Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "2." & PartExt & "'" & vbNewLine
        End If
        ' Each row has its own list file in TmpDir, named with the row index, so parallel jobs do
        ' not overwrite each other's lists.
        WriteToFile(TmpDir & "\list" & MyInex & ".txt", ListBody, "GB2312")

        If MyKeep = True Then
            ' Mid(...,3) drops the drive letter and colon of the source folder. For example,
            ' "D:\films\" becomes "\films\", so the output mirrors the source tree under PubOut.
            MirrorDir = Mid(DG.Rows(TmpI).Cells(2).Value, 3)
            If PathFileExists(PubOut & MirrorDir) = 0 Then
                MakeSureDirectoryPathExists(PubOut & MirrorDir & "\")
            End If

        End If

        ' If an output of the same name already exists, the current hour, minute and second are
        ' added to SrcName. This new name is also used for the renamed output and the failure
        ' copy.
        If Dir(PubOut & MirrorDir & SrcName & "." & JoinExt) <> "" Then

            SrcName = SrcName & "_重名" & Now.Hour & Now.Minute & Now.Second
        End If

        Dim strLogo As String
        strLogo = ""
        If ChLogo.Checked = True Then

            Dim ScaledW, ScaledH, FrameW, FrameH As Long

            If ChSize.Checked = True Then
                FrameW = NewW
                FrameH = NewH
            Else
                FrameW = TargetW
                FrameH = TargetH
            End If
            Dim LogoZoom As Double
            LogoZoom = 1
            ' The logo is shrunk when it is at least as wide or as tall as the frame, or covers
            ' more than 30% of its area. It is then scaled to 30% of the frame width; a 1400-wide
            ' logo on a 1280 frame gives 384 / 1400 ≈ 0.274.
            If LogoW >= FrameW Or LogoH >= FrameH Or LogoW * LogoH > FrameW * FrameH * 0.3 Then
                LogoZoom = FrameW * 0.3 / LogoW
            End If
            StrLogoShort = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\", ScaledW, ScaledH, ScaledFile, LogoZoom)

            ' LogoLeft and LogoTop are the overlay x and y offsets of the logo's top-left corner. A
            ' 200x100 logo at bottom right of 1280x720 sits at 1080:620, and top centre gives x =
            ' 540.
            Select Case PosLogo
                Case 0
                    '右下
                    LogoLeft = FrameW - ScaledW
                    LogoTop = FrameH - ScaledH
                Case 1
                    '右上
                    LogoLeft = FrameW - ScaledW
                    LogoTop = 0
                Case 2
                    '左上
                    LogoLeft = 0
                    LogoTop = 0
                Case 3
                    '左下
                    LogoLeft = 0
                    LogoTop = FrameH - ScaledH
                Case 4
                    '上中
                    LogoLeft = (FrameW - ScaledW) / 2
                    LogoTop = 0
                Case 5
                    '下中
                    LogoLeft = (FrameW - ScaledW) / 2
                    LogoTop = FrameH - ScaledH
            End Select

            strLogo = " -i " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\") & StrLogoShort & " -filter_complex ""overlay=" & LogoLeft & ":" & LogoTop & ":1"" -b 350K"
            ' An empty name from ImageScale removes the overlay, so the join then runs without a
            ' logo input.
            If StrLogoShort = "" Then strLogo = ""

        End If
        ' With a logo, the joined file is first written into the row folder. It is moved to the
        ' output tree by the Rename near the end.
        If ChLogo.Checked = True Then
            Cmd2 = "CutMedia -f concat -i " & TmpDir & "\list" & MyInex & ".txt " & strLogo & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\") & SrcName & "." & JoinExt
            OutName = Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\" & SrcName & "." & JoinExt
            OutDir = Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\"
        Else
            Cmd2 = "CutMedia -f concat -i " & TmpDir & "\list" & MyInex & ".txt " & strLogo & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & MirrorDir) & SrcName & "." & JoinExt
            OutName = PubOut & MirrorDir & SrcName & "." & JoinExt
            OutDir = PubOut & MirrorDir
        End If

        Cmd2 = Replace(Cmd2, "  ", " ")
        Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")
        Shell(Cmd2, AppWinStyle.Hide)

        ' Without an outro, the main audio is copied to M.mp3 and cut at the same point as the
        ' video. tmp.mp3 is overwritten with the head, or with the part after the cut for ChE
        ' (tmp2.mp3 for ChB), and the tail goes to tmp2.mp3.
        If ChBE.Checked = False Then
            On Error Resume Next
            FileCopy(RowDir & "\tmp.mp3", RowDir & "\M.mp3")
            Part1Span = " -ss 00:00:00 -t " & StrCut & " "
            Mp3Cmd1 = ""
            Mp3Cmd2 = ""
            ' Inside this block ChBE is false, so this branch handles ChB and ChE. It takes the
            ' main audio from the cut on, and the target name matches the order of the audio list
            ' built later.
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                Mp3Cmd1 = "CutMedia -ss " & StrCut & ".000 -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(Mp3Cmd1, AppWinStyle.Hide)
            Else
                ' In the default mode the head audio goes to tmp.mp3 and the tail audio to
                ' tmp2.mp3, matching the 1 and 2 video pieces.
                If LPart1 <> "" Then
                    Mp3Cmd1 = "CutMedia " & Part1Span & " -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp.mp3"
                End If
                If LPart2 <> "" Then
                    Mp3Cmd2 = "CutMedia -ss " & StrCut & ".000 -i " & ShortPath(RowDir) & "\M.mp3 -y " & ShortPath(RowDir) & "tmp2.mp3"
                End If
                If LPart1 <> "" Then
                    Shell(Mp3Cmd1, AppWinStyle.Hide)
                End If
                If LPart2 <> "" Then
                    Shell(Mp3Cmd2, AppWinStyle.Hide)
                End If
            End If
        End If

        LastSize = ""
        ' This waits for the join, and the audio cuts started after it, using the same 30-second
        ' stall rule, but it only watches the size of the final video.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")


            Application.DoEvents()


            a = 0
            On Error Resume Next
            a = a + FileLen(OutName)
            a = a / 1024
            a = a / 1024

            a = Math.Round(a, 2) & "Mb"
            DG.Rows(MyInex).Cells(4).Value = "视频合并中" & a

            If LastSize <> a Then
                LastSize = a
                TTT = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, TTT, Now)) > 30 Then
                    Exit Do
                End If
            End If

        Loop

        On Error Resume Next
        Kill(ScaledFile)
        On Error Resume Next
        ' A missing 1 or 2 piece counts as 10 bytes, so a piece that was skipped on purpose is not
        ' taken as a failure. Only an existing zero-byte piece, or an empty intro, fails the job.
        mF = FileLen(RowDir & "\1." & PartExt)

        If Dir(RowDir & "\1." & PartExt) = "" Then mF = 10

        On Error Resume Next
        fC = FileLen(RowDir & "\2." & PartExt)

        If Dir(RowDir & "\2." & PartExt) = "" Then fC = 10
        On Error Resume Next
        StrF = FileLen(RowDir & "\tmp." & PartExt)

        If mF = 0 Or fC = 0 Or StrF = 0 Then
            VidT = VidT + 1
            DG.Rows(MyInex).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            ' With ChSec, the audio is rebuilt from the mp3 pieces in the same order as the video
            ' list. The joined audio is then muxed with the joined video.
            If ChSec.Checked = True Then
                ListBody = "#以下为待合并的音频列表" & vbNewLine
                If ChBE.Checked = True Then
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp1.mp3'" & vbNewLine
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp.mp3'" & vbNewLine
                    ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp2.mp3'" & vbNewLine
                Else
                    a = Len(LPart1)
                    ' A command string longer than 10 characters means that piece was cut. An mp3
                    ' of 5 bytes or less is treated as empty and left out.
                    If a > 10 Then
                        If FileLen(RowDir & "\tmp.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp.mp3'" & vbNewLine
                    End If
                    If FileLen(RowDir & "\tmp1.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp1.mp3'" & vbNewLine
                    a = Len(LPart2)
                    If a > 10 Then
                        If FileLen(RowDir & "\tmp2.mp3") > 5 Then ListBody = ListBody & "file '" & ShortPath(RowDir) & "tmp2.mp3'" & vbNewLine
                    End If
                End If

                WriteToFile(递归读取文件.TmpDir & "\list2" & MyInex & ".txt", ListBody, "GB2312")
                Dim OutFile1C As String
                OutFile1C = OutName
                ' The joined audio goes to m.mp3 in the row folder. The main audio copy earlier is
                ' M.mp3, and the two names differ only by case.
                CmdPre1 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & MyInex & ".txt -y -q:a 0 " & ShortPath(RowDir) & "m.mp3"

                Shell(CmdPre1, AppWinStyle.Hide)
                LastSize = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")


                    Application.DoEvents()

                    a = 0
                    On Error Resume Next
                    a = a + FileLen(RowDir & "m.mp3")
                    a = a / 1024
                    a = a / 1024

                    a = Math.Round(a, 2) & "Mb"
                    DG.Rows(MyInex).Cells(4).Value = "音频校验中" & a

                    If LastSize <> a Then
                        LastSize = a
                        TTT = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, TTT, Now)) > 30 Then
                            Exit Do
                        End If
                    End If

                Loop
                OutName = OutFile1C
                Dim OutFile9 As Object, StrC2 As String

                StrC2 = OutName
                Pos = InStrRev(StrC2, "\")
                ' The muxed result gets a "T" prefix in the same folder. It replaces the joined
                ' video only after the wait below.
                OutFile9 = "T" & Mid(StrC2, Pos + 1)

                ' The first input gives the audio and the second gives the video, re-encoded as
                ' h264 with AAC audio.
                CmdPre1 = "CutMedia.exe -i " & ShortPath(RowDir) & "m.mp3" & " -i " & ShortPath(Strings.Left(StrC2, Pos)) & Mid(StrC2, Pos + 1) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(StrC2, Pos)) & OutFile9
                Shell(CmdPre1, AppWinStyle.Hide)
                LastSize = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")


                    Application.DoEvents()

                    tmp1 = Strings.Left(StrC2, Pos) & OutFile9

                    a = 0
                    On Error Resume Next
                    a = a + FileLen(tmp1)
                    a = a / 1024
                    a = a / 1024

                    a = Math.Round(a, 2) & "Mb"
                    DG.Rows(MyInex).Cells(4).Value = "视频校验中" & a

                    If LastSize <> a Then
                        LastSize = a
                        TTT = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, TTT, Now)) > 30 Then
                            Exit Do
                        End If
                    End If
                Loop
                On Error Resume Next
                ' The original is deleted only if the T file exists. The T file is then copied to
                ' the original name and removed.
                If Dir(Strings.Left(StrC2, Pos) & OutFile9) <> "" Then Kill(StrC2)
                On Error Resume Next

                FileCopy(Strings.Left(StrC2, Pos) & OutFile9, OutName)

                On Error Resume Next
                Kill(Strings.Left(StrC2, Pos) & OutFile9)
            End If

            Tmp4 = ""
            If ChBE.Checked = True Then
                Tmp4 = AdEClip
            End If

66:
            ' The finished file is measured through the same "Cmd4" handshake with
            ' GetMediaTime.exe as at the start.
            SaveSetting(AppTitle, "Default", "Cmd4", "V" & OutName)

            Pos = InStrRev(OutName, "\")
            CopyDest = PubOut & MirrorDir & SrcName & SrcExt
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)

            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd4", "")
            Loop While InStr(Pos, "V") <> 0
            SaveSetting(AppTitle, "Default", "Cmd4", "")

            Dim OutSecs, MainSecs, AdSecs, AdESecs As Double


            ' Times are parsed as hh:mm:ss, with Val reading each field up to the next colon. For
            ' example, "00:01:30.5" gives 0 + 1×60 + 30.5 = 90.5 seconds.
            OutSecs = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            a = DG.Rows(MyInex).Cells(3).Value
            MainSecs = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            a = AdArr(AdNo)
            a = Split(a, "|")
            a = a(0)
            AdSecs = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))

            a = 0
            a = AdEArr(AdENo)
            a = Split(a, "|")
            a = a(0)
            AdESecs = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            ' The outro entry is read even when it is not used. Its length is then zeroed so it is
            ' not counted in the expected total.
            If ChBE.Checked = False Then AdESecs = 0


            ' The job fails when the output length differs from main plus intro plus outro by at
            ' least Fail.Value seconds. For example, 600 + 10 + 5 expected and 614 measured
            ' differs by 1, which passes with a tolerance of 3. When OmitPlay is set, this check
            ' is skipped.
            If Math.Abs(OutSecs - MainSecs - AdSecs - AdESecs) >= Fail.Value And OmitPlay = False Then
                LenFail = True
            Else

                LenFail = False
            End If
            If LenFail = True Then
                VidT = VidT + 1

                DG.Rows(MyInex).Cells(4).Value = "失败，有输出，请人工校验"
                ' On failure the output is deleted, and the source file is copied into the
                ' output folder under SrcName plus the source extension.
                If PathFileExists(PubOut & "失败集") = 0 Then
                    MakeSureDirectoryPathExists(PubOut & "失败集" & "\")
                End If
                On Error Resume Next
                Kill(OutName)
                On Error Resume Next
                FileCopy(PathE, CopyDest)
            Else

                DG.Rows(MyInex).Cells(4).Value = "Ok"
            End If

            ' Moves the logo output, or the kept output, to PubOut & MirrorDir under the final
            ' name. The error is skipped if the file is already there or missing.
            If ChLogo.Checked = True Or ChKeep.Checked = True Then
                On Error Resume Next
                Rename(OutName, PubOut & MirrorDir & SrcName & "." & JoinExt)

            End If
        End If

        Application.DoEvents()

        OutVidS = False


        On Error Resume Next
        ' Removes temp files named temp with the source extension, and temp.avi, from both the row
        ' folder and the source folder.
        Kill(RowDir & "\temp" & SrcExt)
        On Error Resume Next
        Kill(DG.Rows(MyInex).Cells(2).Value & "\temp" & SrcExt)
        On Error Resume Next
        Kill(RowDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(MyInex).Cells(2).Value & "\temp.avi")


        tmp3 = 1
        ' Completion flags for the caller: RunCutOver(4) marks this task as done, and MyNext
        ' allows the next job to start.
        RunCutOver(4) = True

        Application.DoEvents()
        RunCutOver(4) = True
        MyNext = True

    End Sub


End Class
