Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Processes one grid row: cuts the source at StrLen, re-encodes the intro (and, with ChBE, the
    ''' outro) to the target size and container, joins the parts, can overlay a logo and rebuild the
    ''' audio, then checks the output duration. The UI stays responsive only through the DoEvents
    ''' calls in each wait loop.
    ''' </summary>
    Private Sub MulDoTask1(ByVal Info As Object)
        Dim tStr1 As Object
        Dim StrLt As String
        Dim RStr As String
        Dim CmdStr As String
        Dim mStr1 As String
        Dim mStr2 As String
        Dim mStr3 As String
        Dim mStr4 As String = ""
        Dim StrMMg As String
        Dim UStr As String
        Dim OName As String
        Dim EName As String
        Dim WTmp As String
        Dim WDT As String
        Dim TimeDif As Object
        Dim PreLenT As Object
        Dim StrExt As String
        Dim StrExtO As String
        Dim StrExtE As String
        Dim NoGood As Boolean
        Dim ArrT() As String
        Dim PosS As Long
        Dim ImageRatio As String
        Dim ConStr1 As String
        Dim NewSizeH As Long
        Dim NewSizeW As Long
        Dim OutCount As Long
        Dim ReadyGo As Boolean
        Dim StrNewM1 As String
        Dim StrNewM2 As String
        Dim CurOrder As Object
        Dim LogoArg As String
        Dim TName As Object
        Dim SavePath As String
        Dim IsRepeat As Boolean
        Dim IsRepeatEnd As Boolean
        Dim IpHeight As String
        Dim LStr As Object
        Dim IpInsert As String
        Dim s1tr As String
        Dim s2tr As String
        Dim StrBack As String
        Dim StrNew As String
        Dim StrMMg1 As String
        Dim StrMMg2 As String
        Dim StrMMg3 As String
        Dim BgSize As Long
        Dim BgTime As Long
        Dim VidW As Object
        Dim VidH As Object
        Dim NeedGo As Boolean
        Dim Len1 As Object
        Dim Len2 As Object
        Dim Len3 As Object
        Dim wdzc As Double
        Dim FullPath As Object
        Dim LowStrCO As String
        Dim SsTime As Object
        Dim WDM As String
        Dim IStr As String
        Dim FStr As String
        Dim DTime As Double
        Dim DTime1 As Double
        Dim DTime2 As Double
        Dim DTime3 As Double
        Dim LogoX As Long
        Dim LogoY As Long
        Dim TmpStr As String
        Dim StrTime As String
        Dim TStr As String
        Dim StrKeep As String
        Dim CheckPath As Object
        Dim TmpC As String
        ' Seconds a wait loop tolerates an unchanged size reading before it stops waiting.
        Const ExpiredTime As Integer = 30

        Dim LogoPath As String = ""
        Dim OFrom As String = ""
        Dim EFrom As String = ""
        Dim StrLogoP As String = ""
        Dim MStr As String = ""
        Dim LogoName As String = ""
        Dim IsC As Boolean = False
        Dim 时间戳 As DateTime = Now
        Dim TypeMp3 As String = ""
        Dim OutType As String = "mp4"
        Dim IsFirst As Boolean = True
        Dim StartTime As Long = DoI
        Dim KeepDir As Boolean = ChKeep.Checked
        Dim StrAllOutDir As String = ""
        Dim RowNo As Long = 0
        Dim AdIdx As Long = 0
        Dim LnCount As Long = 0
        Dim CopyTo As String = ""
        Dim stm As String = ""
        Dim StrLen As String = ""

        ' Info holds six "*"-separated fields: row index, AdArr index, intro path, AdEArr index,
        ' outro path and cut time. With fewer fields the error reaches the caller, because no On
        ' Error statement has run yet.
        ArrT = Split(Info, "*")
        RowNo = Val(ArrT(0))
        AdIdx = Val(ArrT(1))
        CopyTo = ArrT(2)
        LnCount = Val(ArrT(3))
        stm = ArrT(4)
        StrLen = ArrT(5)
        ' RunCutOver(1) is False while the row is busy, and both exits in this method set it back
        ' to True.
        RunCutOver(1) = False
        PosS = RowNo
        IpInsert = NewWW
        IpHeight = NewHH
        ' The folder in cell 2 must end with a backslash, since it is joined directly to the name
        ' in cell 0 and the extension from cell 1.
        CurOrder = Mid(DG.Rows(PosS).Cells(1).Value, 2)
        LStr = DG.Rows(PosS).Cells(0).Value
        FullPath = DG.Rows(PosS).Cells(2).Value & LStr & CurOrder
        If ChConv.Checked Then
            RStr = CmbOutConvTypeText
        Else
            ' RStr is the extension without its dot and names every part file in the work folder.
            RStr = LCase(Mid(CurOrder, 2))
        End If
        LowStrCO = FullPath
        NeedGo = False
        ' The whole list is searched for the extension, so ".rm" matches either type, and an empty
        ' extension also yields True.
        If InStr(".rmvb .rm", CStr(LCase(CurOrder))) <> 0 Then
            NeedGo = True
        End If
        ' Cell 3 must contain a "." because the text before the last one is parsed as a time.
        ' Without one, Left gets -1 and throws.
        Pos = InStrRev(DG.Rows(PosS).Cells(3).Value, ".")
        TimeDif = Strings.Left(DG.Rows(PosS).Cells(3).Value, Pos - 1)
        PreLenT = TimeDif
        TimeDif = CDate(TimeDif)
        ' This gives the seconds from the cut time to the end of the video. For example, a length
        ' of 00:05:00 with a cut at 00:06:00 gives -60 and the row fails.
        TimeDif = DateDiff("s", CDate(StrLen), TimeDif)
        If TimeDif <= 0 And TS1.Text >= PreLenT And OmitPlay = False Then
            DG.Rows(PosS).Cells(4).Value = "起点异常，失败"
            RunCutOver(1) = True
            Exit Sub
        End If
        ' Handshake with GetMediaTime.exe: "V" plus a path is written to the Cmd1 setting, and the
        ' loop polls until the value no longer contains "V". The duration it then holds is taken
        ' from that value.
        If OmitPlay Then
            SaveSetting(AppTitle, "Default", "Cmd1", "V" & FullPath)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd1", "")
            Loop Until InStr(Pos, "V") = 0
            SaveSetting(AppTitle, "Default", "Cmd1", "")
            DG.Rows(PosS).Cells(3).Value = Pos
        End If
        SsTime = "00:00:00"
        ConStr1 = " -ss " & SsTime & " -t " & StrLen & " "
        ' From here on, failing statements are skipped, so missing files or paths leave variables
        ' unset instead of stopping the row.
        On Error Resume Next
        Pos = InStrRev(CopyTo, "\")
        ' OName keeps its leading backslash so that WTmp & OName rebuilds the full path.
        OName = Mid(CopyTo, Pos)
        WTmp = Strings.Left(CopyTo, Pos - 1)
        Pos = InStrRev(stm, "\")
        On Error Resume Next
        EName = Mid(stm, Pos)
        On Error Resume Next
        WDT = Strings.Left(stm, Pos - 1)
        StrExt = CStr(InStrRev(FullPath, "."))
        StrExt = LCase(Mid(FullPath, StrExt + 1))
        StrExtO = CStr(InStrRev(CopyTo, "."))
        StrExtO = LCase(Mid(CopyTo, StrExtO + 1))
        StrExtE = CStr(InStrRev(stm, "."))
        StrExtE = LCase(Mid(stm, StrExtE + 1))
        Application.DoEvents()
55:
        ' Each row gets its own work folder on the drive root of StrDir, for example "D:\Thrs\3\"
        ' for row 3. The fixed part names 1., 2. and tmp. therefore cannot collide between rows.
        TmpC = Strings.Left(StrDir, 3) & "Thrs\" & CStr(PosS)
        If PathFileExists(TmpC) = False Then
            TmpC = Strings.Left(StrDir, 3) & "Thrs\" & CStr(PosS) & "\"
            MakeSureDirectoryPathExists(TmpC)
        End If
        WDM = Strings.Left(StrDir, 3) & "Thrs\" & CStr(PosS) & "\"
        ImageRatio = " -q:v " & TQ.Value & " "
        If ChSize.Checked Then
            ' mStr1 keeps 0..StrLen and mStr2 keeps StrLen..end. ".000" is appended, so StrLen
            ' must be a whole-second time such as "00:01:30".
            mStr1 = "CutMedia -ss 00:00:00.000 -t " & StrLen & " -i " & QuoteArg(ShortPath(DG.Rows(PosS).Cells(2).Value) & LStr & CurOrder) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " -s " & IpInsert & ":" & IpHeight & " " & QuoteArg(ShortPath(WDM) & "1." & RStr)
            mStr2 = "CutMedia -ss " & StrLen & ".000 -i " & QuoteArg(ShortPath(DG.Rows(PosS).Cells(2).Value) & LStr & CurOrder) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " -s " & IpInsert & ":" & IpHeight & " " & QuoteArg(ShortPath(WDM) & "2." & RStr)
        Else
            mStr1 = "CutMedia -ss 00:00:00.000 -t " & StrLen & " -i " & QuoteArg(ShortPath(DG.Rows(PosS).Cells(2).Value) & LStr & CurOrder) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " " & QuoteArg(ShortPath(WDM) & "1." & RStr)
            mStr2 = "CutMedia -ss " & StrLen & ".000 -i " & QuoteArg(ShortPath(DG.Rows(PosS).Cells(2).Value) & LStr & CurOrder) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " " & QuoteArg(ShortPath(WDM) & "2." & RStr)
        End If
        ' With ChBE or ChE, only the part after the cut is kept, as "1.". With ChB, only the part
        ' after the cut is kept, as "2.". Otherwise TMid.Tag = 0 drops the head, and a cut at or
        ' past the length drops the tail.
        If ChBE.Checked Then
            mStr1 = ""
            If ChSize.Checked Then
                mStr2 = "CutMedia -ss " & StrLen & ".000 -i " & QuoteArg(ShortPath(DG.Rows(PosS).Cells(2).Value) & LStr & CurOrder) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " -s " & IpInsert & ":" & IpHeight & " " & QuoteArg(ShortPath(WDM) & "1." & RStr)
            Else
                mStr2 = "CutMedia -ss " & StrLen & ".000 -i " & QuoteArg(ShortPath(DG.Rows(PosS).Cells(2).Value) & LStr & CurOrder) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " " & QuoteArg(ShortPath(WDM) & "1." & RStr)
            End If
        ElseIf ChE.Checked Then
            mStr1 = "CutMedia -ss " & StrLen & ".000 -i " & QuoteArg(ShortPath(DG.Rows(PosS).Cells(2).Value) & LStr & CurOrder) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & IIf(ChSize.Checked, " -s " & IpInsert & ":" & IpHeight, "") & " " & QuoteArg(ShortPath(WDM) & "1." & RStr)
            mStr2 = ""
        Else
            If ChB.Checked = True Then
                mStr1 = ""
            Else
                If TMid.Tag = 0 Then mStr1 = ""
                tStr1 = DG.Rows(PosS).Cells(3).Value
                ' This is a text comparison, so it only orders times correctly when both use the
                ' same hh:mm:ss width.
                If StrLen >= tStr1 Then
                    mStr2 = ""
                End If
            End If
        End If
        Pos = InStrRev(CopyTo, "\")
        IStr = Strings.Left(CopyTo, Pos)
        FStr = Mid(CopyTo, Pos + 1)
        VidW = DG.Rows(PosS).Cells(6).Value
        VidH = DG.Rows(PosS).Cells(7).Value
        tStr1 = AdArr(AdIdx)
        tStr1 = Split(tStr1, "|")
        If ChSize.Checked Then
            VidW = IpInsert
            VidH = IpHeight
        End If
        If VidW <> s1tr Or VidH <> s2tr Then
            s1tr = VidW
            s2tr = VidH
            IsRepeat = True
        Else
            IsRepeat = False
        End If
        ' AdArr entries are "duration|width|height". The intro goes to tmp. re-encoded when its
        ' size or container differs from the target.
        If VidW <> tStr1(1) Or VidH <> tStr1(2) Or StrExtO <> RStr.ToLower Then
            IsRepeat = True
        Else
            IsRepeat = False
        End If
        If ChSize.Checked Then
            mStr3 = "CutMedia -ss 00:00:00.000 -i " & QuoteArg(ShortPath(IStr) & FStr) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " -s " & IpInsert & ":" & IpHeight & " " & QuoteArg(ShortPath(WDM) & "tmp." & RStr)
        Else
            mStr3 = "CutMedia -ss 00:00:00.000 -i " & QuoteArg(ShortPath(IStr) & FStr) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " -s " & VidW & ":" & VidH & " " & QuoteArg(ShortPath(WDM) & "tmp." & RStr)
        End If
        If ChBE.Checked Then
            Pos = InStrRev(stm, "\")
            IStr = Strings.Left(stm, Pos)
            FStr = Mid(stm, Pos + 1)
            VidW = DG.Rows(PosS).Cells(6).Value
            VidH = DG.Rows(PosS).Cells(7).Value
            tStr1 = AdEArr(LnCount)
            tStr1 = Split(tStr1, "|")
            If ChSize.Checked Then
                VidW = IpInsert
                VidH = IpHeight
            End If
            If VidW <> s1tr Or VidH <> s2tr Then
                s1tr = VidW
                s2tr = VidH
                IsRepeatEnd = True
            Else
                IsRepeatEnd = False
            End If
            ' And binds tighter than Or, so the extension test applies only when ChBE is set and
            ' the outro has an extension.
            If VidW <> tStr1(1) Or VidH <> tStr1(2) Or ChBE.Checked And StrExtE <> RStr.ToLower And StrExtE <> "" Then
                IsRepeatEnd = True
            Else
                IsRepeatEnd = False
            End If
            If ChSize.Checked Then
                mStr4 = "CutMedia -ss 00:00:00.000 -i " & QuoteArg(ShortPath(IStr) & FStr) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " -s " & IpInsert & ":" & IpHeight & " " & QuoteArg(ShortPath(WDM) & "2." & RStr)
            Else
                mStr4 = "CutMedia -ss 00:00:00.000 -i " & QuoteArg(ShortPath(IStr) & FStr) & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & ImageRatio & " -s " & VidW & ":" & VidH & " " & QuoteArg(ShortPath(WDM) & "2." & RStr)
            End If
        End If
        StrMMg1 = WDM & "1." & RStr
        StrMMg2 = WDM & "2." & RStr
        StrMMg3 = WDM & "tmp." & RStr
        StrNew = StrMMg1
        CmdStr = mStr1
        ' Every command is normalised the same way before it is run.
        CmdStr = Replace(CmdStr, "  ", " ")
        CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
        If CmdStr <> "" Then
            Shell(CmdStr, AppWinStyle.Hide)
        End If
        CmdStr = mStr2
        CmdStr = Replace(CmdStr, "  ", " ")
        CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
        If CmdStr <> "" Then
            Shell(CmdStr, AppWinStyle.Hide)
        End If
        ' The source, intro and outro audio are extracted to tmp.mp3, tmp1.mp3 and tmp2.mp3 for
        ' the audio rebuild.
        StrMMg = "CutMedia -i " & QuoteArg(ShortPath(DG.Rows(PosS).Cells(2).Value) & LStr & CurOrder) & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & QuoteArg(ShortPath(WDM) & "tmp.mp3")
        Shell(StrMMg, AppWinStyle.Hide)
        StrMMg = "CutMedia -i " & QuoteArg(ShortPath(WTmp) & OName) & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & QuoteArg(ShortPath(WDM) & "tmp1.mp3")
        Shell(StrMMg, AppWinStyle.Hide)
        If ChBE.Checked Then
            StrMMg = "CutMedia -i " & QuoteArg(ShortPath(WDT) & EName) & " -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & QuoteArg(ShortPath(WDM) & "tmp2.mp3")
            Shell(StrMMg, AppWinStyle.Hide)
            CmdStr = mStr4
            CmdStr = Replace(CmdStr, "  ", " ")
            CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
            Shell(mStr4, AppWinStyle.Hide)
        End If
        If IsRepeat Then
            CmdStr = mStr3
            StrNew = StrMMg3
            CmdStr = Replace(CmdStr, "  ", " ")
            CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
            Shell(CmdStr, AppWinStyle.Hide)
        Else
            FileCopy(CopyTo, StrMMg3)
        End If
        ' This waits while CutMedia.exe is running and shows the combined size of the part files.
        ' For example, 3,145,728 bytes shows as "3Mb". If that text stays unchanged for more than
        ' ExpiredTime seconds, waiting stops even if the encoder is still running.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            TmpStr = WDM & "1." & RStr
            tStr1 = 0
            On Error Resume Next
            tStr1 = FileLen(TmpStr)
            TmpStr = WDM & "2." & RStr
            On Error Resume Next
            tStr1 = tStr1 + FileLen(TmpStr)
            TmpStr = WDM & "tmp." & RStr
            On Error Resume Next
            tStr1 = tStr1 + FileLen(TmpStr)
            TmpStr = WDM & "\tmp.mp3"
            On Error Resume Next
            tStr1 = tStr1 + FileLen(TmpStr)
            TmpStr = WDM & "\tmp1.mp3"
            On Error Resume Next
            tStr1 = tStr1 + FileLen(TmpStr)
            tStr1 = tStr1 / 1024
            tStr1 = tStr1 / 1024
            tStr1 = Math.Round(tStr1, 2) & "Mb"
            DG.Rows(PosS).Cells(4).Value = "预处理中" & tStr1
            If TypeMp3 <> tStr1 Then
                TypeMp3 = tStr1
                时间戳 = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, 时间戳, Now)) > ExpiredTime Then
                    Exit Do
                End If
            End If
        Loop

        Application.DoEvents()
        ReadyGo = True
        ' The list order is the join order: without ChBE the intro sits between the head and the
        ' tail, that is, at the cut point. With ChBE it is intro, remainder, outro.
        UStr = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked Then
            UStr = UStr & "file '" & ShortPath(WDM) & "tmp." & RStr & "'" & vbNewLine
            UStr = UStr & "file '" & ShortPath(WDM) & "1." & RStr & "'" & vbNewLine
            UStr = UStr & "file '" & ShortPath(WDM) & "2." & RStr & "'" & vbNewLine
        Else
            If mStr1 <> "" Then
                UStr = UStr & "file '" & ShortPath(WDM) & "1." & RStr & "'" & vbNewLine
            End If
            UStr = UStr & "file '" & ShortPath(WDM) & "tmp." & RStr & "'" & vbNewLine
            If mStr2 <> "" Then
                UStr = UStr & "file '" & ShortPath(WDM) & "2." & RStr & "'" & vbNewLine
            End If
        End If
        WriteToFile(TmpDir & "\list" & CStr(PosS) & ".txt", UStr, "GB2312")
        If KeepDir Then
            ' Mid from 3 drops the drive letter and colon, so "D:\Videos\" is mirrored under
            ' PubOut as "\Videos\".
            StrAllOutDir = Mid(DG.Rows(RowNo).Cells(2).Value, 3)
            TmpC = PubOut & StrAllOutDir
            If PathFileExists(TmpC) = False Then
                TmpC = PubOut & StrAllOutDir & "\"
                MakeSureDirectoryPathExists(TmpC)
            End If
        End If
        If Dir(PubOut & StrAllOutDir & LStr & "." & OutType) <> "" Then
            ' Fields are not zero-padded, so 9:05:07 gives the suffix "957".
            StrTime = Now.Hour & Now.Minute & Now.Second
            LStr = LStr & "_重名" & StrTime
        End If
        LogoArg = ""
        If ChLogo.Checked Then
            If ChSize.Checked Then
                BgSize = IpInsert
                BgTime = IpHeight
            Else
                BgSize = VidW
                BgTime = VidH
            End If
            ' The logo keeps its size unless it reaches the frame width or height, or covers more
            ' than 30% of the frame. In that case it is scaled to 30% of the frame width. For
            ' example, a 1000x500 logo on 1280x720 gives 0.384, which makes it 384 px wide.
            wdzc = 1
            If LogoW >= BgSize Or LogoH >= BgTime Or LogoW * LogoH > BgSize * BgTime * 0.3 Then
                wdzc = BgSize * 0.3 / LogoW
            End If
            LogoPath = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & CStr(PosS) & "\", NewSizeW, NewSizeH, StrLogoP, wdzc)
            ' 0 is bottom-right, 1 top-right, 2 top-left, 3 bottom-left, 4 top-centre and 5
            ' bottom-centre. Any other value leaves the logo at 0:0.
            Select Case PosLogo
                Case 0
                    LogoX = BgSize - NewSizeW
                    LogoY = BgTime - NewSizeH
                Case 1
                    LogoX = BgSize - NewSizeW
                    LogoY = 0
                Case 2
                    LogoX = 0
                    LogoY = 0
                Case 3
                    LogoX = 0
                    LogoY = BgTime - NewSizeH
                Case 4
                    LogoX = (BgSize - NewSizeW) / 2
                    LogoY = 0
                Case 5
                    LogoX = (BgSize - NewSizeW) / 2
                    LogoY = BgTime - NewSizeH
            End Select
            LogoArg = " -i " & QuoteArg(ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & CStr(PosS) & "\") & LogoPath) & " -filter_complex ""overlay=" & LogoX & ":" & LogoY & ":1"" -b 350K"
            ' An empty LogoPath from ImageScale means no overlay is added.
            If LogoPath = "" Then LogoArg = ""
        End If
        ' With a logo, the joined file is written to the work folder and moved to PubOut later.
        ' Without one, it goes straight to PubOut.
        If ChLogo.Checked Then
            CmdStr = "CutMedia -f concat -i " & QuoteArg(TmpDir & "\list" & CStr(PosS) & ".txt") & " " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & QuoteArg(ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & CStr(PosS) & "\") & LStr & "." & OutType)
            StrNew = Strings.Left(StrDir, 3) & "Thrs\" & CStr(PosS) & "\" & LStr & "." & OutType
            SavePath = Strings.Left(StrDir, 3) & "Thrs\" & CStr(PosS) & "\"
        Else
            CmdStr = "CutMedia -f concat -i " & QuoteArg(TmpDir & "\list" & CStr(PosS) & ".txt") & " " & LogoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & QuoteArg(ShortPath(PubOut & StrAllOutDir) & LStr & "." & OutType)
            StrNew = PubOut & StrAllOutDir & LStr & "." & OutType
            SavePath = PubOut & StrAllOutDir
        End If
        CmdStr = Replace(CmdStr, "  ", " ")
        CmdStr = Replace(CmdStr, " -f mpg ", " -f mpeg ")
        Shell(CmdStr, AppWinStyle.Hide)
        ' The source audio is cut at the same point as the video. The head overwrites tmp.mp3 and
        ' the tail goes to tmp2.mp3. In the B/E modes only the part after StrLen is kept, in
        ' tmp2.mp3 for ChB and tmp.mp3 for ChE.
        If ChBE.Checked = False Then
            On Error Resume Next
            FileCopy(WDM & "\tmp.mp3", WDM & "\M.mp3")
            ConStr1 = " -ss 00:00:00 -t " & StrLen & " "
            StrNewM1 = ""
            StrNewM2 = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                StrNewM1 = "CutMedia -ss " & StrLen & ".000 -i " & ShortPath(WDM) & "\M.mp3 -y " & ShortPath(WDM) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(StrNewM1, AppWinStyle.Hide)
            Else
                If mStr1 <> "" Then
                    StrNewM1 = "CutMedia " & ConStr1 & " -i " & ShortPath(WDM) & "\M.mp3 -y " & ShortPath(WDM) & "tmp.mp3"
                End If
                If mStr2 <> "" Then
                    StrNewM2 = "CutMedia -ss " & StrLen & ".000 -i " & ShortPath(WDM) & "\M.mp3 -y " & ShortPath(WDM) & "tmp2.mp3"
                End If
                If mStr1 <> "" Then
                    Shell(StrNewM1, AppWinStyle.Hide)
                End If
                If mStr2 <> "" Then
                    Shell(StrNewM2, AppWinStyle.Hide)
                End If
            End If
        End If
        TypeMp3 = ""
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            Application.DoEvents()
            tStr1 = 0
            On Error Resume Next
            tStr1 = tStr1 + FileLen(StrNew)
            tStr1 = tStr1 / 1024
            tStr1 = tStr1 / 1024
            tStr1 = Math.Round(tStr1, 2) & "Mb"
            DG.Rows(PosS).Cells(4).Value = "视频合并中" & tStr1
            If TypeMp3 <> tStr1 Then
                TypeMp3 = tStr1
                时间戳 = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, 时间戳, Now)) > ExpiredTime Then
                    Exit Do
                End If
            End If
        Loop
        On Error Resume Next
        Kill(StrLogoP)
        On Error Resume Next
        Len1 = FileLen(WDM & "\1." & RStr)
        ' A part that was never produced counts as length 10, so only a part file of zero length
        ' marks the row as failed.
        If Dir(WDM & "\1." & RStr) = "" Then Len1 = 10
        On Error Resume Next
        Len2 = FileLen(WDM & "\2." & RStr)
        If Dir(WDM & "\2." & RStr) = "" Then Len2 = 10
        On Error Resume Next
        Len3 = FileLen(WDM & "\tmp." & RStr)
        If Len1 = 0 Or Len2 = 0 Or Len3 = 0 Then
            OutCount = OutCount + 1
            DG.Rows(PosS).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            ' The audio list follows the same order as the video list. Head and tail are included
            ' only when their commands were built, and files of 5 bytes or less are left out.
            If ChSec.Checked Then
                UStr = "#以下为待合并的音频列表" & vbNewLine
                If ChBE.Checked Then
                    UStr = UStr & "file '" & ShortPath(WDM) & "tmp1.mp3'" & vbNewLine
                    UStr = UStr & "file '" & ShortPath(WDM) & "tmp.mp3'" & vbNewLine
                    UStr = UStr & "file '" & ShortPath(WDM) & "tmp2.mp3'" & vbNewLine
                Else
                    tStr1 = Len(mStr1)
                    If tStr1 > 10 Then
                        If FileLen(WDM & "\tmp.mp3") > 5 Then
                            UStr = UStr & "file '" & ShortPath(WDM) & "tmp.mp3'" & vbNewLine
                        End If
                    End If
                    If FileLen(WDM & "\tmp1.mp3") > 5 Then
                        UStr = UStr & "file '" & ShortPath(WDM) & "tmp1.mp3'" & vbNewLine
                    End If
                    tStr1 = Len(mStr2)
                    If tStr1 > 10 Then
                        If FileLen(WDM & "\tmp2.mp3") > 5 Then
                            UStr = UStr & "file '" & ShortPath(WDM) & "tmp2.mp3'" & vbNewLine
                        End If
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & CStr(PosS) & ".txt", UStr, "GB2312")
                StrKeep = StrNew
                StrMMg = "CutMedia -f concat -i " & QuoteArg(递归读取文件.TmpDir & "\list2" & CStr(PosS) & ".txt") & " -y -q:a 0 " & ShortPath(WDM) & "m.mp3"
                Shell(StrMMg, AppWinStyle.Hide)
                TypeMp3 = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    tStr1 = 0
                    On Error Resume Next
                    tStr1 = tStr1 + FileLen(WDM & "m.mp3")
                    tStr1 = tStr1 / 1024
                    tStr1 = tStr1 / 1024
                    tStr1 = Math.Round(tStr1, 2) & "Mb"
                    DG.Rows(PosS).Cells(4).Value = "音频校验中" & tStr1
                    If TypeMp3 <> tStr1 Then
                        TypeMp3 = tStr1
                        时间戳 = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, 时间戳, Now)) > ExpiredTime Then
                            Exit Do
                        End If
                    End If
                Loop
                StrNew = StrKeep
                TStr = StrNew
                Pos = InStrRev(TStr, "\")
                TName = "T" & Mid(TStr, Pos + 1)
                ' The rebuilt m.mp3 is the first input and the joined video the second. The result
                ' is written beside the video with a "T" prefix and then copied over it.
                StrMMg = "CutMedia.exe -i " & QuoteArg(ShortPath(WDM) & "m.mp3") & " " & "-i " & QuoteArg(ShortPath(Strings.Left(TStr, Pos)) & Mid(TStr, Pos + 1)) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & QuoteArg(ShortPath(Strings.Left(TStr, Pos)) & TName)
                Shell(StrMMg, AppWinStyle.Hide)
                TypeMp3 = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    Application.DoEvents()
                    CheckPath = Strings.Left(TStr, Pos) & TName
                    tStr1 = 0
                    On Error Resume Next
                    tStr1 = tStr1 + FileLen(CheckPath)
                    tStr1 = tStr1 / 1024
                    tStr1 = tStr1 / 1024
                    tStr1 = Math.Round(tStr1, 2) & "Mb"
                    DG.Rows(PosS).Cells(4).Value = "视频校验中" & tStr1
                    If TypeMp3 <> tStr1 Then
                        TypeMp3 = tStr1
                        时间戳 = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, 时间戳, Now)) > ExpiredTime Then
                            Exit Do
                        End If
                    End If
                Loop
                On Error Resume Next
                If Dir(Strings.Left(TStr, Pos) & TName) <> "" Then Kill(TStr)
                On Error Resume Next
                FileCopy(Strings.Left(TStr, Pos) & TName, StrNew)
                On Error Resume Next
                Kill(Strings.Left(TStr, Pos) & TName)
            End If
            StrLt = ""
            If ChBE.Checked = True Then StrLt = stm
