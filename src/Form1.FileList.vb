' Builds and edits the form's file lists: the main grid of media files and the two advertisement
' lists, one for beginning ads (CmbAd) and one for end ads (CmbAdE). Paths come from the open
' dialog, from a folder search or from dropped files. Each new batch of paths is written to
' tmp.tmp and the hidden GetMediaTime.exe helper is started. The form then waits until the helper
' sets the "Cmd" setting to "Over", and reads the results back from the same file. ExistFiles,
' ExistAd and ExistAdE hold each path followed by vbCr, and the code uses them to skip duplicates.
Imports System.Convert

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "代码 Form 设计器生成"
#End Region

    ''' <summary>
    ''' Picks one sample file to set the search pattern and the input folder. For example,
    ''' "D:\v\a.mp4" gives CmbType "*.mp4" and LIn "D:\v\", with the trailing backslash kept so that
    ''' file names can be appended directly.
    ''' </summary>
    Private Sub CmdType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdType.Click
        OpenD.Multiselect = False
        OpenD.Title = "指定文件类型/快速指定输入目录"
        OpenD.Filter = "媒体文件|*.mp4;*.flv;*.avi;*.wmv;*.mpg;*.mkv;*.mov;*.swf;*.rm;*.rmvb"
        OpenD.ShowDialog()
        ' The dialogs of this platform give "/" where the code splits paths on "\".
        OpenD.FileName = Replace(OpenD.FileName, "/", "\")
        ' A cancelled dialog leaves FileName empty, so the handler beeps and leaves the pattern
        ' and folder unchanged.
        If OpenD.FileName <> "" And Dir(OpenD.FileName) <> "" Then
            Pos = InStrRev(OpenD.FileName, ".")
            CmbType.Text = "*" & Mid(OpenD.FileName, Pos)
            Pos = InStrRev(OpenD.FileName, "\")
            LIn.Text = Strings.Left(OpenD.FileName, Pos)
            CmdRead.Enabled = True
        Else
            Beep()
        End If
    End Sub

    Private Sub CmdRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdRead.Click
        If Dir(AppPath & "GetMediaTime.exe") = "" Or Dir(AppPath & "MediaInfoT.dll") = "" Then
            MsgBox("资源文件GetMediaTime.exe或MediaInfoT.dll缺失，禁止使用，请重新获取原程序包！", MsgBoxStyle.Critical, "消息")
            CmdRead.Enabled = False
            Exit Sub
        End If
        CmdRead.Enabled = False
        ' Fi keeps the row count from before the search, so the handler can tell afterwards
        ' whether any rows were added.
        Fi = DG.Rows.Count
        CmdType.Enabled = False
        CmdAdd.Enabled = False
        CmdAd.Enabled = False
        CmdDo.Enabled = False
        CmdRead.Enabled = False
        CmdIn.Enabled = False
        SearchFile(LIn.Text, "")
        ' The loop walks backwards so that RemoveAt does not shift rows it has not visited yet.
        ' Rows with no play length in column 3 are dropped.
        For i = DG.Rows.Count - 1 To 0 Step -1
            If DG.Rows(i).Cells(3).Value = "" Then
                DG.Rows.RemoveAt(i)
                Application.DoEvents()
            End If
        Next
        If Fi = DG.Rows.Count Then
            MsgBox("请注意检查文件类型、输入目录是否正确，是否重复加载，文件夹是否为空！", vbExclamation, "消息")
        Else
            MsgBox("文件搜索加载完毕！", vbInformation, "消息")
        End If
        LMax.Text = MaxPlay
        Fi = DG.Rows.Count
        If DG.Rows.Count <> 0 And (CmbAd.Items.Count <> 0 Or CmbAdE.Items.Count <> 0) Then CmdDo.Enabled = True
        If DG.Rows.Count <> 0 Then CmdDel.Enabled = True
        Me.Text = Tag
        CmdRead.Enabled = True
        ' With no rows left, DG.Rows(0) raises an error, and Resume Next skips that test so the
        ' buttons below are still re-enabled.
        On Error Resume Next
        If DG.Rows(0).Cells(3).Value = "" Then OmitPlay = True
        CmdType.Enabled = True
        CmdAdd.Enabled = True
        CmdAd.Enabled = True
        CmdRead.Enabled = True
        CmdIn.Enabled = True
    End Sub

    ''' <summary>
    ''' Refreshes the duration data for both ad lists through the helper, but runs it for a list
    ''' only when the list no longer matches the text saved in AdBegins or AdEnd. The comparison
    ''' removes vbCrLf from the joined list and vbCr from the saved text.
    ''' </summary>
    Private Sub GetMediaInfos()
        Dim I As Long, S As String, E As Date
        S = ""
        E = Now()
        For I = 0 To CmbAd.Items.Count - 1
            S = S & CmbAd.Items(I) & vbCrLf
        Next I
        If Replace(S, vbCrLf, "") <> Replace(AdBegins, vbCr, "") Then
            AdBegins = S
            ExistAd = S
            On Error Resume Next
            ' Deleting a missing file raises an error, which Resume Next ignores.
            Kill(AppPath & "\tmp.tmp")
            ' The "Cmd" setting acts as a handshake: "Do" is stored before the helper starts, and
            ' the loop below waits for "Over". The wait ends after 1800 seconds if "Over" never
            ' comes, and the UI keeps pumping events meanwhile.
            SaveSetting(AppTitle, "Default", "Cmd", "Do")
            WriteToFile(AppPath & "\tmp.tmp", S, "GB2312")
            Shell(AppPath & "\GetMediaTime.exe", AppWinStyle.Hide)
            E = Now()
            Do
                Application.DoEvents()
            Loop While DateDiff(DateInterval.Second, E, Now()) <= 1800 And GetSetting(AppTitle, "Default", "Cmd", "") <> "Over"
            ' The setting is cleared so that a later run does not see a stale "Over" and stop
            ' waiting at once.
            SaveSetting(AppTitle, "Default", "Cmd", "")
            AdInfoS = ReadFile(AppPath & "\tmp.tmp", "GB2312")
            ' AdArr gets one element for each vbCrLf-separated line of the helper's output.
            AdArr = Split(AdInfoS, vbCrLf)
        End If
        S = ""
        For I = 0 To CmbAdE.Items.Count - 1
            S = S & CmbAdE.Items(I) & vbCrLf
        Next I
        ' The end-ad pass is skipped when CmbAdE is empty, whereas the beginning-ad pass above
        ' runs whenever the text differs.
        If S <> "" And Replace(S, vbCrLf, "") <> Replace(AdEnd, vbCr, "") Then
            On Error Resume Next
            Kill(AppPath & "\tmp.tmp")
            SaveSetting(AppTitle, "Default", "Cmd", "Do")
            WriteToFile(AppPath & "\tmp.tmp", S, "GB2312")
            Shell(AppPath & "\GetMediaTime.exe", AppWinStyle.Hide)
            E = Now()
            Do
                Application.DoEvents()
            Loop While DateDiff(DateInterval.Second, E, Now()) <= 1800 And GetSetting(AppTitle, "Default", "Cmd", "") <> "Over"
            SaveSetting(AppTitle, "Default", "Cmd", "")
            AdEnd = S
            ExistAdE = S
            AdEInfoS = ReadFile(AppPath & "\tmp.tmp", "GB2312")
            AdEArr = Split(AdEInfoS, vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Adds files to the target chosen by AddTo: 0 is the grid, 1 is CmbAd and 2 is CmbAdE. When
    ''' MyDrop is set, paths come from DropFiles instead of the dialog.
    ''' </summary>
    Private Sub CmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdAdd.Click
        If Dir(AppPath & "GetMediaTime.exe") = "" Or Dir(AppPath & "MediaInfoT.dll") = "" Then
            MsgBox("资源文件GetMediaTime.exe或MediaInfoT.dll缺失，禁止使用，请重新获取原程序包！", MsgBoxStyle.Critical, "消息")
            CmdRead.Enabled = False
            Exit Sub
        End If
        Dim I As Long, S, T, U, J, K As String, H As String, RowN As Long, B As Long
        Dim C As Object, D As String, CountBefore As Long, Tm As Object, Ps() As String
        OpenD.FileName = ""
        OpenD.Multiselect = True
        If AddTo = 0 Then
            OpenD.Title = "添加文件（自动过滤重复的文件）"
        Else
            OpenD.Title = "添加广告视频（自动过滤重复的文件）"
        End If
        If MyDrop = False Then
            OpenD.Filter = "媒体文件|*.mp4;*.flv;*.avi;*.wmv;*.mpg;*.mkv;*.mov;*.swf;*.rm;*.rmvb"
            OpenD.ShowDialog()
            If OpenD.FileName = "" Then
                Exit Sub
            End If
            If OpenD.FileNames.Count = 0 Then Exit Sub
        End If
        CmdType.Enabled = False
        CmdAdd.Enabled = False
        CmdAd.Enabled = False
        CmdDo.Enabled = False
        CmdRead.Enabled = False
        CountBefore = DG.Rows.Count
        ' CountBefore is measured on the list being filled, so the check at the end can beep when
        ' no new item went in.
        If AddTo = 1 Then CountBefore = CmbAd.Items.Count
        If AddTo = 2 Then CountBefore = CmbAdE.Items.Count
        CmdAdd.Enabled = False
        If OpenD.FileName <> "" Or MyDrop Then
            If MyDrop = True Then
                C = Split(DropFiles, vbCrLf)
                Pos = InStrRev(C(0), "\")
                ' J is the folder of the first file. Grid rows store names relative to it.
                J = Strings.Left(C(0), Pos)
            Else
                Pos = InStrRev(Replace(OpenD.FileNames(0), "/", "\"), "\")
                J = Strings.Left(Replace(OpenD.FileNames(0), "/", "\"), Pos)
            End If
            RowN = DG.Rows.Count
            K = ""
            If MyDrop = True Then
                ' DropFiles is expected to end with vbCrLf, which leaves an empty last element.
                ' For example, "x" vbCrLf "y" vbCrLf splits into three parts, so B is 1 and two
                ' files are read.
                B = UBound(C) - 1
            Else
                B = OpenD.FileNames.Count - 1
            End If
            For I = 0 To B
                If AddTo <> 0 Then
                    a = Replace(OpenD.FileNames(I), "/", "\")
                    Pos = InStrRev(a, "\")
                    U = Mid(a, Pos + 1)
                    ' For ad files, spaces are removed from the name by renaming the file on disk.
                    ' If the rename fails, it is retried with the last character cut from both
                    ' names, and the file is skipped if that also fails.
                    S = Replace(U, " ", "")
                    If S <> U Then
                        T = ShortPath(Strings.Left(a, Pos))
                        On Error Resume Next
                        Rename(T & U, T & S)
                        If Err.Number <> 0 Then
                            U = Strings.Left(U, Len(U) - 1)
                            S = Strings.Left(S, Len(S) - 1)
                            On Error Resume Next
                            Rename(T & U, T & S)
                        End If
                        If Err.Number <> 0 Then Continue For
                        ' From here on the ad is recorded under its renamed path in the short form
                        ' of its folder.
                        a = T & S
                    End If
                    ' A path counts as already present when it appears, with its closing vbCr,
                    ' inside ExistAd or ExistAdE. Those strings hold each added path followed by vbCr.
                    If (InStr(1, ExistAd, a & vbCr) = 0 And AddTo = 1) Or (InStr(1, ExistAdE, a & vbCr) = 0 And AddTo = 2) Then
                        Me.Text = Me.Tag & "  正在添加文件..." & I + 1 & "/" & OpenD.FileNames.Count
                        If AddTo = 1 Then
                            CmbAd.Items.Add(a)
                            ExistAd = ExistAd & a & vbCr
                            AdBegins = ExistAd
                        Else
                            CmbAdE.Items.Add(a)
                            ExistAdE = ExistAdE & a & vbCr
                            AdEnd = ExistAdE
                        End If
                        K = K & a & vbCrLf
                    End If
                Else
                    D = ""
                    If MyDrop = True Then
                        D = C(I)
                    Else
                        D = Replace(OpenD.FileNames(I), "/", "\")
                    End If
                    ' ExistFiles holds each grid path followed by vbCr, so a path already in the
                    ' grid is not added twice.
                    If InStr(1, ExistFiles, D & vbCr) = 0 Then
                        Pos = InStrRev(D, ".")
                        H = "*" & Mid(D, Pos)
                        ' The extension goes to column 1 and the base name to column 0, relative
                        ' to J. With J "D:\v\", the path "D:\v\sub\a.mp4" gives "sub\a" and
                        ' "*.mp4".
                        S = Strings.Left(D, Pos - 1)
                        S = Replace(S, J, "")
                        K = K & D & vbCrLf
                        DG.Rows.Add()
                        DG.Rows(DG.Rows.Count - 1).Cells(0).Value = S
                        DG.Rows(DG.Rows.Count - 1).Cells(1).Value = H
                        DG.Rows(DG.Rows.Count - 1).Cells(2).Value = J
                        LN.Text = "文件数：" & DG.Rows.Count
                        Me.Text = Me.Tag & "  正在添加文件..." & I + 1 & "/" & B + 1
                        ExistFiles = ExistFiles & D & vbCr
                        Fi = Fi + 1
                        ' Column 5 keeps the full path with its vbCr, which is exactly the text
                        ' DG_DoubleClick removes from ExistFiles.
                        DG.Rows(DG.Rows.Count - 1).Cells(5).Value = D & vbCr
                    End If
                End If
                Application.DoEvents()
            Next I
            On Error Resume Next
            Kill(TmpDir & "\tmp.tmp")
            SaveSetting(AppTitle, "Default", "Cmd", "Do")
            ' K lists only the paths that were newly accepted, in the order they were added, so
            ' line Rc of the result belongs to grid row RowN + Rc.
            WriteToFile(TmpDir & "\tmp.tmp", K, "GB2312")
            Shell(AppPath & "\GetMediaTime.exe", AppWinStyle.Hide)
            Tm = Now()
            ' The run button can become active before the durations arrive, as long as the list
            ' selected by ChBE is not empty.
            If (DG.Rows.Count <> 0 And CmbAd.Items.Count <> 0 And ChBE.Checked = False) Or (DG.Rows.Count <> 0 And CmbAdE.Items.Count <> 0 And ChBE.Checked = True) Then
                CmdDo.Enabled = True
            End If
            Do
                Me.Text = Me.Tag & "  正在读取媒体播放时长，请稍候..."
                Application.DoEvents()
            Loop While DateDiff(DateInterval.Second, Tm, Now()) <= 1800 And GetSetting(AppTitle, "Default", "Cmd", "") <> "Over"
            SaveSetting(AppTitle, "Default", "Cmd", "")
            If AddTo = 0 Then
                ' For ads, the new results are appended to the earlier output text and split
                ' again, so AdArr and AdEArr cover the whole list.
                a = Split(ReadFile(TmpDir & "\tmp.tmp", "GB2312"), vbCrLf)
                Rc = 0
            ElseIf AddTo = 1 Then
                AdInfoS = AdInfoS & ReadFile(TmpDir & "\tmp.tmp", "GB2312")
                AdArr = Split(AdInfoS, vbCrLf)
            ElseIf AddTo = 2 Then
                AdEInfoS = AdEInfoS & ReadFile(TmpDir & "\tmp.tmp", "GB2312")
                AdEArr = Split(AdEInfoS, vbCrLf)
            End If
            On Error Resume Next
            Kill(AppPath & "\tmp.tmp")
            If AddTo = 0 Then
                For I = RowN To DG.Rows.Count - 1
                    Me.Text = Me.Tag & "  载入媒体播放时长中，请稍候..." & Rc + 1 & "/" & DG.Rows.Count - RowN
                    ' Each result line is split on "|". Field 0 is the play length, and fields 1
                    ' to 3 go to columns 6 to 8. MaxPlay is raised whenever a row's length
                    ' compares greater than it.
                    Ps = Split(a(Rc), "|")
                    DG.Rows(I).Cells(3).Value = Ps(0)
                    If MaxPlay < Ps(0) Then MaxPlay = Ps(0)
                    DG.Rows(I).Cells(6).Value = Ps(1)
                    DG.Rows(I).Cells(7).Value = Ps(2)
                    DG.Rows(I).Cells(8).Value = Ps(3)
                    Rc = Rc + 1
                    Application.DoEvents()
                Next I
                ' Rows whose length could not be read are removed only for dialog additions.
                ' Dropped files keep their rows.
                If MyDrop = False Then
                    For I = DG.Rows.Count - 1 To RowN Step -1
                        If DG.Rows(I).Cells(3).Value = "" Then
                            DG.Rows.RemoveAt(I)
                            Application.DoEvents()
                        End If
                    Next
                End If
                LMax.Text = MaxPlay
            End If
            If DG.Rows.Count <> 0 Then CmdDel.Enabled = True
        Else
            Beep()
        End If
        ' This beeps when the ad list did not grow, and otherwise selects its first entry and
        ' enables its clear button.
        If (AddTo = 1 And CountBefore = CmbAd.Items.Count) Or (AddTo = 2 And CountBefore = CmbAdE.Items.Count) Then
            Beep()
        Else
            If AddTo = 1 Then
                CmbAd.SelectedIndex = 0
                CmdAdClear.Enabled = True
            ElseIf AddTo = 2 Then
                CmbAdE.SelectedIndex = 0
                CmdAdClearE.Enabled = True
            Else
                If DG.Rows.Count = CountBefore Then Beep()
            End If
        End If
        If AddTo = 1 Then
            ' The clear button's caption shows the current number of ads.
            CmdAdClear.Text = "清空 " & CmbAd.Items.Count
        ElseIf AddTo = 2 Then
            CmdAdClearE.Text = "清空 " & CmbAdE.Items.Count
        End If
        If (DG.Rows.Count <> 0 And CmbAd.Items.Count <> 0 And ChBE.Checked = False) Or (DG.Rows.Count <> 0 And CmbAdE.Items.Count <> 0 And ChBE.Checked = True) Then
            CmdDo.Enabled = True
        End If
        CmdAdd.Enabled = True
        ' Resume Next stays in effect, so DG.Rows(0) on an empty grid below does not stop the
        ' handler.
        On Error Resume Next
        Kill(TmpDir & "\tmp.tmp")
        If MyDrop = False Then MsgBox("文件添加完毕！", vbInformation, "消息")
        Me.Text = Me.Tag
        If DG.Rows(0).Cells(3).Value = "" Then OmitPlay = True
        CmdType.Enabled = True
        CmdAdd.Enabled = True
        CmdAd.Enabled = True
        CmdRead.Enabled = True
    End Sub

    Private Sub CmdOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdOut.Click
        ' The folder dialog starts at the drive root of AppPath, for example "C:\". The chosen
        ' output path gets a trailing backslash.
        FoldD.SelectedPath = Strings.Left(AppPath, 3)
        FoldD.ShowNewFolderButton = True
        If FoldD.ShowDialog() = DialogResult.Cancel Then Exit Sub
        LOut.Text = FoldD.SelectedPath & "\"
    End Sub

    ''' <summary>
    ''' Removes the selected grid row on double-click, but not while MeRun is set.
    ''' </summary>
    Private Sub DG_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DG.DoubleClick
        Dim Fs As String
        If MeRun = True Then Beep() : Exit Sub
        On Error Resume Next
        Fs = DG.SelectedRows(0).Cells(5).Value
        DG.Rows.RemoveAt(DG.SelectedRows(0).Index)
        ' With no selected row, SelectedRows(0) fails and the handler exits before any counters
        ' change.
        If Err.Number <> 0 Then Exit Sub
        LN.Text = "文件数：" & DG.Rows.Count
        If DG.Rows.Count = 0 Then
            CmdDel.Enabled = False
            CmdDel.Enabled = False
            CmdDo.Enabled = False
            ' An empty grid resets ExistFiles completely. Otherwise only the first copy of the
            ' row's path-with-vbCr is removed, so that file can be added again.
            ExistFiles = ""
        Else
            ExistFiles = Replace(ExistFiles, Fs, "", 1, 1)
        End If
        Fi = DG.Rows.Count
    End Sub
End Class
