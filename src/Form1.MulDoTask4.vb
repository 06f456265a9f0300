Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles one grid row. It cuts the clip, renders the intro and outro pieces, joins them, can
    ''' add a logo and rebuild the audio, then checks the length and writes the status to cell 4.
    ''' </summary>
    Private Sub MulDoTask4(ByVal Info As Object)
        Dim StartVal As Object
        Dim a As Object, b As String
        Dim i, j, TmpI As Long
        Dim Cmd2, Cmd21, CMd22, CmdPre1, Cmd0, Cmd20 As String
        Dim k As Long, tmp2, tmp3 As Object, Tmp4 As String
        Dim MyGoOn, MyKeep As Boolean
        Dim StrArr() As String
        Dim MyInex As Long
        Dim MyInFlag As Boolean
        Dim wm, wm2, ProcStr, ProcStr2, RightName As String
        Dim LogoS1 As String
        Dim ExtStr, NewW, NewH As String
        Dim TTT As DateTime
        TTT = Now
        wm = ""
        wm2 = ""
        ProcStr = ""
        ProcStr2 = ""
        ExtStr = "mp4"
        MyGoOn = True
        i = DoI
        MyKeep = ChKeep.Checked
        RightName = ""
        TmpI = 0
        j = 0
        k = 0
        MyInFlag = False
        Dim StrDate As Object

        Dim DirPath1 As String
        Dim StrAppend As String
        Dim InPath1 As String
        Dim InPath22 As String
        Dim InPath11, InPath12 As String
        Dim JoinDir, JoinFile As String
        Dim OutName As String
        Dim FileTime As String
        Dim OutFYJ As String
        Dim StrList As String
        FileTime = ""

        InPath1 = ""
        InPath22 = ""
        Dim VidT As Long
        Dim StrCut As String
        StrCut = ""
        Dim StrT, StrInSf As String
        Dim StrJoin As String
        Dim fC As Object, mF As Object
        Dim StrF As Object
        Dim B1 As String, B2 As String, BContinue As Boolean, BContinue2 As Boolean
        Dim tmp1 As Object
        Dim StrOut1, StrOut2 As String
        Dim StrLogoShort As String = ""
        Dim CropW As Long, CropH As Long

        LogoS1 = ""

        ' Info holds six "*"-separated fields: row index, AdArr index, intro path, AdEArr index,
        ' outro path and cut point. Fewer fields raise an index error here.
        StrArr = Split(Info, "*")
        TmpI = Val(StrArr(0))
        j = Val(StrArr(1))
        InPath1 = StrArr(2)
        k = Val(StrArr(3))
        InPath22 = StrArr(4)
        StrCut = StrArr(5)
        ' Cleared on entry and set again on both ways out, including the early return at the
        ' cut-point check.
        RunCutOver(4) = False
        MyInex = TmpI
        NewW = NewWW
        NewH = NewHH

        ' The source path is cell 2, cell 0 and cell 1 minus its first character, joined with no
        ' separator added. A cell 1 of "_.mp4" gives an1 ".mp4" and, without conversion, StrT
        ' "mp4".
        Dim an1 As String = DG.Rows(MyInex).Cells(1).Value
        an1 = Mid(an1, 2)
        Dim MM As String = DG.Rows(MyInex).Cells(0).Value
        StrInSf = DG.Rows(MyInex).Cells(2).Value & MM & an1


        Dim PathE As String
        PathE = StrInSf
        If ChConv.Checked = True Then
            StrT = CmbOutConvTypeText
        Else
            StrT = LCase(Mid(an1, 2))
        End If

        Dim flag1 As Boolean = False

        If InStr(".rmvb .rm", LCase(an1)) <> 0 Then flag1 = True


        ' Cell 3 holds the duration with a fraction. Everything from the last "." on is cut off
        ' before CDate, so the cell must contain a dot. tmp2 becomes the seconds from the cut
        ' point to the end.
        Pos = InStrRev(DG.Rows(MyInex).Cells(3).Value, ".")
        tmp2 = Strings.Left(DG.Rows(MyInex).Cells(3).Value, Pos - 1)
        StartVal = tmp2
        tmp2 = CDate(tmp2)

        tmp2 = DateDiff("s", CDate(StrCut), tmp2)

        ' TS1.Text and StartVal are compared as text, so both need the same zero-padded hh:mm:ss
        ' layout.
        If (tmp2 <= 0) And (TS1.Text >= StartVal) And (OmitPlay = False) Then

            DG.Rows(MyInex).Cells(4).Value = "起点异常，失败"
            RunCutOver(4) = True
            Exit Sub '完成任务4
        End If
        ' Handshake with GetMediaTime.exe through the registry value Cmd4. A "V" prefix marks a
        ' pending request. The loop has no time limit and runs until the helper writes back a
        ' value without "V", which is then taken as the clip duration.
        If OmitPlay = True Then
            SaveSetting(AppTitle, "Default", "Cmd4", "V" & StrInSf)
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd4", "")
            Loop While InStr(Pos, "V") <> 0
            SaveSetting(AppTitle, "Default", "Cmd4", "")
            DG.Rows(MyInex).Cells(3).Value = Pos
        End If

        StrDate = "00:00:00"
        StrAppend = " -ss " & StrDate & " -t " & StrCut & " "


        Dim InPath2, InPath3 As String
        ' From here to the end of the method every runtime error is skipped and the next statement
        ' runs; the later On Error Resume Next lines only repeat this. A failed FileLen leaves its
        ' target unchanged, so a missing file adds nothing to a running total.
        On Error Resume Next
        ' The file name keeps its leading backslash, so ShortPath(folder) & name rebuilds the
        ' path. "C:\a\b.mp4" gives InPath3 "C:\a" and InPath2 "\b.mp4".
        Pos = InStrRev(InPath1, "\")
        InPath2 = Mid(InPath1, Pos)
        InPath3 = Strings.Left(InPath1, Pos - 1)

        Pos = InStrRev(InPath22, "\")
        On Error Resume Next
        InPath12 = Mid(InPath22, Pos)
        On Error Resume Next
        InPath11 = Strings.Left(InPath22, Pos - 1)

        Dim StrDotExt, StrDotExt1, StrDotExt2 As String
        ' The same variable holds the dot position and then the lowercase extension;
        ' "D:\v\Clip.MP4" gives "mp4".
        StrDotExt = InStrRev(StrInSf, ".") '文件后缀 分割点
        StrDotExt = LCase(Mid(StrInSf, StrDotExt + 1))
        StrDotExt1 = InStrRev(InPath1, ".") '文件后缀 分割点
        StrDotExt1 = LCase(Mid(InPath1, StrDotExt1 + 1))

        StrDotExt2 = InStrRev(InPath22, ".") '文件后缀 分割点
        StrDotExt2 = LCase(Mid(InPath22, StrDotExt2 + 1))


        Application.DoEvents()
        Dim DirPath4 As String
55:
        ' Each grid row works in its own folder: the drive root of StrDir plus Thrs\ and the row
        ' index, e.g. "D:\Thrs\3\". PathFileExists returns 0 when the folder is missing.
        DirPath4 = Strings.Left(StrDir, 3) & "Thrs\" & MyInex
        If PathFileExists(DirPath4) = 0 Then
            DirPath4 = Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\"
            MakeSureDirectoryPathExists(DirPath4)
        End If


        DirPath1 = Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\"

        Dim zStr2 As String
        zStr2 = " -q:v " & TQ.Value & " "
        If ChSize.Checked = True Then
            ' Every piece gets the same bitrate, 44100 Hz audio and 25 fps so the concat step can
            ' join them. 1 is the part before the cut and 2 the part after it.
            Cmd0 = "CutMedia -ss 00:00:00.000 -t " & StrCut & " -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & MM & an1 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " -s " & NewW & ":" & NewH & " " & ShortPath(DirPath1) & "1." & StrT
            Cmd20 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & MM & an1 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " -s " & NewW & ":" & NewH & " " & ShortPath(DirPath1) & "2." & StrT
        Else
            Cmd0 = "CutMedia -ss 00:00:00.000 -t " & StrCut & " -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & MM & an1 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " " & ShortPath(DirPath1) & "1." & StrT
            Cmd20 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & MM & an1 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " " & ShortPath(DirPath1) & "2." & StrT
        End If
        ' With intro and outro, 1 is the clip after the cut and 2 is the outro. With ChE, 1 is the
        ' clip after the cut and the inserted clip follows it. With ChB, only 2 is made and the
        ' inserted clip goes first. Otherwise the clip is split around the inserted one, and the
        ' head is dropped when TMid.Tag is 0.
        If ChBE.Checked = True Then
            Cmd0 = ""
            If ChSize.Checked = True Then
                Cmd20 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & MM & an1 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " -s " & NewW & ":" & NewH & " " & ShortPath(DirPath1) & "1." & StrT
            Else
                Cmd20 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & MM & an1 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " " & ShortPath(DirPath1) & "1." & StrT
            End If
        ElseIf ChE.Checked = True Then
            Cmd0 = "CutMedia -ss " & StrCut & ".000 -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & MM & an1 & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & IIf(ChSize.Checked, " -s " & NewW & ":" & NewH, "") & " " & ShortPath(DirPath1) & "1." & StrT
            Cmd20 = ""
        ElseIf ChB.Checked = True Then
            Cmd0 = ""
        Else
            If TMid.Tag = 0 Then
                Cmd0 = ""
            End If
            a = DG.Rows(MyInex).Cells(3).Value
            ' This is a text comparison: the tail is dropped when the cut point is at or past the
            ' duration in cell 3.
            If StrCut >= a Then Cmd20 = ""
        End If

        Pos = InStrRev(InPath1, "\")
        JoinDir = Strings.Left(InPath1, Pos)
        JoinFile = Mid(InPath1, Pos + 1)

        Dim B4 As Object, B5 As Object
        B4 = DG.Rows(MyInex).Cells(6).Value
        B5 = DG.Rows(MyInex).Cells(7).Value

        ' AdArr and AdEArr entries hold "duration|width|height", read as a(0), a(1) and a(2).
        a = AdArr(j)

        a = Split(a, "|")

        If ChSize.Checked = True Then
            B4 = NewW
            B5 = NewH
        End If

        ' Only the second test below decides BContinue. The intro is re-encoded to tmp when its
        ' stored width, height or extension differs from the target.
        If B4 <> B1 Or B5 <> B2 Then
            B1 = B4
            B2 = B5
            BContinue = True
        Else
            BContinue = False
        End If
        If B4 <> a(1) Or B5 <> a(2) Or StrDotExt1 <> StrT.ToLower() Then
            BContinue = True
        Else
            BContinue = False
        End If

        Dim StrJ As String
        If ChSize.Checked = True Then
            StrJ = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(JoinDir) & JoinFile & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " -s " & NewW & ":" & NewH & " " & ShortPath(DirPath1) & "tmp." & StrT
        Else
            StrJ = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(JoinDir) & JoinFile & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " -s " & B4 & ":" & B5 & " " & ShortPath(DirPath1) & "tmp." & StrT
        End If


        If ChBE.Checked = True Then
            Pos = InStrRev(InPath22, "\")
            JoinDir = Strings.Left(InPath22, Pos)
            JoinFile = Mid(InPath22, Pos + 1)

            B4 = DG.Rows(MyInex).Cells(6).Value
            B5 = DG.Rows(MyInex).Cells(7).Value

            a = AdEArr(k)

            a = Split(a, "|")

            If ChSize.Checked = True Then
                B4 = NewW
                B5 = NewH
            End If

            If B4 <> B1 Or B5 <> B2 Then
                B1 = B4
                B2 = B5
                BContinue2 = True
            Else
                BContinue2 = False
            End If
            If B4 <> a(1) Or B5 <> a(2) Or (ChBE.Checked And StrDotExt2 <> StrT.ToLower() And StrDotExt2 <> "") Then
                BContinue2 = True
            Else
                BContinue2 = False
            End If

            If ChSize.Checked = True Then
                StrJoin = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(JoinDir) & JoinFile & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " -s " & NewW & ":" & NewH & " " & ShortPath(DirPath1) & "2." & StrT
            Else
                StrJoin = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(JoinDir) & JoinFile & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & zStr2 & " -s " & B4 & ":" & B5 & " " & ShortPath(DirPath1) & "2." & StrT
            End If

        End If
        Cmd21 = DirPath1 & "1." & StrT
        CMd22 = DirPath1 & "2." & StrT
        Dim StrTmp9 As String
        StrTmp9 = DirPath1 & "tmp." & StrT

        OutName = Cmd21

        Cmd2 = Cmd0
        Cmd2 = Replace(Cmd2, "  ", " ")
        Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")

        If Cmd2 <> "" Then Shell(Cmd2, AppWinStyle.Hide)

        Cmd2 = Cmd20
        Cmd2 = Replace(Cmd2, "  ", " ")
        Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")

        If Cmd2 <> "" Then Shell(Cmd2, AppWinStyle.Hide)

        ' Audio is extracted beside the video pieces: tmp.mp3 from the main clip, tmp1.mp3 from
        ' the intro and, with an outro, tmp2.mp3.
        CmdPre1 = "CutMedia -i """ & ShortPath(DG.Rows(MyInex).Cells(2).Value) & MM & an1 & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(DirPath1) & "tmp.mp3"
        Shell(CmdPre1, AppWinStyle.Hide)

        CmdPre1 = "CutMedia -i """ & ShortPath(InPath3) & InPath2 & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(DirPath1) & "tmp1.mp3"
        Shell(CmdPre1, AppWinStyle.Hide)

        If ChBE.Checked = True Then
            CmdPre1 = "CutMedia -i """ & ShortPath(InPath11) & InPath12 & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(DirPath1) & "tmp2.mp3"
            Shell(CmdPre1, AppWinStyle.Hide)

            Cmd2 = StrJoin
            Cmd2 = Replace(Cmd2, "  ", " ")
            Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")
            Shell(StrJoin, AppWinStyle.Hide)
        End If

        If BContinue = True Then
            Cmd2 = StrJ

            OutName = StrTmp9
            Cmd2 = Replace(Cmd2, "  ", " ")
            Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")
            Shell(Cmd2, AppWinStyle.Hide)
        Else
            FileCopy(InPath1, StrTmp9)
        End If
        ' Shell returns at once, so the commands above run side by side. This loop waits until
        ' CheckApplicationIsRunMe no longer reports CutMedia.exe, or until the summed size,
        ' rounded to 0.01 MB, has stayed the same for more than 30 seconds.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")


            Application.DoEvents()


            b = DirPath1 & "1." & StrT
            a = 0
            On Error Resume Next
            a = FileLen(b)

            b = DirPath1 & "2." & StrT
            On Error Resume Next
            a = a + FileLen(b)

            b = DirPath1 & "tmp." & StrT
            On Error Resume Next
            a = a + FileLen(b)

            b = DirPath1 & "\tmp.mp3"
            On Error Resume Next
            a = a + FileLen(b)

            b = DirPath1 & "\tmp1.mp3"
            On Error Resume Next
            a = a + FileLen(b)
            a = a / 1024
            a = a / 1024

            a = Math.Round(a, 2) & "Mb"
            DG.Rows(MyInex).Cells(4).Value = "预处理中" & a

            If FileTime <> a Then
                FileTime = a
                TTT = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, TTT, Now)) > 30 Then
                    Exit Do
                End If
            End If

        Loop
        Application.DoEvents()

        Dim LittleName As String
        Dim OutVidS, OutVidR As Boolean

        OutVidS = True
        ' List order sets the play order. With intro and outro it is intro, clip, outro. Otherwise
        ' it is head, inserted clip, tail, leaving out any part whose command was cleared.
        StrList = "#这是待合并的媒体文件列表" & vbNewLine
        If ChBE.Checked = True Then
            StrList = StrList & "file '" & ShortPath(DirPath1) & "tmp." & StrT & "'" & vbNewLine
            StrList = StrList & "file '" & ShortPath(DirPath1) & "1." & StrT & "'" & vbNewLine
            StrList = StrList & "file '" & ShortPath(DirPath1) & "2." & StrT & "'" & vbNewLine
        Else
            If Cmd0 <> "" Then StrList = StrList & "file '" & ShortPath(DirPath1) & "1." & StrT & "'" & vbNewLine
            StrList = StrList & "file '" & ShortPath(DirPath1) & "tmp." & StrT & "'" & vbNewLine
            If Cmd20 <> "" Then StrList = StrList & "file '" & ShortPath(DirPath1) & "2." & StrT & "'" & vbNewLine
        End If
        WriteToFile(TmpDir & "\list" & MyInex & ".txt", StrList, "GB2312")

        If MyKeep = True Then
            ' Keeps the source folder below PubOut by dropping the drive letter; a cell 2 of
            ' "D:\a\b\" gives "\a\b\".
            RightName = Mid(DG.Rows(TmpI).Cells(2).Value, 3)
            If PathFileExists(PubOut & RightName) = 0 Then
                MakeSureDirectoryPathExists(PubOut & RightName & "\")
            End If

        End If

        ' A name clash gets "_重名" plus the unpadded hour, minute and second, so 9:05:07 gives
        ' "957".
        If Dir(PubOut & RightName & MM & "." & ExtStr) <> "" Then

            Dim str33 As String
            str33 = Now.Hour & Now.Minute & Now.Second
            MM = MM & "_重名" & str33
        End If

        Dim strLogo As String
        strLogo = ""
        If ChLogo.Checked = True Then

            Dim WPosLogo, HPosLogo, WPosSp, HPosSp As Long

            If ChSize.Checked = True Then
                WPosSp = NewW
                HPosSp = NewH
            Else
                WPosSp = B4
                HPosSp = B5
            End If
            Dim CntResize As Double
            CntResize = 1
            ' A logo that is not smaller than the frame on either side, or covers more than 30% of
            ' its area, is scaled to 30% of the frame width. An 800-pixel logo on a 1280 frame
            ' gives 1280*0.3/800 = 0.48.
            If LogoW >= WPosSp Or LogoH >= HPosSp Or LogoW * LogoH > WPosSp * HPosSp * 0.3 Then
                CntResize = WPosSp * 0.3 / LogoW
            End If
            StrLogoShort = ImageScale(Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\", WPosLogo, HPosLogo, wm2, CntResize)

            ' CropW and CropH are the overlay x and y offsets of the logo's top-left corner. A
            ' 200x100 logo at bottom right of 1280x720 sits at 1080:620, and top centre gives x =
            ' 540.
            Select Case PosLogo
                Case 0
                    '右下
                    CropW = WPosSp - WPosLogo
                    CropH = HPosSp - HPosLogo
                Case 1
                    '右上
                    CropW = WPosSp - WPosLogo
                    CropH = 0
                Case 2
                    '左上
                    CropW = 0
                    CropH = 0
                Case 3
                    '左下
                    CropW = 0
                    CropH = HPosSp - HPosLogo
                Case 4
                    '上中
                    CropW = (WPosSp - WPosLogo) / 2
                    CropH = 0
                Case 5
                    '下中
                    CropW = (WPosSp - WPosLogo) / 2
                    CropH = HPosSp - HPosLogo
            End Select

            strLogo = " -i " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\") & StrLogoShort & " -filter_complex ""overlay=" & CropW & ":" & CropH & ":1"" -b 350K"
            ' Without a scaled logo file, the concat runs with no overlay.
            If StrLogoShort = "" Then strLogo = ""

        End If
        ' With a logo, the joined file is written in the work folder and moved to PubOut by the
        ' Rename further down. Without one it goes straight to PubOut.
        If ChLogo.Checked = True Then
            Cmd2 = "CutMedia -f concat -i " & TmpDir & "\list" & MyInex & ".txt " & strLogo & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\") & MM & "." & ExtStr
            OutName = Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\" & MM & "." & ExtStr
            LittleName = Strings.Left(StrDir, 3) & "Thrs\" & MyInex & "\"
        Else
            Cmd2 = "CutMedia -f concat -i " & TmpDir & "\list" & MyInex & ".txt " & strLogo & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & RightName) & MM & "." & ExtStr
            OutName = PubOut & RightName & MM & "." & ExtStr
            LittleName = PubOut & RightName
        End If

        Cmd2 = Replace(Cmd2, "  ", " ")
        Cmd2 = Replace(Cmd2, " -f mpg ", " -f mpeg ")
        Shell(Cmd2, AppWinStyle.Hide)

        ' Without an outro, the main audio is copied to M.mp3 and cut at the same point as the
        ' video. tmp.mp3 is overwritten with the head, or with the part after the cut for ChE
        ' (tmp2.mp3 for ChB), and the tail goes to tmp2.mp3.
        If ChBE.Checked = False Then
            On Error Resume Next
            FileCopy(DirPath1 & "\tmp.mp3", DirPath1 & "\M.mp3")
            StrAppend = " -ss 00:00:00 -t " & StrCut & " "
            StrOut1 = ""
            StrOut2 = ""
            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then
                StrOut1 = "CutMedia -ss " & StrCut & ".000 -i " & ShortPath(DirPath1) & "\M.mp3 -y " & ShortPath(DirPath1) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(StrOut1, AppWinStyle.Hide)
            Else
                If Cmd0 <> "" Then
                    StrOut1 = "CutMedia " & StrAppend & " -i " & ShortPath(DirPath1) & "\M.mp3 -y " & ShortPath(DirPath1) & "tmp.mp3"
                End If
                If Cmd20 <> "" Then
                    StrOut2 = "CutMedia -ss " & StrCut & ".000 -i " & ShortPath(DirPath1) & "\M.mp3 -y " & ShortPath(DirPath1) & "tmp2.mp3"
                End If
                If Cmd0 <> "" Then
                    Shell(StrOut1, AppWinStyle.Hide)
                End If
                If Cmd20 <> "" Then
                    Shell(StrOut2, AppWinStyle.Hide)
                End If
            End If
        End If

        FileTime = ""
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")


            Application.DoEvents()


            a = 0
            On Error Resume Next
            a = a + FileLen(OutName)
            a = a / 1024
            a = a / 1024

            a = Math.Round(a, 2) & "Mb"
            DG.Rows(MyInex).Cells(4).Value = "视频合并中" & a

            If FileTime <> a Then
                FileTime = a
                TTT = Now
            Else
                If Math.Abs(DateDiff(DateInterval.Second, TTT, Now)) > 30 Then
                    Exit Do
                End If
            End If

        Loop

        On Error Resume Next
        Kill(wm2)
        On Error Resume Next
        ' A missing 1 or 2 piece counts as 10 bytes, so a part skipped by the mode is not a
        ' failure; a zero-length piece fails the row.
        mF = FileLen(DirPath1 & "\1." & StrT)

        If Dir(DirPath1 & "\1." & StrT) = "" Then mF = 10

        On Error Resume Next
        fC = FileLen(DirPath1 & "\2." & StrT)

        If Dir(DirPath1 & "\2." & StrT) = "" Then fC = 10
        On Error Resume Next
        StrF = FileLen(DirPath1 & "\tmp." & StrT)

        If mF = 0 Or fC = 0 Or StrF = 0 Then
            VidT = VidT + 1
            DG.Rows(MyInex).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            ' Rebuilds the sound track. The mp3 pieces are joined in the video's order, skipping
            ' any of 5 bytes or less, then muxed with the joined video into a "T"-prefixed file
            ' that replaces it.
            If ChSec.Checked = True Then
                StrList = "#以下为待合并的音频列表" & vbNewLine
                If ChBE.Checked = True Then
                    StrList = StrList & "file '" & ShortPath(DirPath1) & "tmp1.mp3'" & vbNewLine
                    StrList = StrList & "file '" & ShortPath(DirPath1) & "tmp.mp3'" & vbNewLine
                    StrList = StrList & "file '" & ShortPath(DirPath1) & "tmp2.mp3'" & vbNewLine
                Else
                    a = Len(Cmd0)
                    ' A length over 10 means the head command was built; it is "" otherwise.
                    If a > 10 Then
                        If FileLen(DirPath1 & "\tmp.mp3") > 5 Then StrList = StrList & "file '" & ShortPath(DirPath1) & "tmp.mp3'" & vbNewLine
                    End If
                    If FileLen(DirPath1 & "\tmp1.mp3") > 5 Then StrList = StrList & "file '" & ShortPath(DirPath1) & "tmp1.mp3'" & vbNewLine
                    a = Len(Cmd20)
                    If a > 10 Then
                        If FileLen(DirPath1 & "\tmp2.mp3") > 5 Then StrList = StrList & "file '" & ShortPath(DirPath1) & "tmp2.mp3'" & vbNewLine
                    End If
                End If

                WriteToFile(递归读取文件.TmpDir & "\list2" & MyInex & ".txt", StrList, "GB2312")
                Dim OutFile1C As String
                OutFile1C = OutName
                CmdPre1 = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & MyInex & ".txt -y -q:a 0 " & ShortPath(DirPath1) & "m.mp3"

                Shell(CmdPre1, AppWinStyle.Hide)
                FileTime = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")


                    Application.DoEvents()

                    a = 0
                    On Error Resume Next
                    a = a + FileLen(DirPath1 & "m.mp3")
                    a = a / 1024
                    a = a / 1024

                    a = Math.Round(a, 2) & "Mb"
                    DG.Rows(MyInex).Cells(4).Value = "音频校验中" & a

                    If FileTime <> a Then
                        FileTime = a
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
                OutFile9 = "T" & Mid(StrC2, Pos + 1)

                CmdPre1 = "CutMedia.exe -i " & ShortPath(DirPath1) & "m.mp3" & " -i " & ShortPath(Strings.Left(StrC2, Pos)) & Mid(StrC2, Pos + 1) & " " & MyVBit & " -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(Strings.Left(StrC2, Pos)) & OutFile9
                Shell(CmdPre1, AppWinStyle.Hide)
                FileTime = ""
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

                    If FileTime <> a Then
                        FileTime = a
                        TTT = Now
                    Else
                        If Math.Abs(DateDiff(DateInterval.Second, TTT, Now)) > 30 Then
                            Exit Do
                        End If
                    End If
                Loop
                On Error Resume Next
                If Dir(Strings.Left(StrC2, Pos) & OutFile9) <> "" Then Kill(StrC2)
                On Error Resume Next

                FileCopy(Strings.Left(StrC2, Pos) & OutFile9, OutName)

                On Error Resume Next
                Kill(Strings.Left(StrC2, Pos) & OutFile9)
            End If

            Tmp4 = ""
            If ChBE.Checked = True Then
                Tmp4 = InPath22
            End If

66:
            SaveSetting(AppTitle, "Default", "Cmd4", "V" & OutName)

            Pos = InStrRev(OutName, "\")
            OutFYJ = PubOut & RightName & MM & an1
            Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)

            Do
                Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd4", "")
            Loop While InStr(Pos, "V") <> 0
            SaveSetting(AppTitle, "Default", "Cmd4", "")

            Dim MidTime1, MidTime2, MidTime3, MidTime4 As Double


            ' Val stops at the first colon, so "01:02:03.5" gives 1*3600 + 2*60 + 3.5 = 3723.5
            ' seconds. The text needs two-digit fields starting at positions 1, 4 and 7.
            MidTime1 = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
            a = DG.Rows(MyInex).Cells(3).Value
            MidTime2 = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            a = AdArr(j)
            a = Split(a, "|")
            a = a(0)
            MidTime3 = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))

            a = 0
            a = AdEArr(k)
            a = Split(a, "|")
            a = a(0)
            MidTime4 = Val(a) * 3600 + Val(Mid(a, 4)) * 60 + Val(Mid(a, 7))
            If ChBE.Checked = False Then MidTime4 = 0


            ' The row fails when the output length differs from main + intro + outro by at least
            ' Fail.Value seconds. For example, 120 + 10 + 5 = 135 against a measured 131 fails
            ' when Fail.Value is 3. The check is skipped when OmitPlay is set.
            If Math.Abs(MidTime1 - MidTime2 - MidTime3 - MidTime4) >= Fail.Value And OmitPlay = False Then
                OutVidR = True
            Else

                OutVidR = False
            End If
            If OutVidR = True Then
                VidT = VidT + 1

                DG.Rows(MyInex).Cells(4).Value = "失败，有输出，请人工校验"
                ' On failure the output is deleted, and the source file is copied into the
                ' output folder under MM plus the source extension.
                If PathFileExists(PubOut & "失败集") = 0 Then
                    MakeSureDirectoryPathExists(PubOut & "失败集" & "\")
                End If
                On Error Resume Next
                Kill(OutName)
                On Error Resume Next
                FileCopy(PathE, OutFYJ)
            Else

                DG.Rows(MyInex).Cells(4).Value = "Ok"
            End If

            If ChLogo.Checked = True Or ChKeep.Checked = True Then
                On Error Resume Next
                Rename(OutName, PubOut & RightName & MM & "." & ExtStr)

            End If
        End If

        Application.DoEvents()

        OutVidS = False


        On Error Resume Next
        Kill(DirPath1 & "\temp" & an1)
        On Error Resume Next
        Kill(DG.Rows(MyInex).Cells(2).Value & "\temp" & an1)
        On Error Resume Next
        Kill(DirPath1 & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(MyInex).Cells(2).Value & "\temp.avi")


        tmp3 = 1
        RunCutOver(4) = True

        Application.DoEvents()
        RunCutOver(4) = True
        MyNext = True

    End Sub


End Class