66:
            SaveSetting(AppTitle, "Default", "Cmd1", "V" & StrNew)
            Pos = InStrRev(StrNew, "\")
            StrBack = PubOut & StrAllOutDir & LStr & CurOrder
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd1", "")
            Loop Until InStr(Pos, "V") = 0
            SaveSetting(AppTitle, "Default", "Cmd1", "")
            ' Val stops at the first non-digit, so "01:02:03.5" gives 3600 + 120 + 3.5 = 3723.5
            ' seconds.
            DTime1 = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            tStr1 = DG.Rows(PosS).Cells(3).Value
            DTime2 = Val(tStr1) * 3600 + Val(Mid(tStr1, 4)) * 60 + Val(Mid(tStr1, 7))
            tStr1 = AdArr(AdIdx)
            tStr1 = Split(tStr1, "|")
            tStr1 = tStr1(0)
            DTime = Val(tStr1) * 3600 + Val(Mid(tStr1, 4)) * 60 + Val(Mid(tStr1, 7))
            tStr1 = 0
            tStr1 = AdEArr(LnCount)
            tStr1 = Split(tStr1, "|")
            tStr1 = tStr1(0)
            DTime3 = Val(tStr1) * 3600 + Val(Mid(tStr1, 4)) * 60 + Val(Mid(tStr1, 7))
            If ChBE.Checked = False Then DTime3 = 0
            ' The expected length is the source length plus the intro, plus the outro only with
            ' ChBE. For example, 600 + 10 + 5 against an output of 614 differs by 1, which passes
            ' when Fail is 2. OmitPlay skips the check.
            If Math.Abs(DTime1 - DTime2 - DTime - DTime3) >= CDbl(Fail.Value) And OmitPlay = False Then
                NoGood = True
            Else
                NoGood = False
            End If
            ' On failure the joined file is deleted and the source is copied into the output
            ' folder under the current name.
            If NoGood Then
                OutCount = OutCount + 1
                DG.Rows(PosS).Cells(4).Value = "失败，有输出成，请人工校验"
                TmpC = PubOut & "失败集"
                If PathFileExists(TmpC) = False Then
                    TmpC = PubOut & "失败集\"
                    MakeSureDirectoryPathExists(TmpC)
                End If
                On Error Resume Next
                Kill(StrNew)
                On Error Resume Next
                FileCopy(LowStrCO, StrBack)
            Else
                DG.Rows(PosS).Cells(4).Value = "Ok"
            End If
            If ChLogo.Checked Or ChKeep.Checked Then
                On Error Resume Next
                Rename(StrNew, PubOut & StrAllOutDir & LStr & "." & OutType)
            End If
        End If

        Application.DoEvents()
        ReadyGo = False
        On Error Resume Next
        Kill(WDM & "\temp" & CurOrder)
        On Error Resume Next
        Kill(DG.Rows(PosS).Cells(2).Value & "\temp" & CurOrder)
        On Error Resume Next
        Kill(WDM & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(PosS).Cells(2).Value & "\temp.avi")

        ' Setting these flags tells the caller the row is finished.
        Dim vn As Object = 1
        RunCutOver(1) = True
        MyNext = True
    End Sub

    ''' <summary>
    ''' Wraps a path in double quotes so spaces stay inside one argument. The value is otherwise
    ''' passed as is.
    ''' </summary>
    Private Function QuoteArg(ByVal value As String) As String
        Return """" & value & """"
    End Function

End Class
