' Event handlers of the main form of a batch tool that merges clip videos into the start, end or a
' set time of the videos listed in the grid DG. CmbAd and CmbAdE hold the intro and outro clip
' lists. Each list is backed by shared string state (ExistFiles, ExistAd/ExistAdE,
' AdInfoS/AdEInfoS) that every add, remove or clear keeps in step with the visible entries. ChB,
' ChE and ChBE are mutually exclusive placement modes, and TS1/TS2 are time boxes that are
' filtered key by key, validated on leave and mirrored into their Tag in seconds. The flags MeRun,
' AddTo and MyDrop are set here around calls into the shared CmdAdd_Click and CmdDo_Click.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "全局事件"
#Region "列表框鼠标控制"
    Private Sub DG_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DG.MouseUp
        ' While a job is running (MeRun), a mouse-up on the grid only beeps, so the list can't
        ' change under it.
        If MeRun Then
            Beep()
        Else
            ' Only a right click offers to clear the list, and only when the grid has rows.
            If e.Button = MouseButtons.Right And DG.Rows.Count And MeRun = False Then
                ' DefaultButton2 makes Cancel the default, so pressing Enter does not clear the
                ' list.
                Rc = MsgBox("要清空列表吗？", MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation + MsgBoxStyle.DefaultButton2, "消息")
                If Rc = MsgBoxResult.Ok Then
                    DG.Rows.Clear()
                    LN.Text = "文件数：" & DG.Rows.Count
                    CmdDel.Enabled = False
                    CmdDo.Enabled = False
                    ' Clearing also resets ExistFiles and MaxPlay, which hold the added paths and
                    ' the upper limit the time boxes are clamped to.
                    ExistFiles = ""
                    MaxPlay = "00:00:00"
                    LMax.Text = MaxPlay
                End If
            End If
        End If
    End Sub
#End Region
#Region "删除列表文件"
    Private Sub CmdDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdDel.Click
        ' The count is read once before the loop, and each pass removes the first selected row, so
        ' the selection shrinks by one each time until every selected row is gone.
        For I1 As Integer = 0 To DG.SelectedRows.Count - 1
            Dim DelFile As String = DG.SelectedRows(0).Cells(5).Value
            DG.Rows.RemoveAt(DG.SelectedRows(0).Index)
            On Error Resume Next
            ' Only the first occurrence of the row's path (cell 5) is cut from ExistFiles, so an
            ' entry for the same path added again stays.
            ExistFiles = Replace(ExistFiles, DelFile, "", 1, 1)
        Next
        If DG.Rows.Count = 0 Then
            CmdDel.Enabled = False
            LN.Text = "文件数：" & DG.Rows.Count
            CmdDo.Enabled = False
            ExistFiles = ""
            MaxPlay = "00:00:00"
            LMax.Text = MaxPlay
        Else
            LN.Text = "文件数：" & DG.Rows.Count
        End If
        ' Fi is kept equal to the number of rows left.
        Fi = DG.Rows.Count
    End Sub
#End Region
#Region "添加片尾文件"
    Private Sub CmdAd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdAd.Click
        ' Both helper files must exist in AppPath; if either is missing, reading is disabled and
        ' nothing is added.
        If Dir(AppPath & "GetMediaTime.exe") = "" Or Dir(AppPath & "MediaInfoT.dll") = "" Then
            MsgBox("资源文件GetMediaTime.exe或MediaInfoT.dll缺失，禁止使用，请重新获取原程序包！", MsgBoxStyle.Critical, "消息")
            CmdRead.Enabled = False
            Exit Sub
        End If
        Rc = MsgBox("是——添加待合并的嵌入视频列表" & vbCrLf & "否——添加片尾视频列表(须先启用合并在两端选项)" & vbCrLf & "注意：所有的文件名不能含空格，请手动删除空格更名后再加载！", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Information, "消息")
        ' Yes fills the intro list (AddTo = 1); No fills the outro list (AddTo = 2) but only in
        ' both-ends mode, otherwise it beeps; Cancel does nothing.
        If Rc = MsgBoxResult.Yes Then
            AddTo = 1
        ElseIf Rc = MsgBoxResult.No And ChBE.Checked Then
            AddTo = 2
        ElseIf Rc = MsgBoxResult.No And ChBE.Checked = False Then
            Beep()
            Exit Sub
        Else
            Exit Sub
        End If
        ' AddTo has to be set before the shared add routine runs and set back to 0 afterwards.
        CmdAdd_Click(sender, e)
        AddTo = 0
        ' The caption is set back to the Tag value, the same text CmdAbout_Click shows.
        Text = Me.Tag
    End Sub
