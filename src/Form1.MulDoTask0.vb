Imports MediaJoin.通用

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Processes one grid row. It cuts the source at the cut point, encodes the inserted and
    ''' end clips to match, and joins everything with CutMedia. It can also overlay a logo and
    ''' rebuild the audio, then checks the output duration and writes the result to cell 4.
    ''' </summary>
    Private Sub MulDoTask0(ByVal Info As Object)
        Dim CmdEnd As String
        Dim NewLogoH, NewLogoW, TmpAll As Long
        Dim LastSt, LastStTT As String
        Dim LogoX, LogoY As Long
        Dim TmpStr, TmpLen
        Dim FailText As String
        Dim Conv$
        Dim PF3, CmdMid, CmdCut, CmdTmp, TmpS, TmpL, StrSHead, StrSEnd, HeadInfo, EBase As String
        Dim StartPos, CMDI, ActivePos
        Dim StrExt, tmp, StrSizes As String
        Dim NeedBak As Boolean
        Dim SArr() As String
        Dim i As Long
        Dim StrQ, StrMod As String
        Dim Pa, NowA As String
        Dim maxLen
        Dim TmpStr2 As String
        Dim TmpName
        Dim AutoDir As String
        Dim TmpTmp1 As String = ""
        Dim AdEMid As String = ""
        Dim AdMMid As String = ""
        Dim RunLeft As Boolean
        Dim RunEnd As Boolean
        Dim StrW, StrH As String
        Dim sStr As String = ""
        Dim CLN As String = ""
        Dim CurVStr As String = ""
        Dim ChkState As Boolean = False
        Dim InFiles
        Dim TmpL2, TmpR, TmpTmp, Pfa, ForcePath As String
        Dim LastEnd, LastEndT As Long
        Dim LastStart, LastStartT
        Dim Maybe As Boolean
        Dim LAU, SRT, LD1
        Dim TmpScale As Double
        Dim TargetStr
        Dim StrPath$
        Dim RunMidCutOver As Boolean
        Dim CLT As Date = Now
        Dim LastVStr As String = ""
        Dim ConvStr$ = "mp4"
        Dim RunCutV As Boolean = True
        Dim TmpInt As Long = DoI
        Dim DelLogo As Boolean = ChKeep.Checked
        Dim TmpBak As String = ""
        Dim LineNo As Long = 0
        Dim AdIndex As Long = 0
        Dim AdEIndex As Long = 0
        Dim StrBegin
        Dim WorkDir, TmpVS, TmpVE As String
        Dim BForCe, MMid, EEnd, TmpVar As Double
        Dim TmpStrS As String = ""
        Dim TmpStrE As String = ""
        Dim TmpStrM As String = ""

        ' Info holds six "*"-separated fields: row, inserted clip index, inserted clip path,
        ' end clip index, end clip path, and cut point as hh:mm:ss. Fewer than six raises an
        ' error here.
        SArr = Split(Info, "*")

        LineNo = Val(SArr(0))
        AdIndex = Val(SArr(1))
        TmpStrS = SArr(2)
        AdEIndex = Val(SArr(3))
        TmpStrE = SArr(4)
        TmpStrM = SArr(5)
        '加片头、片尾、广告
        RunCutOver(0) = False
        i = LineNo

        StrW = NewWW
        StrH = NewHH
        ' maxLen is appended straight after the file name, and Conv$ below drops one more
        ' character from it, so it is expected to begin with the dot of the extension.
        maxLen = Mid$(DG.Rows.Item(i).Cells(1).Value, 2)
        InFiles = DG.Rows.Item(i).Cells(0).Value
        TargetStr = DG.Rows.Item(i).Cells(2).Value & InFiles & maxLen
        If ChConv.Checked Then
            Conv$ = CmbOutConvTypeText
        Else
            Conv$ = LCase$(Mid$(maxLen, 2))
        End If

        StrPath = TargetStr
        Maybe = False
        '以下根据后缀猜测是否是媒体文件
        If InStr(".rmvb .rm", LCase(maxLen)) <> 0 Then
            Maybe = True
        End If

        ' Cells(3) holds the duration with a fraction, as "00:12:30.40", and the part before
        ' the last dot is read as a time. A value without a dot makes Left fail here, before
        ' errors are skipped.
        Pos = InStrRev(DG.Rows.Item(i).Cells(3).Value, ".")

        StartPos = Strings.Left(DG.Rows.Item(i).Cells(3).Value, Pos - 1)

        ActivePos = StartPos
        StartPos = CDate(StartPos)

        ' Seconds between the cut point and the end of the source: cut point "00:10:00" and
        ' duration "00:12:30" give 150. Zero or less means the cut point is at or past the
        ' end.
        StartPos = DateDiff("s", CDate(TmpStrM), StartPos)
        '********************************
        If StartPos <= 0 And TS1.Text >= ActivePos And OmitPlay = False Then
            DG.Rows.Item(i).Cells(4).Value = "起点异常，失败"
            RunCutOver(0) = True
            Exit Sub
        End If

        ' Handshake through the registry. Cmd0 holds "V" plus the path, GetMediaTime.exe is
        ' started, and the loop polls with no time limit until the value no longer contains
        ' "V"; what remains is the duration text. Cmd0 is cleared afterwards so the next
        ' handshake starts from empty.
        If OmitPlay Then
            SaveSetting(AppTitle, "Default", "Cmd0", "V" & TargetStr)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd0", "")
            Loop Until InStr(Pos, "V") = 0
            SaveSetting(AppTitle, "Default", "Cmd0", "")
            DG.Rows.Item(i).Cells(3).Value = Pos
        End If

        StrBegin = "00:00:00"

        StrMod = " -ss " & StrBegin & " -t " & TmpStrM & " "
        ' From here to the end of the procedure any runtime error skips to the next statement.
        ' A failed path split, file length or copy leaves the variable at its earlier value
        ' instead of stopping the row. The later On Error lines do not change this.
        On Error Resume Next
        Pos = InStrRev(TmpStrS, "\")
        ' The file part keeps its leading backslash and the folder loses it. "D:\ads\a.mp4"
        ' gives "D:\ads" and "\a.mp4", which join back into the same path.
        StrSHead = Mid$(TmpStrS, Pos)
        HeadInfo = Strings.Left(TmpStrS, Pos - 1)
        Pos = InStrRev(TmpStrE, "\")
        On Error Resume Next
        StrSEnd = Mid$(TmpStrE, Pos)
        On Error Resume Next
        EBase = Strings.Left(TmpStrE, Pos - 1)
        StrExt = InStrRev(TargetStr, ".")
        StrExt = LCase$(Mid$(TargetStr, StrExt + 1))
        tmp = InStrRev(TmpStrS, ".")
        tmp = LCase$(Mid$(TmpStrS, tmp + 1))
        StrSizes = InStrRev(TmpStrE, ".")
        StrSizes = LCase$(Mid$(TmpStrE, StrSizes + 1))

        Application.DoEvents()
55:
        ' One work folder per row on the drive root of StrDir, as "D:\Thrs\3\", so the fixed
        ' names 1., 2. and tmp. of different rows do not collide.
        If PathFileExists(Strings.Left(StrDir, 3) & "Thrs\" & i) = 0 Then
            MakeSureDirectoryPathExists(Strings.Left(StrDir, 3) & "Thrs\" & i & "\")
        End If
        WorkDir = Strings.Left(StrDir, 3) & "Thrs\" & i & "\"
        StrQ = " -q:v " & TQ.Value & " "
        If ChSize.Checked Then
            ' The cut point gets ".000" appended, so TmpStrM must be whole seconds in
            ' hh:mm:ss.
            CmdMid = "CutMedia -ss 00:00:00.000 -t " & TmpStrM & " -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & InFiles & maxLen & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "1." & Conv$
            CmdCut = "CutMedia -ss " & TmpStrM & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & InFiles & maxLen & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "2." & Conv$
        Else
            CmdMid = "CutMedia -ss 00:00:00.000 -t " & TmpStrM & " -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & InFiles & maxLen & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " " & ShortPath(WorkDir) & "1." & Conv$
            CmdCut = "CutMedia -ss " & TmpStrM & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & InFiles & maxLen & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " " & ShortPath(WorkDir) & "2." & Conv$
        End If

        ' Which parts exist depends on the options. ChBE puts the source from the cut point in
        ' 1. and the end clip in 2. ChE keeps only the part from the cut point, in 1. ChB
        ' keeps only that part, in 2. Otherwise the source is split into 1. before and 2.
        ' after the cut point, and either half is dropped when TMid.Tag is 0 or the cut point
        ' is not before the end.
        If ChBE.Checked Then
            CmdMid = ""
            If ChSize.Checked Then
                CmdCut = "CutMedia -ss " & TmpStrM & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & InFiles & maxLen & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "1." & Conv$
            Else
                CmdCut = "CutMedia -ss " & TmpStrM & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & InFiles & maxLen & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " " & ShortPath(WorkDir) & "1." & Conv$
            End If
        Else
            If ChE.Checked Then
                CmdMid = "CutMedia -ss " & TmpStrM & ".000 -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & InFiles & maxLen & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & IIf(ChSize.Checked, " -s " & StrW & ":" & StrH, "") & " " & ShortPath(WorkDir) & "1." & Conv$
                CmdCut = ""
            Else
                If ChB.Checked Then
                    CmdMid = ""
                Else
                    If TMid.Tag = 0 Then CmdMid = ""
                    TmpStr = DG.Rows.Item(i).Cells(3).Value
                    ' String comparison; it orders correctly only while both values use the
                    ' same zero-padded hh:mm:ss layout.
                    If TmpStrM >= TmpStr Then CmdCut = ""
                End If
            End If
        End If

        Pos = InStrRev(TmpStrS, "\")
        TmpVS = Strings.Left(TmpStrS, Pos)
        TmpVE = Mid$(TmpStrS, Pos + 1)

        LastStartT = DG.Rows(i).Cells(6).Value
        LastStart = DG.Rows(i).Cells(7).Value

        TmpStr = AdArr(AdIndex)

        ' An empty entry for this index fails the row without running any encode.
        If TmpStr = "" Then
            DG.Rows.Item(i).Cells(4).Value = "失败，广告视频异常"
            GoTo LineRight
        Else
            TmpStr = Split(TmpStr, "|")
        End If

        If ChSize.Checked Then
            LastStartT = StrW
            LastStart = StrH
        End If

        If (LastStartT <> LastStTT) Or (LastStart <> LastSt) Then
            LastStTT = LastStartT
            LastSt = LastStart
            RunLeft = True
        Else
            RunLeft = False
        End If

        ' This test decides RunLeft. The inserted clip is re-encoded to tmp. when its stored
        ' width or height differs from the target, or its extension differs from the output
        ' container. In an AdArr entry, field 0 is the duration and fields 1 and 2 are width
        ' and height.
        If (LastStartT <> TmpStr(1)) Or (LastStart <> TmpStr(2)) Or (tmp <> Conv$.ToLower()) Then
            RunLeft = True
        Else
            RunLeft = False
        End If

        If ChSize.Checked Then
            CmdTmp = "CutMedia -ss 00:00:00.000 -i " & ControlChars.Quote & ShortPath(TmpVS) & TmpVE & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "tmp." & Conv$
        Else
            ' Without resizing, the inserted clip is scaled to the main video's own width and
            ' height from cells 6 and 7, so the joined parts share one frame size.
            CmdTmp = "CutMedia -ss 00:00:00.000 -i " & ControlChars.Quote & ShortPath(TmpVS) & TmpVE & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " -s " & LastStartT & ":" & LastStart & " " & ShortPath(WorkDir) & "tmp." & Conv$
        End If

        If ChBE.Checked Then
            Pos = InStrRev(TmpStrE, "\")
            TmpVS = Strings.Left(TmpStrE, Pos)
            TmpVE = Mid$(TmpStrE, Pos + 1)

            LastStartT = DG.Rows(i).Cells(6).Value
            LastStart = DG.Rows(i).Cells(7).Value

            TmpStr = AdEArr(AdEIndex)
            If TmpStr = "" Then
                DG.Rows.Item(i).Cells(4).Value = "失败，广告视频异常"
                GoTo LineRight
            Else
                TmpStr = Split(TmpStr, "|")
            End If

            If ChSize.Checked Then
                LastStartT = StrW
                LastStart = StrH
            End If

            If (LastStartT <> LastStTT) Or (LastStart <> LastSt) Then
                LastStTT = LastStartT
                LastSt = LastStart
                RunEnd = True
            Else
                RunEnd = False
            End If

            If (LastStartT <> TmpStr(1)) Or (LastStart <> TmpStr(2)) Or (ChBE.Checked And ((StrSizes <> Conv$.ToLower()) And (StrSizes <> ""))) Then
                RunEnd = True
            Else
                RunEnd = False
            End If

            If ChSize.Checked Then
                CmdEnd = "CutMedia -ss 00:00:00.000 -i " & ControlChars.Quote & ShortPath(TmpVS) & TmpVE & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " -s " & StrW & ":" & StrH & " " & ShortPath(WorkDir) & "2." & Conv$
            Else
                CmdEnd = "CutMedia -ss 00:00:00.000 -i " & ControlChars.Quote & ShortPath(TmpVS) & TmpVE & ControlChars.Quote & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & StrQ & " -s " & LastStartT & ":" & LastStart & " " & ShortPath(WorkDir) & "2." & Conv$
            End If
        End If

        TmpL2 = WorkDir & "1." & Conv$
        TmpR = WorkDir & "2." & Conv$
        TmpTmp = WorkDir & "tmp." & Conv$
        Pfa = TmpL2
        PF3 = CmdMid
        ' Double spaces are collapsed, and a format named "mpg" is passed as "mpeg".
        PF3 = Replace(PF3, "  ", " ")
        PF3 = Replace(PF3, " -f mpg ", " -f mpeg ")
        If PF3 <> "" Then
            Shell(PF3, AppWinStyle.Hide)
        End If
        PF3 = CmdCut
        PF3 = Replace(PF3, "  ", " ")
        PF3 = Replace(PF3, " -f mpg ", " -f mpeg ")

        If PF3 <> "" Then
            Shell(PF3, AppWinStyle.Hide)
        End If

        TmpS = "CutMedia -i " & ControlChars.Quote & ShortPath(DG.Rows.Item(i).Cells(2).Value) & InFiles & maxLen & ControlChars.Quote & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(WorkDir) & "tmp.mp3"
        Shell(TmpS, AppWinStyle.Hide)

        TmpS = "CutMedia -i " & ControlChars.Quote & ShortPath(HeadInfo) & StrSHead & ControlChars.Quote & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(WorkDir) & "tmp1.mp3"
        Shell(TmpS, AppWinStyle.Hide)

        If ChBE.Checked Then
            TmpS = "CutMedia -i " & ControlChars.Quote & ShortPath(EBase) & StrSEnd & ControlChars.Quote & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(WorkDir) & "tmp2.mp3"
            Shell(TmpS, AppWinStyle.Hide)
            PF3 = CmdEnd
            PF3 = Replace(PF3, "  ", " ")
            PF3 = Replace(PF3, " -f mpg ", " -f mpeg ")
            Shell(CmdEnd, AppWinStyle.Hide)
        End If

        If RunLeft = True Then
            PF3 = CmdTmp
            Pfa = TmpTmp
            PF3 = Replace(PF3, "  ", " ")
            PF3 = Replace(PF3, " -f mpg ", " -f mpeg ")
            Shell(PF3, AppWinStyle.Hide)
        Else
            FileCopy(TmpStrS, WorkDir & "tmp." & Conv$)
        End If

        ' Shell returns at once, so the encodes above run side by side. This loop waits while
        ' CheckApplicationIsRunMe reports CutMedia.exe, and gives up once the summed size has
        ' stayed the same for more than 30 seconds. Sizes show in MB to two places: 3,670,016
        ' bytes reads "3.5Mb". A missing file adds nothing because its FileLen error skips the
        ' addition.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            TmpTmp = WorkDir & "1." & Conv$

            TmpLen = 0
            On Error Resume Next
            TmpLen = FileLen(TmpTmp)

            TmpTmp = WorkDir & "2." & Conv$

            On Error Resume Next
            TmpLen = TmpLen + FileLen(TmpTmp)

            TmpTmp = WorkDir & "tmp." & Conv$

            On Error Resume Next
            TmpLen = TmpLen + FileLen(TmpTmp)

            ' WorkDir already ends in a backslash; Windows accepts the doubled separator.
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
            If LastVStr <> TmpLen Then
                LastVStr = TmpLen
                CLT = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, CLT, Now)) > 30 Then Exit Do
            End If
        Loop

        Application.DoEvents()
        RunMidCutOver = True

        ' The order of the file lines is the order of the joined video. With ChBE it is
        ' inserted clip, main part, end clip. Otherwise it is leading part, inserted clip,
        ' trailing part, leaving out any part whose command was cleared.
        TmpL = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked Then
            TmpL = TmpL & "file '" & ShortPath(WorkDir) & "tmp." & Conv$ & "'" & vbNewLine
            TmpL = TmpL & "file '" & ShortPath(WorkDir) & "1." & Conv$ & "'" & vbNewLine
            TmpL = TmpL & "file '" & ShortPath(WorkDir) & "2." & Conv$ & "'" & vbNewLine
        Else
            If CmdMid <> "" Then
                TmpL = TmpL & "file '" & ShortPath(WorkDir) & "1." & Conv$ & "'" & vbNewLine
            End If
            TmpL = TmpL & "file '" & ShortPath(WorkDir) & "tmp." & Conv$ & "'" & vbNewLine
            If CmdCut <> "" Then
                TmpL = TmpL & "file '" & ShortPath(WorkDir) & "2." & Conv$ & "'" & vbNewLine
            End If
        End If

        WriteToFile(递归读取文件.TmpDir & "\list" & i & ".txt", TmpL, "GB2312")

        If DelLogo Then
            ' Dropping the first two characters removes the drive letter and colon, so
            ' "D:\in\a\" is mirrored as PubOut & "\in\a\". Without ChKeep, TmpBak stays empty
            ' and the output lands directly in PubOut.
            TmpBak = Mid$(DG.Rows.Item(LineNo).Cells(2).Value, 3)
            If PathFileExists(PubOut & TmpBak) = 0 Then
                MakeSureDirectoryPathExists(PubOut & TmpBak & "\")
            End If
        End If

        ' On a name clash the time is appended without padding, so 9:05:07 adds "957". ConvStr
        ' fixes the final extension at mp4 whatever Conv$ is.
        If Dir$(PubOut & TmpBak & InFiles & "." & ConvStr) <> "" Then
            TmpStr2 = Now.Hour & Now.Minute & Now.Second
            InFiles = InFiles & "_重名" & TmpStr2
        End If
        TmpStr2 = ""
        If ChLogo.Checked Then
            If ChSize.Checked Then
                LastEndT = StrW
                LastEnd = StrH
            Else
                LastEndT = LastStartT
                LastEnd = LastStart
            End If
            TmpScale = 1
            ' The logo is scaled to 30% of the frame width when it is at least as wide or tall
            ' as the frame, or covers more than 30% of its area. For a 1280x720 frame and an
            ' 800x400 logo, 320000 > 276480, so the scale is 1280 * 0.3 / 800 = 0.48.
            If LogoW >= LastEndT Or LogoH >= LastEnd Or (LogoW * LogoH > LastEndT * LastEnd * 0.3) Then
                TmpScale = LastEndT * 0.3 / LogoW
            End If
            TmpTmp1 = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & i & "\", NewLogoW, NewLogoH, sStr, TmpScale)

            ' 0 is bottom right, 1 top right, 2 top left, 3 bottom left, 4 top centre, 5
            ' bottom centre; any other value leaves the logo at 0,0. The centred X is rounded
            ' when stored into Long: (1281 - 200) / 2 = 540.5 becomes 540.
            Select Case PosLogo
                Case 0
                    LogoX = LastEndT - NewLogoW
                    LogoY = LastEnd - NewLogoH
                Case 1
                    LogoX = LastEndT - NewLogoW
                    LogoY = 0
                Case 2
                    LogoX = 0
                    LogoY = 0
                Case 3
                    LogoX = 0
                    LogoY = LastEnd - NewLogoH
                Case 4
                    LogoX = (LastEndT - NewLogoW) / 2
                    LogoY = 0
                Case 5
                    LogoX = (LastEndT - NewLogoW) / 2
                    LogoY = LastEnd - NewLogoH
            End Select

            TmpStr2 = " -i " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & i & "\") & TmpTmp1 & " -filter_complex " & ControlChars.Quote & "overlay=" & LogoX & ":" & LogoY & ":1" & ControlChars.Quote & " -b 350K"
            If TmpTmp1 = "" Then TmpStr2 = ""
        End If

        If ChLogo.Checked Then
            TmpS = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & i & ".txt " & TmpStr2 & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ControlChars.Quote & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & i & "\") & InFiles & "." & ConvStr & ControlChars.Quote
            Pfa = Strings.Left(StrDir, 3) & "Thrs\" & i & "\" & InFiles & "." & ConvStr
            AutoDir = Strings.Left(StrDir, 3) & "Thrs\" & i & "\"
        Else
            TmpS = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list" & i & ".txt " & TmpStr2 & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ControlChars.Quote & ShortPath(PubOut & TmpBak) & InFiles & "." & ConvStr & ControlChars.Quote
            Pfa = PubOut & TmpBak & InFiles & "." & ConvStr
            AutoDir = PubOut & TmpBak
        End If
        TmpS = Replace(TmpS, "  ", " ")
        TmpS = Replace(TmpS, " -f mpg ", " -f mpeg ")
        Shell(TmpS, AppWinStyle.Hide)

        If ChBE.Checked = False Then
            On Error Resume Next
            ' tmp.mp3 is copied to M.mp3 first, because the cuts below write back to tmp.mp3,
            ' which would otherwise be their own input.
            FileCopy(WorkDir & "\tmp.mp3", WorkDir & "\M.mp3")
            StrMod = " -ss 00:00:00 -t " & TmpStrM & " "
            Pa = ""
            NowA = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                Pa = "CutMedia -ss " & TmpStrM & ".000 -i " & ShortPath(WorkDir) & "\M.mp3 -y " & ShortPath(WorkDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(Pa, AppWinStyle.Hide)
            Else
                If CmdMid <> "" Then Pa = "CutMedia " & StrMod & " -i " & ShortPath(WorkDir) & "\M.mp3 -y " & ShortPath(WorkDir) & "tmp.mp3"
                If CmdCut <> "" Then NowA = "CutMedia -ss " & TmpStrM & ".000 -i " & ShortPath(WorkDir) & "\M.mp3 -y " & ShortPath(WorkDir) & "tmp2.mp3"
                If CmdMid <> "" Then Shell(Pa, AppWinStyle.Hide)
                If CmdCut <> "" Then Shell(NowA, AppWinStyle.Hide)
            End If
        End If

        LastVStr = ""

        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            TmpLen = 0
            On Error Resume Next
            TmpLen = TmpLen + FileLen(Pfa)
            TmpLen = TmpLen / 1024
            TmpLen = TmpLen / 1024
            TmpLen = Math.Round(TmpLen, 2) & "Mb"
            DG.Rows.Item(i).Cells(4).Value = "视频合并中" & TmpLen
            If LastVStr <> TmpLen Then
                LastVStr = TmpLen
                CLT = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, CLT, Now)) > 30 Then Exit Do
            End If
        Loop

        On Error Resume Next
        Kill(sStr)
        On Error Resume Next
        ' A part that was never produced counts as 10 bytes, so only a zero-byte 1. or 2. file
        ' fails the row. A missing tmp file leaves LD1 unset, which compares equal to 0 and
        ' also fails the row.
        LAU = FileLen(WorkDir & "\1." & Conv$)
        If Dir$(WorkDir & "\1." & Conv$) = "" Then LAU = 10

        On Error Resume Next
        SRT = FileLen(WorkDir & "\2." & Conv$)
        If Dir$(WorkDir & "\2." & Conv$) = "" Then SRT = 10

        On Error Resume Next
        LD1 = FileLen(WorkDir & "\tmp." & Conv$)
        If LAU = 0 Or SRT = 0 Or LD1 = 0 Then
            TmpAll = TmpAll + 1
            DG.Rows.Item(i).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
            GoTo LineRight
        End If

        ' Rebuilds the sound track. The mp3 parts are joined into m.mp3 in the same order as
        ' the video parts, then muxed with the joined video into a "T" copy that replaces the
        ' original name.
        If ChSec.Checked = True Then
            TmpL = "#以下为待合并的音频列表" & vbNewLine
            If ChBE.Checked Then
                TmpL = TmpL & "file '" & ShortPath(WorkDir) & "tmp1.mp3'" & vbNewLine
                TmpL = TmpL & "file '" & ShortPath(WorkDir) & "tmp.mp3'" & vbNewLine
                TmpL = TmpL & "file '" & ShortPath(WorkDir) & "tmp2.mp3'" & vbNewLine
            Else
                TmpStr = Len(CmdMid)
                If TmpStr > 10 Then
                    ' Parts of 5 bytes or less are left out of the audio list. A length above
                    ' 10 stands for "this command was built".
                    If FileLen(WorkDir & "\tmp.mp3") > 5 Then TmpL = TmpL & "file '" & ShortPath(WorkDir) & "tmp.mp3'" & vbNewLine
                End If
                If FileLen(WorkDir & "\tmp1.mp3") > 5 Then TmpL = TmpL & "file '" & ShortPath(WorkDir) & "tmp1.mp3'" & vbNewLine
                TmpStr = Len(CmdCut)
                If TmpStr > 10 Then
                    If FileLen(WorkDir & "\tmp2.mp3") > 5 Then TmpL = TmpL & "file '" & ShortPath(WorkDir) & "tmp2.mp3'" & vbNewLine
                End If
            End If
            ' The list goes to the list folder TmpDir and is named by row, so row 3 writes
            ' "list23.txt".
            WriteToFile(递归读取文件.TmpDir & "\list2" & i & ".txt", TmpL, "GB2312")
            TmpStr = Pfa
            TmpS = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & i & ".txt -y -q:a 0 " & ShortPath(WorkDir) & "m.mp3"
            Shell(TmpS, AppWinStyle.Hide)
            LastVStr = ""
            Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                Application.DoEvents()
                TmpLen = 0
                On Error Resume Next
                TmpLen = TmpLen + FileLen(WorkDir & "m.mp3")
                TmpLen = TmpLen / 1024
                TmpLen = TmpLen / 1024
                TmpLen = Math.Round(TmpLen, 2) & "Mb"
                DG.Rows.Item(i).Cells(4).Value = "音频校验中" & TmpLen
                If LastVStr <> TmpLen Then
                    LastVStr = TmpLen
                    CLT = Now
                Else
                    If Math.Abs(DateDiff(DateInterval.Second, CLT, Now)) > 30 Then Exit Do
                End If
            Loop
            Pfa = TmpStr
            TmpTmp = Pfa
            Pos = InStrRev(TmpTmp, "\")
            TmpName = "T" & Mid$(TmpTmp, Pos + 1)
            TmpS = "CutMedia.exe -i " & ShortPath(WorkDir) & "m.mp3 -i " & ControlChars.Quote & ShortPath(Strings.Left(TmpTmp, Pos)) & Mid$(TmpTmp, Pos + 1) & ControlChars.Quote & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & ControlChars.Quote & ShortPath(Strings.Left(TmpTmp, Pos)) & TmpName & ControlChars.Quote
            Shell(TmpS, AppWinStyle.Hide)
            LastVStr = ""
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
                If LastVStr <> TmpLen Then
                    LastVStr = TmpLen
                    CLT = Now
                Else
                    If Math.Abs(DateDiff(DateInterval.Second, CLT, Now)) > 30 Then Exit Do
                End If
            Loop
            On Error Resume Next
            If Dir(Strings.Left(TmpTmp, Pos) & TmpName) <> "" Then Kill(TmpTmp)
            On Error Resume Next
            FileCopy(Strings.Left(TmpTmp, Pos) & TmpName, Pfa)
            On Error Resume Next
            Kill(Strings.Left(TmpTmp, Pos) & TmpName)
        End If

        FailText = ""
        If ChBE.Checked Then FailText = TmpStrE
66:
        ' Same registry handshake as above, this time to read the length of the joined output.
        SaveSetting(AppTitle, "Default", "Cmd0", "V" & Pfa)
        Pos = InStrRev(Pfa, "\")
        ForcePath = PubOut & TmpBak & InFiles & maxLen

        Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
        Do
            Application.DoEvents()
            Pos = GetSetting(AppTitle, "Default", "Cmd0", "")
        Loop Until InStr(Pos, "V") = 0
        SaveSetting(AppTitle, "Default", "Cmd0", "")

        ' Parses "hh:mm:ss" by fixed offsets, and Val stops at the colon. So "01:02:03.50"
        ' gives 3600 + 120 + 3.5 = 3723.5 seconds.
        BForCe = Val(Pos) * 3600 + Val(Mid$(Pos, 4)) * 60 + Val(Mid$(Pos, 7))
        TmpStr = DG.Rows.Item(i).Cells(3).Value
        MMid = Val(TmpStr) * 3600 + Val(Mid$(TmpStr, 4)) * 60 + Val(Mid$(TmpStr, 7))
        TmpStr = AdArr(AdIndex)
        TmpStr = Split(TmpStr, "|")
        TmpStr = TmpStr(0)
        EEnd = Val(TmpStr) * 3600 + Val(Mid$(TmpStr, 4)) * 60 + Val(Mid$(TmpStr, 7))
        TmpStr = 0
        TmpStr = AdEArr(AdEIndex)
        TmpStr = Split(TmpStr, "|")
        TmpStr = TmpStr(0)
        TmpVar = Val(TmpStr) * 3600 + Val(Mid$(TmpStr, 4)) * 60 + Val(Mid$(TmpStr, 7))
        If ChBE.Checked = False Then TmpVar = 0
        ' Duration check in seconds: output minus main video minus inserted clip minus end
        ' clip, with the end clip counted only under ChBE. With 600 + 15 + 10 = 625 and an
        ' output of 623, a Fail value of 3 passes and 2 fails. The check is skipped entirely
        ' when OmitPlay is set.
        If (Math.Abs(BForCe - MMid - EEnd - TmpVar) >= Fail.Value) And OmitPlay = False Then
            NeedBak = True
        Else
            NeedBak = False
        End If
        If NeedBak Then
            TmpAll = TmpAll + 1
            DG.Rows.Item(i).Cells(4).Value = "失败，有输出，请人工校验"

            If PathFileExists(PubOut & "失败集") = 0 Then
                MakeSureDirectoryPathExists(PubOut & "失败集\")
            End If

            On Error Resume Next
            On Error Resume Next
            Kill(Pfa)
            On Error Resume Next
            FileCopy(StrPath, ForcePath)
        Else
            DG.Rows.Item(i).Cells(4).Value = "Ok"
        End If
        If ChLogo.Checked Or ChKeep.Checked Then
            On Error Resume Next
            Rename(Pfa, PubOut & TmpBak & InFiles & "." & ConvStr)
        End If
' Every failure jump lands here. Cleanup and the RunCutOver(0) and MyNext flags are therefore set
' on all paths except the early exit for a bad start point.
LineRight:
        Application.DoEvents()
        RunMidCutOver = False
        On Error Resume Next
        Kill(WorkDir & "\temp" & maxLen)
        On Error Resume Next
        Kill(DG.Rows.Item(i).Cells(2).Value & "\temp" & maxLen)
        On Error Resume Next
        Kill(WorkDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows.Item(i).Cells(2).Value & "\temp.avi")
        CMDI = 1
        RunCutOver(0) = True
        Application.DoEvents()
        RunCutOver(0) = True
        MyNext = True
    End Sub

End Class
