' Splices a promo clip into one row's video at a cut time, with an optional end clip, a logo
' overlay and a rebuilt soundtrack, and writes progress and the result into cell 4 of that row.
' The media work is done by launching CutMedia.exe with Shell and polling until
' CheckApplicationIsRunMe stops reporting it or the watched file size stalls. The pieces are named
' 1, 2 and tmp and sit in a per-row work folder; a concat list orders them, and the list is joined
' into the output. Durations come from GetMediaTime.exe through the registry value Cmd6: the path
' is written with a 'V' prefix, and the value is read back until the prefix is gone. RunCutOver(6)
' is False while the work runs and is set back to True on the start-point failure exit and at the
' normal end.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class Form1
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Info must hold six '*'-separated fields in this order: the row number, the promo index into
	''' AdArr, the promo path, the end-clip index into AdEArr, the end-clip path, and the cut time
	''' as hh:mm:ss. The cut time needs no fraction because '.000' is appended to it later.
	''' </summary>
	Private Sub MulDoTask6(ByVal Info As Object)
        Dim tmpVal As Object
        Dim endAdIndex, adIndex As Long
        Dim ext, cmdLine, cmdPart1, cmdPart2, cmdTmp, cmdEnd, cmdAudio, listText As String
        Dim adName, endAdName, adDir, endAdDir As String
        Dim startDiff, durText As Object
        Dim adExt, endAdExt As String
        Dim isFailed As Boolean
        Dim parts() As String
        Dim rowIndex As Long
        Dim qualityArg, timeArg As String
        Dim keepDir As Boolean
        Dim logoScaledH, logoScaledW As Long
        Dim audioCmd1, audioCmd2 As String
        Dim fileExt As Object
        Dim logoArg As String
        Dim tempName As Object
        Dim logoFile As String = ""
        Dim needReencode, needEndReencode As Boolean
        Dim newHeight As String
        Dim logoTempFile As String = ""
        Dim baseName As Object
        Dim newWidth, lastHeight, lastSize, outExtension, lastWidth, subDir, backupPath, outFile, part1File, tmpFile As String
        Dim videoH, rowNo As Long
        Dim targetH, targetW As Object
        Dim videoW As Long
        Dim size1, size2 As Object
        Dim logoScale As Double
        Dim sourcePath As Object
        Dim sourceText As String
        ' lastSize and lastChange drive the stall check in every wait loop: a loop gives up once
        ' the reported size has stayed the same for more than 30 seconds.
        Dim lastChange As Date = Now
        lastSize = ""
        outExtension = "mp4"
        keepDir = ChKeep.Checked
        subDir = ""
        rowNo = 0
        adIndex = 0
        endAdIndex = 0
        Dim sizeTmp As Object
        Dim workDir, clipDir, clipName As String
        Dim outSeconds, srcSeconds, adSeconds, endAdSeconds As Double
        Dim cutTime As String
        Dim adPath As String = ""
        Dim endAdPath As String = ""
        cutTime = ""
        Dim overlayX, overlayY As Long
        Dim checkFile, mergedFile, savedOutFile As String
        Dim checkPath As Object
        Dim pathArg, dirArg As String

        ' Fewer than six fields raise an index error here, before error trapping is switched on.
        ' The end-clip path may be empty.
        parts = Split(Info, "*")
        rowNo = Val(parts(0))
        adIndex = Val(parts(1))
        adPath = parts(2)
        endAdIndex = Val(parts(3))
        endAdPath = parts(4)
        cutTime = parts(5)

        ' RunCutOver(6) stays False while this row is worked on.
        RunCutOver(6) = False
        rowIndex = rowNo
        newWidth = NewWW
        newHeight = NewHH
        ' Cell 1 loses its first character to give fileExt, and ext drops one more and is
        ' lower-cased, so ' .MP4' gives fileExt '.MP4' and ext 'mp4'. Cell 2 is used as a folder
        ' prefix joined straight to cell 0 and fileExt.
        fileExt = Mid(CStr(DG.Rows(rowIndex).Cells(1).Value), 2)
        baseName = DG.Rows(rowIndex).Cells(0).Value
        sourcePath = DG.Rows(rowIndex).Cells(2).Value & baseName & fileExt

        ' With ChConv the pieces use the type in CmbOutConvTypeText; otherwise they keep the
        ' source extension.
        If ChConv.Checked Then
            ext = CmbOutConvTypeText
        Else
            ext = LCase(Mid(CStr(fileExt), 2))
        End If
        sourceText = CStr(sourcePath)

        ' Cell 3 holds the source duration, and only the text before its last dot is kept, so
        ' '00:05:10.25' gives '00:05:10'. A value with no dot makes Pos zero, and Left then raises
        ' an error out of this method.
        Pos = InStrRev(CStr(DG.Rows(rowIndex).Cells(3).Value), ".")
        startDiff = VB.Left(CStr(DG.Rows(rowIndex).Cells(3).Value), Pos - 1)

        durText = startDiff
        startDiff = CDate(startDiff)
        ' startDiff becomes the seconds from the cut time to the end of the source: a cut of
        ' '00:01:30' against a duration of '00:05:10' gives 220.
        startDiff = DateDiff("s", CDate(cutTime), startDiff)
        ' A cut at or past the end fails the row when OmitPlay is off and TS1.Text is not below
        ' the duration. That second test compares the two as text, not as times.
        If startDiff <= 0 And TS1.Text >= durText And Not OmitPlay Then
            DG.Rows(rowIndex).Cells(4).Value = "起点异常，失败"
            RunCutOver(6) = True
            Exit Sub
        End If

        ' With OmitPlay, cell 3 is refreshed from GetMediaTime.exe. The loop keeps the UI pumping
        ' until Cmd6 no longer contains 'V', and then takes that value as the duration.
        If OmitPlay Then
            SaveSetting(AppTitle, "Default", "Cmd6", "V" & sourcePath)
            Shell(AppPath & "GetMediaTime.exe", vbHide)
            Do
                System.Windows.Forms.Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd6")
            Loop While InStr(CStr(Pos), "V")

            ' Cmd6 is emptied so the later duration check on the output starts from a clean value.
            SaveSetting(AppTitle, "Default", "Cmd6", "")
            DG.Rows(rowIndex).Cells(3).Value = Pos
        End If

        ' From here to the end, every runtime error is skipped and execution goes on with the next
        ' statement, so bad paths and failed file operations no longer stop the task.
        On Error Resume Next
        Pos = InStrRev(adPath, "\")
        ' adName keeps the leading backslash and adDir drops it, so ShortPath(adDir) & adName
        ' rebuilds the promo path.
        adName = Mid(adPath, Pos)
        adDir = VB.Left(adPath, Pos - 1)
        ' With an empty end-clip path, Pos is 0 and the Left call fails; the error is skipped and
        ' endAdDir stays empty.
        Pos = InStrRev(endAdPath, "\")
        On Error Resume Next
        endAdName = Mid(endAdPath, Pos)
        On Error Resume Next
        endAdDir = VB.Left(endAdPath, Pos - 1)

        ' adExt and endAdExt end up as the lower-case text after the last dot, such as 'mp4'; an
        ' empty path gives an empty string.
        adExt = InStrRev(adPath, ".")
        adExt = LCase(Mid(adPath, adExt + 1))
        endAdExt = InStrRev(endAdPath, ".")
        endAdExt = LCase(Mid(endAdPath, endAdExt + 1))
        System.Windows.Forms.Application.DoEvents()
55:
        ' Each row gets its own work folder built from the first three characters of StrDir,
        ' 'Thrs\' and the row number: StrDir starting 'E:\' with row 3 gives 'E:\Thrs\3\'.
        pathArg = VB.Left(StrDir, 3) & "Thrs\" & rowIndex

        If PathFileExists(pathArg) = 0 Then
            dirArg = VB.Left(StrDir, 3) & "Thrs\" & rowIndex & "\"
            MakeSureDirectoryPathExists(dirArg)
        End If
        workDir = VB.Left(StrDir, 3) & "Thrs\" & rowIndex & "\"
        ' TQ.Value is passed with -q:v to every piece cut here.
        qualityArg = " -q:v " & TQ.Value & " "
        If ChSize.Checked Then
            ' By default the source is cut in two at the cut time. cmdPart1 takes the start up to
            ' the cut into 1.ext, and cmdPart2 takes from the cut to the end into 2.ext. ChSize
            ' adds the NewWW by NewHH size.
            cmdPart1 = "CutMedia -ss 00:00:00.000 -t " & cutTime & " -i """ & ShortPath(CStr(DG.Rows(rowIndex).Cells(2).Value)) & baseName & fileExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " -s " & newWidth & ":" & newHeight & " " & ShortPath(workDir) & "1." & ext

            cmdPart2 = "CutMedia -ss " & cutTime & ".000 -i """ & ShortPath(CStr(DG.Rows(rowIndex).Cells(2).Value)) & baseName & fileExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " -s " & newWidth & ":" & newHeight & " " & ShortPath(workDir) & "2." & ext
        Else
            cmdPart1 = "CutMedia -ss 00:00:00.000 -t " & cutTime & " -i """ & ShortPath(CStr(DG.Rows(rowIndex).Cells(2).Value)) & baseName & fileExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " " & ShortPath(workDir) & "1." & ext

            cmdPart2 = "CutMedia -ss " & cutTime & ".000 -i """ & ShortPath(CStr(DG.Rows(rowIndex).Cells(2).Value)) & baseName & fileExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " " & ShortPath(workDir) & "2." & ext
        End If
        ' The mode flags then decide which pieces exist. ChBE drops the head and writes the part
        ' after the cut into 1.ext. ChE also writes that part into 1.ext but drops 2. ChB keeps
        ' only 2. Otherwise a TMid.Tag of 0 drops the head, and a cut at or past the duration
        ' drops the tail.
        If ChBE.Checked Then
            cmdPart1 = ""
            If ChSize.Checked Then
                cmdPart2 = "CutMedia -ss " & cutTime & ".000 -i """ & ShortPath(CStr(DG.Rows(rowIndex).Cells(2).Value)) & baseName & fileExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " -s " & newWidth & ":" & newHeight & " " & ShortPath(workDir) & "1." & ext

            Else
                cmdPart2 = "CutMedia -ss " & cutTime & ".000 -i """ & ShortPath(CStr(DG.Rows(rowIndex).Cells(2).Value)) & baseName & fileExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " " & ShortPath(workDir) & "1." & ext

            End If
        Else
            If ChE.Checked Then
                cmdPart1 = "CutMedia -ss " & cutTime & ".000 -i """ & ShortPath(CStr(DG.Rows(rowIndex).Cells(2).Value)) & baseName & fileExt & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & IIf(ChSize.Checked, " -s " & newWidth & ":" & newHeight, "") & " " & ShortPath(workDir) & "1." & ext

                cmdPart2 = ""
            Else
                If ChB.Checked Then
                    cmdPart1 = ""

                Else
                    If TMid.Tag = 0 Then
                        cmdPart1 = ""
                    End If

                    tmpVal = DG.Rows(rowIndex).Cells(3).Value

                    ' This is a text comparison with cell 3: a cut of '00:06:00' against
                    ' '00:05:10.25' is not smaller, so no tail piece is cut.
                    If cutTime >= tmpVal Then cmdPart2 = ""

                End If
            End If
        End If

        ' Unlike adDir above, clipDir keeps the trailing backslash, so it is joined straight to
        ' clipName.
        Pos = InStrRev(adPath, "\")
        clipDir = VB.Left(adPath, Pos)

        clipName = Mid(adPath, Pos + 1)
        targetW = DG.Rows(rowIndex).Cells(6).Value
        targetH = DG.Rows(rowIndex).Cells(7).Value
        ' AdArr entries are '|'-separated. Fields 1 and 2 are compared with the target width and
        ' height, and field 0 is read later as the promo's hh:mm:ss length.
        tmpVal = AdArr(adIndex)
        tmpVal = Split(CStr(tmpVal), "|")
        If ChSize.Checked Then
            targetW = newWidth
            targetH = newHeight
        End If
        If targetW <> lastWidth Or targetH <> lastHeight Then
            lastWidth = CStr(targetW)
            lastHeight = CStr(targetH)
            needReencode = True
        Else
            needReencode = False
        End If

        ' This test decides how the promo is prepared. If its size or extension differs from the
        ' target, it is re-encoded into tmp.ext; otherwise it is copied unchanged. For example, a
        ' promo listed as 1280 by 720 against a 1920 by 1080 row is re-encoded.
        If targetW <> tmpVal(1) Or targetH <> tmpVal(2) Or adExt <> ext.ToLower() Then needReencode = True Else needReencode = False

        If ChSize.Checked Then
            ' The promo is encoded from its start at the target size: NewWW by NewHH with ChSize,
            ' otherwise the size in cells 6 and 7.
            cmdTmp = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(clipDir) & clipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " -s " & newWidth & ":" & newHeight & " " & ShortPath(workDir) & "tmp." & ext
        Else
            cmdTmp = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(clipDir) & clipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " -s " & targetW & ":" & targetH & " " & ShortPath(workDir) & "tmp." & ext
        End If

        ' With ChBE the end clip is scaled the same way into 2.ext, so in this mode 2.ext holds
        ' the end clip instead of the source tail.
        If ChBE.Checked Then
            Pos = InStrRev(endAdPath, "\")
            clipDir = VB.Left(endAdPath, Pos)
            clipName = Mid(endAdPath, Pos + 1)
            targetW = DG.Rows(rowIndex).Cells(6).Value
            targetH = DG.Rows(rowIndex).Cells(7).Value
            ' AdEArr entries use the same '|' layout as AdArr.
            tmpVal = AdEArr(endAdIndex)
            tmpVal = Split(CStr(tmpVal), "|")
            If ChSize.Checked Then
                targetW = newWidth
                targetH = newHeight
            End If
            If targetW <> lastWidth Or targetH <> lastHeight Then
                lastWidth = CStr(targetW)
                lastHeight = CStr(targetH)
                needEndReencode = True
            Else
                needEndReencode = False
            End If

            ' This test uses the end clip's size and extension and keeps its result apart, so the
            ' promo's tmp re-encode further down still follows the promo's own decision.
            If targetW <> tmpVal(1) Or targetH <> tmpVal(2) Or (ChBE.Checked And endAdExt <> ext.ToLower() And endAdExt <> "") Then
                needEndReencode = True
            Else
                needEndReencode = False
            End If

            If ChSize.Checked Then
                cmdEnd = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(clipDir) & clipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " -s " & newWidth & ":" & newHeight & " " & ShortPath(workDir) & "2." & ext
            Else
                cmdEnd = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(clipDir) & clipName & """  -y -b 1530k -ab 192k -ar 44100 -r 25  " & qualityArg & " -s " & targetW & ":" & targetH & " " & ShortPath(workDir) & "2." & ext
            End If
        End If
        part1File = workDir & "1." & ext
        tmpFile = workDir & "tmp." & ext
        outFile = part1File
        cmdLine = cmdPart1
        ' Each command has its double spaces squeezed once and ' -f mpg ' rewritten to ' -f mpeg '
        ' before launch. An empty command means that piece is not wanted.
        cmdLine = Replace(cmdLine, "  ", " ")
        cmdLine = Replace(cmdLine, " -f mpg ", " -f mpeg ")
        ' Shell returns without waiting, so the cuts, the audio extractions and the promo encode
        ' all run alongside each other until the wait loop below.
        If cmdLine <> "" Then Shell(cmdLine, vbHide)
        cmdLine = cmdPart2
        cmdLine = Replace(cmdLine, "  ", " ")
        cmdLine = Replace(cmdLine, " -f mpg ", " -f mpeg ")
        If cmdLine <> "" Then Shell(cmdLine, vbHide)
        ' The full soundtracks are pulled out as stereo 44.1 kHz MP3: the source into tmp.mp3, the
        ' promo into tmp1.mp3 and, with ChBE, the end clip into tmp2.mp3.
        cmdAudio = "CutMedia -i """ & ShortPath(CStr(DG.Rows(rowIndex).Cells(2).Value)) & baseName & fileExt & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(workDir) & "tmp.mp3"
        Shell(cmdAudio, vbHide)
        cmdAudio = "CutMedia -i """ & ShortPath(adDir) & adName & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(workDir) & "tmp1.mp3"
        Shell(cmdAudio, vbHide)
        If ChBE.Checked Then
            cmdAudio = "CutMedia -i """ & ShortPath(endAdDir) & endAdName & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(workDir) & "tmp2.mp3"
            Shell(cmdAudio, vbHide)
            cmdLine = cmdEnd
            cmdLine = Replace(cmdLine, "  ", " ")
            cmdLine = Replace(cmdLine, " -f mpg ", " -f mpeg ")
            Shell(cmdEnd, vbHide)
        End If

        If needReencode Then
            cmdLine = cmdTmp
            outFile = tmpFile
            cmdLine = Replace(cmdLine, "  ", " ")
            cmdLine = Replace(cmdLine, " -f mpg ", " -f mpeg ")

            Shell(cmdLine, vbHide)
        Else
            ' When no re-encode is needed, a copy of the promo file itself becomes tmp.ext.
            FileCopy(adPath, tmpFile)
        End If

        ' Waits while CheckApplicationIsRunMe reports CutMedia.exe, showing the combined size in
        ' MB of the three pieces and two MP3 files; 5,242,880 bytes in total shows as '5Mb'.
        ' Missing files add nothing because their failed FileLen is skipped.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            System.Windows.Forms.Application.DoEvents()
            checkFile = workDir & "1." & ext
            tmpVal = 0
            On Error Resume Next
            tmpVal = FileLen(checkFile)
            checkFile = workDir & "2." & ext
            On Error Resume Next
            tmpVal = tmpVal + FileLen(checkFile)
            checkFile = workDir & "tmp." & ext
            On Error Resume Next
            tmpVal = tmpVal + FileLen(checkFile)
            checkFile = workDir & "\tmp.mp3"
            On Error Resume Next
            tmpVal = tmpVal + FileLen(checkFile)
            checkFile = workDir & "\tmp1.mp3"
            On Error Resume Next
            tmpVal = tmpVal + FileLen(checkFile)
            tmpVal = tmpVal / 1024 / 1024
            tmpVal = Math.Round(tmpVal, 2) & "Mb"
            DG.Rows(rowIndex).Cells(4).Value = "预处理中" & tmpVal
            If lastSize <> tmpVal Then
                lastSize = CStr(tmpVal)
                lastChange = Now
            Else
                If Math.Abs(DateDiff(VB.DateInterval.Second, lastChange, Now)) > 30 Then Exit Do
            End If
        Loop

        System.Windows.Forms.Application.DoEvents()
        ' The concat list puts the pieces in play order. With ChBE it is promo, main part, end
        ' clip; otherwise it is the head if one was cut, then the promo, then the tail if one was
        ' cut. The first line is a '#' comment.
        listText = "#" & "这是待合并的媒体文件列表" & vbCrLf
        If ChBE.Checked Then
            listText = listText & "file '" & ShortPath(workDir) & "tmp." & ext & "'" & vbCrLf
            listText = listText & "file '" & ShortPath(workDir) & "1." & ext & "'" & vbCrLf
            listText = listText & "file '" & ShortPath(workDir) & "2." & ext & "'" & vbCrLf
        Else
            If cmdPart1 <> "" Then
                listText = listText & "file '" & ShortPath(workDir) & "1." & ext & "'" & vbCrLf
            End If

            listText = listText & "file '" & ShortPath(workDir) & "tmp." & ext & "'" & vbCrLf
            If cmdPart2 <> "" Then
                listText = listText & "file '" & ShortPath(workDir) & "2." & ext & "'" & vbCrLf
            End If

        End If

        ' The list goes to list<row>.txt under 递归读取文件.TmpDir in GB2312, and the join command reads
        ' it from there.
        WriteToFile(递归读取文件.TmpDir & "\list" & rowIndex & ".txt", listText, "GB2312")
        If keepDir Then
            ' With ChKeep, the source folder is mirrored under PubOut by dropping the first two
            ' characters of cell 2, so 'D:\video\' gives subDir '\video\'.
            subDir = Mid(CStr(DG.Rows(rowNo).Cells(2).Value), 3)
            dirArg = PubOut & subDir
            If PathFileExists(dirArg) = 0 Then
                pathArg = PubOut & subDir & "\"
                MakeSureDirectoryPathExists(pathArg)
            End If
        End If
        ' An output name that already exists gets a fixed suffix plus the hour, minute and second
        ' without zero padding, so 14:05:09 adds '1459'.
        If Dir(PubOut & subDir & baseName & "." & outExtension, FileAttribute.Normal) <> "" Then
            baseName = baseName & "_重名" & Now.Hour & Now.Minute & Now.Second
        End If

        logoArg = ""
        If ChLogo.Checked Then
            If ChSize.Checked Then
                ' The logo is sized against the output frame: NewWW by NewHH with ChSize,
                ' otherwise the size in cells 6 and 7.
                videoW = CLng(newWidth) : videoH = CLng(newHeight)

            Else
                videoW = CLng(targetW) : videoH = CLng(targetH)

            End If

            logoScale = 1.0#

            ' A logo at least as wide or tall as the frame, or covering more than 30% of its area,
            ' is scaled to 30% of the frame width. For example, a 1400-wide logo on a 1280 by 720
            ' frame gets 1280 * 0.3 / 1400, about 0.274. Smaller logos keep scale 1.
            If LogoW >= videoW Or LogoH >= videoH Or LogoW * LogoH > videoW * videoH * 0.3 Then
                logoScale = videoW * 0.3 / LogoW
            End If

            ' ImageScale is given the row's work folder, logoScaledW, logoScaledH, logoTempFile
            ' and the scale. Its returned name is the overlay input, and the scaled width and
            ' height place the logo below.
            logoFile = ImageScale(VB.Left(StrDir, 3) & "Thrs\" & rowIndex & "\", logoScaledW, logoScaledH, logoTempFile, logoScale)

            ' PosLogo picks the spot: 0 bottom right, 1 top right, 2 top left, 3 bottom left, 4
            ' top centre, 5 bottom centre; any other value leaves the logo at 0,0. Centring is
            ' rounded into a Long, so (1280 - 201) / 2 = 539.5 is stored as 540.
            Select Case PosLogo
                Case 0
                    overlayX = videoW - logoScaledW
                    overlayY = videoH - logoScaledH
                Case 1
                    overlayX = videoW - logoScaledW
                    overlayY = 0
                Case 2
                    overlayX = 0
                    overlayY = 0
                Case 3
                    overlayX = 0
                    overlayY = videoH - logoScaledH
                Case 4
                    overlayX = (videoW - logoScaledW) / 2
                    overlayY = 0
                Case 5
                    overlayX = (videoW - logoScaledW) / 2
                    overlayY = videoH - logoScaledH
            End Select

            ' The logo becomes a second input placed by an overlay filter at x:y, with ' -b 350K'
            ' added. An empty name from ImageScale drops the whole logo argument.
            logoArg = " -i " & ShortPath(VB.Left(StrDir, 3) & "Thrs\" & rowIndex & "\") & logoFile & " -filter_complex " & ControlChars.Quote & "overlay=" & overlayX & ":" & overlayY & ":" & "1" & ControlChars.Quote & " -b 350K"

            If logoFile = "" Then logoArg = ""

        End If


        If ChLogo.Checked Then
            ' With a logo, the joined file is written in the row's work folder and renamed into
            ' PubOut at the end; without one, it goes straight to PubOut & subDir. MyVBit is
            ' inserted as it stands.
            cmdLine = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\" & "list" & rowIndex & ".txt " & logoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(VB.Left(StrDir, 3) & "Thrs\" & rowIndex & "\") & baseName & "." & outExtension

            outFile = VB.Left(StrDir, 3) & "Thrs" & "\" & rowIndex & "\" & baseName & "." & outExtension
        Else

            cmdLine = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\" & "list" & rowIndex & ".txt " & logoArg & " " & MyVBit & "  -y -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(PubOut & subDir) & baseName & "." & outExtension

            outFile = PubOut & subDir & baseName & "." & outExtension
        End If
        cmdLine = Replace(cmdLine, "  ", " ")
        cmdLine = Replace(cmdLine, " -f mpg ", " -f mpeg ")
        Shell(cmdLine, vbHide)
        ' Without ChBE the main audio is re-cut at the same point as the video: tmp.mp3 becomes
        ' the head and tmp2.mp3 the tail. With ChE the part after the cut becomes tmp.mp3, with ChB
        ' tmp2.mp3. These run alongside the video join started above.
        If ChBE.Checked = False Then
            On Error Resume Next
            ' M.mp3 keeps the full source soundtrack, so the cuts below read from it while
            ' overwriting tmp.mp3 and tmp2.mp3.
            FileCopy(workDir & "\tmp.mp3", workDir & "\M.mp3")
            ' timeArg selects the soundtrack from zero up to the cut time, matching the video
            ' head.
            timeArg = " -ss 00:00:00" & " -t " & cutTime & " "
            audioCmd1 = ""
            audioCmd2 = ""

            If ChB.Checked Or ChE.Checked Or ChBE.Checked Then

                audioCmd1 = "CutMedia -ss " & cutTime & ".000 -i " & ShortPath(workDir) & "\M.mp3 -y " & ShortPath(workDir) & IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3")
                Shell(audioCmd1, vbHide)
            Else

                ' Each audio cut runs only when the matching video piece was cut, so the
                ' soundtrack pieces line up with the video list.
                If cmdPart1 <> "" Then
                    audioCmd1 = "CutMedia " & timeArg & " -i " & ShortPath(workDir) & "\M.mp3 -y " & ShortPath(workDir) & "tmp.mp3"
                End If

                If cmdPart2 <> "" Then
                    audioCmd2 = "CutMedia -ss " & cutTime & ".000 -i " & ShortPath(workDir) & "\M.mp3 -y " & ShortPath(workDir) & "tmp2.mp3"
                End If
                If cmdPart1 <> "" Then
                    Shell(audioCmd1, vbHide)
                End If

                If cmdPart2 <> "" Then
                    Shell(audioCmd2, vbHide)

                End If

            End If

        End If

        lastSize = ""
        ' Waits for the join with the same 30-second stall rule, watching only the size of the
        ' joined file.
        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
            System.Windows.Forms.Application.DoEvents()

            tmpVal = 0
            On Error Resume Next
            tmpVal = tmpVal + FileLen(outFile)
            tmpVal = tmpVal / 1024 / 1024
            tmpVal = Math.Round(tmpVal, 2) & "Mb"
            DG.Rows(rowIndex).Cells(4).Value = "视频合并中" & tmpVal
            If lastSize <> tmpVal Then
                lastSize = CStr(tmpVal)
                lastChange = Now
            Else
                If Math.Abs(DateDiff(VB.DateInterval.Second, lastChange, Now)) > 30 Then Exit Do
            End If
        Loop

        On Error Resume Next
        ' The scaled logo copy is removed once the join has finished.
        Kill(logoTempFile)

        On Error Resume Next
        ' A missing 1 or 2 piece counts as size 10, so an unused piece does not fail the row. A
        ' zero-length 1, 2 or tmp file gives the no-output status and sets NoOut.
        size1 = FileLen(workDir & "\1." & ext)
        If Dir(workDir & "\1." & ext, FileAttribute.Normal) = "" Then size1 = 10

        On Error Resume Next
        size2 = FileLen(workDir & "\2." & ext)
        If Dir(workDir & "\2." & ext, FileAttribute.Normal) = "" Then size2 = 10

        On Error Resume Next
        sizeTmp = FileLen(workDir & "\tmp." & ext)

        If size1 = 0 Or size2 = 0 Or sizeTmp = 0 Then
            DG.Rows(rowIndex).Cells(4).Value = "失败，无输出，主或从视频无法处理"
            NoOut = True
        Else
            ' ChSec rebuilds the sound. The audio pieces are joined in the same order as the video
            ' into m.mp3. That is muxed with the joined video into a "T"-prefixed file beside it,
            ' which then replaces the joined file if it was made.
            If ChSec.Checked Then
                ' The audio order follows the video. With ChBE it is promo, main, end clip.
                ' Otherwise it is the head when cmdPart1 is longer than 10 characters, then the
                ' promo, then the tail when cmdPart2 is, each only if its MP3 is more than 5
                ' bytes.
                listText = "#" & "以下为待合并的音频列表" & vbCrLf
                If ChBE.Checked Then
                    listText = listText & "file '" & ShortPath(workDir) & "tmp1.mp3" & "'" & vbCrLf
                    listText = listText & "file '" & ShortPath(workDir) & "tmp.mp3" & "'" & vbCrLf
                    listText = listText & "file '" & ShortPath(workDir) & "tmp2.mp3" & "'" & vbCrLf
                Else
                    tmpVal = Len(cmdPart1)
                    If tmpVal > 10 Then
                        If FileLen(workDir & "\tmp.mp3") > 5 Then
                            listText = listText & "file '" & ShortPath(workDir) & "tmp.mp3" & "'" & vbCrLf
                        End If
                    End If
                    If FileLen(workDir & "\tmp1.mp3") > 5 Then
                        listText = listText & "file '" & ShortPath(workDir) & "tmp1.mp3" & "'" & vbCrLf
                    End If
                    tmpVal = Len(cmdPart2)
                    If tmpVal > 10 Then
                        If FileLen(workDir & "\tmp2.mp3") > 5 Then
                            listText = listText & "file '" & ShortPath(workDir) & "tmp2.mp3" & "'" & vbCrLf
                        End If
                    End If
                End If
                WriteToFile(递归读取文件.TmpDir & "\list2" & rowIndex & ".txt", listText, "GB2312")
                savedOutFile = outFile
                ' The audio list is joined into m.mp3 and waited for with the same stall rule.
                cmdAudio = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list2" & rowIndex & ".txt -y -q:a 0 " & ShortPath(workDir) & "m.mp3"
                Shell(cmdAudio, vbHide)
                lastSize = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    System.Windows.Forms.Application.DoEvents()
                    tmpVal = 0
                    On Error Resume Next
                    tmpVal = tmpVal + FileLen(workDir & "m.mp3")
                    tmpVal = tmpVal / 1024 / 1024
                    tmpVal = Math.Round(tmpVal, 2) & "Mb"

                    DG.Rows(rowIndex).Cells(4).Value = "音频校验中" & tmpVal
                    If lastSize <> tmpVal Then
                        lastSize = CStr(tmpVal)
                        lastChange = Now
                    Else
                        If Math.Abs(DateDiff(VB.DateInterval.Second, lastChange, Now)) > 30 Then Exit Do
                    End If
                Loop
                ' outFile is restored from savedOutFile before the mux, and Pos then splits it
                ' into folder and file name.
                outFile = savedOutFile
                mergedFile = outFile
                Pos = InStrRev(mergedFile, "\")
                tempName = "T" & Mid(mergedFile, Pos + 1)
                cmdAudio = "CutMedia.exe -i " & ShortPath(workDir) & "m.mp3 -i " & ShortPath(VB.Left(mergedFile, Pos)) & Mid(mergedFile, Pos + 1) & " " & MyVBit & "  -y -vcodec h264 -acodec libvo_aacenc -ab 192k -ar 44100 -r 25 -q:v 0 " & ShortPath(VB.Left(mergedFile, Pos)) & tempName

                Shell(cmdAudio, vbHide)
                lastSize = ""
                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                    System.Windows.Forms.Application.DoEvents()
                    checkPath = VB.Left(mergedFile, Pos) & tempName
                    tmpVal = 0
                    On Error Resume Next
                    tmpVal = tmpVal + FileLen(CStr(checkPath))
                    tmpVal = tmpVal / 1024 / 1024
                    tmpVal = Math.Round(tmpVal, 2) & "Mb"

                    DG.Rows(rowIndex).Cells(4).Value = "视频校验中" & tmpVal
                    If lastSize <> tmpVal Then
                        lastSize = CStr(tmpVal)
                        lastChange = Now
                    Else
                        If Math.Abs(DateDiff(VB.DateInterval.Second, lastChange, Now)) > 30 Then Exit Do
                    End If
                Loop

                On Error Resume Next
                ' The joined file is deleted only if the T file exists; the T file is then copied
                ' to the joined name and removed. If the mux produced nothing, the joined file is
                ' kept.
                If Dir(VB.Left(mergedFile, Pos) & tempName) <> "" Then Kill(mergedFile)
                On Error Resume Next
                FileCopy(VB.Left(mergedFile, Pos) & tempName, outFile)
                On Error Resume Next
                Kill(VB.Left(mergedFile, Pos) & tempName)

            End If

66:
            ' Reads the finished output's duration through the same Cmd6 handshake with
            ' GetMediaTime.exe.
            SaveSetting(AppTitle, "Default", "Cmd6", "V" & outFile)

            Pos = InStrRev(outFile, "\")
            ' backupPath is the output folder with the possibly suffixed base name and the source
            ' extension; the source is copied there if the length check fails.
            backupPath = PubOut & subDir & baseName & fileExt
            Shell(AppPath & "GetMediaTime.exe", vbHide)
            Do
                System.Windows.Forms.Application.DoEvents()
                Pos = GetSetting(AppTitle, "Default", "Cmd6")
            Loop While InStr(CStr(Pos), "V")

            SaveSetting(AppTitle, "Default", "Cmd6", "")

            ' Each hh:mm:ss text becomes seconds. Val stops at the first colon, so '00:05:40'
            ' gives 0*3600 + 5*60 + 40 = 340, and a fraction such as '40.5' is kept.
            outSeconds = Val(Pos) * 3600 + Val(Mid(CStr(Pos), 4)) * 60 + Val(Mid(CStr(Pos), 7))
            tmpVal = DG.Rows(rowIndex).Cells(3).Value
            srcSeconds = Val(tmpVal) * 3600 + Val(Mid(CStr(tmpVal), 4)) * 60 + Val(Mid(CStr(tmpVal), 7))
            ' The promo length is field 0 of its AdArr entry and the end-clip length is field 0 of
            ' its AdEArr entry. The end clip only counts with ChBE.
            tmpVal = AdArr(adIndex)
            tmpVal = Split(CStr(tmpVal), "|")
            tmpVal = tmpVal(0)
            adSeconds = Val(tmpVal) * 3600 + Val(Mid(CStr(tmpVal), 4)) * 60 + Val(Mid(CStr(tmpVal), 7))
            tmpVal = 0
            tmpVal = AdEArr(endAdIndex)
            tmpVal = Split(CStr(tmpVal), "|")
            tmpVal = tmpVal(0)
            endAdSeconds = Val(tmpVal) * 3600 + Val(Mid(CStr(tmpVal), 4)) * 60 + Val(Mid(CStr(tmpVal), 7))
            If ChBE.Checked = False Then endAdSeconds = 0

            ' With OmitPlay off, the row fails when the output length differs from source plus
            ' promo plus end clip by Fail.Value seconds or more. For example, a 300-second source,
            ' a 15-second promo, no end clip and a 318-second output give a difference of 3, which
            ' fails with Fail at 2.
            If Math.Abs(outSeconds - srcSeconds - adSeconds - endAdSeconds) >= Fail.Value And Not OmitPlay Then
                isFailed = True
            Else
                isFailed = False
            End If
            If isFailed Then
                ' On failure, a status is set, a folder under PubOut is made if missing, the
                ' output is deleted and the source file is copied to backupPath.
                DG.Rows(rowIndex).Cells(4).Value = "失败，有输出，请人工校验"
                dirArg = PubOut & "失败集"
                If PathFileExists(dirArg) = 0 Then
                    pathArg = PubOut & "失败集\"
                    MakeSureDirectoryPathExists(pathArg)
                End If
                On Error Resume Next
                Kill(outFile)
                On Error Resume Next
                FileCopy(sourceText, backupPath)
            Else
                DG.Rows(rowIndex).Cells(4).Value = "Ok"
            End If

            If ChLogo.Checked Or ChKeep.Checked Then
                On Error Resume Next
                ' With a logo, the output moves from the work folder to its final name under
                ' PubOut & subDir; with ChKeep alone, the two names are already the same.
                Rename(outFile, PubOut & subDir & baseName & "." & outExtension)
            End If
        End If

        System.Windows.Forms.Application.DoEvents()
        On Error Resume Next
        ' Files named temp with the source extension, and temp.avi, are removed from the work
        ' folder and the source folder; missing ones are skipped.
        Kill(workDir & "\temp" & fileExt)
        On Error Resume Next
        Kill(DG.Rows(rowIndex).Cells(2).Value & "\temp" & fileExt)
        On Error Resume Next
        Kill(workDir & "\temp.avi")
        On Error Resume Next
        Kill(DG.Rows(rowIndex).Cells(2).Value & "\temp.avi")
        ' RunCutOver(6) and MyNext mark the end of this row's work.
        RunCutOver(6) = True
        MyNext = True
        System.Windows.Forms.Application.DoEvents()
        RunCutOver(6) = True

    End Sub
End Class