#End Region
#Region "清空嵌入视频文件列表"
    Private Sub CmdAdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdAdClear.Click
        Rc = MsgBox("要清空列表吗？", MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation + MsgBoxStyle.DefaultButton2, "消息")
        If Rc = MsgBoxResult.Ok Then
            ' Unchecking the three modes runs their handlers, including ChBE_CheckedChanged, which
            ' re-evaluates CmdDo; CmdDo is then forced off below because the intro list is empty.
            ChBE.Checked = False
            ChB.Checked = False
            ChE.Checked = False
            CmbAd.Items.Clear()
            CmdDo.Enabled = False
            ExistAd = ""
            ' The bare caption "清空" is how the buttons show an empty list; a count is appended
            ' while items exist.
            CmdAdClear.Text = "清空"
            CmdAdClear.Enabled = False
            CmbAd.Text = ""
            AdInfoS = ""
        End If
    End Sub
#End Region
#Region "清空片尾文件列表"
    Private Sub CmdAdClearE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdAdClearE.Click
        Rc = MsgBox("要清空列表吗？", MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation + MsgBoxStyle.DefaultButton2, "消息")
        If Rc = MsgBoxResult.Ok Then
            ChBE.Checked = False
            CmbAdE.Items.Clear()
            ExistAdE = ""
            CmdAdClearE.Text = "清空"
            CmdAdClearE.Enabled = False
            CmbAdE.Text = ""
            AdEInfoS = ""
            ' With the outro list gone, starting depends only on the intro list having items.
            If CmbAd.Items.Count = 0 Then CmdDo.Enabled = False Else CmdDo.Enabled = True
        End If
    End Sub

    Private Sub CmdAdClearE_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdAdClearE.TextChanged
        ' The button caption "清空" marks an empty end list, so random order is turned off.
        If CmdAdClearE.Text = "清空" Then
            ChRndE.Enabled = False
            ChRnd.Checked = False
        Else
            ChRndE.Enabled = True
        End If
    End Sub
#End Region
#Region "合并在两端"
    Private Sub ChBE_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChBE.CheckedChanged
        ' Every mode change resets the step count; it is re-enabled only when both-ends mode is
        ' switched off.
        SStep.Value = 0
        If ChBE.Checked Then
            SStep.Enabled = False
            ' ChB and ChE are unchecked before the time boxes are set, because their own handlers
            ' re-enable TS1/TS2 and set TS2 to "00:01:00"; the lines below then override that.
            ChB.Checked = False
            ChE.Checked = False
            CmbAdE.Enabled = True
            CmdDo.Enabled = True
            If CmbAd.Items.Count = 0 And CmbAd.Items.Count = 0 And DG.Rows.Count = 0 Then
                CmdDo.Enabled = False
            End If
            TS1.Enabled = False
            TS2.Enabled = False
            TS1.Text = "00:00:00"
            TS2.Text = "00:00:00"
        Else
            ' Leaving both-ends mode restores the one-minute default end time.
            TS2.Text = "00:01:00"
            TS1.Enabled = True
            TS2.Enabled = True
            CmbAdE.Enabled = False
            SStep.Enabled = True
        End If
        ' This decides the final state of CmdDo: it is enabled when the intro list is not empty and,
        ' in both-ends mode, the outro list is not empty either.
        If CmbAd.Items.Count <> 0 And (ChBE.Checked = False Or CmbAdE.Items.Count <> 0) Then
            CmdDo.Enabled = True
        Else
            CmdDo.Enabled = False
        End If
    End Sub
#End Region
#Region "合并在末端"
    Private Sub ChE_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChE.CheckedChanged
        If ChE.Checked Then
            ' Unchecking ChBE runs its handler, which re-enables the time boxes; the lines after
            ' it run last and disable them again.
            ChBE.Checked = False
            ChB.Checked = False
            ' Merging at the end places the clip at a fixed point, so the time range is zeroed and
            ' locked.
            TS1.Enabled = False
            TS2.Enabled = False
            TS1.Text = "00:00:00"
            TS2.Text = "00:00:00"
        Else
            TS2.Text = "00:01:00"
            TS1.Enabled = True
            TS2.Enabled = True
        End If
    End Sub
