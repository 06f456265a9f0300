' Batch-processes the rows of DG: each source video is cut at an insertion time, joined with an
' intro clip and optionally an outro clip, and written as an mp4 into the output folder. All media
' work runs as CutMedia.exe command lines started with Shell, which returns at once. The code then
' polls CheckApplicationIsRunMe("CutMedia.exe") until it returns False, and the sizes of the files
' in the work folder drive the percentage shown in cell 4 of each row. Durations come from a
' registry handshake with GetMediaTime.exe through SaveSetting and GetSetting. In multi-task mode
' the rows are started on MulDoTask0 to MulDoTask7 threads instead, and the loop only throttles
' them by reading the status cells of the dispatched rows. An outer loop can rerun the rows left
' without output, using the next untried output format.
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole batch on the UI thread in this order: check inputs, lock controls, strip
    ''' spaces from source file names, process every row, show a summary, then restore names,
    ''' temporary folders and controls. The DoEvents calls inside every wait loop keep the form
    ''' responsive. CmdStop.Enabled serves as the stop flag: when it is False at a check, the row
    ''' loop and the pass loop exit.
    ''' </summary>
    Private Sub CmdDo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdDo.Click
        '交替添加片头片尾至待合并视频，并顺序合成一个文件
        Dim LTail As String
        Dim LenFail As Boolean
        Dim KeepDir As Boolean
        Dim ScaledW As Long
        Dim ScaledH As Long
        Dim SrcExt As Object
        Dim FinalName As Object
        Dim JLEX As Boolean
        Dim LogoLeft As Long
        Dim LogoTop As Long
        Dim BufOut As Object
        Dim WowCutMedia As String
        Dim mn As Long
        Dim CmdLine As String
        Dim LPart1 As String
        Dim LPart2 As String
        Dim LIntro As String
        Dim AudioCmd As String
        Dim ListBody As String
        Dim AdFile As String
        Dim AdEFile As String
        Dim AdPath As String
        Dim AdEPath As String
        Dim NextOne As Boolean
        Dim ToTal As Object
        Dim MNextTop As Object
        Dim Rnd1 As Long
        Dim T2S As Object
        Dim T2 As Object
        Dim SadExt As String
        Dim VSadExt As String
        Dim ESadExt As String
        Dim First As Boolean
        Dim i As Long
        Dim Mci As Double
        Dim QualArg As String
        Dim Part1Span As String
        Dim Mc As Double
        Dim LastI As Integer
        Dim L3s As String
        Dim L4s As String
        Dim Rep As Boolean = True
        Dim FailTotal As Long
        Dim InWork As Boolean
        Dim Mp3Cmd1 As String
        Dim Mp3Cmd2 As String
        Dim MulDo As Boolean
        Dim LogoArg As String = ""
        Dim ScaledName As String
        Dim V1s As String
        Dim V2s As String
        Dim ReEncode As Boolean
        Dim ReEncodeE As Boolean
        Dim SizeH As String
        Dim ScaledFile As String
        Dim NewName As String
        Dim SrcName As Object
        Dim SizeW As String
        Dim MNum As Long
        Dim OldOut As String
        Dim LastH As String
        Dim JoinExt As String = "mp4"
        Dim LastW As String
        Dim MirrorDir As String = ""
        Dim JoinedFile As String
        Dim OldTo As String
        Dim OldFrom As String
        Dim IntroPart As String
        Dim Pbar As Double
        Dim FrameH As Long
        Dim TargetH As Object
        Dim TargetW As Object
        Dim FrameW As Long
        Dim ExtraWait As Boolean
        Dim IsRm As Boolean
        Dim endt As Boolean
        Dim LogoZoom As Double
        Dim SrcFull As Object
        Dim StrFile As String
        Dim T1 As Object
        Dim T1S As Object
        ' FrDir is the work folder for intermediate files. It stays StrDir unless the logo or
        ' keep-folder option moves it to a Thrs folder at the root of the drive.
        Dim FrDir As String = StrDir
        If ChKeep.Checked Then
            KeepDir = True
        End If
        ScaledName = ""
        V1s = ""
        V2s = ""
        ScaledFile = ""
        L3s = ""
        L4s = ""
        Dim ClipDir As String
        Dim ClipName As String
        Dim AllTime As Long
        ' CvType lists the CCType indexes already used for output, each followed by a tab. It
        ' starts with the current index, and the reprocessing step appends each new choice so that
        ' no format is tried twice. Example: index 0 gives "0" followed by a tab.
        Dim CvType As String = CCType.SelectedIndex & vbTab
        NoOut = False
        DoMeAg = False
        递归读取文件.TmpDir = String.Concat(Strings.Left(Environ("windir"), 3), "tmp")
        Dim SizeM As Double
        Dim SizeP As Double
        Dim OrigName As String
        Dim OldDir As String
        Dim NewDir As String
        Dim ExtName As String
        Dim AdFolder As String
        Dim TailText As String
        Dim SrcFile As String
        Dim BufTime As Object
        Dim mStartTime As Date
        Dim RndA As Long
        Dim RndE As Long
        Dim CopyDest As String
        Dim Retry As Boolean
        Dim DT1 As Long
        Dim DT2 As Long
        Dim DT3 As Long
        Dim x1 As Double
        Dim x2 As Double
        Dim x3 As Double
        Dim OutSecs As Double
        Dim MainSecs As Double
        Dim AdSecs As Double
        Dim AdESecs As Double
        Dim endm As Long
        Dim AdText As String
        Dim AdEText As String
        Dim SlotNo As Integer
        Dim CutStarted As Boolean
        Dim CountRun As Integer
        Dim mcount As Boolean
        ' Only the slot variables Thread0 to Thread7 exist. Each time its slot comes round again,
        ' a new thread object replaces the one held in the variable.
        Dim Thread0, Thread1, Thread2, Thread3, Thread4, Thread5, Thread6, Thread7 As Thread
        Dim j As Integer
        Dim k As Integer
        Dim LenFile As String
        Dim MedFile As String
        Dim SaveM As String
        Dim ChkFile As Object
        Dim DelFile As String
        Dim RunMe As Boolean
        Dim jj As Integer
        Dim RowFile As String
        Dim TypeFound As Boolean
        Dim Fic As Integer
        Dim Ftcc As Integer
        Dim oc As Integer
        Dim li As Integer
        ' MakeSureDirectoryPathExists creates the last folder level only when the path ends with a
        ' backslash, which is why one is appended here and at the other calls.
        If PathFileExists(递归读取文件.TmpDir) = 0 Then
            MakeSureDirectoryPathExists(String.Concat(递归读取文件.TmpDir, "\"))
        End If
        PubOut = LOut.Text
        PosLogo = CmbLogo.SelectedIndex
        ' Preconditions: at least one row, at least one intro, and at least one outro when ChBE
        ' asks for outros. Each failed check shows a message and leaves before any control is
        ' locked, so nothing needs restoring.
        If DG.Rows.Count <> 0 Then
            If CmbAd.Items.Count <> 0 Then
                If CmbAdE.Items.Count = 0 And ChBE.Checked Then
                    MsgBox("请再加载片尾视频！", MsgBoxStyle.Critical, "消息")
                    Exit Sub
                End If
            Else
                MsgBox("请先加载片头视频！", MsgBoxStyle.Critical, "消息")
                Exit Sub
            End If
        Else
            MsgBox("请先加载待处理文件列表！", MsgBoxStyle.Critical, "消息")
            Exit Sub
        End If
        ' A logo overlay needs a picture path in LLogo. The focus moves there so the user can
        ' double-click it to pick one.
        If ChLogo.Checked And LLogo.Text = "" Then
            MsgBox("请先双击以指定水印图片！", MsgBoxStyle.Critical, "消息")
            LLogo.Select()
            Exit Sub
        End If
        ' MulDo is read once here, so the dispatch mode is fixed for the run. The final wait and
        ' the per-row cleanup still read ChMulDo directly.
        MulDo = ChMulDo.Checked
        FailTotal = 0
        ' Every command line below starts with the bare name CutMedia, so the program must sit in
        ' System32. When it is found only in SysWOW64 or in the program folder, the user is asked
        ' to copy it, Explorer opens on the file, and the run stops.
        BufOut = String.Concat(Environ("windir"), "\System32\CutMedia.exe")
        WowCutMedia = String.Concat(Environ("windir"), "\syswow64\CutMedia.exe")
        If Dir(BufOut) = "" And Dir(WowCutMedia) <> "" Then
            MsgBox(String.Concat("资源文件缺失，请将", WowCutMedia, "复制到system32下后重试。"), MsgBoxStyle.Critical, "消息")
            Shell(String.Concat("explorer.exe /select, ", WowCutMedia), AppWinStyle.NormalFocus)
            Exit Sub
        End If
        If Dir(BufOut) = "" And Dir(String.Concat(AppPath, "CutMedia.exe")) <> "" Then
            MsgBox(String.Concat("资源文件缺失，请将", AppPath, "CutMedia.exe 复制到Windows\system32下后重试。"), MsgBoxStyle.Critical, "消息")
            Shell(String.Concat("explorer.exe /select, ", AppPath, "CutMedia.exe"), AppWinStyle.NormalFocus)
            Shell(String.Concat("explorer.exe /select, ", Environ("windir"), "\System32"), AppWinStyle.NormalFocus)
            Exit Sub
        End If
        If Dir(BufOut) = "" Then
            MsgBox("资源文件缺失，禁止使用，请重新获取原程序包！", MsgBoxStyle.Critical, "消息")
            Exit Sub
        End If
        ' Controls are locked from here on. No path below leaves the method early, so the restore
        ' block at the end always runs.
        ChKeep.Enabled = False
        CmdStop.Enabled = True
        ' Appending "×" before the split guarantees a second element, so a size without a height
        ' still parses. Example: "1280" splits into "1280" and "", and the empty height is raised
        ' to the 112 minimum. "100×90" becomes 114×112.
        BufOut = Split(CmbSize.Text & "×", "×")
        If Val(BufOut(0)) < 114 Then BufOut(0) = 114
        If Val(BufOut(1)) < 112 Then BufOut(1) = 112    '最小分辨率为114*112
        SizeW = BufOut(0)
        SizeH = BufOut(1)
        NewWW = SizeW
        NewHH = SizeH
        ' Leftover intermediates from an earlier run are deleted from StrDir. A missing file only
        ' raises an error, which Resume Next ignores.
        On Error Resume Next
        Kill(String.Concat(StrDir, "\1.", CmbOutConvTypeText))
        On Error Resume Next
        Kill(String.Concat(StrDir, "\2.", CmbOutConvTypeText))
        On Error Resume Next
        Kill(String.Concat(StrDir, "\tmp.", CmbOutConvTypeText))
        On Error Resume Next
        Kill(String.Concat(StrDir, "\tmp1.", CmbOutConvTypeText))
        On Error Resume Next
        Kill(String.Concat(StrDir, "\tmp2.", CmbOutConvTypeText))
        On Error Resume Next
        PathOperate(String.Concat(StrDir, "\tmp"), Nothing, FO_DELETE)
        On Error Resume Next
        Kill(String.Concat(StrDir, "\tmp1.mp3"))
        On Error Resume Next
        Kill(String.Concat(StrDir, "\tmp2.mp3"))
        On Error Resume Next
        Kill(String.Concat(StrDir, "\tmp.mp3"))
        On Error Resume Next
        Kill("c:\M.mp3")
        On Error Resume Next
        Kill(String.Concat(StrDir, "\M.mp3"))
        On Error Resume Next
        Kill(String.Concat(StrDir, "\G.mp3"))
        ' LastW and LastH remember the previous row's target size for the intro and outro size
        ' tests. Zero means that no row has been handled yet.
        LastW = 0
        LastH = 0
        MeRun = True
        CmdRead.Enabled = False
        CmdAdd.Enabled = False
        CmdOut.Enabled = False
        CmdDel.Enabled = False
        CmdAd.Enabled = False
        CmdDo.Enabled = False
        CmbAd.Enabled = False
        CmbAdE.Enabled = False
        ChRnd.Enabled = False
        ChRndE.Enabled = False
        CmdAdClear.Enabled = False
        CmdAdClearE.Enabled = False
        CmdUpdate.Enabled = False
        F1.Enabled = False
        ReEncode = True
        ' The insertion point starts at TS1. In the split layout it then advances by SStep after
        ' each row.
        TMid.Text = TS1.Text
        Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
        GetMediaInfos()
        ' Strips spaces from every source file name on disk. The loop walks backwards so that
        ' RemoveAt does not shift rows still to be visited. Cell 5 holds the original full path,
        ' cell 2 the folder, cell 0 the name, and cell 1, after its first character, the
        ' extension. Example: "my clip" becomes "myclip". A row whose rename fails twice is
        ' removed from the list, and the count shown in LN drops by one.
        For i = Fi - 1 To 0 Step -1
            BufOut = DG.Rows(i).Cells(5).Value
            Pos = InStrRev(BufOut, "\")
            OrigName = Mid(BufOut, Pos + 1)      '备份原始文件名
            NewName = Mid(BufOut, Pos + 1)
            DG.Rows(i).Cells(4).Value = ""
            NewName = Replace(DG.Rows(i).Cells(0).Value, " ", "")
            If NewName <> DG.Rows(i).Cells(0).Value Then
                OldDir = ShortPath(Strings.Left(BufOut, Pos))
                NewDir = ShortPath(DG.Rows(i).Cells(2).Value)
                ExtName = Mid(DG.Rows(i).Cells(1).Value, 2)
                On Error Resume Next
                Rename(String.Concat(OldDir, OrigName), String.Concat(NewDir, NewName, ExtName))
                If Err.Number <> 0 Then
                    ' The second attempt drops the last character of the original name. The
                    ' restore loop at the end likewise strips vbCr from the name taken from cell
                    ' 5.
                    OrigName = Strings.Left(OrigName, Len(OrigName) - 1)
                    On Error Resume Next
                    Rename(String.Concat(OldDir, OrigName), String.Concat(NewDir, NewName, ExtName))
                End If
                If Err.Number = 0 Then
                    DG.Rows(i).Cells(0).Value = NewName
                Else
                    DG.Rows.RemoveAt(i)
                    Fi = Fi - 1
                    LN.Text = String.Concat("文件数：", Fi)
                End If
            End If
        Next
        Application.DoEvents()
        T1 = CDate(TS1.Text)
        T2 = CDate(TMid.Text)
        T1S = TS1.Text
        T2S = TMid.Text
        Mc = 0
        Mci = Fi - 1
        mn = Mc
        ' QualArg carries the quality value from TQ into every cut and re-encode command. The join
        ' command uses its own fixed quality value instead.
        QualArg = String.Concat(" -q:v ", TQ.Text, " ")
        Rnd1 = 1
        ' Outer pass: processes the whole batch once. It runs again after the summary only when
        ' the user chooses to reprocess failed rows and an untried format remains.
        Do
            FailTotal = 0
            OldOut = LOut.Text
            mn = 0
            MNum = 0
            ' In mode 3 the rows are processed once per intro, so MNum is the last intro index.
            ' All other modes make a single pass with MNum at 0.
            If CmbMode.SelectedIndex = 3 Then MNum = CmbAd.Items.Count - 1
            Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
            ' With the logo or keep-folder option on, intermediates go to Thrs at the root of
            ' StrDir's drive; for example, D:\Work gives D:\Thrs\. The whole Thrs folder is
            ' deleted at the end.
            If ChLogo.Checked Or ChKeep.Checked Then
                If PathFileExists(Strings.Left(StrDir, 3) & "Thrs") = 0 Then
                    MakeSureDirectoryPathExists(String.Concat(Strings.Left(StrDir, 3), "Thrs\"))
                End If
                FrDir = String.Concat(Strings.Left(StrDir, 3), "Thrs\")
            End If
            For mn = 0 To MNum
                If CmdStop.Enabled = False Then Exit For
                ' When MyCustom is False, only the first pass runs, and in the row loop only the
                ' first row.
                If mn = 1 And MyCustom = False Then Exit For
                ' Mode 3 selects the intro for this pass and the outro at the same index; an error
                ' there, such as having fewer outros, is ignored. Output goes to a subfolder named
                ' after the intro file without its extension. Example: D:\ads\spring.mp4 with
                ' output E:\Out\ writes into E:\Out\spring\. OldOut keeps the base folder for the
                ' next pass.
                If CmbMode.SelectedIndex = 3 Then
                    CmbAd.SelectedIndex = mn
                    On Error Resume Next
                    CmbAdE.SelectedIndex = mn
                    Pos = InStrRev(CmbAd.Text, "\")
                    AdFolder = Mid(CmbAd.Text, Pos + 1)
                    Pos = InStrRev(AdFolder, ".")
                    AdFolder = Strings.Left(AdFolder, Pos - 1)
                    If PathFileExists(String.Concat(OldOut, AdFolder)) = 0 Then
                        MakeSureDirectoryPathExists(String.Concat(OldOut, AdFolder, "\"))
                    End If
                    LOut.Text = String.Concat(OldOut, AdFolder, "\")
                End If
                First = True
                ' Fir is the last row index to process. It is 1, covering rows 0 and 1, when
                ' CmdReg is enabled and there are more than two rows; otherwise it covers every
                ' row.
                If CmdReg.Enabled And Fi > 2 Then
                    Fir = 1
                Else
                    Fir = Fi - 1
                End If
                StTime = Now
                Timer1.Enabled = True
                Timer1.Start()
                LTime.Text = "00:00:00"
                LTime.Visible = True
                For i = 0 To Fir
                    BufOut = DG.Rows(i).Cells(3).Value
                    ' Durations are read as hh:mm:ss with Val, which stops at the first colon.
                    ' Example: "00:01:30.5" gives 0×3600 + 1×60 + 30.5 = 90.5 s. AdArr and AdEArr
                    ' entries are split on "|", and field 0 is the clip's duration.
                    x1 = Val(BufOut) * 3600 + Val(Mid(BufOut, 4)) * 60 + Val(Mid(BufOut, 7))
                    BufOut = AdArr(CmbAd.SelectedIndex)
                    BufOut = Split(BufOut, "|")
                    BufOut = BufOut(0)
                    x2 = Val(BufOut) * 3600 + Val(Mid(BufOut, 4)) * 60 + Val(Mid(BufOut, 7))
                    BufOut = 0
                    BufOut = AdEArr(CmbAdE.SelectedIndex)
                    BufOut = Split(BufOut, "|")
                    BufOut = BufOut(0)
                    x3 = Val(BufOut) * 3600 + Val(Mid(BufOut, 4)) * 60 + Val(Mid(BufOut, 7))
                    If ChBE.Checked = False Then x3 = 0
                    ' AllTime adds the main, intro and outro seconds, counting the outro only with
                    ' ChBE. It scales the size estimates behind the progress figures. Example:
                    ' 90.5 + 10 + 5 gives 105.5, which is stored in a Long as 106.
                    AllTime = x1 + x2 + x3
                    ' Every tenth row the list scrolls so that the current row stays in view.
                    If i Mod 10 = 0 Then
                        DG.FirstDisplayedScrollingRowIndex = i
                    End If
                    If CmdStop.Enabled = False Then Exit For
                    DoI = i
                    If i >= 1 And MyCustom = False Then Exit For
                    If CmbMode.SelectedIndex = 3 Then
                        Me.Text = Tag & "  正在处理" & i + 1 & "/" & Fi & "   " & mn + 1 & "/" & MNum + 1
                    Else
                        Me.Text = Tag & "  正在处理" & i + 1 & "/" & Fi
                    End If
                    If JLEX Then
                        If InStr(DG.Rows(i).Cells(4).Value, "失败") = 0 Then GoTo L3
                    End If
                    ' Multi-task dispatch. The row is packed into one "*"-separated string holding
                    ' the row index, intro index and path, outro index and path, and insertion
                    ' time. That string is handed to the thread for slot i Mod ThN.Value. The slot
                    ' folder Thrs\<slot> is deleted first. Example with ThN = 4: row 6 goes to
                    ' slot 2 and MulDoTask2. The values are captured as text, so later changes to
                    ' CmbAd do not reach a thread that has already started.
                    If MulDo Then
                        AdI = CmbAd.SelectedIndex
                        AdEI = CmbAdE.SelectedIndex
                        AdText = CmbAd.Text
                        AdEText = CmbAdE.Text
                        TPosStart = TMid.Text
                        DG.Rows(i).Cells(4).Value = ""
                        SlotNo = i Mod ThN.Value
                        On Error Resume Next
                        PathOperate(String.Concat(Strings.Left(StrDir, 3), "Thrs\", SlotNo), Nothing, FO_DELETE)
                        Select Case i Mod ThN.Value
                            Case 0
                                Thread0 = New Thread(AddressOf MulDoTask0) '建立线程对象并指定其任务。
                                Thread0.Start(String.Concat(i, "*", AdI, "*", AdText, "*", AdEI, "*", AdEText, "*", TPosStart))
                            Case 1
                                Thread1 = New Thread(AddressOf MulDoTask1) '建立线程对象并指定其任务。
                                Thread1.Start(String.Concat(i, "*", AdI, "*", AdText, "*", AdEI, "*", AdEText, "*", TPosStart))
                            Case 2
                                Thread2 = New Thread(AddressOf MulDoTask2) '建立线程对象并指定其任务。
                                Thread2.Start(String.Concat(i, "*", AdI, "*", AdText, "*", AdEI, "*", AdEText, "*", TPosStart))
                            Case 3
                                Thread3 = New Thread(AddressOf MulDoTask3) '建立线程对象并指定其任务。
                                Thread3.Start(String.Concat(i, "*", AdI, "*", AdText, "*", AdEI, "*", AdEText, "*", TPosStart))
                            Case 4
                                Thread4 = New Thread(AddressOf MulDoTask4) '建立线程对象并指定其任务。
                                Thread4.Start(String.Concat(i, "*", AdI, "*", AdText, "*", AdEI, "*", AdEText, "*", TPosStart))
                            Case 5
                                Thread5 = New Thread(AddressOf MulDoTask5) '建立线程对象并指定其任务。
                                Thread5.Start(String.Concat(i, "*", AdI, "*", AdText, "*", AdEI, "*", AdEText, "*", TPosStart))
                            Case 6
                                Thread6 = New Thread(AddressOf MulDoTask6) '建立线程对象并指定其任务。
                                Thread6.Start(String.Concat(i, "*", AdI, "*", AdText, "*", AdEI, "*", AdEText, "*", TPosStart))
                            Case 7
                                Thread7 = New Thread(AddressOf MulDoTask7) '建立线程对象并指定其任务。
                                Thread7.Start(String.Concat(i, "*", AdI, "*", AdText, "*", AdEI, "*", AdEText, "*", TPosStart))
                        End Select
                        mcount = True
                        mcount = True
                        ' A full group has been dispatched when i + 1 is a multiple of ThN. For
                        ' the first group the code first waits until CheckApplicationIsRunMe
                        ' reports CutMedia.exe. Every group then waits until one of its rows shows
                        ' "Ok" or contains "有输出" (has output).
                        If (i + 1) Mod Val(ThN.Value) = 0 Then
                            If First Then
                                Do
                                    CutStarted = CheckApplicationIsRunMe("CutMedia.exe")
                                    Application.DoEvents()
                                Loop Until CutStarted
                                First = False
                            End If
                            MyNext = False
                            Do
                                For j = i To i - ThN.Value + 1 Step -1       '每最大线程数个数为一组
                                    On Error Resume Next
                                    If DG.Rows(j).Cells(4).Value = "Ok" Or InStr(DG.Rows(j).Cells(4).Value, "有输出") Then
                                        MyNext = True
                                        Exit For
                                    End If
                                Next
                                Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                            Loop Until MyNext
                            MyNext = False
                        End If
                        CountRun = 0
                        ' Once a full group exists, this loop counts the rows among the last ThN
                        ' whose status contains "%", "预处理" (preprocessing) or "合并" (joining). It
                        ' holds further dispatch while that count reaches ThN. Example with ThN =
                        ' 4: three busy rows let the next row start.
                        If i >= ThN.Value - 1 Then
                            Do
                                CountRun = 0
                                For k = i To i - ThN.Value + 1 Step -1     '每最大线程数个数为一组
                                    On Error Resume Next
                                    If InStr(DG.Rows(k).Cells(4).Value, "%") > 0 Or InStr(DG.Rows(k).Cells(4).Value, "预处理") > 0 Or InStr(DG.Rows(k).Cells(4).Value, "合并") > 0 Then
                                        CountRun += 1
                                    End If
                                Next
                                Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                            Loop Until CountRun < ThN.Value
                        End If
                    Else
                        ' Single-task path. SrcExt keeps its leading dot, so SrcFull is folder +
                        ' name + extension.
                        SrcExt = Mid(DG.Rows(i).Cells(1).Value, 2)
                        SrcName = DG.Rows(i).Cells(0).Value
                        SrcFull = DG.Rows(i).Cells(2).Value & SrcName & SrcExt
                        ' The output type is the chosen conversion type, or else the source's own
                        ' extension in lower case; for example, ".MP4" gives "mp4".
                        If ChConv.Checked Then
                            CmbOutConvTypeText = CCType.Text
                        Else
                            CmbOutConvTypeText = LCase(Mid(SrcExt, 2))
                        End If
                        ' Keep-folder rebuilds the source folder, minus its drive letter and
                        ' colon, under the output folder. Example: D:\Movies\A\ gives \Movies\A\.
                        If KeepDir Then
                            MirrorDir = Mid(DG.Rows(i).Cells(2).Value, 3)
                            If PathFileExists(String.Concat(LOut.Text, MirrorDir)) = 0 Then
                                MakeSureDirectoryPathExists(String.Concat(LOut.Text, MirrorDir, "\"))
                            End If
                        End If
                        StrFile = SrcFull
                        IsRm = False
                        If InStr(".rmvb .rm", LCase(SrcExt)) <> 0 Then IsRm = True
                        ' The duration in cell 3, without its fraction, is compared with the
                        ' insertion point; DateDiff gives the seconds left after TMid. Example:
                        ' "00:00:20.5" with TMid 00:00:30 gives -10. If TS1 also compares as text
                        ' at or after the duration, the row fails with "起点异常，失败" (start point
                        ' abnormal, failed).
                        Pos = InStrRev(DG.Rows(i).Cells(3).Value, ".")
                        ToTal = Strings.Left(DG.Rows(i).Cells(3).Value, Pos - 1)
                        BufTime = ToTal
                        ToTal = CDate(ToTal)
                        ToTal = DateDiff("s", CDate(TMid.Text), ToTal)
                        If ToTal <= 0 And TS1.Text >= BufTime And Not OmitPlay Then
                            DG.Rows(i).Cells(4).Value = "起点异常，失败"
                            GoTo L3
                        End If
                        ' With OmitPlay set, the duration is measured now. The path is stored with
                        ' a "V" prefix in the Cmd setting and GetMediaTime.exe is started. The
                        ' loop spins until the stored value no longer contains "V". That value
                        ' becomes the new duration in cell 3, and the setting is then cleared.
                        If OmitPlay Then
                            SaveSetting(AppTitle, "Default", "Cmd", "V" & SrcFull)
                            Shell(String.Concat(AppPath, "GetMediaTime.exe"), AppWinStyle.Hide)
                            Do
                                Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                                Pos = GetSetting(AppTitle, "Default", "Cmd", "")
                            Loop Until InStr(Pos, "V") = 0
                            SaveSetting(AppTitle, "Default", "Cmd", "")
                            DG.Rows(i).Cells(3).Value = Pos            '获取完毕，回写时间
                        End If
                        Part1Span = " -ss " & T1S & " -t " & TMid.Text & " "
                        ' AdFile keeps the leading backslash and AdPath drops it, so
                        ' ShortPath(AdPath) & AdFile rebuilds the intro path with only the folder
                        ' shortened. The outro uses the same split, and errors are ignored when no
                        ' outro is selected.
                        Pos = InStrRev(CmbAd.Text, "\")
                        AdFile = Mid(CmbAd.Text, Pos)
                        AdPath = Strings.Left(CmbAd.Text, Pos - 1)
                        Pos = InStrRev(CmbAdE.Text, "\")
                        On Error Resume Next
                        AdEFile = Mid(CmbAdE.Text, Pos)
                        On Error Resume Next
                        AdEPath = Strings.Left(CmbAdE.Text, Pos - 1)
                        SadExt = InStrRev(SrcFull, ".")
                        SadExt = LCase(Mid(SrcFull, SadExt + 1))
                        ' VSadExt and ESadExt are the lower-case extensions of the intro and
                        ' outro. Each is compared with the output type to decide whether its clip
                        ' must be re-encoded.
                        VSadExt = InStrRev(CmbAd.Text, ".")
                        VSadExt = LCase(Mid(CmbAd.Text, VSadExt + 1))
                        ESadExt = InStrRev(CmbAdE.Text, ".")
                        ESadExt = LCase(Mid(CmbAdE.Text, ESadExt + 1))
                        Application.DoEvents()
55:
                        ' LogoArg is cleared before the cut commands are built, so the cuts carry
                        ' no overlay. The overlay is computed after preprocessing and added only
                        ' to the join command.
                        LogoArg = ""
                        LogoArg = ""
                        V1s = ""
                        V2s = ""
                        SrcFile = DG.Rows(i).Cells(2).Value & SrcName & SrcExt
                        ' LPart1 cuts the source from 0 for the length TMid into 1.<type>, and
                        ' LPart2 takes the rest from TMid into 2.<type>, both with the same
                        ' bitrate and rate flags. ChSize adds the fixed output size. Example: TMid
                        ' 00:01:00 on a three-minute file gives a one-minute part 1 and a
                        ' two-minute part 2.
                        If ChSize.Checked Then
                            LPart1 = "CutMedia -ss 00:00:00.000 -t " & TMid.Text & " -i """ & ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt & """ " & LogoArg & " -y -b 1530k -ab 192k -ar 44100 -r 25 " & QualArg & " -s " & SizeW & ":" & SizeH & " """ & ShortPath(FrDir) & "1." & CmbOutConvTypeText & """"
                            LPart2 = "CutMedia -ss " & TMid.Text & ".000 -i """ & ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt & """ " & LogoArg & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & SizeW & ":" & SizeH & " """ & ShortPath(FrDir) & "2." & CmbOutConvTypeText & """"
                        Else
                            LPart1 = "CutMedia -ss 00:00:00.000 -t " & TMid.Text & " -i """ & ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt & """ " & LogoArg & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " """ & ShortPath(FrDir) & "1." & CmbOutConvTypeText & """"
                            LPart2 = "CutMedia -ss " & TMid.Text & ".000 -i """ & ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt & """ " & LogoArg & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " """ & ShortPath(FrDir) & "2." & CmbOutConvTypeText & """"
                        End If
                        ' The layout decides which parts exist. With ChBE the whole source becomes
                        ' 1.<type> and part 1 is dropped; the outro later fills 2.<type>. With ChE
                        ' the whole source becomes 1.<type> and part 2 is dropped. With ChB part 1
                        ' is dropped, leaving part 2 from TMid on. Otherwise part 1 is dropped
                        ' when TMid.Tag is 0, and part 2 when TMid compares as text at or past the
                        ' duration.
                        If ChBE.Checked Then
                            LPart1 = ""
                            If ChSize.Checked Then
                                LPart2 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt & """ " & LogoArg & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & SizeW & ":" & SizeH & " """ & ShortPath(FrDir) & "1." & CmbOutConvTypeText & """"
                            Else
                                LPart2 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt & """ " & LogoArg & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " """ & ShortPath(FrDir) & "1." & CmbOutConvTypeText & """"
                            End If
                        Else
                            If ChE.Checked Then
                                LPart1 = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt & """ " & LogoArg & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & IIf(ChSize.Checked, " -s " & SizeW & ":" & SizeH, "") & " """ & ShortPath(FrDir) & "1." & CmbOutConvTypeText & """"
                                LPart2 = ""
                            Else
                                If ChB.Checked Then
                                    LPart1 = ""
                                Else
                                    If TMid.Tag = 0 Then LPart1 = ""
                                    BufOut = DG.Rows(i).Cells(3).Value
                                    If TMid.Text >= BufOut Then LPart2 = ""
                                End If
                            End If
                        End If
                        ' AdArr holds the intro's duration, width and height in fields 0 to 2. An
                        ' empty entry sends the row straight to L2 with its status left blank.
                        Pos = InStrRev(CmbAd.Text, "\")
                        ClipDir = Strings.Left(CmbAd.Text, Pos)
                        ClipName = Mid(CmbAd.Text, Pos + 1)
                        TargetW = DG.Rows(i).Cells(6).Value
                        TargetH = DG.Rows(i).Cells(7).Value
                        BufOut = AdArr(CmbAd.SelectedIndex)
                        If BufOut = "" Then GoTo L2
                        BufOut = Split(BufOut, "|")
                        ' With ChSize the intro must match the fixed size; otherwise it must match
                        ' the source's own size from cells 6 and 7.
                        If ChSize.Checked Then
                            TargetW = SizeW
                            TargetH = SizeH
                        End If
                        If TargetW <> LastW Or TargetH <> LastH Then
                            LastW = TargetW
                            LastH = TargetH
                            ReEncode = True
                        Else
                            ReEncode = False                '如果下一个还是原来的内容，则不检测
                        End If
                        ' Only this second test decides ReEncode: the intro is re-encoded when its
                        ' stored width, height or extension differs from the target, else copied
                        ' as it is. The earlier test still updates LastW and LastH.
                        If TargetW <> BufOut(1) Or TargetH <> BufOut(2) Or VSadExt <> CmbOutConvTypeText.ToLower() Then
                            ReEncode = True
                        Else
                            ReEncode = False
                        End If
                        ' The intro re-encode writes tmp.<type> at the target size. SizeM holds
                        ' the pixel count here, and the loop below turns it into its base-10
                        ' logarithm.
                        If ChSize.Checked Then
                            LIntro = String.Concat("CutMedia -ss 00:00:00.000 -i """, ShortPath(ClipDir), ClipName, """ ", V1s, "  -y -b 1530k -ab 192k -ar 44100 -r 25  ", QualArg, " -s ", SizeW, ":", SizeH, " """, ShortPath(FrDir), "tmp.", CmbOutConvTypeText, """")
                            SizeM = SizeW * SizeH
                        Else
                            LIntro = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """ " & V1s & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " """ & ShortPath(FrDir) & "tmp." & CmbOutConvTypeText & """"
                            SizeM = TargetW * TargetH
                        End If

                        ' The outro goes through the same size test and is encoded into 2.<type>.
                        ' With ChBE no part 2 is cut, so that file name is free for the outro.
                        If ChBE.Checked Then
                            Pos = InStrRev(CmbAdE.Text, "\")
                            ClipDir = Strings.Left(CmbAdE.Text, Pos)
                            ClipName = Mid(CmbAdE.Text, Pos + 1)
                            TargetW = DG.Rows(i).Cells(6).Value
                            TargetH = DG.Rows(i).Cells(7).Value
                            BufOut = AdEArr(CmbAdE.SelectedIndex)
                            BufOut = Split(BufOut, "|")
                            If ChSize.Checked Then
                                TargetW = SizeW
                                TargetH = SizeH
                            End If
                            If TargetW <> LastW Or TargetH <> LastH Then
                                LastW = TargetW
                                LastH = TargetH
                                ReEncodeE = True
                            Else
                                ReEncodeE = False                '如果下一个还是原来的内容，则不检测
                            End If
                            ' For the outro, an extension mismatch forces re-encoding only when
                            ' ChBE is on and the extension is not empty.
                            If TargetW <> BufOut(1) Or TargetH <> BufOut(2) Or (ChBE.Checked And ESadExt <> CmbOutConvTypeText.ToLower() And ESadExt <> "") Then
                                ReEncodeE = True
                            Else
                                ReEncodeE = False
                            End If
                            If ChSize.Checked Then
                                LTail = String.Concat("CutMedia -ss 00:00:00.000 -i """, ShortPath(ClipDir), ClipName, """ ", V2s, "  -y -b 1530k -ab 192k -ar 44100 -r 25  ", QualArg, " -s ", SizeW, ":", SizeH, " """, ShortPath(FrDir), "2.", CmbOutConvTypeText, """")
                            Else
                                LTail = "CutMedia -ss 00:00:00.000 -i """ & ShortPath(ClipDir) & ClipName & """ " & V2s & "  -y -b 1530k -ab 192k -ar 44100 -r 25  " & QualArg & " -s " & TargetW & ":" & TargetH & " """ & ShortPath(FrDir) & "2." & CmbOutConvTypeText & """"
                            End If
                            Application.DoEvents()
                        End If
                        ' Preprocessing with one retry. All jobs start together, and a single wait
                        ' covers them all because the check is by executable name, not per job.
                        Retry = False
                        DT1 = 0
                        DT2 = 0
                        DT3 = 0
                        Do
                            OldTo = String.Concat(FrDir, "1.", CmbOutConvTypeText)
                            OldFrom = String.Concat(FrDir, "2.", CmbOutConvTypeText)
                            IntroPart = String.Concat(FrDir, "tmp.", CmbOutConvTypeText)
                            JoinedFile = OldTo
                            CmdLine = LPart1
                            CmdLine = Replace(CmdLine, "  ", " ")
                            ' Before each command runs, double spaces are collapsed and the format
                            ' name mpg is rewritten as mpeg.
                            CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
                            If CmdLine <> "" Then
                                ' And binds tighter than Or. So the cut runs on the first pass,
                                ' and on the retry only if part 1 or part 2 came out empty.
                                If Not Retry Or Retry And (DT1 = 0 Or DT2 = 0) Then
                                    Shell(CmdLine, AppWinStyle.Hide)
                                End If
                            End If
                            CmdLine = LPart2
                            CmdLine = Replace(CmdLine, "  ", " ")
                            CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
                            If CmdLine <> "" Then
                                If Not Retry Or Retry And (DT1 = 0 Or DT2 = 0) Then
                                    Shell(CmdLine, AppWinStyle.Hide)
                                End If
                            End If
                            ' Audio tracks are extracted to mp3 only on the first pass: the source
                            ' to tmp.mp3, the intro to tmp1.mp3 and, with ChBE, the outro to
                            ' tmp2.mp3. These pieces feed the audio check after the join.
                            AudioCmd = "CutMedia -i """ & ShortPath(DG.Rows(i).Cells(2).Value) & SrcName & SrcExt & """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 " & ShortPath(FrDir) & "tmp.mp3"
                            If Not Retry Then Shell(AudioCmd, AppWinStyle.Hide)
                            AudioCmd = String.Concat("CutMedia -i """, ShortPath(AdPath), AdFile, """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 ", ShortPath(FrDir), "tmp1.mp3")         '把片头音频转为mp3
                            If Not Retry Then Shell(AudioCmd, AppWinStyle.Hide)
                            If ChBE.Checked Then
                                AudioCmd = String.Concat("CutMedia -i """, ShortPath(AdEPath), AdEFile, """ -y -vn -ar 44100 -ac 2 -ab 192k -f mp3 ", ShortPath(FrDir), "tmp2.mp3")      '把片尾音频转为mp3
                                If Not Retry Then Shell(AudioCmd, AppWinStyle.Hide)
                                CmdLine = LTail
                                CmdLine = Replace(CmdLine, "  ", " ")
                                CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
                                ' On the retry the outro job runs again only when 2.<type> came
                                ' out empty.
                                If Not Retry Or Retry And DT2 = 0 Then
                                    Shell(LTail, AppWinStyle.Hide)
                                End If
                            End If
                            ' An intro that already matches the size and type is copied to
                            ' tmp.<type> instead of being encoded. The copy is repeated on a
                            ' retry.
                            If ReEncode Then
                                CmdLine = LIntro
                                JoinedFile = IntroPart
                                CmdLine = Replace(CmdLine, "  ", " ")
                                CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
                                ' On the retry the intro re-encode runs again only when tmp.<type>
                                ' came out empty.
                                If Not Retry Or Retry And DT3 = 0 Then
                                    Shell(CmdLine, AppWinStyle.Hide)
                                End If
                            Else
                                FileCopy(CmbAd.Text, IntroPart)
                            End If
                            ' The logarithm is taken only on the first pass, so a retry does not
                            ' apply it twice. The cubic gives an expected size in MB for 63 s of
                            ' output, scaled by AllTime. Example: 1280×720 gives a log10 of about
                            ' 5.964 and about 24.9 MB per 63 s, so 106 s of material expect about
                            ' 41.9 MB.
                            If Not Retry Then SizeM = Math.Log10(SizeM)
                            SizeP = -0.032 * SizeM ^ 3 + 0.6598 * SizeM ^ 2 + 1.5525 * SizeM - 1.0263
                            SizeP = SizeP * AllTime / 63
                            endm = 0
                            mStartTime = Now
                            ' Progress adds up the sizes in MB of 1, 2 and tmp.<type>, tmp.mp3 and
                            ' tmp1.mp3, whichever exist. Val reads the number back from the "…Mb"
                            ' text, and the percentage is capped at 100. Example: 21 MB against an
                            ' expected 41.9 MB shows about 50%.
                            Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                                Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                                LenFile = String.Concat(FrDir, "1.", CmbOutConvTypeText)
                                BufOut = 0
                                On Error Resume Next
                                BufOut = FileLen(LenFile)
                                LenFile = String.Concat(FrDir, "2.", CmbOutConvTypeText)
                                On Error Resume Next
                                BufOut += FileLen(LenFile)
                                LenFile = String.Concat(FrDir, "tmp.", CmbOutConvTypeText)
                                On Error Resume Next
                                BufOut += FileLen(LenFile)
                                LenFile = String.Concat(FrDir, "\tmp.mp3")
                                On Error Resume Next
                                BufOut += FileLen(LenFile)
                                LenFile = String.Concat(FrDir, "\tmp1.mp3")
                                On Error Resume Next
                                BufOut += FileLen(LenFile)
                                BufOut = BufOut / 1024
                                BufOut = BufOut / 1024
                                BufOut = Math.Round(BufOut, 2) & "Mb"
                                Pbar = Math.Round(100 * Val(BufOut) / SizeP, 2)
                                If Pbar > 100 Then Pbar = 100
                                DG.Rows(i).Cells(4).Value = "预处理中" & BufOut & ", " & Pbar & "%"
                            Loop
                            Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                            On Error Resume Next
                            ' A missing part counts as 10 bytes, so a part left out on purpose is
                            ' not a failure, while a zero length marks an empty output; tmp.<type>
                            ' gets no such allowance. On the first failure the loop repeats with
                            ' Retry set. On the second it leaves the loop for the failure branch.
                            DT1 = FileLen(String.Concat(FrDir, "\1.", CmbOutConvTypeText))
                            If Dir(String.Concat(FrDir, "\1.", CmbOutConvTypeText)) = "" Then DT1 = 10
                            On Error Resume Next
                            DT2 = FileLen(String.Concat(FrDir, "\2.", CmbOutConvTypeText))
                            If Dir(String.Concat(FrDir, "\2.", CmbOutConvTypeText)) = "" Then DT2 = 10
                            On Error Resume Next
                            DT3 = FileLen(String.Concat(FrDir, "\tmp.", CmbOutConvTypeText))
                            If DT1 = 0 Or DT2 = 0 Or DT3 = 0 Then
                                If Not Retry Then
                                    Retry = True
                                Else
                                    Exit Do
                                End If
                            Else
                                GoTo 999
                            End If
                        Loop
                        ' If Retry is still set, the second attempt failed too. The row is counted
                        ' as failed with no output, and NoOut selects the three-button summary.
                        If Retry Then
                            FailTotal = FailTotal + 1
                            DG.Rows(i).Cells(4).Value = "主或从视频无法处理，失败，无输出"
                            NoOut = True                                         '记录标志，输出完毕后，询问是否重新处理失败视频
                            Retry = False
                            GoTo L2                                     '失败，跳过该视频，读取下一个
                        End If
999:
                        ' The frame size is the fixed size with ChSize, else the source's cells 6
                        ' and 7. LogoW and LogoH give the picture size used in the scale test.
                        If ChLogo.Checked Then
                            If ChSize.Checked Then
                                FrameW = SizeW
                                FrameH = SizeH
                            Else
                                FrameW = DG.Rows(i).Cells(6).Value
                                FrameH = DG.Rows(i).Cells(7).Value
                            End If
                            LogoZoom = 1
                            ' Logo scale: when the logo is wider or taller than the frame, or
                            ' covers more than 30% of its area, LogoZoom scales its width to 30% of
                            ' the frame width. Example: a 1300 px wide logo on 1280×720 gives
                            ' LogoZoom = 1280 × 0.3 / 1300 ≈ 0.295, about 384 px.
                            If LogoW >= FrameW Or LogoH >= FrameH Or LogoW * LogoH > FrameW * FrameH * 0.3 Then   '原图比视频分辨率大，或面积超过视频30%，则缩小
                                LogoZoom = FrameW * 0.3 / LogoW
                            End If
                            ' The overlay argument looks for the returned ScaledName inside FrDir.
                            ' ScaledFile is deleted at L2 and again after the pass.
                            ScaledName = ImageScale(FrDir, ScaledW, ScaledH, ScaledFile, LogoZoom)
                            ' CmbLogo indexes 0..5 give offsets for right/bottom, right/top,
                            ' left/top, left/bottom, centre/top and centre/bottom, computed
                            ' from the frame size and ScaledW/ScaledH. When ImageScale returns no
                            ' file name, no overlay is added.
                            Select Case CmbLogo.SelectedIndex
                                ' Example: a 384×216 logo on 1280×720 sits at 896:504 with index
                                ' 0, and at 448:0 with index 4.
                                Case 0
                                    LogoLeft = FrameW - ScaledW
                                    LogoTop = FrameH - ScaledH
                                Case 1
                                    LogoLeft = FrameW - ScaledW
                                    LogoTop = 0
                                Case 2
                                    LogoLeft = 0
                                    LogoTop = 0
                                Case 3
                                    LogoLeft = 0
                                    LogoTop = FrameH - ScaledH
                                Case 4
                                    LogoLeft = (FrameW - ScaledW) / 2
                                    LogoTop = 0
                                Case 5
                                    LogoLeft = (FrameW - ScaledW) / 2
                                    LogoTop = FrameH - ScaledH
                            End Select
                            ' The overlay adds the scaled picture as a second input placed at
                            ' LogoLeft:LogoTop. The string is inserted only into the join command.
                            LogoArg = String.Concat(" -i ", ShortPath(FrDir), ScaledName, " -filter_complex ""overlay=", LogoLeft, ":", LogoTop, ":1"" -b 350K")
                            If ScaledName = "" Then LogoArg = ""
                        End If
                        InWork = True
                        ' The concat list names the parts in playback order: with ChBE, intro,
                        ' main and outro; otherwise part 1, intro and part 2, leaving out any part
                        ' whose command was emptied. The list is written in GB2312.
                        ListBody = String.Concat("#这是待合并的媒体文件列表", vbNewLine)
                        If ChBE.Checked Then
                            ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "tmp.", CmbOutConvTypeText, "'" & vbNewLine)
                            ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "1.", CmbOutConvTypeText, "'" & vbNewLine)
                            ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "2.", CmbOutConvTypeText, "'" & vbNewLine)
                        Else
                            If LPart1 <> "" Then
                                ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "1.", CmbOutConvTypeText, "'" & vbNewLine)
                            End If
                            ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "tmp.", CmbOutConvTypeText, "'" & vbNewLine)
                            If LPart2 <> "" Then
                                ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "2.", CmbOutConvTypeText, "'" & vbNewLine)
                            End If
                        End If
                        WriteToFile(String.Concat(递归读取文件.TmpDir, "\list.txt"), ListBody, "GB2312")
                        ' If the name already exists in the output folder and DoMeAg is not set,
                        ' "_重名" is appended, followed by the hour, minute and second without
                        ' padding. Example: at 9:05:07, myclip becomes myclip_重名957.
                        If Dir(LOut.Text & MirrorDir & SrcName & "." & JoinExt) <> "" And Not DoMeAg Then
                            SrcName = SrcName & "_重名" & Now.Hour & Now.Minute & Now.Second
                        End If
                        ' The join reads list.txt, applies the optional overlay and MyVBit, and
                        ' writes FrDir\<name>.mp4; JoinExt is always mp4 here. JoinedFile follows
                        ' that path through the checks and the final move.
                        CmdLine = "CutMedia -f concat -i " & 递归读取文件.TmpDir & "\list.txt " & LogoArg & " " & MyVBit & "  -y  -ab 192k -ar 44100 -r 25  -q:v 0 " & ShortPath(FrDir) & SrcName & "." & JoinExt
                        JoinedFile = FrDir & SrcName & "." & JoinExt
                        CmdLine = Replace(CmdLine, "  ", " ")
                        CmdLine = Replace(CmdLine, " -f mpg ", " -f mpeg ")
                        Shell(CmdLine, AppWinStyle.Hide)
                        ' While the join runs, the source audio copy M.mp3 is cut to match the
                        ' video parts: the first TMid goes into tmp.mp3 and the rest into
                        ' tmp2.mp3. With ChB the whole track goes to tmp2.mp3, and with ChE to
                        ' tmp.mp3, matching the one part that exists.
                        If ChBE.Checked = False Then
                            On Error Resume Next
                            FileCopy(String.Concat(FrDir, "\tmp.mp3"), String.Concat(FrDir, "\M.mp3"))
                            Part1Span = String.Concat(" -ss 00:00:00 -t ", TMid.Text, " ")
                            Mp3Cmd1 = ""
                            Mp3Cmd2 = ""
                            If ChB.Checked Or ChE.Checked Then
                                Mp3Cmd1 = String.Concat("CutMedia -ss 00:00:00.000 -i ", ShortPath(FrDir), "\M.mp3 -y ", ShortPath(FrDir), IIf(ChB.Checked, "tmp2.mp3", "tmp.mp3"))
                                Shell(Mp3Cmd1, AppWinStyle.Hide)
                            Else
                                If LPart1 <> "" Then
                                    Mp3Cmd1 = String.Concat("CutMedia ", Part1Span, " -i ", ShortPath(FrDir), "\M.mp3 -y ", ShortPath(FrDir), "tmp.mp3")
                                End If
                                If LPart2 <> "" Then
                                    Mp3Cmd2 = String.Concat("CutMedia -ss ", TMid.Text, ".000 -i ", ShortPath(FrDir), "\M.mp3 -y ", ShortPath(FrDir), "tmp2.mp3")
                                End If
                                If LPart1 <> "" Then
                                    Shell(Mp3Cmd1, AppWinStyle.Hide)
                                End If
                                If LPart2 <> "" Then
                                    Shell(Mp3Cmd2, AppWinStyle.Hide)
                                End If
                            End If
                        Else
                            Mp3Cmd1 = String.Concat("CutMedia -ss 00:00:00.000 -i ", ShortPath(FrDir), "\M.mp3 -y ", ShortPath(FrDir), "tmp.mp3")
                        End If
                        endm = 0
                        mStartTime = Now
                        ' The join estimate uses one of three cubics, chosen by output choice, on
                        ' the same logarithmic pixel count. For any other choice SizeP keeps its
                        ' earlier value and only the size is shown. Example: choice 1 at 1280×720
                        ' gives about 22.5 MB per 63 s.
                        Select Case CmbTypeOut.SelectedIndex
                            Case 0
                                SizeP = -0.0022 * SizeM ^ 3 + 0.0943 * SizeM ^ 2 + 0.0004 * SizeM + 0.9618
                            Case 1
                                SizeP = -0.0137 * SizeM ^ 3 + 0.3647 * SizeM ^ 2 + 2.352 * SizeM - 1.5796
                            Case 2
                                SizeP = -0.0117 * SizeM ^ 3 + 0.3212 * SizeM ^ 2 + 1.6425 * SizeM - 0.5626
                        End Select
                        SizeP = SizeP * AllTime / 63
                        ' Join progress reads only the size of the joined file.
                        Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                            Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                            BufOut = 0
                            On Error Resume Next
                            BufOut += FileLen(JoinedFile)
                            BufOut = BufOut / 1024
                            BufOut = BufOut / 1024
                            BufOut = Math.Round(BufOut, 2) & "Mb"
                            Pbar = Math.Round(100 * Val(BufOut) / SizeP, 2)
                            If Pbar > 100 Then Pbar = 100
                            If CmbTypeOut.SelectedIndex <= 2 Then
                                DG.Rows(i).Cells(4).Value = "视频合并中" & BufOut & ", " & Pbar & "%"
                            Else
                                DG.Rows(i).Cells(4).Value = "视频合并中" & BufOut
                            End If
                        Loop
                        If ChSec.Checked Then
                            If LenFail Or 1 Then
                                ' Audio check. The mp3 pieces are joined in the same order as the
                                ' video parts into m.mp3 in the temporary folder. Without ChBE, a
                                ' main-audio piece is listed only when its part's command is
                                ' longer than 10 characters and the file is longer than 5 bytes.
                                ' The intro piece needs only the 5-byte size.
                                ListBody = "#以下为待合并的音频列表" & vbNewLine
                                If ChBE.Checked Then
                                    ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "tmp1.mp3'" & vbNewLine)
                                    ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "tmp.mp3'" & vbNewLine)
                                    ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "tmp2.mp3'" & vbNewLine)
                                Else
                                    BufOut = Len(LPart1)
                                    If BufOut > 10 Then
                                        If FileLen(String.Concat(FrDir, "\tmp.mp3")) > 5 Then
                                            ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "tmp.mp3'" & vbNewLine)
                                        End If
                                    End If
                                    If FileLen(String.Concat(FrDir, "\tmp1.mp3")) > 5 Then
                                        ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "tmp1.mp3'" & vbNewLine)
                                    End If
                                    BufOut = Len(LPart2)
                                    If BufOut > 10 Then
                                        If FileLen(String.Concat(FrDir, "\tmp2.mp3")) > 5 Then
                                            ListBody = String.Concat(ListBody, "file '", ShortPath(FrDir), "tmp2.mp3'" & vbNewLine)
                                        End If
                                    End If
                                End If
                                WriteToFile(String.Concat(递归读取文件.TmpDir, "\list2.txt"), ListBody, "GB2312")
                                ' SaveM keeps the joined video path while the audio job runs.
                                SaveM = JoinedFile
                                AudioCmd = String.Concat("CutMedia -f concat -i ", 递归读取文件.TmpDir, "\list2.txt -y -q:a 0 ", 递归读取文件.TmpDir, "\m.mp3")              '合并mp3文件
                                Shell(AudioCmd, AppWinStyle.Hide)
                                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                                    Application.DoEvents()
                                    BufOut = 0
                                    On Error Resume Next
                                    BufOut += FileLen(String.Concat(递归读取文件.TmpDir, "\m.mp3"))
                                    BufOut = BufOut / 1024
                                    BufOut = BufOut / 1024
                                    BufOut = Math.Round(BufOut, 2) & "Mb"
                                    DG.Rows(i).Cells(4).Value = "音频校验中" & BufOut
                                Loop
                                JoinedFile = SaveM
                                ' The new audio track and the joined video are written into a copy
                                ' named "T" plus the joined name in the same folder; for example,
                                ' myclip.mp4 gives Tmyclip.mp4.
                                MedFile = JoinedFile
                                Pos = InStrRev(MedFile, "\")
                                FinalName = String.Concat("T", Mid(MedFile, Pos + 1))
                                AudioCmd = "CutMedia.exe -i " & 递归读取文件.TmpDir & "\m.mp3 -i " & ShortPath(Strings.Left(MedFile, Pos)) & Mid(MedFile, Pos + 1) & " " & MyVBit & " -y -ab 192k -ar 44100 -r 25  -q:v 0 " & ShortPath(Strings.Left(MedFile, Pos)) & FinalName
                                Shell(AudioCmd, AppWinStyle.Hide)
                                Do Until Not CheckApplicationIsRunMe("CutMedia.exe")
                                    Application.DoEvents()
                                    ChkFile = Strings.Left(MedFile, Pos) & FinalName
                                    BufOut = 0
                                    On Error Resume Next
                                    BufOut += FileLen(ChkFile)
                                    BufOut = BufOut / 1024
                                    BufOut = BufOut / 1024
                                    BufOut = Math.Round(BufOut, 2) & "Mb"
                                    DG.Rows(i).Cells(4).Value = "视频校验中" & BufOut
                                Loop
                                ' The joined video is deleted only when the T copy exists. The
                                ' copy then takes the joined file's path and the T file is
                                ' removed, so JoinedFile names the result either way.
                                On Error Resume Next
                                If Dir(Strings.Left(MedFile, Pos) & FinalName) <> "" Then Kill(MedFile)
                                On Error Resume Next
                                FileCopy(Strings.Left(MedFile, Pos) & FinalName, JoinedFile)
                                On Error Resume Next
                                Kill(Strings.Left(MedFile, Pos) & FinalName)
                            Else
                                GoTo L1
                            End If
                        End If
                        TailText = ""
                        If ChBE.Checked Then TailText = CmbAdE.Text
66:
                        ' Same registry handshake as for reading durations, this time
                        ' measuring the joined output file JoinedFile.
                        SaveSetting(AppTitle, "Default", "Cmd", String.Concat("V", JoinedFile))      '记录最后一个命令
                        ' CopyDest is built twice, and only the output-folder path is kept. It is
                        ' used when the length check fails.
                        Pos = InStrRev(JoinedFile, "\")
                        CopyDest = Strings.Left(JoinedFile, Pos) & SrcName & SrcExt
                        Pos = InStrRev(JoinedFile, "\")
                        CopyDest = LOut.Text & MirrorDir & SrcName & SrcExt
                        Shell(String.Concat(AppPath, "GetMediaTime.exe"), AppWinStyle.Hide)
                        Do
                            Application.DoEvents()
                            Pos = GetSetting(AppTitle, "Default", "Cmd", "")
                        Loop Until InStr(Pos, "V") = 0
                        SaveSetting(AppTitle, "Default", "Cmd", "")
                        ' Length check: the measured output time is compared with main + intro +
                        ' outro. Example: 90.5 + 10 + 5 = 105.5 s expected, so a 103 s output
                        ' differs by 2.5 and fails when Fail is 2.5 or less. With OmitPlay the
                        ' check is skipped.
                        OutSecs = Val(Pos) * 3600 + Val(Mid(Pos, 4)) * 60 + Val(Mid(Pos, 7))
                        BufOut = DG.Rows(i).Cells(3).Value
                        MainSecs = Val(BufOut) * 3600 + Val(Mid(BufOut, 4)) * 60 + Val(Mid(BufOut, 7))
                        BufOut = AdArr(CmbAd.SelectedIndex)
                        BufOut = Split(BufOut, "|")
                        BufOut = BufOut(0)
                        AdSecs = Val(BufOut) * 3600 + Val(Mid(BufOut, 4)) * 60 + Val(Mid(BufOut, 7))
                        BufOut = 0
                        BufOut = AdEArr(CmbAdE.SelectedIndex)
                        BufOut = Split(BufOut, "|")
                        BufOut = BufOut(0)
                        AdESecs = Val(BufOut) * 3600 + Val(Mid(BufOut, 4)) * 60 + Val(Mid(BufOut, 7))
                        If ChBE.Checked = False Then AdESecs = 0
                        If Math.Abs(OutSecs - MainSecs - AdSecs - AdESecs) >= Fail.Value And Not OmitPlay Then
                            LenFail = True
                        Else
                            LenFail = False
                        End If
                        ' The status keeps "有输出", so the reprocessing step at the end drops
                        ' this row instead of running it again. The joined file is deleted,
                        ' and the source is copied under its original name into the output
                        ' folder.
                        If LenFail Then
                            FailTotal = FailTotal + 1
                            DG.Rows(i).Cells(4).Value = "校验失败，有输出，请检查"
                            On Error Resume Next
                            Kill(JoinedFile)
                            On Error Resume Next
                            FileCopy(SrcFile, CopyDest)
                            GoTo L2                                     '失败，跳过该视频，读取下一个
                        End If
' Success: the result moves into the output folder, plus the mirrored subfolder. If Rename fails,
' the file is moved instead under a "重名" + time prefix. FinalName taken from Mid(JoinedFile, Pos) keeps its
' leading "\". Mid(FinalName, 2) drops that character, and in the audio-check case it drops the "T"
' instead.
L1:
                        DG.Rows(i).Cells(4).Value = "Ok"
                        ' With ChSec the target name comes from FinalName, dropping the "T".
                        ' Otherwise FinalName is rebuilt from JoinedFile with its leading
                        ' backslash.
                        If ChLogo.Checked Or ChKeep.Checked Then
                            If ChSec.Checked Then
                                Rename(JoinedFile, String.Concat(LOut.Text, MirrorDir, Mid(FinalName, 2)))
                                If Err.Number <> 0 Then
                                    On Error Resume Next
                                    MoveFile(JoinedFile, String.Concat(LOut.Text, MirrorDir, "\重名", Hour(Now), Minute(Now), Second(Now), "_", Mid(FinalName, 2)))
                                End If
                            Else
                                On Error Resume Next
                                Pos = InStrRev(JoinedFile, "\")
                                FinalName = Mid(JoinedFile, Pos)
                                On Error Resume Next
                                Rename(JoinedFile, LOut.Text & MirrorDir & FinalName)
                                If Err.Number <> 0 Then
                                    On Error Resume Next
                                    MoveFile(JoinedFile, String.Concat(LOut.Text, MirrorDir, "\重名", Hour(Now), Minute(Now), Second(Now), "_", Mid(FinalName, 2)))
                                End If
                            End If
                        Else
                            If ChSec.Checked Then
                                Rename(JoinedFile, String.Concat(LOut.Text, MirrorDir, Mid(FinalName, 2)))
                                If Err.Number <> 0 Then
                                    On Error Resume Next
                                    MoveFile(JoinedFile, String.Concat(LOut.Text, MirrorDir, "\重名", Hour(Now), Minute(Now), Second(Now), "_", Mid(FinalName, 2)))
                                End If
                            Else
                                On Error Resume Next
                                Pos = InStrRev(JoinedFile, "\")
                                FinalName = Mid(JoinedFile, Pos)
                                On Error Resume Next
                                Rename(JoinedFile, LOut.Text & MirrorDir & FinalName)
                                If Err.Number <> 0 Then
                                    On Error Resume Next
                                    MoveFile(JoinedFile, String.Concat(LOut.Text, MirrorDir, "\重名", Hour(Now), Minute(Now), Second(Now), "_", Mid(FinalName, 2)))
                                End If
                            End If
                        End If
                        ' Neither the rename nor the move took the result out of FrDir, which is
                        ' emptied below: the row has no output.
                        If Dir(JoinedFile) <> "" Then
                            FailTotal = FailTotal + 1
                            DG.Rows(i).Cells(4).Value = "移动失败，无输出"
                            NoOut = True
                        End If
                    End If
' L2 is reached by every finished, skipped or failed row. The scaled logo and any "temp" files in
' the work and source folders are removed here.
L2:
                    If ChLogo.Checked Then
                        On Error Resume Next
                        Kill(ScaledFile)
                        On Error Resume Next
                        Kill(L3s)
                        On Error Resume Next
                        Kill(L4s)
                    End If
                    Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                    InWork = False
                    On Error Resume Next
                    Kill(String.Concat(FrDir, "\temp") & SrcExt)
                    On Error Resume Next
                    Kill(DG.Rows(i).Cells(2).Value & "\temp" & SrcExt)
                    On Error Resume Next
                    Kill(String.Concat(FrDir, "\temp.avi"))
                    On Error Resume Next
                    Kill(DG.Rows(i).Cells(2).Value & "\temp.avi")
                    MNextTop = 1
                    NextOne = False
                    ' The insertion point moves only in the split layout. TMid.Tag advances by
                    ' SStep seconds and, converted by NumberToTime, becomes the next TMid. If the
                    ' new time compares as text past TS2, TMid returns to TS1 instead.
                    If ChBE.Checked Or ChB.Checked Or ChE.Checked Then
                    Else
                        TMid.Tag = Val(TMid.Tag) + Val(SStep.Value)
                        BufOut = NumberToTime(TMid.Tag)
                        If BufOut > TS2.Text Then               '当时间超过结束时间的时候，回到起始时间
                            TMid.Text = TS1.Text
                        Else
                            TMid.Text = BufOut
                        End If
                    End If
                    Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                    ' Picks the intro and outro for the next row. Mode 2 chooses random indexes
                    ' from 0 to Count − 1. Mode 0 moves to the next index and wraps to 0 when
                    ' setting an index past the last one raises an error; with three intros, index
                    ' 2 goes to 0. Mode 3 sets the index at the top of each pass, and the other
                    ' modes keep it.
                    Randomize(Now.Millisecond)
                    RndA = Int(CmbAd.Items.Count * Rnd())
                    RndE = Int(CmbAdE.Items.Count * Rnd())
                    If RndA >= CmbAd.Items.Count Then RndA = CmbAd.Items.Count - 1
                    If RndE >= CmbAdE.Items.Count Then RndE = CmbAdE.Items.Count - 1
                    If CmbMode.SelectedIndex = 2 Then
                        On Error Resume Next
                        CmbAd.SelectedIndex = RndA
                        If Err.Number <> 0 Then CmbAd.SelectedIndex = 0
                    Else
                        If CmbMode.SelectedIndex = 0 Then
                            On Error Resume Next
                            CmbAd.SelectedIndex = CmbAd.SelectedIndex + 1
                            If Err.Number <> 0 Then CmbAd.SelectedIndex = 0
                        End If
                    End If
                    If CmbMode.SelectedIndex = 2 Then
                        On Error Resume Next
                        CmbAdE.SelectedIndex = RndE
                        On Error Resume Next
                        If Err.Number <> 0 Then CmbAdE.SelectedIndex = 0
                    Else
                        If CmbMode.SelectedIndex = 0 Then
                            On Error Resume Next
                            CmbAdE.SelectedIndex = CmbAdE.SelectedIndex + 1
                            On Error Resume Next
                            If Err.Number <> 0 Then CmbAdE.SelectedIndex = 0
                        End If
                    End If
                    Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
L3:
                    ' Without multi-task mode, every file in FrDir is deleted after each row, so
                    ' parts left from this row cannot enter the next row's concat list or size
                    ' checks. Dir() without arguments continues the same listing.
                    If ChMulDo.Checked = False Then
                        DelFile = Dir(String.Concat(FrDir, "\*.*"), FileAttribute.Normal)
                        If DelFile <> "" Then
                            Do
                                DelFile = String.Concat(FrDir, "\", DelFile)
                                On Error Resume Next
                                Kill(DelFile)
                                DelFile = Dir()
                            Loop Until DelFile = ""
                        End If
                    End If
                Next
                ' The logo temporaries are removed again after the pass, which also covers a pass
                ' that ended through Exit For.
                If ChLogo.Checked Then
                    On Error Resume Next
                    Kill(ScaledFile)
                    On Error Resume Next
                    Kill(L3s)
                    On Error Resume Next
                    Kill(L4s)
                End If
                If CmdStop.Enabled = False Then Exit For
            Next
            ' Final wait in multi-task mode. Give the workers 3 s, wait until a row of the
            ' last group has finished, then wait until no CutMedia.exe is running. The last
            ' row (Fir) must show "Ok" or a failure, otherwise the wait repeats. ExtraWait forces at
            ' least one extra 3 s pause.
            ExtraWait = False
            Do
                If MulDo Or ChMulDo.Checked Then
                    Thread.Sleep(3000)
                    MyNext = False
                    Do
                        For jj = i To i - ThN.Value + 1 Step -1        '每最大线程数个数为一组
                            On Error Resume Next
                            If DG.Rows(jj).Cells(4).Value = "Ok" Or InStr(DG.Rows(jj).Cells(4).Value, "失败") Then
                                MyNext = True
                                Exit For
                            End If
                        Next
                        Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                    Loop Until MyNext
                    RunMe = False
                    Do
                        RunMe = CheckApplicationIsRunMe("CutMedia.exe")
                        Application.DoEvents()    '放弃控制权，使VB处理完拖放队列中的所有事件。
                    Loop While RunMe
                End If
                LastI = Fir
                If ChMulDo.Checked Then
                    ' The last row counts as unfinished when its status has neither "失败" (failed)
                    ' nor "Ok", or is empty. The loop then sleeps 3 s and checks again.
                    If InStr(DG.Rows(LastI).Cells(4).Value, "失败") = 0 And InStr(DG.Rows(LastI).Cells(4).Value, "Ok") = 0 Or DG.Rows(LastI).Cells(4).Value = "" Then
                        Thread.Sleep(3000)
                        ExtraWait = True
                        endt = False
                        Continue Do
                    End If
                End If
                If Not ExtraWait And ChMulDo.Checked Then
                    Thread.Sleep(3000)
                    ExtraWait = True
                    endt = False
                Else
                    Exit Do
                End If
            Loop
            ' Not NoOut evaluates to -1 or 0, so this bitwise And with the failure count is
            ' nonzero only when FailTotal > 0 and NoOut is False. Every other case gets the
            ' three-button summary.
            If FailTotal And Not NoOut Then
                ' Rc is checked again after cleanup: Yes opens the output folder in Explorer.
                Rc = MsgBox("处理完毕！ 要打开输出目录吗？", MsgBoxStyle.YesNo Or MsgBoxStyle.Information, "消息")
            Else
                ' The text maps Yes to opening the output folder and No to reprocessing the
                ' failed rows.
                Rc = MsgBox(String.Concat("处理完毕！共失败", FailTotal, "个，成功", DG.Rows.Count - FailTotal, "个。" & vbNewLine & "是——打开输出目录" & vbNewLine & "否——重新处理失败的"), MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Information, "消息")
                If Rc = MsgBoxResult.No Then
                    FailTotal = 0
                    NoOut = False
                    ' Reprocessing keeps only the rows that failed without output. Rows marked Ok
                    ' or "有输出" are removed, walking backwards, and their full path plus its vbCr
                    ' separator is taken out of ExistFiles.
                    For Fic = DG.Rows.Count - 1 To 0 Step -1
                        If DG.Rows(Fic).Cells(4).Value = "Ok" Or InStr(DG.Rows(Fic).Cells(4).Value, "有输出") <> 0 Then
                            RowFile = DG.Rows(Fic).Cells(2).Value & DG.Rows(Fic).Cells(0).Value & Mid(DG.Rows(Fic).Cells(1).Value, 2)
                            ExistFiles = Replace(ExistFiles, String.Concat(RowFile, vbCr), "")
                            DG.Rows.RemoveAt(Fic)
                            Fi = Fi - 1
                        End If
                    Next
                    ' Conversion is forced on, and the first CCType index not yet in CvType is
                    ' chosen. Example: CvType "0" plus a tab is searched as tab, 0, tab, tab;
                    ' index 1 is absent, so it is selected and appended. When every index has been
                    ' used or no rows remain, the batch ends.
                    ChConv.Checked = True
                    TypeFound = False
                    For Ftcc = 0 To CCType.Items.Count - 1
                        If InStr(String.Concat(vbTab, CvType, vbTab), String.Concat(vbTab, Ftcc, vbTab)) = 0 Then
                            CvType = String.Concat(CvType, Ftcc, vbTab)
                            CCType.SelectedIndex = Ftcc
                            TypeFound = True
                            Exit For
                        End If
                    Next
                    CmbOutConvTypeText = CCType.Text
                    If TypeFound And DG.Rows.Count > 0 Then Continue Do
                End If
            End If
            Exit Do
        Loop
        ' All eight RunCutOver entries are reset before the controls come back.
        For oc = 0 To 7
            RunCutOver(oc) = False
        Next
        ' The conversion settings return to their defaults, so a format chosen for reprocessing
        ' does not carry over to the next run.
        ChConv.Checked = False

        CCType.SelectedIndex = 0

        ' Intermediates are removed from FrDir. CmbOutConvTypeText still holds the last type used,
        ' so only files with that extension match.
        On Error Resume Next
        Kill(String.Concat(FrDir, "\1.", CmbOutConvTypeText))
        On Error Resume Next
        Kill(String.Concat(FrDir, "\2.", CmbOutConvTypeText))
        On Error Resume Next
        Kill(String.Concat(FrDir, "\tmp.", CmbOutConvTypeText))
        On Error Resume Next
        Kill(String.Concat(FrDir, "\tmp1.", CmbOutConvTypeText))
        On Error Resume Next
        Kill(String.Concat(FrDir, "\tmp2.", CmbOutConvTypeText))
        On Error Resume Next
        PathOperate(String.Concat(FrDir, "\tmp"), Nothing, FO_DELETE)
        On Error Resume Next
        Kill(String.Concat(FrDir, "\tmp1.mp3"))
        On Error Resume Next
        Kill(String.Concat(FrDir, "\tmp2.mp3"))
        On Error Resume Next
        Kill(String.Concat(FrDir, "\tmp.mp3"))
        On Error Resume Next
        Kill(String.Concat(FrDir, "\M.mp3"))
        On Error Resume Next
        Kill("c:\M.mp3")
        On Error Resume Next
        Kill(String.Concat(FrDir, "\G.mp3"))
        ' Undoes the space-stripping renames made before processing, names in the list too.
        For i = Fi - 1 To 0 Step -1
            ' Example: cell 5 holds D:\V\my clip.mp4, cell 2 holds D:\V\ and cell 0 holds myclip.
            ' D:\V\myclip.mp4 is renamed back to my clip.mp4, and cell 0 becomes my clip.
            BufOut = DG.Rows(i).Cells(5).Value
            Pos = InStrRev(BufOut, "\")
            NewName = Replace(Mid(BufOut, Pos + 1), vbCr, "")
            If NewName <> DG.Rows(i).Cells(0).Value Then
                On Error Resume Next
                Rename(String.Concat(ShortPath(DG.Rows(i).Cells(2).Value & "\"), DG.Rows(i).Cells(0).Value, Mid(DG.Rows(i).Cells(1).Value, 2)), String.Concat(ShortPath(Strings.Left(BufOut, Pos)), NewName))
                DG.Rows(i).Cells(0).Value = Replace(Strings.Left(BufOut, InStrRev(BufOut, ".") - 1), DG.Rows(i).Cells(2).Value, "")
            End If
        Next
        ' The per-slot list files are removed for each slot before the temporary folder itself is
        ' deleted; slot 3, for example, has list3.txt and list23.txt.
        For li = 0 To ThN.Value - 1
            On Error Resume Next
            Kill(String.Concat(递归读取文件.TmpDir, "\list", li, ".txt"))
            On Error Resume Next
            Kill(String.Concat(递归读取文件.TmpDir, "\list2", li, ".txt"))
        Next
        On Error Resume Next
        PathOperate(递归读取文件.TmpDir, Nothing, FO_DELETE)
        ' LOut.Text gets back the folder saved at the start of the last pass, which undoes the
        ' mode-3 subfolder.
        LOut.Text = OldOut
        If Rc = MsgBoxResult.Yes Then Shell(String.Concat("explorer.exe ", LOut.Text), AppWinStyle.NormalFocus)
        CmdRead.Enabled = True
        CmdAdd.Enabled = True
        CmdOut.Enabled = True
        CmdDel.Enabled = True
        CmdAd.Enabled = True
        CmdDo.Enabled = True
        CmbAd.Enabled = True
        CmdType.Enabled = True
        CmdUpdate.Enabled = True
        CmdIn.Enabled = True
        ' The outro controls are enabled again only when ExistAdE is not empty.
        If ExistAdE <> "" Then
            CmbAdE.Enabled = True
            ChRndE.Enabled = True
            CmdAdClearE.Enabled = True
        End If
        Me.Text = Tag
        ChRnd.Enabled = False
        CmdAdClear.Enabled = False
        F1.Enabled = False
        MeRun = False
        F1.Enabled = True
        CmdAdClear.Enabled = True
        ChRnd.Enabled = True
        On Error Resume Next
        ' The Thrs work folder is removed as a whole, including the per-slot folders.
        PathOperate(String.Concat(Strings.Left(StrDir, 3), "Thrs"), Nothing, FO_DELETE)
        ' CmdUpdate stays disabled while its caption reads "无更新" (no update).
        If CmdUpdate.Text = "无更新" Then
            CmdUpdate.Enabled = False
        Else
            CmdUpdate.Enabled = True
        End If
        CmdStop.Enabled = False
        ChKeep.Enabled = True
        ChKeep.Checked = False
        ' The elapsed-time timer stops, its label hides, and the list scrolls back to the top.
        Timer1.Enabled = False
        Timer1.Stop()     '停止
        LTime.Text = "00:00:00"
        LTime.Visible = False
        DG.FirstDisplayedScrollingRowIndex = 0
    End Sub
End Class
