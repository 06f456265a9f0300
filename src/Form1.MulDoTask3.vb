Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports MediaJoin.通用
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub MulDoTask3(ByVal Info As Object)
        Dim MediaOnly = False
        Dim i As Long
        Dim RowIndex As Long
        Dim AdIndex As Long
        Dim AdEIndex As Long
        Dim CmdText As String
        Dim strSize As String
        Dim TmpApp As String = ""
        Dim StrTest As String
        Dim ArrLine() As String
        Dim FileBefore As String
        Dim FileAfter As String
        Dim FileBefore2 As String
        Dim FileAfter2 As String
        Dim Logo As String = ""
        Dim TmpFile As String
        Dim TmpLogo As String = ""
        Dim CmdInput1 As String
        Dim CmdInput2 As String
        Dim OutFileNam1 As String
        Dim OutFileNam2 As String
        Dim IsReSet As Boolean
        Dim M1TmpFile As String
        Dim BHalfE As String
        Dim HBB As String
        Dim HandleOneCount As Long
        Dim WW As String
        Dim HH As String
        Dim IsLogoRestart As Boolean
        Dim IsEndRestart As Boolean
        Dim IsSec As Boolean
        Dim TestExt As String
        Dim InputExt As String
        Dim InputExt2 As String
        Dim TimeEnd As String
        Dim ExtName As String
        Dim FileToFinal As String
        Dim FilePicture As Object
        Dim InT As Object
        Dim FileExt As String
        Dim IsInput As Boolean
        Dim CmdTmp1 As String
        Dim Dura1 As Double
        Dim Dura2 As Double
        Dim DuraB As Double
        Dim DuraE As Double
        Dim IsInputUnlike As Boolean
        Dim CmdByArr As String
        Dim TimeApp As String
        Dim WESize As Object
        Dim LastMP3Str As String
        Dim CmdA1 As String
        Dim CTest As String
        Dim TimePicture As String
        Dim FailCount As Long
        Dim CmdOutLine As String
        Dim LogoX, LogoY As Long
        Dim PosLg, PosLgH As Long
        Dim OutNewDir As String
        Dim OutStr As String
        Dim BD As Object
        Dim BF As Object
        Dim VideoW, VideoH As Object
        Dim OutFileT As Object
        Dim OutTFile As Object
        Dim CmpTmpFile As String
        Dim CmpTmpDir As String
        Dim CmdArr As String
        Dim CmdTestText As String
        Dim TD As Double
        Dim A, AA, BB, MM As Object
        Dim CC As String
        Dim CTexts As String
        Dim StrTime As String
        Dim TD1 As Long
        Dim TD2 As Long
        '
        Dim StartTime = Now()
        TimePicture = ""
        FileExt = "mp4"
        IsReSet = True
        i = DoI
        MediaOnly = ChKeep.Checked
        OutStr = ""
        RowIndex = 0
        AdIndex = 0
        AdEIndex = 0
        Dim InTestFile As String = ""
        Dim FileTemp2 As String = ""
        Dim FileTemp3 As String = ""
        ' Info holds six "*"-separated fields: row, AdArr index, InTestFile, AdEArr index,
        ' FileTemp2, and the cut time FileTemp3. Fewer fields throw here, because error skipping
        ' is not yet active.
        ArrLine = Split(Info, "*")
        RowIndex = Val(ArrLine(0))
        AdIndex = Val(ArrLine(1))
        InTestFile = ArrLine(2)
        AdEIndex = Val(ArrLine(3))
        FileTemp2 = ArrLine(4)
        FileTemp3 = ArrLine(5)
        RunCutOver(3) = False
        HandleOneCount = RowIndex
        WW = NewWW
        HH = NewHH
        ' Cells(1) without its first character, keeping the dot. For example, "x.MP4" gives
        ' ".MP4", and ExtName becomes "mp4".
        WESize = Mid(DG.Rows(HandleOneCount).Cells(1).Value, 2)
        BD = DG.Rows(HandleOneCount).Cells(0).Value
        BF = DG.Rows(HandleOneCount).Cells(2).Value & BD & WESize
        If ChConv.Checked = True Then
            ExtName = CmbOutConvTypeText
        Else
            ExtName = LCase(Mid(WESize, 2))
        End If
        FileToFinal = BF
        IsInput = False
        If InStr(".rmvb .rm", LCase(WESize)) <> 0 Then
            IsInput = True
        End If
        Pos = InStrRev(DG.Rows(HandleOneCount).Cells(3).Value, ".")
        FilePicture = VB.Left(DG.Rows(HandleOneCount).Cells(3).Value, Pos - 1)
        InT = FilePicture
        ' Cells(3) holds the duration with a "." suffix. Text up to the last "." is parsed as a
        ' time, and a result of 0 or less means the cut point is not before the end.
        FilePicture = CDate(FilePicture)
        FilePicture = DateDiff("s", CDate(FileTemp3), FilePicture)
        ' TS1.Text >= InT compares the two values as strings.
        If FilePicture <= 0 And TS1.Text >= InT And Not OmitPlay Then
            DG.Rows(HandleOneCount).Cells(4).Value = "起点异常，失败"
            ' Set on every exit so the slot is seen as finished even after an early failure.
            RunCutOver(3) = True
            Exit Sub
        End If
        ' Hands the path to GetMediaTime.exe through the Cmd3 setting, prefixed with "V". The loop
        ' spins until that value no longer contains "V", then takes it as the duration.
        If OmitPlay = True Then
            SaveSetting(AppTitle, "Default", "Cmd3", "V" & BF)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd3", "")
            Loop While InStr(Pos, "V")
            SaveSetting(AppTitle, "Default", "Cmd3", "")
            DG.Rows(HandleOneCount).Cells(3).Value = Pos
        End If
        Dim InPoint3 = "00:00:00"
        strSize = " -ss " & InPoint3 & " -t " & FileTemp3 & " "
        ' From here to the end of the method, any statement that throws is skipped and the next
        ' one runs. For example, a path with no backslash gives Pos 0, Left with length -1 throws,
        ' and FileBefore keeps its earlier value.
        On Error Resume Next
        Pos = InStrRev(InTestFile, "\")
        FileAfter = Mid(InTestFile, Pos)
        FileBefore = VB.Left(InTestFile, Pos - 1)
        Pos = InStrRev(FileTemp2, "\")
        On Error Resume Next
        FileAfter2 = Mid(FileTemp2, Pos)
        On Error Resume Next
        FileBefore2 = VB.Left(FileTemp2, Pos - 1)
        TestExt = InStrRev(BF, ".")
        TestExt = LCase(Mid(BF, TestExt + 1))
        InputExt = InStrRev(InTestFile, ".")
        InputExt = LCase(Mid(InTestFile, InputExt + 1))
        InputExt2 = InStrRev(FileTemp2, ".")
        InputExt2 = LCase(Mid(FileTemp2, InputExt2 + 1))
        Application.DoEvents()
55:
        ' Work folder per row on the drive of StrDir. For example, "D:\" and row 5 give
        ' "D:\Thrs\5\", so rows don't overwrite each other's pieces.
        If PathFileExists(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount) = 0 Then
            MakeSureDirectoryPathExists(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\")
        End If
        OutNewDir = VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\"
        CmdTmp1 = " -q:v " & TQ.Value & " "
        ' Without ChBE or ChE, 1 holds the main clip from 0 to FileTemp3 and 2 holds the rest from
        ' FileTemp3 on. The blocks below may clear either command.
        If ChSize.Checked = True Then
            CmdText = "CutMedia -ss 00:00:00.000 -t " & FileTemp3 & " -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & BD & WESize & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " -s " & WW & ":" & HH & " " & ShortPath(OutNewDir) & "1." & ExtName
            CmdTestText = "CutMedia -ss " & FileTemp3 & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & BD & WESize & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " -s " & WW & ":" & HH & " " & ShortPath(OutNewDir) & "2." & ExtName
        Else
            CmdText = "CutMedia -ss 00:00:00.000 -t " & FileTemp3 & " -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & BD & WESize & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " " & ShortPath(OutNewDir) & "1." & ExtName
            CmdTestText = "CutMedia -ss " & FileTemp3 & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & BD & WESize & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " " & ShortPath(OutNewDir) & "2." & ExtName
        End If
        ' ChBE cuts only the tail into 1, leaving 2 for the FileTemp2 clip. ChE cuts only the tail
        ' into 1. ChB keeps only the tail in 2. Otherwise TMid.Tag 0 drops the head, and a cut
        ' point at or past the duration (compared as "hh:mm:ss" strings) drops the tail.
        If ChBE.Checked Then
            CmdText = ""
            If ChSize.Checked Then
                CmdTestText = "CutMedia -ss " & FileTemp3 & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & BD & WESize & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " -s " & WW & ":" & HH & " " & ShortPath(OutNewDir) & "1." & ExtName
            Else
                CmdTestText = "CutMedia -ss " & FileTemp3 & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & BD & WESize & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " " & ShortPath(OutNewDir) & "1." & ExtName
            End If
        Else
            If ChE.Checked Then
                CmdText = "CutMedia -ss " & FileTemp3 & ".000 -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & BD & WESize & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & IIf(ChSize.Checked, " -s " & WW & ":" & HH, "") & " " & ShortPath(OutNewDir) & "1." & ExtName
                CmdTestText = ""
            Else
                If ChB.Checked Then
                    CmdText = ""
                Else
                    If TMid.Tag = 0 Then CmdText = ""
                    A = DG.Rows(HandleOneCount).Cells(3).Value
                    If FileTemp3 >= A Then CmdTestText = ""
                End If
            End If
        End If
        Pos = InStrRev(InTestFile, "\")
        CmpTmpDir = VB.Left(InTestFile, Pos)
        CmdArr = Mid(InTestFile, Pos + 1)
        VideoW = DG.Rows(HandleOneCount).Cells(6).Value
        VideoH = DG.Rows(HandleOneCount).Cells(7).Value
        A = AdArr(AdIndex)
        A = Split(A, "|")
        If ChSize.Checked = True Then
            VideoW = WW
            VideoH = HH
        End If
        If VideoW <> BHalfE Or VideoH <> HBB Then
            BHalfE = VideoW
            HBB = VideoH
            IsLogoRestart = True
        Else
            IsLogoRestart = False
        End If
        ' Only this test decides IsLogoRestart, because it overwrites the result of the test
        ' above. A(1) and A(2) are the width and height fields of the "|"-separated record in
        ' AdArr.
        If VideoW <> A(1) Or VideoH <> A(2) Or InputExt <> ExtName.ToLower Then
            IsLogoRestart = True
        Else
            IsLogoRestart = False
        End If
        If ChSize.Checked = True Then
            CmdInput1 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(CmpTmpDir) & CmdArr & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " -s " & WW & ":" & HH & " " & ShortPath(OutNewDir) & "tmp." & ExtName
        Else
            ' Without ChSize, the clip is scaled to the main video's size from Cells(6) and
            ' Cells(7) so that concat gets matching frames.
            CmdInput1 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(CmpTmpDir) & CmdArr & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " -s " & VideoW & ":" & VideoH & " " & ShortPath(OutNewDir) & "tmp." & ExtName
        End If
        If ChBE.Checked Then
            Pos = InStrRev(FileTemp2, "\")
            CmpTmpDir = VB.Left(FileTemp2, Pos)
            CmdArr = Mid(FileTemp2, Pos + 1)
            VideoW = DG.Rows(HandleOneCount).Cells(6).Value
            VideoH = DG.Rows(HandleOneCount).Cells(7).Value
            A = AdEArr(AdEIndex)
            A = Split(A, "|")
            If ChSize.Checked = True Then
                VideoW = WW
                VideoH = HH
            End If
            If VideoW <> BHalfE Or VideoH <> HBB Then
                BHalfE = VideoW
                HBB = VideoH
                IsEndRestart = True
            Else
                IsEndRestart = False
            End If
            If VideoW <> A(1) Or VideoH <> A(2) Or (ChBE.Checked And InputExt2 <> ExtName.ToLower And Not InputExt2 = "") Then
                IsEndRestart = True
            Else
                IsEndRestart = False
            End If
            If ChSize.Checked = True Then
                CmdInput2 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(CmpTmpDir) & CmdArr & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " -s " & WW & ":" & HH & " " & ShortPath(OutNewDir) & "2." & ExtName
            Else
                CmdInput2 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(CmpTmpDir) & CmdArr & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & CmdTmp1 & " -s " & VideoW & ":" & VideoH & " " & ShortPath(OutNewDir) & "2." & ExtName
            End If
        End If

        OutFileNam1 = OutNewDir & "1." & ExtName
        OutFileNam2 = OutNewDir & "2." & ExtName
        M1TmpFile = OutNewDir & "tmp." & ExtName
        CmpTmpFile = OutFileNam1
        TmpFile = CmdText
        TmpFile = Replace(TmpFile, "  ", " ")
        TmpFile = Replace(TmpFile, " -f mpg ", " -f mpeg ")
        If TmpFile <> "" Then
            Shell(TmpFile, AppWinStyle.Hide)
        End If
        TmpFile = CmdTestText
        TmpFile = Replace(TmpFile, "  ", " ")
        TmpFile = Replace(TmpFile, " -f mpg ", " -f mpeg ")
        If TmpFile <> "" Then
            Shell(TmpFile, AppWinStyle.Hide)
        End If
        TimeApp = "CutMedia -i """ & ShortPath(DG.Rows(HandleOneCount).Cells(2).Value) & BD & WESize & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(OutNewDir) & "tmp.mp3"
        Shell(TimeApp, AppWinStyle.Hide)
        TimeApp = "CutMedia -i """ & ShortPath(FileBefore) & FileAfter & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(OutNewDir) & "tmp1.mp3"
        Shell(TimeApp, AppWinStyle.Hide)
        If ChBE.Checked Then
            TimeApp = "CutMedia -i """ & ShortPath(FileBefore2) & FileAfter2 & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(OutNewDir) & "tmp2.mp3"
            Shell(TimeApp, AppWinStyle.Hide)
            TmpFile = CmdInput2
            TmpFile = Replace(TmpFile, "  ", " ")
            TmpFile = Replace(TmpFile, " -f mpg ", " -f mpeg ")
            Shell(CmdInput2, AppWinStyle.Hide)
        End If
        If IsLogoRestart Then
            TmpFile = CmdInput1
            CmpTmpFile = M1TmpFile
            TmpFile = Replace(TmpFile, "  ", " ")
            TmpFile = Replace(TmpFile, " -f mpg ", " -f mpeg ")
            Shell(TmpFile, AppWinStyle.Hide)
        Else
            FileCopy(InTestFile, M1TmpFile)
        End If
        ' Waits while CheckApplicationIsRunMe reports CutMedia.exe, adding up the sizes of the
        ' files written so far. A file that is missing throws on FileLen and adds nothing. If the
        ' shown size stays the same for more than 30 seconds, waiting stops and the method goes
        ' on.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            CTexts = OutNewDir & "1." & ExtName
            A = 0
            On Error Resume Next
            A = FileLen(CTexts)
            CTexts = OutNewDir & "2." & ExtName
            On Error Resume Next
            A = A + FileLen(CTexts)
            CTexts = OutNewDir & "tmp." & ExtName
            On Error Resume Next
            A = A + FileLen(CTexts)
            CTexts = OutNewDir & "\tmp.mp3"
            On Error Resume Next
            A = A + FileLen(CTexts)
            CTexts = OutNewDir & "\tmp1.mp3"
            On Error Resume Next
            A = A + FileLen(CTexts)
            ' Bytes to MB, rounded to two places. For example, 3670016 bytes becomes "3.5Mb". From
            ' this point A holds a string, and that string is what gets compared with TimePicture.
            A = A / 1024 / 1024
            A = Math.Round(A, 2) & "Mb"
            DG.Rows(HandleOneCount).Cells(4).Value = "预处理中" & A
            If TimePicture <> A Then
                TimePicture = A
                StartTime = Now()
            Else
                If Math.Abs(DateDiff(DateInterval.Second, StartTime, Now())) > 30 Then
                    Exit Do
                End If
            End If
        Loop
        Application.DoEvents()

        IsSec = True
        ' Concat order: with ChBE it is tmp (InTestFile clip), 1 (main from the cut point), 2
        ' (FileTemp2 clip). Otherwise it is 1 (main head), tmp, 2 (main tail), so the clip is
        ' inserted at FileTemp3. Head and tail appear only if their command was kept.
        LastMP3Str = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked Then
            LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "tmp." & ExtName & "'" & vbNewLine
            LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "1." & ExtName & "'" & vbNewLine
            LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "2." & ExtName & "'" & vbNewLine
        Else
            If CmdText <> "" Then
                LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "1." & ExtName & "'" & vbNewLine
            End If
            LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "tmp." & ExtName & "'" & vbNewLine
            If CmdTestText <> "" Then
                LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "2." & ExtName & "'" & vbNewLine
            End If
        End If
        WriteToFile(TmpDir & "\list" & HandleOneCount & ".txt", LastMP3Str, "GB2312")
        If MediaOnly = True Then
            ' Keeps the source folder layout. Cells(2) "D:\in\x\" gives OutStr "\in\x\".
            OutStr = Mid(DG.Rows(RowIndex).Cells(2).Value, 3)
            If PathFileExists(PubOut & OutStr) = 0 Then
                MakeSureDirectoryPathExists(PubOut & OutStr & "\")
            End If
        End If
        If Dir(PubOut & OutStr & BD & "." & FileExt) <> "" Then
            ' The time is built without padding. For example, 9:05:07 gives the suffix "957".
            StrTime = Now.Hour & Now.Minute & Now.Second
            BD = BD & "_重名" & StrTime
        End If
        CC = ""
        If ChLogo.Checked = True Then
            If ChSize.Checked Then
                LogoX = CLng(WW)
                LogoY = CLng(HH)
            Else
                LogoX = CLng(VideoW)
                LogoY = CLng(VideoH)
            End If
            TD = 1
            ' Shrinks the logo if it is as wide or tall as the frame, or covers more than 30% of
            ' its area, so that it ends up 30% of the frame width. For example, frame 1280x720 and
            ' logo 800x400 give TD = 1280 * 0.3 / 800 = 0.48.
            If LogoW >= LogoX Or LogoH >= LogoY Or LogoW * LogoH > LogoX * LogoY * 0.3 Then
                TD = LogoX * 0.3 / LogoW
            End If
            Logo = ImageScale(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\", PosLg, PosLgH, TmpLogo, TD)
            ' Offsets are for the logo's top-left corner. PosLg and PosLgH are used as the scaled
            ' logo's width and height. Cases 4 and 5 centre it horizontally: (1280 - 384) / 2 =
            ' 448. Any other PosLogo value leaves 0,0.
            Select Case PosLogo
                Case 0 '右下
                    TD1 = LogoX - PosLg
                    TD2 = LogoY - PosLgH
                Case 1 '右上
                    TD1 = LogoX - PosLg
                    TD2 = 0
                Case 2 '左上
                    TD1 = 0
                    TD2 = 0
                Case 3 '左下
                    TD1 = 0
                    TD2 = LogoY - PosLgH
                Case 4
                    TD1 = (LogoX - PosLg) / 2
                    TD2 = 0
                Case 5
                    TD1 = (LogoX - PosLg) / 2
                    TD2 = LogoY - PosLgH
            End Select
            CC = " -i " & ShortPath(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\") & Logo & " -filter_complex ""overlay=" & TD1 & ":" & TD2 & ":1"" -b 350K"
            ' With no logo file, no overlay is added.
            If Logo = "" Then CC = ""
        End If
        If ChLogo.Checked = True Then
            TmpFile = "CutMedia -f concat -i " & TmpDir & "\list" & HandleOneCount & ".txt " & CC & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\") & BD & "." & FileExt
            CmpTmpFile = VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\" & BD & "." & FileExt
            CmdOutLine = VB.Left(StrDir, 3) & "Thrs\" & HandleOneCount & "\"
        Else
            TmpFile = "CutMedia -f concat -i " & TmpDir & "\list" & HandleOneCount & ".txt " & CC & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & OutStr) & BD & "." & FileExt
            CmpTmpFile = PubOut & OutStr & BD & "." & FileExt
            CmdOutLine = PubOut & OutStr
        End If
        TmpFile = Replace(TmpFile, "  ", " ")
        TmpFile = Replace(TmpFile, " -f mpg ", " -f mpeg ")
        Shell(TmpFile, AppWinStyle.Hide)
        If Not ChBE.Checked Then
            On Error Resume Next
            ' M.mp3 keeps the main clip's full audio, so head and tail can be cut from it to match
            ' 1 and 2. Under ChE the tail goes to tmp.mp3, under ChB to tmp2.mp3.
            FileCopy(OutNewDir & "\tmp.mp3", OutNewDir & "\M.mp3")
            strSize = " -ss 00:00:00 -t " & FileTemp3 & " "
            CmdA1 = ""
            CTest = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                CmdA1 = "CutMedia -ss " & FileTemp3 & ".000 -i " & ShortPath(OutNewDir) & "\M.mp3 -y " & ShortPath(OutNewDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(CmdA1, AppWinStyle.Hide)
            Else
                If CmdText <> "" Then
                    CmdA1 = "CutMedia " & strSize & " -i " & ShortPath(OutNewDir) & "\M.mp3 -y " & ShortPath(OutNewDir) & "tmp.mp3"
                End If
                If CmdTestText <> "" Then
                    CTest = "CutMedia -ss " & FileTemp3 & ".000 -i " & ShortPath(OutNewDir) & "\M.mp3 -y " & ShortPath(OutNewDir) & "tmp2.mp3"
                End If
                If CmdText <> "" Then Shell(CmdA1, AppWinStyle.Hide)
                If CmdTestText <> "" Then Shell(CTest, AppWinStyle.Hide)
            End If
        End If
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            A = 0
            On Error Resume Next
            A = A + FileLen(CmpTmpFile)
            A = A / 1024 / 1024
            A = Math.Round(A, 2) & "Mb"
            DG.Rows(HandleOneCount).Cells(4).Value = "视频合并中" & A
            If TimePicture <> A Then
                TimePicture = A
                StartTime = Now()
            Else
                If Math.Abs(DateDiff(DateInterval.Second, StartTime, Now())) > 30 Then
                    Exit Do
                End If
            End If
        Loop
        On Error Resume Next
        Kill(TmpLogo)
        On Error Resume Next
        AA = FileLen(OutNewDir & "\1." & ExtName)
        If Dir(OutNewDir & "\1." & ExtName) = "" Then AA = 10
        On Error Resume Next
        BB = FileLen(OutNewDir & "\2." & ExtName)
        If Dir(OutNewDir & "\2." & ExtName) = "" Then BB = 10
        On Error Resume Next
        MM = FileLen(OutNewDir & "\tmp." & ExtName)
        ' A missing 1 or 2 file was set to 10 above, so it does not fail the row. An existing but
        ' empty one does. A missing tmp file leaves MM as Nothing, which compares equal to 0 here,
        ' so the row fails.
        If AA = 0 Or BB = 0 Or MM = 0 Then
            FailCount = FailCount + 1
            DG.Rows(HandleOneCount).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            If ChSec.Checked = True Then
                LastMP3Str = "#以下为待合并的音频列表" & vbNewLine
                If ChBE.Checked Then
                    LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "tmp1.mp3'" & vbNewLine
                    LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "tmp.mp3'" & vbNewLine
                    LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "tmp2.mp3'" & vbNewLine
                Else
                    A = Len(CmdText)
                    ' A piece is listed only if its video command was kept and its mp3 holds more
                    ' than 5 bytes, in the same order as the video list.
                    If A > 10 Then
                        If FileLen(OutNewDir & "\tmp.mp3") > 5 Then LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "tmp.mp3'" & vbNewLine
                    End If
                    If FileLen(OutNewDir & "\tmp1.mp3") > 5 Then
                        LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "tmp1.mp3'" & vbNewLine
                    End If
                    A = Len(CmdTestText)
                    If A > 10 Then
                        If FileLen(OutNewDir & "\tmp2.mp3") > 5 Then
                            LastMP3Str = LastMP3Str & "file '" & ShortPath(OutNewDir) & "tmp2.mp3'" & vbNewLine
                        End If
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & HandleOneCount & ".txt", LastMP3Str, "GB2312")
                StrTest = CmpTmpFile
                TimeApp = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & HandleOneCount & ".txt -y -q:a 0 " & ShortPath(OutNewDir) & "m.mp3"
                Shell(TimeApp, AppWinStyle.Hide)
                TimePicture = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    A = 0
                    On Error Resume Next
                    A = A + FileLen(OutNewDir & "m.mp3")
                    A = A / 1024 / 1024
                    A = Math.Round(A, 2) & "Mb"
                    DG.Rows(HandleOneCount).Cells(4).Value = "音频校验中" & A
                    If TimePicture <> A Then
                        TimePicture = A
                        StartTime = Now()
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, StartTime, Now())) > 30 Then
                            Exit Do
                        End If
                    End If
                Loop
                CmpTmpFile = StrTest
                CmdByArr = CmpTmpFile
                Pos = InStrRev(CmdByArr, "\")
                ' Muxed output goes next to the video with a "T" prefix. For example,
                ' "D:\Thrs\5\abc.mp4" gives "Tabc.mp4", which is then renamed over the original.
                OutFileT = "T" & Mid(CmdByArr, Pos + 1)
                TimeApp = "CutMedia.exe -i " & ShortPath(OutNewDir) & "m.mp3 -i " & ShortPath(VB.Left(CmdByArr, Pos)) & Mid(CmdByArr, Pos + 1) & " " & _
                MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & _
                ShortPath(VB.Left(CmdByArr, Pos)) & OutFileT
                Shell(TimeApp, AppWinStyle.Hide)
                TimePicture = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    OutTFile = VB.Left(CmdByArr, Pos) & OutFileT
                    A = 0
                    On Error Resume Next
                    A = A + FileLen(OutTFile)
                    A = A / 1024 / 1024
                    A = Math.Round(A, 2) & "Mb"
                    DG.Rows(HandleOneCount).Cells(4).Value = "视频校验中" & A
                    If TimePicture <> A Then
                        TimePicture = A
                        StartTime = Now()
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, StartTime, Now())) > 30 Then
                            Exit Do
                        End If
                    End If
                Loop
                On Error Resume Next
                If Dir(VB.Left(CmdByArr, Pos) & OutFileT) <> "" Then Kill(CmdByArr)
                On Error Resume Next
                Rename(ShortPath(VB.Left(CmdByArr, Pos)) & OutFileT, CmpTmpFile)
            End If
            TmpApp = ""
            If ChBE.Checked Then TmpApp = FileTemp2

66:
            ' Same handshake as above, this time measuring the merged output.
            SaveSetting(AppTitle, "Default", "Cmd3", "V" & CmpTmpFile)
            Pos = InStrRev(CmpTmpFile, "\")
            TimeEnd = PubOut & OutStr & BD & WESize
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd3", "")
            Loop While InStr(Pos, "V")
            SaveSetting(AppTitle, "Default", "Cmd3", "")
            ' Parses "hh:mm:ss". Val reads the leading number and stops at the colon. For example,
            ' "01:02:03.50" gives 3600 + 120 + 3.5 = 3723.5 seconds.
            DuraB = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            A = DG.Rows(HandleOneCount).Cells(3).Value
            Dura1 = Val(A) * 3600 + Val(Mid(A, 4)) * 60 + Val(Mid(A, 7))
            A = AdArr(AdIndex)
            A = Split(A, "|")
            A = A(0)
            Dura2 = Val(A) * 3600 + Val(Mid(A, 4)) * 60 + Val(Mid(A, 7))
            A = 0
            A = AdEArr(AdEIndex)
            A = Split(A, "|")
            A = A(0)
            DuraE = Val(A) * 3600 + Val(Mid(A, 4)) * 60 + Val(Mid(A, 7))
            ' The closing clip counts only when ChBE is checked. The AdArr clip always counts.
            If ChBE.Checked = False Then DuraE = 0
            ' The output must be as long as the main clip plus the opening clip plus the closing
            ' clip (when ChBE is checked), within Fail.Value seconds. For example, 600 + 15 + 10 =
            ' 625 expected, 627.4 measured, and Fail 2 gives a difference of 2.4, so the row
            ' fails. OmitPlay skips this check.
            If Math.Abs(DuraB - Dura1 - Dura2 - DuraE) >= Fail.Value And Not OmitPlay Then
                IsInputUnlike = True
            Else
                IsInputUnlike = False
            End If
            If IsInputUnlike Then
                FailCount = FailCount + 1
                DG.Rows(HandleOneCount).Cells(4).Value = "失败，有输出，请人工校验"
                If PathFileExists(PubOut & "失败集") = 0 Then
                    MakeSureDirectoryPathExists(PubOut & "失败集" & "\")
                End If
                On Error Resume Next
                ' Removes the merged output and copies the main source to the output folder under
                ' its own name.
                Kill(CmpTmpFile)
                On Error Resume Next
                FileCopy(FileToFinal, TimeEnd)
            Else
                DG.Rows(HandleOneCount).Cells(4).Value = "Ok"
            End If
            If ChLogo.Checked = True Or ChKeep.Checked = True Then
                On Error Resume Next
                Rename(CmpTmpFile, PubOut & OutStr & BD & "." & FileExt)
            End If
        End If
        Application.DoEvents()
        IsSec = False
        On Error Resume Next
        Kill(OutNewDir & "\temp" & WESize)
        On Error Resume Next
        Kill(DG.Rows(HandleOneCount).Cells(2).Value & "\temp" & WESize)
        On Error Resume Next
        Kill(OutNewDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(HandleOneCount).Cells(2).Value & "\temp.avi")
        Application.DoEvents()
        ' Set only after cleanup is done.
        RunCutOver(3) = True
        MyNext = True
    End Sub

End Class
