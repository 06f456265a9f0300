' Handles one grid row by splitting its source video at the cut time CutT and joining the pieces
' with a prepared clip, all by launching CutMedia command lines with Shell. The order of the
' pieces depends on the checked mode, and a logo can be overlaid on the result. When ChSec is
' checked, the audio is rebuilt from mp3 pieces in the same order and remuxed over the joined
' video. Each launch batch is followed by a polling loop that shows the growing file size in cell
' 4 and ends when no CutMedia.exe runs or the size stalls for 30 seconds. Durations come from
' GetMediaTime.exe through the Cmd7 setting, and the output fails when its length strays from the
' expected sum by Fail.Value seconds or more. RunCutOver(7) is cleared at the start and set True
' on both the early return and the normal end.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Info is split on "*" into six fields: row index, index into AdArr, start-clip path, index
    ''' into AdEArr, end-clip path and CutT as "HH:MM:SS". For example,
    ''' "3*0*D:\a\ad.mp4*1*D:\a\e.mp4*00:01:30" processes row 3 with a cut at 90 seconds.
    ''' </summary>
    Private Sub MulDoTask7(ByVal Info As Object)
        Dim M As Object
        Dim EndPath As String
        Dim AdEIdx, AdIdx As Long
        Dim PartExt, Cmd, LPart1, LPart2, CmdTmp, CmdE, Cmd1, ListBody, FName1, FName2, FDir1, FDir2 As String
        Dim CurDo As Long
        Dim TimeDiff, Done, DurText As Object
        Dim ExtMain, Ext1, Ext2 As String
        Dim IsFailS As Boolean
        Dim Parts() As String
        Dim Idx As Long
        Dim ChContinue As Boolean
        Dim QualArg, SeekT As String
        Dim KeepDir As Boolean
        Dim ScaledH As Long
        Dim Extk, Extk1 As String
        Dim ScaledW As Long
        Dim RealRun As Boolean
        Dim FailNum As Long
        Dim Working As Boolean
        Dim CmdAu1, CmdAu2 As String
        Dim SrcExt As Object
        Dim LogoCmd As String
        Dim TName As Object
        Dim OutDir As String
        Dim LogoFile As String = ""
        Dim ExtNd As String = ""
        Dim ExtNEI As String = ""
        Dim ReEncode, ReEncodeE As Boolean
        Dim HH As String
        Dim LogoTmp As String = ""
        Extk = ""
        Extk1 = ""
        ChContinue = False
        Dim FName As Object
        Dim WW, LastH, LastSize, JoinExt, LastW, MirrorDir, BackFile, OutPt, Pt1, Pt2, PtTmp As String
        Dim VidH, RowNum As Long
        Dim TargetH, TargetW As Object
        Dim VidW As Long
        Dim IsRM As Boolean
        Dim Len1, Len2 As Object
        Dim LogoZoom As Double
        Dim SrcPath As Object
        Dim SrcPath1 As String
        Dim LastChange As Date = Now
        LastSize = ""
        JoinExt = "mp4"
        RealRun = True
        CurDo = DoI
        ' The checkbox is read once here, so toggling it while the row runs does not change where
        ' this row's output lands.
        KeepDir = ChKeep.Checked
        MirrorDir = ""
        RowNum = 0
        AdIdx = 0
        AdEIdx = 0
        Dim ZeroT, LenTmp As Object
        Dim RowDir, AdDir, AdName As String
        Dim OutSec, SrcSec, AdSec, AdESec As Double
        Dim CutT As String
        Dim AdClip As String = ""
        Dim AdEClip As String = ""
        CutT = ""
        ' Parts(5) is read before any error handling is switched on, so Info must carry at least
        ' six fields.
        Parts = Split(Info, "*")
        RowNum = CLng(Val(Parts(0)))
        AdIdx = CLng(Val(Parts(1)))
        AdClip = Parts(2)
        AdEIdx = CLng(Val(Parts(3)))
        AdEClip = Parts(4)
        CutT = Parts(5)
        ' Slot 7 reads False while this row is in progress and is set back to True when the method
        ' returns.
        RunCutOver(7) = False
        Idx = RowNum
        WW = NewWW
        HH = NewHH
        ' Cell 1 carries one character before ".ext". Mid drops it here, and the dot is
        ' dropped again when PartExt is taken from it.
        SrcExt = Mid(DG.Rows(Idx).Cells(1).Value, 2)
        FName = DG.Rows(Idx).Cells(0).Value
        ' For example, cell 2 "D:\v\", cell 0 "a" and SrcExt ".mp4" give SrcPath "D:\v\a.mp4", so
        ' cell 2 must already end in "\".
        SrcPath = DG.Rows(Idx).Cells(2).Value & FName & SrcExt
        ' PartExt names the extension of every intermediate video (1, 2, tmp), so with ChConv
        ' checked the parts are made in the chosen output type, not the source's.
        If ChConv.Checked Then
            PartExt = CmbOutConvTypeText
        Else
            PartExt = LCase(Mid(SrcExt, 2))
        End If
        SrcPath1 = SrcPath
        IsRM = False
        Dim LogoLeft, LogoTop As Long
        Dim ChkFile, OutPt0, KeepOut As String
        Dim TOut As Object
        ' Any substring of ".rmvb .rm" matches, so ".rm" and ".rmvb" both set IsRM, and so does an
        ' empty SrcExt, because InStr returns 1 for an empty search string.
        If InStr(".rmvb .rm", LCase(SrcExt)) <> 0 Then
            IsRM = True
        End If
        通用.Pos = InStrRev(DG.Rows(Idx).Cells(3).Value, ".")
        ' Cell 3 holds the duration with a fractional tail, e.g. "00:05:12.40", and everything
        ' before the last "." is kept. TimeDiff then becomes the seconds from CutT to that
        ' duration: a CutT of "00:06:00" gives -48.
        TimeDiff = Strings.Left(DG.Rows(Idx).Cells(3).Value, 通用.Pos - 1)
        DurText = TimeDiff
        TimeDiff = CDate(TimeDiff)
        TimeDiff = DateDiff("s", CDate(CutT), TimeDiff)
        ' A cut at or past the end fails the row only if TS1.Text also compares, as text, at or
        ' above the duration, and never when 通用.OmitPlay is set. The check uses cell 3 as it stood
        ' before the refresh below.
        If TimeDiff <= 0 And TS1.Text >= DurText And Not 通用.OmitPlay Then
            DG.Rows(Idx).Cells(4).Value = "起点异常，失败"
            RunCutOver(7) = True
            Exit Sub
        End If
        ' The helper is handed a request as "V" plus the path under Cmd7, and the loop keeps the
        ' UI responsive until the stored value no longer contains "V", which is taken as the
        ' duration reply. It then clears the key and stores the reply in cell 3 for the length
        ' check at the end.
        If 通用.OmitPlay Then
            SaveSetting(通用.AppTitle, "Default", "Cmd7", "V" & SrcPath)
            Shell(通用.AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                通用.Pos = GetSetting(通用.AppTitle, "Default", "Cmd7", "")
            Loop While InStr(通用.Pos, "V") <> 0
            SaveSetting(通用.AppTitle, "Default", "Cmd7", "")
            DG.Rows(Idx).Cells(3).Value = 通用.Pos
        End If
        ZeroT = "00:00:00"
        SeekT = " -ss " & ZeroT & " -t " & CutT & " "
        ' From here to the end of the method, a runtime error moves on to the next statement. A
        ' failed FileLen, FileCopy, Kill or Rename therefore leaves the target variable or file
        ' unchanged instead of stopping the row.
        On Error Resume Next
        通用.Pos = InStrRev(AdClip, "\")
        ' FName1 keeps the leading "\" and FDir1 drops it, so "D:\a\ad.mp4" yields FDir1 "D:\a"
        ' and FName1 "\ad.mp4", and FDir1 & FName1 rebuilds the path.
        FName1 = Mid(AdClip, 通用.Pos)
        FDir1 = Strings.Left(AdClip, 通用.Pos - 1)
        通用.Pos = InStrRev(AdEClip, "\")
        On Error Resume Next
        FName2 = Mid(AdEClip, 通用.Pos)
        On Error Resume Next
        FDir2 = Strings.Left(AdEClip, 通用.Pos - 1)
        ' Each Ext variable first holds the "." position, then the lowercase extension. With
        ' no "." present, Mid from 1 returns the whole path, and an empty AdEClip gives an
        ' empty Ext2.
        ExtMain = InStrRev(SrcPath, ".")
        ExtMain = LCase(Mid(SrcPath, ExtMain + 1))
        Ext1 = InStrRev(AdClip, ".")
        Ext1 = LCase(Mid(AdClip, Ext1 + 1))
        Ext2 = InStrRev(AdEClip, ".")
        Ext2 = LCase(Mid(AdEClip, Ext2 + 1))
        Application.DoEvents()
55:
        ' Each row gets its own folder on the drive of 通用.StrDir. With StrDir on "D:\", row 3 uses
        ' "D:\Thrs\3\", so the fixed names 1, 2, tmp, tmp1, tmp2 and M never collide between rows.
        If 通用.PathFileExists(Strings.Left(通用.StrDir, 3) & "Thrs\" & Idx) = 0 Then
            通用.MakeSureDirectoryPathExists(Strings.Left(通用.StrDir, 3) & "Thrs\" & Idx & "\")
        End If
        RowDir = Strings.Left(通用.StrDir, 3) & "Thrs\" & Idx & "\"
        QualArg = " -q:v " & TQ.Value & " "
        ' LPart1 encodes the source from 0 to CutT into 1.PartExt and LPart2 encodes from CutT to
        ' the end into 2.PartExt. ChSize adds a forced "-s" frame size to both commands.
        If ChSize.Checked Then
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutT & " -i """ & 通用.ShortPath(DG.Rows(Idx).Cells(2).Value) & FName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & 通用.ShortPath(RowDir) & "1." & PartExt
            LPart2 = "CutMedia -ss " & CutT & ".000 -i """ & 通用.ShortPath(DG.Rows(Idx).Cells(2).Value) & FName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & 通用.ShortPath(RowDir) & "2." & PartExt
        Else
            LPart1 = "CutMedia -ss 00:00:00.000 -t " & CutT & " -i """ & 通用.ShortPath(DG.Rows(Idx).Cells(2).Value) & FName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & 通用.ShortPath(RowDir) & "1." & PartExt
            LPart2 = "CutMedia -ss " & CutT & ".000 -i """ & 通用.ShortPath(DG.Rows(Idx).Cells(2).Value) & FName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & 通用.ShortPath(RowDir) & "2." & PartExt
        End If
        ' The mode decides which source parts exist. ChBE puts the source from CutT into 1 and
        ' leaves 2 for the end clip. ChE keeps only the part from CutT, as 1. ChB keeps only the
        ' part from CutT, as 2. Otherwise, in middle mode, both parts are kept unless trimmed
        ' below.
        If ChBE.Checked Then
            LPart1 = ""
            If ChSize.Checked Then
                LPart2 = "CutMedia -ss " & CutT & ".000 -i """ & 通用.ShortPath(DG.Rows(Idx).Cells(2).Value) & FName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & 通用.ShortPath(RowDir) & "1." & PartExt
            Else
                LPart2 = "CutMedia -ss " & CutT & ".000 -i """ & 通用.ShortPath(DG.Rows(Idx).Cells(2).Value) & FName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " " & 通用.ShortPath(RowDir) & "1." & PartExt
            End If
        ElseIf ChE.Checked Then
            LPart1 = "CutMedia -ss " & CutT & ".000 -i """ & 通用.ShortPath(DG.Rows(Idx).Cells(2).Value) & FName & SrcExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & IIf(ChSize.Checked, " -s " & WW & ":" & HH, "") & " " & 通用.ShortPath(RowDir) & "1." & PartExt
            LPart2 = ""
        ElseIf ChB.Checked Then
            LPart1 = ""
        Else
            ' In middle mode the head part is dropped when TMid.Tag is 0.
            If TMid.Tag = 0 Then
                LPart1 = ""
            End If
            M = DG.Rows(Idx).Cells(3).Value
            ' Both values are compared as text, so a CutT of "00:06:00" against a duration of
            ' "00:05:12.40" is at or past the end, and the empty tail part is not encoded.
            If CutT >= M Then
                LPart2 = ""
            End If
        End If
        通用.Pos = InStrRev(AdClip, "\")
        ' Unlike FDir1 and FName1, AdDir keeps the trailing "\" and AdName starts after it.
        AdDir = Strings.Left(AdClip, 通用.Pos)
        AdName = Mid(AdClip, 通用.Pos + 1)
        TargetW = DG.Rows(Idx).Cells(6).Value
        TargetH = DG.Rows(Idx).Cells(7).Value
        ' The AdArr entry is read as "duration|width|height", e.g. "00:00:15|1280|720". Fields 1
        ' and 2 decide the re-encode here, and field 0 feeds the length check at the end.
        M = AdArr(AdIdx)
        M = Split(M, "|")
        If ChSize.Checked Then
            TargetW = WW
            TargetH = HH
        End If
        If TargetW <> LastW Or TargetH <> LastH Then
            LastW = TargetW
            LastH = TargetH
            ReEncode = True
        Else
            ReEncode = False
        End If
        ' The clip is re-encoded into tmp when its size differs from the target or its
        ' extension differs from PartExt.
        If TargetW <> M(1) Or TargetH <> M(2) Or Not (Ext1 = PartExt.ToLower()) Then
            ReEncode = True
        Else
            ReEncode = False
        End If
        ' The prepared clip is always scaled to the row's target size, WW:HH under ChSize or cells
        ' 6 and 7 otherwise, so that it joins cleanly with the source parts. CmdTmp is only run
        ' when ReEncode is set.
        If ChSize.Checked Then
            CmdTmp = "CutMedia -ss 00:00:00.000 -i """ & 通用.ShortPath(AdDir) & AdName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & 通用.ShortPath(RowDir) & "tmp." & PartExt
        Else
            CmdTmp = "CutMedia -ss 00:00:00.000 -i """ & 通用.ShortPath(AdDir) & AdName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " " & 通用.ShortPath(RowDir) & "tmp." & PartExt
        End If
        ' The end clip follows the same steps against AdEArr but is written to 2.PartExt. That
        ' slot is free in both-ends mode, because the source from CutT went into 1.
        If ChBE.Checked Then
            通用.Pos = InStrRev(AdEClip, "\")
            AdDir = Strings.Left(AdEClip, 通用.Pos)
            AdName = Mid(AdEClip, 通用.Pos + 1)
            TargetW = DG.Rows(Idx).Cells(6).Value
            TargetH = DG.Rows(Idx).Cells(7).Value
            M = AdEArr(AdEIdx)
            M = Split(M, "|")
            If ChSize.Checked Then
                TargetW = WW
                TargetH = HH
            End If
            If TargetW <> LastW Or TargetH <> LastH Then
                LastW = TargetW
                LastH = TargetH
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If
            If TargetW <> M(1) Or TargetH <> M(2) Or (ChBE.Checked And Not (Ext2 = PartExt.ToLower()) And Not (Ext2 = "")) Then
                ReEncodeE = True
            Else
                ReEncodeE = False
            End If
            If ChSize.Checked Then
                CmdE = "CutMedia -ss 00:00:00.000 -i """ & 通用.ShortPath(AdDir) & AdName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & WW & ":" & HH & " " & 通用.ShortPath(RowDir) & "2." & PartExt
            Else
                CmdE = "CutMedia -ss 00:00:00.000 -i """ & 通用.ShortPath(AdDir) & AdName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " " & 通用.ShortPath(RowDir) & "2." & PartExt
            End If
        End If
        ' OutPt starts at part 1 and is replaced by the joined output path before it is polled.
        Pt1 = RowDir & "1." & PartExt
        Pt2 = RowDir & "2." & PartExt
        PtTmp = RowDir & "tmp." & PartExt
        OutPt = Pt1
        Cmd = LPart1
        ' Each pair of spaces collapses to one, and a " -f mpg " option is rewritten as " -f mpeg
        ' " before launch.
        Cmd = Replace(Cmd, "  ", " ")
        Cmd = Replace(Cmd, " -f mpg ", " -f mpeg ")
        ' Shell returns as soon as the process starts. The source parts, the audio extractions and
        ' the clip preparation all run together, and the loop below waits for them as a batch.
        If Cmd <> "" Then
            Shell(Cmd, AppWinStyle.Hide)
        End If
        Cmd = LPart2
        Cmd = Replace(Cmd, "  ", " ")
        Cmd = Replace(Cmd, " -f mpg ", " -f mpeg ")
        If Cmd <> "" Then
            Shell(Cmd, AppWinStyle.Hide)
        End If
        ' Audio goes to mp3 for the source (tmp.mp3) and the start clip (tmp1.mp3), and in
        ' both-ends mode for the end clip (tmp2.mp3). These files are only used when ChSec
        ' rebuilds the audio.
        Cmd1 = "CutMedia -i """ & 通用.ShortPath(DG.Rows(Idx).Cells(2).Value) & FName & SrcExt & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & 通用.ShortPath(RowDir) & "tmp.mp3"
        Shell(Cmd1, AppWinStyle.Hide)
        Cmd1 = "CutMedia -i """ & 通用.ShortPath(FDir1) & FName1 & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & 通用.ShortPath(RowDir) & "tmp1.mp3"
        Shell(Cmd1, AppWinStyle.Hide)
        If ChBE.Checked Then
            Cmd1 = "CutMedia -i """ & 通用.ShortPath(FDir2) & FName2 & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & 通用.ShortPath(RowDir) & "tmp2.mp3"
            Shell(Cmd1, AppWinStyle.Hide)
            Cmd = CmdE
            Cmd = Replace(Cmd, "  ", " ")
            Cmd = Replace(Cmd, " -f mpg ", " -f mpeg ")
            ' In both-ends mode the end clip is always encoded into 2, and ReEncode governs only
            ' the start clip.
            Shell(CmdE, AppWinStyle.Hide)
        End If
        If ReEncode Then
            Cmd = CmdTmp
            OutPt = PtTmp
            Cmd = Replace(Cmd, "  ", " ")
            Cmd = Replace(Cmd, " -f mpg ", " -f mpeg ")
            Shell(Cmd, AppWinStyle.Hide)
        Else
            ' Without a re-encode, the clip is copied as is into tmp. FileCopy finishes before the
            ' wait loop starts.
            FileCopy(AdClip, PtTmp)
        End If
        ' Each pass sums the sizes of the files still being written and shows them in MB to two
        ' decimals: 1,572,864 bytes gives "1.5Mb". M is reset to 0 first, and a missing file
        ' leaves the sum unchanged.
        Do Until Not 通用.CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            ChkFile = RowDir & "1." & PartExt
            M = 0
            On Error Resume Next
            M = FileLen(ChkFile)
            ChkFile = RowDir & "2." & PartExt
            On Error Resume Next
            M = M + FileLen(ChkFile)
            ChkFile = RowDir & "tmp." & PartExt
            On Error Resume Next
            M = M + FileLen(ChkFile)
            ' RowDir already ends in "\", and the doubled separator still names the same file
            ' on Windows.
            ChkFile = RowDir & "\tmp.mp3"
            On Error Resume Next
            M = M + FileLen(ChkFile)
            ChkFile = RowDir & "\tmp1.mp3"
            On Error Resume Next
            M = M + FileLen(ChkFile)
            M = M / 1024
            M = M / 1024
            M = Math.Round(M, 2) & "Mb"
            DG.Rows(Idx).Cells(4).Value = "预处理中" & M
            ' The loop ends when the shown size has not changed for more than 30 seconds, even if
            ' CutMedia.exe is still running.
            If LastSize <> M Then
                LastSize = M
                LastChange = Now
            ElseIf Math.Abs(DateDiff(DateInterval.Second, LastChange, Now)) > 30 Then
                Exit Do
            End If
        Loop
        Application.DoEvents()
        Working = True
        ' The concat list orders the pieces by mode: both ends gives tmp, 1, 2. Middle gives 1,
        ' tmp, 2 (the clip lands at CutT). ChE gives 1, tmp. ChB gives tmp, 2. A part whose
        ' command was blanked is left out.
        ListBody = "#这是待合并的媒体文件列表" & vbCrLf
        If ChBE.Checked Then
            ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "tmp." & PartExt & "'" & vbCrLf
            ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "1." & PartExt & "'" & vbCrLf
            ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "2." & PartExt & "'" & vbCrLf
        Else
            If LPart1 <> "" Then
                ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "1." & PartExt & "'" & vbCrLf
            End If
            ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "tmp." & PartExt & "'" & vbCrLf
            If LPart2 <> "" Then
                ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "2." & PartExt & "'" & vbCrLf
            End If
        End If
        通用.WriteToFile(递归读取文件.TmpDir & "\list" & Idx & ".txt", ListBody, "GB2312")
        ' Mid from 3 drops the drive letter and colon, so a source folder "D:\v\x\" is recreated
        ' as "\v\x\" under PubOut.
        If KeepDir Then
            MirrorDir = Mid(DG.Rows(RowNum).Cells(2).Value, 3)
            If 通用.PathFileExists(PubOut & MirrorDir) = 0 Then
                通用.MakeSureDirectoryPathExists(PubOut & MirrorDir & "\")
            End If
        End If
        ' On a name clash the hour, minute and second are appended without padding: at 14:05:09
        ' "a" becomes "a_重名1459". The changed FName is also used for the failure copy and the
        ' final rename.
        If Dir(PubOut & MirrorDir & FName & "." & JoinExt) <> "" Then
            FName = FName & "_重名" & Now.Hour & Now.Minute & Now.Second
        End If
        LogoCmd = ""
        ' The logo is shrunk when it is as wide or tall as the frame, or covers more than 30% of
        ' its area. For a 1280x720 frame, a 1400-pixel-wide logo gets LogoZoom 384/1400, about
        ' 0.274, so it ends up 384 pixels wide.
        If ChLogo.Checked Then
            If ChSize.Checked Then
                VidW = CLng(WW)
                VidH = CLng(HH)
            Else
                VidW = CLng(TargetW)
                VidH = CLng(TargetH)
            End If
            LogoZoom = 1
            If LogoW >= VidW Or LogoH >= VidH Or LogoW * LogoH > VidW * VidH * 0.3 Then
                LogoZoom = VidW * 0.3 / LogoW
            End If
            ' ScaledW and ScaledH are not set anywhere else here, so the positions below rely on
            ' ImageScale filling them.
            LogoFile = ImageScale(Strings.Left(通用.StrDir, 3) & "Thrs\" & Idx & "\", ScaledW, ScaledH, LogoTmp, LogoZoom)
            ' Position codes are 0 bottom right, 1 top right, 2 top left, 3 bottom left, 4 top
            ' centre and 5 bottom centre. Any other code leaves the logo at 0,0. For case 4 with
            ' VidW 1280 and ScaledW 200, LogoLeft is 540.
            Select Case PosLogo
                Case 0
                    LogoLeft = VidW - ScaledW
                    LogoTop = VidH - ScaledH
                Case 1
                    LogoLeft = VidW - ScaledW
                    LogoTop = 0
                Case 2
                    LogoLeft = 0
                    LogoTop = 0
                Case 3
                    LogoLeft = 0
                    LogoTop = VidH - ScaledH
                Case 4
                    LogoLeft = CLng((VidW - ScaledW) / 2)
                    LogoTop = 0
                Case 5
                    LogoLeft = CLng((VidW - ScaledW) / 2)
                    LogoTop = VidH - ScaledH
            End Select
            ' The logo image is added as a second input and placed by the overlay filter at
            ' LogoLeft:LogoTop. An empty LogoFile drops all of these arguments.
            LogoCmd = " -i " & 通用.ShortPath(Strings.Left(通用.StrDir, 3) & "Thrs\" & Idx & "\") & LogoFile & " -filter_complex ""overlay=" & LogoLeft & ":" & LogoTop & ":1"" -b 350K"
            If LogoFile = "" Then
                LogoCmd = ""
            End If
        End If
        ' With a logo, the joined file is written inside the row folder and moved to PubOut at the
        ' end. Without one, it goes straight to PubOut & MirrorDir. Either way, OutPt records
        ' where the size and duration are read from.
        If ChLogo.Checked Then
            Cmd = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & Idx & ".txt " & LogoCmd & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & 通用.ShortPath(Strings.Left(通用.StrDir, 3) & "Thrs\" & Idx & "\") & FName & "." & JoinExt
            OutPt = Strings.Left(通用.StrDir, 3) & "Thrs\" & Idx & "\" & FName & "." & JoinExt
            OutDir = Strings.Left(通用.StrDir, 3) & "Thrs\" & Idx & "\"
        Else
            Cmd = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & Idx & ".txt " & LogoCmd & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & 通用.ShortPath(PubOut & MirrorDir) & FName & "." & JoinExt
            OutPt = PubOut & MirrorDir & FName & "." & JoinExt
            OutDir = PubOut & MirrorDir
        End If
        Cmd = Replace(Cmd, "  ", " ")
        Cmd = Replace(Cmd, " -f mpg ", " -f mpeg ")
        Shell(Cmd, AppWinStyle.Hide)
        If Not ChBE.Checked Then
            On Error Resume Next
            ' M.mp3 keeps the full source audio, so the trims below can overwrite tmp.mp3 from it.
            FileCopy(RowDir & "\tmp.mp3", RowDir & "\M.mp3")
            SeekT = " -ss 00:00:00 -t " & CutT & " "
            CmdAu1 = ""
            CmdAu2 = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                ' These trims run alongside the join started above, and the next wait loop
                ' covers both. Start or end mode keeps the audio from CutT on, as tmp2.mp3 or
                ' tmp.mp3, the names the audio list takes for that mode. Middle mode
                ' cuts it into a head (tmp.mp3) and a tail (tmp2.mp3) that match the video
                ' parts.
                CmdAu1 = "CutMedia -ss " & CutT & ".000 -i " & 通用.ShortPath(RowDir) & "\M.mp3 -y " & 通用.ShortPath(RowDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(CmdAu1, AppWinStyle.Hide)
            Else
                ' Middle-mode trims only run for the parts that exist, so the audio pieces match
                ' the video list.
                If LPart1 <> "" Then
                    CmdAu1 = "CutMedia " & SeekT & " -i " & 通用.ShortPath(RowDir) & "\M.mp3 -y " & 通用.ShortPath(RowDir) & "tmp.mp3"
                End If
                If LPart2 <> "" Then
                    CmdAu2 = "CutMedia -ss " & CutT & ".000 -i " & 通用.ShortPath(RowDir) & "\M.mp3 -y " & 通用.ShortPath(RowDir) & "tmp2.mp3"
                End If
                If LPart1 <> "" Then
                    Shell(CmdAu1, AppWinStyle.Hide)
                End If
                If LPart2 <> "" Then
                    Shell(CmdAu2, AppWinStyle.Hide)
                End If
            End If
        End If
        ' Clearing LastSize makes the first pass count as a change, which restarts the 30-second
        ' stall timer for this phase.
        LastSize = ""
        ' This wait covers every running CutMedia.exe, including the audio trims, but the shown
        ' size is taken from the joined output only.
        Do Until Not 通用.CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            M = 0
            On Error Resume Next
            M = M + FileLen(OutPt)
            M = M / 1024
            M = M / 1024
            M = Math.Round(M, 2) & "Mb"
            DG.Rows(Idx).Cells(4).Value = "视频合并中" & M
            If LastSize <> M Then
                LastSize = M
                LastChange = Now
            ElseIf Math.Abs(DateDiff(DateInterval.Second, LastChange, Now)) > 30 Then
                Exit Do
            End If
        Loop
        On Error Resume Next
        Kill(LogoTmp)
        On Error Resume Next
        ' A part that was never made gets the value 10, so only a part file that exists with zero
        ' bytes marks the row as failed.
        Len1 = FileLen(RowDir & "\1." & PartExt)
        If Dir(RowDir & "\1." & PartExt) = "" Then
            Len1 = 10
        End If
        On Error Resume Next
        Len2 = FileLen(RowDir & "\2." & PartExt)
        If Dir(RowDir & "\2." & PartExt) = "" Then
            Len2 = 10
        End If
        On Error Resume Next
        LenTmp = FileLen(RowDir & "\tmp." & PartExt)
        ' On failure, NoOut is set and none of the audio, rename or length steps below are run.
        If Len1 = 0 Or Len2 = 0 Or LenTmp = 0 Then
            FailNum = FailNum + 1
            DG.Rows(Idx).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            ' The audio list follows the video order: both ends gives tmp1, tmp, tmp2. In the
            ' other modes, tmp.mp3 is included only when a head command exists and the file holds
            ' more than 5 bytes, then tmp1, then tmp2 when a tail exists.
            If ChSec.Checked Then
                ListBody = "#以下为待合并的音频列表" & vbCrLf
                If ChBE.Checked Then
                    ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "tmp1.mp3'" & vbCrLf
                    ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "tmp.mp3'" & vbCrLf
                    ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "tmp2.mp3'" & vbCrLf
                Else
                    M = Len(LPart1)
                    If M > 10 Then
                        If FileLen(RowDir & "\tmp.mp3") > 5 Then
                            ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "tmp.mp3'" & vbCrLf
                        End If
                    End If
                    If FileLen(RowDir & "\tmp1.mp3") > 5 Then
                        ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "tmp1.mp3'" & vbCrLf
                    End If
                    M = Len(LPart2)
                    If M > 10 Then
                        If FileLen(RowDir & "\tmp2.mp3") > 5 Then
                            ListBody = ListBody & "file '" & 通用.ShortPath(RowDir) & "tmp2.mp3'" & vbCrLf
                        End If
                    End If
                End If
                通用.WriteToFile(递归读取文件.TmpDir & "\list2" & Idx & ".txt", ListBody, "GB2312")
                ' KeepOut carries the joined output path across the audio join, and OutPt is
                ' restored from it afterwards.
                KeepOut = OutPt
                ' Windows file names ignore case, so m.mp3 is the same file as M.mp3 and this join
                ' overwrites the copy used for the trims.
                Cmd1 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & Idx & ".txt -y -q:a 0 " & 通用.ShortPath(RowDir) & "m.mp3"
                Shell(Cmd1, AppWinStyle.Hide)
                LastSize = ""
                Do Until Not 通用.CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    M = 0
                    On Error Resume Next
                    M = M + FileLen(RowDir & "m.mp3")
                    M = M / 1024
                    M = M / 1024
                    M = Math.Round(M, 2) & "Mb"
                    DG.Rows(Idx).Cells(4).Value = "音频校验中" & M
                    If LastSize <> M Then
                        LastSize = M
                        LastChange = Now
                    ElseIf Math.Abs(DateDiff(DateInterval.Second, LastChange, Now)) > 30 Then
                        Exit Do
                    End If
                Loop
                OutPt = KeepOut
                OutPt0 = OutPt
                通用.Pos = InStrRev(OutPt0, "\")
                ' Audio and video are remuxed into a "T"-prefixed copy beside the output, e.g.
                ' "clip.mp4" becomes "Tclip.mp4", which then replaces the output if it was made.
                TName = "T" & Mid(OutPt0, 通用.Pos + 1)
                Cmd1 = "CutMedia.exe -i " & 通用.ShortPath(RowDir) & "m.mp3 -i " & 通用.ShortPath(Strings.Left(OutPt0, 通用.Pos)) & Mid(OutPt0, 通用.Pos + 1) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & 通用.ShortPath(Strings.Left(OutPt0, 通用.Pos)) & TName
                Shell(Cmd1, AppWinStyle.Hide)
                LastSize = ""
                Do Until Not 通用.CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    TOut = Strings.Left(OutPt0, 通用.Pos) & TName
                    M = 0
                    On Error Resume Next
                    M = M + FileLen(TOut)
                    M = M / 1024
                    M = M / 1024
                    M = Math.Round(M, 2) & "Mb"
                    DG.Rows(Idx).Cells(4).Value = "视频校验中" & M
                    If LastSize <> M Then
                        LastSize = M
                        LastChange = Now
                    ElseIf Math.Abs(DateDiff(DateInterval.Second, LastChange, Now)) > 30 Then
                        Exit Do
                    End If
                Loop
                On Error Resume Next
                ' The joined output is deleted only when the remuxed copy exists. If the remux
                ' failed, FileCopy and Kill error out silently and the joined output stays.
                If Dir(Strings.Left(OutPt0, 通用.Pos) & TName) <> "" Then Kill(OutPt0)
                On Error Resume Next
                FileCopy(Strings.Left(OutPt0, 通用.Pos) & TName, OutPt)
                On Error Resume Next
                Kill(Strings.Left(OutPt0, 通用.Pos) & TName)
            End If
            EndPath = ""
            If ChBE.Checked Then
                EndPath = AdEClip
            End If
66:
            ' The output's duration is fetched with the same Cmd7 handshake used for the source.
            SaveSetting(通用.AppTitle, "Default", "Cmd7", "V" & OutPt)
            通用.Pos = InStrRev(OutPt, "\")
            ' On failure the source file is copied into the output folder, under its own
            ' extension.
            BackFile = PubOut & MirrorDir & FName & SrcExt
            Shell(通用.AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                通用.Pos = GetSetting(通用.AppTitle, "Default", "Cmd7", "")
            Loop While InStr(通用.Pos, "V") <> 0
            SaveSetting(通用.AppTitle, "Default", "Cmd7", "")
            ' A reply such as "00:05:42.30" parses as 0*3600 + 5*60 + 42.3 = 342.3 seconds, since
            ' Val reads the leading number at positions 1, 4 and 7.
            OutSec = Val(通用.Pos) * 3600 + Val(Mid(通用.Pos, 4)) * 60 + Val(Mid(通用.Pos, 7))
            M = DG.Rows(Idx).Cells(3).Value
            SrcSec = Val(M) * 3600 + Val(Mid(M, 4)) * 60 + Val(Mid(M, 7))
            ' Field 0 of each clip entry gives its duration. The end clip counts only in both-ends
            ' mode.
            M = AdArr(AdIdx)
            M = Split(M, "|")
            M = M(0)
            AdSec = Val(M) * 3600 + Val(Mid(M, 4)) * 60 + Val(Mid(M, 7))
            M = 0
            M = AdEArr(AdEIdx)
            M = Split(M, "|")
            M = M(0)
            AdESec = Val(M) * 3600 + Val(Mid(M, 4)) * 60 + Val(Mid(M, 7))
            If Not ChBE.Checked Then
                AdESec = 0
            End If
            ' For example, a 312-second source plus a 15-second clip expects 327 seconds. An
            ' output of 326.5 with Fail.Value 2 is off by 0.5 and passes. With 通用.OmitPlay set, no
            ' row fails here.
            If Math.Abs(OutSec - SrcSec - AdSec - AdESec) >= Fail.Value And Not 通用.OmitPlay Then
                IsFailS = True
            Else
                IsFailS = False
            End If
            ' The failed output is deleted and the source file is copied to BackFile. The 失败集
            ' folder is only created here.
            If IsFailS Then
                FailNum = FailNum + 1
                DG.Rows(Idx).Cells(4).Value = "失败"
                If 通用.PathFileExists(PubOut & "失败集") = 0 Then
                    通用.MakeSureDirectoryPathExists(PubOut & "失败集\")
                End If
                On Error Resume Next
                Kill(OutPt)
                On Error Resume Next
                FileCopy(SrcPath1, BackFile)
            Else
                DG.Rows(Idx).Cells(4).Value = "Ok"
            End If
            ' This moves a logo output from the row folder to its final name under PubOut &
            ' MirrorDir. After a failure, OutPt is already gone and the rename errors silently.
            If ChLogo.Checked Or ChKeep.Checked Then
                On Error Resume Next
                Rename(OutPt, PubOut & MirrorDir & FName & "." & JoinExt)
            End If
        End If
        Application.DoEvents()
        Working = False
        On Error Resume Next
        ' Stray "temp" files are removed from both the row folder and the source folder, and
        ' missing ones are skipped. The part and mp3 files stay in the row folder.
        Kill(RowDir & "\temp" & SrcExt)
        On Error Resume Next
        Kill(DG.Rows(Idx).Cells(2).Value & "\temp" & SrcExt)
        On Error Resume Next
        Kill(RowDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(Idx).Cells(2).Value & "\temp.avi")
        Done = 1
        Application.DoEvents()
        ' Setting slot 7 back to True and 通用.MyNext marks this row as finished.
        RunCutOver(7) = True
        通用.MyNext = True
    End Sub
End Class