#End Region
#Region "合并在首端"
    Private Sub ChB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChB.CheckedChanged
        If ChB.Checked Then
            ' As in ChE_CheckedChanged, the other modes are unchecked first so their handlers'
            ' changes to the time boxes are overwritten here.
            ChBE.Checked = False
            ChE.Checked = False
            TS1.Enabled = False
            TS2.Enabled = False
            TS1.Text = "00:00:00"
            TS2.Text = "00:00:00"
        Else
            TS2.Text = "00:01:00"
            TS1.Enabled = True
            TS2.Enabled = True
        End If
    End Sub
#End Region
#End Region
#Region "时间截取控制"
#Region "输入控制"
    Private Sub TS1_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TS1.KeyPress
        ' Only digits, ":" and backspace are let through.
        If (e.KeyChar > "9" Or e.KeyChar < "0") And (e.KeyChar <> ":") And (e.KeyChar <> vbBack) Then
            e.Handled = True
            e.KeyChar = ""
            Beep()
        ElseIf (InStr(TS1.Text, ":") <> InStrRev(TS1.Text, ":")) And (e.KeyChar = ":") Then
            e.Handled = True
            e.KeyChar = ""
            Beep()
        End If
    End Sub

    Private Sub TS2_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TS2.KeyPress
        If (e.KeyChar > "9" Or e.KeyChar < "0") And (e.KeyChar <> ":") And (e.KeyChar <> vbBack) Then
            e.Handled = True
            e.KeyChar = ""
            Beep()
        ElseIf (InStr(TS2.Text, ":") <> InStrRev(TS2.Text, ":")) And (e.KeyChar = ":") Then
            e.Handled = True
            e.KeyChar = ""
            Beep()
        End If
    End Sub

    ''' <summary>
    ''' An invalid time cancels leaving the box and resets it, then the value is parsed anyway.
    ''' </summary>
    Private Sub TS1_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TS1.Validating
        If IsDate(TS1.Text) = False Then
            e.Cancel = True
            TS1.Text = "00:00:00"
            Beep()
        End If
        Dim StrA() As String
        ' A ":" is appended so a short entry still yields three parts: "1:30" becomes "1:30:",
        ' split as 1, 30 and an empty part (Val gives 0), so Tag = 3600 + 1800 = 5400.
        StrA = Split(TS1.Text & ":", ":")
        TS1.Tag = Val(StrA(0)) * 3600 + Val(StrA(1)) * 60 + Val(StrA(2))
        TS1.Text = NumberToTime(TS1.Tag)
        StrA = Split(TS2.Text & ":", ":")
        TS2.Tag = Val(StrA(0)) * 3600 + Val(StrA(1)) * 60 + Val(StrA(2))
        ' The end time is parsed into TS2.Tag here, but its text is compared as typed, so a range
        ' of zero length turns the step count off.
        If TS1.Text = TS2.Text Then
            SStep.Value = 0
            SStep.Enabled = False
        Else
            SStep.Value = 3
            SStep.Enabled = True
        End If
        ' This compares text, not times, so the start was written back above with two-digit fields
        ' ("1:00:00" becomes "01:00:00"). Setting OmitPlay skips the limit.
        If TS1.Text > MaxPlay And OmitPlay = False Then TS1.Text = MaxPlay
    End Sub

    Private Sub TS2_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TS2.Validating
        If IsDate(TS2.Text) = False Then
            e.Cancel = True
            TS2.Text = "00:01:00"
            Beep()
        End If
        ' The two boxes are converted to Date values so they can be compared in seconds.
        Dim Date1, Date2 As Date
        Date1 = TS1.Text
        Date2 = TS2.Text
        ' A negative difference means the end is earlier than the start, so the texts are swapped
        ' through Pos: start "00:05:00" and end "00:02:00" give -180 and end up as 00:02:00 to
        ' 00:05:00.
        If DateDiff(DateInterval.Second, Date1, Date2) < 0 Then
            Pos = TS1.Text
            TS1.Text = TS2.Text
            TS2.Text = Pos
        End If
        Dim StrA() As String
        StrA = Split(TS1.Text & ":", ":")
        TS1.Tag = Val(StrA(0)) * 3600 + Val(StrA(1)) * 60 + Val(StrA(2))
        TS1.Text = NumberToTime(TS1.Tag)
        StrA = Split(TS2.Text & ":", ":")
        TS2.Tag = Val(StrA(0)) * 3600 + Val(StrA(1)) * 60 + Val(StrA(2))
        ' Unlike TS1_Validating, the end text is also rewritten with two-digit fields before the
        ' text comparison with MaxPlay below.
        TS2.Text = NumberToTime(TS2.Tag)
        If TS2.Text > MaxPlay And OmitPlay = False Then TS2.Text = MaxPlay
    End Sub

    Private Sub TS1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TS1.TextChanged
        ' Any change to the start time also resets the insert point shown in TMid.
        TMid.Text = TS1.Text
    End Sub
#End Region
#End Region
#Region "其它控件事件"
    Private Sub TMid_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TMid.TextChanged
        ' The Tag follows the text in seconds; CmdDo_Click steps the insert point from it.
        Dim StrA() As String = Split(TMid.Text & "::", ":")
        ' "::" is appended so even a bare number has three parts: "5" becomes "5::", giving Tag =
        ' 5 × 3600 = 18000.
        TMid.Tag = Val(StrA(0)) * 3600 + Val(StrA(1)) * 60 + Val(StrA(2))
    End Sub

    Private Sub CmbAd_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CmbAd.MouseUp
        ' A right click removes the selected intro clip, along with its entry in AdBegins.
        If e.Button = MouseButtons.Right Then RemoveAd(CmbAd, ExistAd, AdInfoS, AdArr, AdBegins, CmdAdClear)
    End Sub

    Private Sub CmbAdE_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CmbAdE.MouseUp
        ' A right click removes the selected outro clip, along with its entry in AdEnd.
        If e.Button = MouseButtons.Right Then RemoveAd(CmbAdE, ExistAdE, AdEInfoS, AdEArr, AdEnd, CmdAdClearE)
    End Sub

    ''' <summary>
    ''' Removes the current clip of an intro or outro list, with its entry in the list of added
    ''' paths and its line of clip info, so that the info stays lined up with the list.
    ''' </summary>
    Private Sub RemoveAd(ByVal Cmb As ComboBox, ByRef Exist As String, ByRef InfoS As String, ByRef Arr() As String, ByRef Listed As String, ByVal CmdClear As Button)
        Dim I As Integer = Cmb.SelectedIndex
        ' Nothing is removed if no item is selected or a job is running.
        If I < 0 Or MeRun Then Beep() : Exit Sub
        ' Exist holds each added path followed by vbCr; only the first match is removed, and
        ' Listed is given the same value.
        Exist = Replace(Exist, Cmb.Items(I) & vbCr, "", 1, 1)
        Listed = Exist
        Dim Lines As New List(Of String)(Split(InfoS, vbCrLf))
        ' The info line at the same index is dropped so line n still describes item n; Arr is then
        ' rebuilt from the shortened text.
        If I < Lines.Count Then Lines.RemoveAt(I)
        InfoS = Join(Lines.ToArray(), vbCrLf)
        Arr = Split(InfoS, vbCrLf)
        Cmb.Items.RemoveAt(I)
        If Cmb.Items.Count > 0 Then Cmb.SelectedIndex = 0 Else Cmb.Text = ""
        ' For example, removing one of three clips sets the caption to "清空 2"; an empty list gets
        ' the bare caption, which for the outro button also turns random order off.
        CmdClear.Text = If(Cmb.Items.Count = 0, "清空", "清空 " & Cmb.Items.Count)
        CmdClear.Enabled = Cmb.Items.Count > 0
    End Sub

    Private Sub ChSize_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChSize.CheckedChanged
        CmbSize.Enabled = ChSize.Checked
    End Sub

    Private Sub CmbSize_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles CmbSize.KeyPress
        ' Only digits, one "×" ("x" and "*" stand for it) and backspace get through.
        If e.KeyChar = "x" Or e.KeyChar = "X" Or e.KeyChar = "*" Then e.KeyChar = "×"
        If (e.KeyChar > "9" Or e.KeyChar < "0") And (e.KeyChar <> "×") And (e.KeyChar <> vbBack) Then
            e.Handled = True
            Beep()
        ElseIf InStr(CmbSize.Text, "×") <> 0 And e.KeyChar = "×" Then
            e.Handled = True
            Beep()
        End If
    End Sub

    Private Sub CmbSize_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CmbSize.Validating
        Dim Wh() As String = Split(Trim(CmbSize.Text), "×")
        ' The preset entry is replaced by the current screen size.
        If CmbSize.Text = "当前屏幕分辨率" Then
            CmbSize.Text = ScrWidth & "×" & ScrHeight
        ElseIf UBound(Wh) <> 1 OrElse Not (IsNumeric(Wh(0)) And IsNumeric(Wh(1))) Then
            CmbSize.SelectedIndex = 0
            Beep()
        End If
    End Sub

    Private Sub ChMulDo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChMulDo.CheckedChanged, ChSubs.CheckedChanged
        ' Multi-thread mode and subfolders are for registered users only.
        If sender.Checked And Not MyCustom Then
            ' Unchecking raises the event again with Checked False, which passes the check.
            sender.Checked = False
            Beep()
        End If
    End Sub

    Private Sub ChRnd_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChRnd.CheckedChanged, ChRndE.CheckedChanged
        ' One pick mode serves both lists: 2 random, 0 cyclic (the default).
        CmbMode.SelectedIndex = If(sender.Checked, 2, 0)
        ChRnd.Checked = sender.Checked
        ChRndE.Checked = sender.Checked
    End Sub

    Private Sub CmdAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdAbout.Click
        MsgBox(Tag & vbCrLf & "批量将片头、片尾视频合并到视频的开头、末尾或指定时刻。", MsgBoxStyle.Information, "关于")
    End Sub

    Private Sub CmdStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdStop.Click
        ' CmdDo_Click ends before the next file once this is disabled.
        CmdStop.Enabled = False
    End Sub

    Private Sub CmdIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdIn.Click
        ' The folder browser starts at the root of the program's drive, the first three characters
        ' of AppPath.
        FoldD.SelectedPath = Strings.Left(AppPath, 3)
        FoldD.ShowNewFolderButton = False
        FoldD.ShowDialog()
        LIn.Text = Replace(FoldD.SelectedPath, "/", "\") & "\"
        CmdRead.Enabled = True
    End Sub

    Private Sub CmdReg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdReg.Click
        FReg.ShowDialog()
    End Sub

    Private Sub ChLogo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChLogo.CheckedChanged
        LLogo.Enabled = ChLogo.Checked
    End Sub

    Private Sub LLogo_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LLogo.DoubleClick
        OpenD.Multiselect = False
        ' The name is cleared first, so an empty name after the dialog means it was cancelled.
        OpenD.FileName = ""
        OpenD.Title = "指定水印图片"
        OpenD.Filter = "图片文件|*.png;*.jpg;*.bmp;*.gif"
        OpenD.ShowDialog()
        If OpenD.FileName = "" Then Exit Sub
        ' Only the image size is read into LogoW/LogoH; Using disposes the image so the file isn't
        ' held open.
        Using Img As Image = Image.FromFile(OpenD.FileName)
            LogoW = Img.Width
            LogoH = Img.Height
        End Using
        LLogo.Text = Replace(OpenD.FileName, "/", "\")
    End Sub

    Private Sub ChConv_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChConv.CheckedChanged
        CCType.Enabled = ChConv.Checked
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Shows the seconds elapsed since StTime as a time.
        LTime.Text = NumberToTime(DateDiff(DateInterval.Second, StTime, Now))
    End Sub

    Private Sub DG_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DG.DragEnter
        ' The effect is left at None while a job runs or the data isn't files, so no drop happens
        ' then.
        If e.Data.GetDataPresent(DataFormats.FileDrop) And Not MeRun Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub DG_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DG.DragDrop
        ' CmdAdd_Click skips the element after the last vbCrLf.
        DropFiles = Replace(Join(e.Data.GetData(DataFormats.FileDrop), vbCrLf), "/", "\") & vbCrLf
        ' MyDrop is true only while CmdAdd_Click runs, marking the call as coming from a drop with
        ' the paths in DropFiles.
        MyDrop = True
        CmdAdd_Click(sender, e)
        MyDrop = False
    End Sub
#End Region
End Class
