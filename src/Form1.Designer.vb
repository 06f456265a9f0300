Partial Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    '注意: 以下过程为 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.DG = New System.Windows.Forms.DataGridView()
        Me.C1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.C10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CmbType = New System.Windows.Forms.ComboBox()
        Me.CmdType = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.CmdRead = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CmbAd = New System.Windows.Forms.ComboBox()
        Me.CmbAdE = New System.Windows.Forms.ComboBox()
        Me.ChRnd = New System.Windows.Forms.CheckBox()
        Me.ChRndE = New System.Windows.Forms.CheckBox()
        Me.CmdAd = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TQ = New System.Windows.Forms.NumericUpDown()
        Me.ChMulDo = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.ChSec = New System.Windows.Forms.CheckBox()
        Me.Fail = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.ChSize = New System.Windows.Forms.CheckBox()
        Me.SStep = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.ThN = New System.Windows.Forms.NumericUpDown()
        Me.CmdReg = New System.Windows.Forms.Button()
        Me.CmdIn = New System.Windows.Forms.Button()
        Me.CmdStop = New System.Windows.Forms.Button()
        Me.ChSubs = New System.Windows.Forms.CheckBox()
        Me.ChKeep = New System.Windows.Forms.CheckBox()
        Me.LLogo = New System.Windows.Forms.Label()
        Me.ChLogo = New System.Windows.Forms.CheckBox()
        Me.ChConv = New System.Windows.Forms.CheckBox()
        Me.ChKeepMe = New System.Windows.Forms.CheckBox()
        Me.ChSameBit = New System.Windows.Forms.CheckBox()
        Me.VBit = New System.Windows.Forms.NumericUpDown()
        Me.CmdAdClear = New System.Windows.Forms.Button()
        Me.CmdAdClearE = New System.Windows.Forms.Button()
        Me.CmbTypeOut = New System.Windows.Forms.ComboBox()
        Me.CmdAdd = New System.Windows.Forms.Button()
        Me.CmdDel = New System.Windows.Forms.Button()
        Me.CmdDo = New System.Windows.Forms.Button()
        Me.CmdOut = New System.Windows.Forms.Button()
        Me.LIn = New System.Windows.Forms.Label()
        Me.LOut = New System.Windows.Forms.Label()
        Me.F1 = New System.Windows.Forms.GroupBox()
        Me.CCType = New System.Windows.Forms.ComboBox()
        Me.LTime = New System.Windows.Forms.Label()
        Me.CmbLogo = New System.Windows.Forms.ComboBox()
        Me.LHPWD = New System.Windows.Forms.Label()
        Me.TMid = New System.Windows.Forms.TextBox()
        Me.LMax = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.CmbSize = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.CmbMode = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ChBE = New System.Windows.Forms.CheckBox()
        Me.ChE = New System.Windows.Forms.CheckBox()
        Me.ChB = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TS2 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TS1 = New System.Windows.Forms.TextBox()
        Me.LN = New System.Windows.Forms.Label()
        Me.FoldD = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenD = New System.Windows.Forms.OpenFileDialog()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.CmdAbout = New System.Windows.Forms.Button()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.CmdUpdate = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.DG, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TQ, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Fail, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SStep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ThN, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VBit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.F1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DG
        '
        Me.DG.AllowDrop = True
        Me.DG.AllowUserToAddRows = False
        Me.DG.AllowUserToResizeRows = False
        Me.DG.CausesValidation = False
        Me.DG.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DG.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.C1, Me.C2, Me.C3, Me.C4, Me.C5, Me.C7, Me.C8, Me.C9, Me.C10})
        Me.DG.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.DG.Location = New System.Drawing.Point(3, 283)
        Me.DG.Name = "DG"
        Me.DG.ReadOnly = True
        Me.DG.RowTemplate.Height = 23
        Me.DG.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DG.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DG.ShowCellErrors = False
        Me.DG.ShowEditingIcon = False
        Me.DG.Size = New System.Drawing.Size(915, 309)
        Me.DG.StandardTab = True
        Me.DG.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.DG, "双击删除当前行；允许拖放")
        '
        'C1
        '
        Me.C1.HeaderText = "文件名(支持拖放操作)"
        Me.C1.Name = "C1"
        Me.C1.ReadOnly = True
        Me.C1.ToolTipText = "文件拖放功能仅赞助版有效"
        Me.C1.Width = 186
        '
        'C2
        '
        Me.C2.HeaderText = "类型"
        Me.C2.Name = "C2"
        Me.C2.ReadOnly = True
        Me.C2.Width = 74
        '
        'C3
        '
        Me.C3.HeaderText = "文件路径"
        Me.C3.Name = "C3"
        Me.C3.ReadOnly = True
        Me.C3.Width = 198
        '
        'C4
        '
        Me.C4.HeaderText = "播放时长"
        Me.C4.Name = "C4"
        Me.C4.ReadOnly = True
        Me.C4.Width = 114
        '
        'C5
        '
        Me.C5.HeaderText = "状态"
        Me.C5.Name = "C5"
        Me.C5.ReadOnly = True
        Me.C5.Width = 154
        '
        'C7
        '
        Me.C7.HeaderText = "文件全名"
        Me.C7.Name = "C7"
        Me.C7.ReadOnly = True
        Me.C7.Width = 108
        '
        'C8
        '
        Me.C8.HeaderText = "宽度"
        Me.C8.Name = "C8"
        Me.C8.ReadOnly = True
        Me.C8.Visible = False
        '
        'C9
        '
        Me.C9.HeaderText = "高度"
        Me.C9.Name = "C9"
        Me.C9.ReadOnly = True
        Me.C9.Visible = False
        '
        'C10
        '
        Me.C10.HeaderText = "总时长"
        Me.C10.Name = "C10"
        Me.C10.ReadOnly = True
        Me.C10.Visible = False
        '
        'CmbType
        '
        Me.CmbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbType.FormattingEnabled = True
        Me.CmbType.Items.AddRange(New Object() {"常用", "*.mp4", "*.flv", "*.avi", "*.wmv", "*.mpg", "*.mkv", "*.mov", "*.swf", "*.rm", "*.rmvb"})
        Me.CmbType.Location = New System.Drawing.Point(4, 7)
        Me.CmbType.Name = "CmbType"
        Me.CmbType.Size = New System.Drawing.Size(70, 21)
        Me.CmbType.TabIndex = 2
        '
        'CmdType
        '
        Me.CmdType.Location = New System.Drawing.Point(73, 1)
        Me.CmdType.Name = "CmdType"
        Me.CmdType.Size = New System.Drawing.Size(109, 31)
        Me.CmdType.TabIndex = 3
        Me.CmdType.Text = "拾取文件类型..."
        Me.ToolTip1.SetToolTip(Me.CmdType, "可快速指定输入目录")
        Me.CmdType.UseVisualStyleBackColor = True
        '
        'CmdRead
        '
        Me.CmdRead.Location = New System.Drawing.Point(298, 1)
        Me.CmdRead.Name = "CmdRead"
        Me.CmdRead.Size = New System.Drawing.Size(111, 31)
        Me.CmdRead.TabIndex = 3
        Me.CmdRead.Text = "自动载入所有文件"
        Me.ToolTip1.SetToolTip(Me.CmdRead, "请先指定文件类型和输入目录")
        Me.CmdRead.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(67, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "合并起点："
        Me.ToolTip1.SetToolTip(Me.Label1, "合并起点在指定的时刻区间随机选定" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "上限区间不能小于下限起点值")
        '
        'CmbAd
        '
        Me.CmbAd.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbAd.FormattingEnabled = True
        Me.CmbAd.Location = New System.Drawing.Point(80, 93)
        Me.CmbAd.Name = "CmbAd"
        Me.CmbAd.Size = New System.Drawing.Size(705, 21)
        Me.CmbAd.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.CmbAd, "导入的广告视频可循环使用；右键删除当前文件")
        '
        'CmbAdE
        '
        Me.CmbAdE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbAdE.Enabled = False
        Me.CmbAdE.FormattingEnabled = True
        Me.CmbAdE.Location = New System.Drawing.Point(80, 118)
        Me.CmbAdE.Name = "CmbAdE"
        Me.CmbAdE.Size = New System.Drawing.Size(705, 21)
        Me.CmbAdE.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.CmbAdE, "导入的广告视频可循环使用合并在末尾的视频；右键删除当前文件")
        '
        'ChRnd
        '
        Me.ChRnd.AutoSize = True
        Me.ChRnd.Location = New System.Drawing.Point(639, 96)
        Me.ChRnd.Name = "ChRnd"
        Me.ChRnd.Size = New System.Drawing.Size(74, 17)
        Me.ChRnd.TabIndex = 8
        Me.ChRnd.Text = "随机选取"
        Me.ToolTip1.SetToolTip(Me.ChRnd, "默认为循环选取")
        Me.ChRnd.UseVisualStyleBackColor = True
        Me.ChRnd.Visible = False
        '
        'ChRndE
        '
        Me.ChRndE.AutoSize = True
        Me.ChRndE.Enabled = False
        Me.ChRndE.Location = New System.Drawing.Point(639, 120)
        Me.ChRndE.Name = "ChRndE"
        Me.ChRndE.Size = New System.Drawing.Size(74, 17)
        Me.ChRndE.TabIndex = 8
        Me.ChRndE.Text = "随机选取"
        Me.ToolTip1.SetToolTip(Me.ChRndE, "末尾为循环选取")
        Me.ChRndE.UseVisualStyleBackColor = True
        Me.ChRndE.Visible = False
        '
        'CmdAd
        '
        Me.CmdAd.Location = New System.Drawing.Point(579, 1)
        Me.CmdAd.Name = "CmdAd"
        Me.CmdAd.Size = New System.Drawing.Size(97, 31)
        Me.CmdAd.TabIndex = 3
        Me.CmdAd.Text = "片头/尾视频..."
        Me.ToolTip1.SetToolTip(Me.CmdAd, "在执行时可指定片头片尾视频1或2")
        Me.CmdAd.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(5, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(67, 13)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "转换品质："
        Me.ToolTip1.SetToolTip(Me.Label6, "0-30,0表示最高品质，但更耗时，所得输出文件更大")
        '
        'TQ
        '
        Me.TQ.Location = New System.Drawing.Point(66, 44)
        Me.TQ.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.TQ.Name = "TQ"
        Me.TQ.Size = New System.Drawing.Size(35, 20)
        Me.TQ.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.TQ, "0-30,0表示最高品质，但更耗时，所得输出文件更大")
        '
        'ChMulDo
        '
        Me.ChMulDo.AutoSize = True
        Me.ChMulDo.Location = New System.Drawing.Point(758, 20)
        Me.ChMulDo.Name = "ChMulDo"
        Me.ChMulDo.Size = New System.Drawing.Size(62, 17)
        Me.ChMulDo.TabIndex = 10
        Me.ChMulDo.Text = "多线程"
        Me.ToolTip1.SetToolTip(Me.ChMulDo, "最多8线程，可提高处理效率；注册版有效" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "仅在硬件性能高配置下可适当开启多线程，" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "否则欲速不达不建议开启多线程")
        Me.ChMulDo.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(9, 121)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(67, 13)
        Me.Label9.TabIndex = 11
        Me.Label9.Text = "片尾视频："
        Me.ToolTip1.SetToolTip(Me.Label9, "仅开启合并在两端时需要启用")
        '
        'ChSec
        '
        Me.ChSec.AutoSize = True
        Me.ChSec.Location = New System.Drawing.Point(138, 53)
        Me.ChSec.Name = "ChSec"
        Me.ChSec.Size = New System.Drawing.Size(74, 17)
        Me.ChSec.TabIndex = 11
        Me.ChSec.Text = "二次校验"
        Me.ToolTip1.SetToolTip(Me.ChSec, "提高成功率到100%,防止某些合并后的视频只有画面无声音，" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "或只有声音无画面；开启二次校验会更加倍耗时")
        Me.ChSec.UseVisualStyleBackColor = True
        '
        'Fail
        '
        Me.Fail.Location = New System.Drawing.Point(273, 50)
        Me.Fail.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.Fail.Name = "Fail"
        Me.Fail.Size = New System.Drawing.Size(37, 20)
        Me.Fail.TabIndex = 12
        Me.ToolTip1.SetToolTip(Me.Fail, "当合并后的视频播放时长与主视频、片头或片尾视频总时长" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "之差大于本指定值时判为合并失败或异常（但仍能用}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "失败视频将被归集到【失败集】文件夹中供人工审核用")
        Me.Fail.Value = New Decimal(New Integer() {11, 0, 0, 0})
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(213, 55)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(67, 13)
        Me.Label10.TabIndex = 11
        Me.Label10.Text = "失败误差："
        Me.ToolTip1.SetToolTip(Me.Label10, "当合并后的视频播放时长与主视频、片头或片尾视频总时长" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "之差大于本指定值时判为合并失败或异常（有输出，但仍能用}")
        '
        'ChSize
        '
        Me.ChSize.AutoSize = True
        Me.ChSize.Location = New System.Drawing.Point(348, 22)
        Me.ChSize.Name = "ChSize"
        Me.ChSize.Size = New System.Drawing.Size(74, 17)
        Me.ChSize.TabIndex = 13
        Me.ChSize.Text = "重设尺寸"
        Me.ToolTip1.SetToolTip(Me.ChSize, "将合并后的视频画面尺寸重新缩放" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "无特殊需要，不建议重设尺寸")
        Me.ChSize.UseVisualStyleBackColor = True
        '
        'SStep
        '
        Me.SStep.Location = New System.Drawing.Point(274, 20)
        Me.SStep.Maximum = New Decimal(New Integer() {120, 0, 0, 0})
        Me.SStep.Name = "SStep"
        Me.SStep.Size = New System.Drawing.Size(35, 20)
        Me.SStep.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.SStep, "每合并一次，起点自动按此步进递增，" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "递增至上限时再返回起点")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(227, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(43, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "步进："
        Me.ToolTip1.SetToolTip(Me.Label3, "每合并一次，起点自动按此步进递增，" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "递增至上限时再返回起点")
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(860, 20)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(31, 13)
        Me.Label16.TabIndex = 16
        Me.Label16.Text = "线程"
        Me.ToolTip1.SetToolTip(Me.Label16, "最多8线程，可提高处理效率" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "硬件性能好的条件下可适当开启多线程，" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "否则不建议开启多线程")
        '
        'ThN
        '
        Me.ThN.Location = New System.Drawing.Point(819, 15)
        Me.ThN.Maximum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.ThN.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.ThN.Name = "ThN"
        Me.ThN.Size = New System.Drawing.Size(35, 20)
        Me.ThN.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.ThN, "最多8线程，可提高处理效率" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "硬件性能好的条件下可适当开启多线程，" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "否则不建议开启多线程")
        Me.ThN.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'CmdReg
        '
        Me.CmdReg.Location = New System.Drawing.Point(791, 1)
        Me.CmdReg.Name = "CmdReg"
        Me.CmdReg.Size = New System.Drawing.Size(56, 31)
        Me.CmdReg.TabIndex = 14
        Me.CmdReg.Text = "升级"
        Me.ToolTip1.SetToolTip(Me.CmdReg, "升级为正式版")
        Me.CmdReg.UseVisualStyleBackColor = True
        '
        'CmdIn
        '
        Me.CmdIn.Location = New System.Drawing.Point(183, 1)
        Me.CmdIn.Name = "CmdIn"
        Me.CmdIn.Size = New System.Drawing.Size(55, 31)
        Me.CmdIn.TabIndex = 15
        Me.CmdIn.Text = "输入..."
        Me.ToolTip1.SetToolTip(Me.CmdIn, "指定输入目录")
        Me.CmdIn.UseVisualStyleBackColor = True
        '
        'CmdStop
        '
        Me.CmdStop.Enabled = False
        Me.CmdStop.Location = New System.Drawing.Point(867, 103)
        Me.CmdStop.Name = "CmdStop"
        Me.CmdStop.Size = New System.Drawing.Size(44, 38)
        Me.CmdStop.TabIndex = 17
        Me.CmdStop.Text = "终止"
        Me.ToolTip1.SetToolTip(Me.CmdStop, "执行下一文件时提前终止")
        Me.CmdStop.UseVisualStyleBackColor = True
        '
        'ChSubs
        '
        Me.ChSubs.AutoSize = True
        Me.ChSubs.Location = New System.Drawing.Point(810, 49)
        Me.ChSubs.Name = "ChSubs"
        Me.ChSubs.Size = New System.Drawing.Size(86, 17)
        Me.ChSubs.TabIndex = 8
        Me.ChSubs.Text = "含子文件夹"
        Me.ToolTip1.SetToolTip(Me.ChSubs, "注册版有效")
        Me.ChSubs.UseVisualStyleBackColor = True
        '
        'ChKeep
        '
        Me.ChKeep.AutoSize = True
        Me.ChKeep.Location = New System.Drawing.Point(810, 69)
        Me.ChKeep.Name = "ChKeep"
        Me.ChKeep.Size = New System.Drawing.Size(110, 17)
        Me.ChKeep.TabIndex = 16
        Me.ChKeep.Text = "保持原目录结构"
        Me.ToolTip1.SetToolTip(Me.ChKeep, "注册版有效")
        Me.ChKeep.UseVisualStyleBackColor = True
        '
        'LLogo
        '
        Me.LLogo.BackColor = System.Drawing.SystemColors.ControlDark
        Me.LLogo.Enabled = False
        Me.LLogo.Location = New System.Drawing.Point(80, 78)
        Me.LLogo.Name = "LLogo"
        Me.LLogo.Size = New System.Drawing.Size(700, 18)
        Me.LLogo.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.LLogo, "双击指定水印图片")
        '
        'ChLogo
        '
        Me.ChLogo.AutoSize = True
        Me.ChLogo.Location = New System.Drawing.Point(8, 78)
        Me.ChLogo.Name = "ChLogo"
        Me.ChLogo.Size = New System.Drawing.Size(74, 17)
        Me.ChLogo.TabIndex = 19
        Me.ChLogo.Text = "添加水印"
        Me.ToolTip1.SetToolTip(Me.ChLogo, "水印图像面积大于影片画面面积的30%后将被自动缩小为不大于30%" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "高级水印功能，请定制；或先合并后再使用《文件批量处理百宝箱v10.0》" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "媒体处理功能模块->视频转换/合并功能卡->快速转换->添加水印功能")
        Me.ChLogo.UseVisualStyleBackColor = True
        '
        'ChConv
        '
        Me.ChConv.AutoSize = True
        Me.ChConv.Location = New System.Drawing.Point(758, 41)
        Me.ChConv.Name = "ChConv"
        Me.ChConv.Size = New System.Drawing.Size(74, 17)
        Me.ChConv.TabIndex = 24
        Me.ChConv.Text = "强制中转"
        Me.ToolTip1.SetToolTip(Me.ChConv, "强制将片头、片尾、片中、主视频等转换成同一类型后再合并;" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "否则，将片头、片尾、片中将转换成主视频的类型后再合并")
        Me.ChConv.UseVisualStyleBackColor = True
        '
        'ChKeepMe
        '
        Me.ChKeepMe.AutoSize = True
        Me.ChKeepMe.Checked = True
        Me.ChKeepMe.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChKeepMe.Location = New System.Drawing.Point(734, 108)
        Me.ChKeepMe.Name = "ChKeepMe"
        Me.ChKeepMe.Size = New System.Drawing.Size(158, 17)
        Me.ChKeepMe.TabIndex = 25
        Me.ChKeepMe.Text = "用原视频替换处理失败的"
        Me.ToolTip1.SetToolTip(Me.ChKeepMe, "处理失败的视频，将用原视频复制一份到输出目录中")
        Me.ChKeepMe.UseVisualStyleBackColor = True
        '
        'ChSameBit
        '
        Me.ChSameBit.AutoSize = True
        Me.ChSameBit.Location = New System.Drawing.Point(576, 108)
        Me.ChSameBit.Name = "ChSameBit"
        Me.ChSameBit.Size = New System.Drawing.Size(86, 17)
        Me.ChSameBit.TabIndex = 26
        Me.ChSameBit.Text = "视频比特率"
        Me.ToolTip1.SetToolTip(Me.ChSameBit, "统一视频比特率，可降低处理失败率")
        Me.ChSameBit.UseVisualStyleBackColor = True
        '
        'VBit
        '
        Me.VBit.Enabled = False
        Me.VBit.Location = New System.Drawing.Point(667, 107)
        Me.VBit.Maximum = New Decimal(New Integer() {5000, 0, 0, 0})
        Me.VBit.Minimum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.VBit.Name = "VBit"
        Me.VBit.Size = New System.Drawing.Size(47, 20)
        Me.VBit.TabIndex = 27
        Me.ToolTip1.SetToolTip(Me.VBit, "200-5000，高于2600以上时，可能又会出错")
        Me.VBit.Value = New Decimal(New Integer() {1530, 0, 0, 0})
        '
        'CmdAdClear
        '
        Me.CmdAdClear.Enabled = False
        Me.CmdAdClear.Location = New System.Drawing.Point(791, 96)
        Me.CmdAdClear.Name = "CmdAdClear"
        Me.CmdAdClear.Size = New System.Drawing.Size(68, 21)
        Me.CmdAdClear.TabIndex = 9
        Me.CmdAdClear.Text = "清空"
        Me.CmdAdClear.UseVisualStyleBackColor = True
        '
        'CmdAdClearE
        '
        Me.CmdAdClearE.Enabled = False
        Me.CmdAdClearE.Location = New System.Drawing.Point(791, 121)
        Me.CmdAdClearE.Name = "CmdAdClearE"
        Me.CmdAdClearE.Size = New System.Drawing.Size(68, 21)
        Me.CmdAdClearE.TabIndex = 9
        Me.CmdAdClearE.Text = "清空"
        Me.CmdAdClearE.UseVisualStyleBackColor = True
        '
        'CmbTypeOut
        '
        Me.CmbTypeOut.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbTypeOut.FormattingEnabled = True
        Me.CmbTypeOut.Items.AddRange(New Object() {"*.mp4", "*.flv", "*.avi", "*.wmv", "*.mpg", "*.mkv", "*.mov", "*.swf"})
        Me.CmbTypeOut.Location = New System.Drawing.Point(378, 51)
        Me.CmbTypeOut.Name = "CmbTypeOut"
        Me.CmbTypeOut.Size = New System.Drawing.Size(58, 21)
        Me.CmbTypeOut.TabIndex = 2
        '
        'CmdAdd
        '
        Me.CmdAdd.Location = New System.Drawing.Point(408, 1)
        Me.CmdAdd.Name = "CmdAdd"
        Me.CmdAdd.Size = New System.Drawing.Size(103, 31)
        Me.CmdAdd.TabIndex = 3
        Me.CmdAdd.Text = "添加任意文件..."
        Me.CmdAdd.UseVisualStyleBackColor = True
        '
        'CmdDel
        '
        Me.CmdDel.Enabled = False
        Me.CmdDel.Location = New System.Drawing.Point(512, 1)
        Me.CmdDel.Name = "CmdDel"
        Me.CmdDel.Size = New System.Drawing.Size(64, 31)
        Me.CmdDel.TabIndex = 3
        Me.CmdDel.Text = "删除选中"
        Me.CmdDel.UseVisualStyleBackColor = True
        '
        'CmdDo
        '
        Me.CmdDo.BackColor = System.Drawing.Color.Lime
        Me.CmdDo.Enabled = False
        Me.CmdDo.Location = New System.Drawing.Point(672, 1)
        Me.CmdDo.Name = "CmdDo"
        Me.CmdDo.Size = New System.Drawing.Size(67, 31)
        Me.CmdDo.TabIndex = 3
        Me.CmdDo.Text = "视频合并"
        Me.CmdDo.UseVisualStyleBackColor = False
        '
        'CmdOut
        '
        Me.CmdOut.Location = New System.Drawing.Point(239, 1)
        Me.CmdOut.Name = "CmdOut"
        Me.CmdOut.Size = New System.Drawing.Size(58, 31)
        Me.CmdOut.TabIndex = 3
        Me.CmdOut.Text = "输出..."
        Me.CmdOut.UseVisualStyleBackColor = True
        '
        'LIn
        '
        Me.LIn.Location = New System.Drawing.Point(78, 40)
        Me.LIn.Name = "LIn"
        Me.LIn.Size = New System.Drawing.Size(633, 26)
        Me.LIn.TabIndex = 4
        Me.LIn.Text = "输入目录"
        Me.LIn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LOut
        '
        Me.LOut.Location = New System.Drawing.Point(78, 66)
        Me.LOut.Name = "LOut"
        Me.LOut.Size = New System.Drawing.Size(633, 26)
        Me.LOut.TabIndex = 4
        Me.LOut.Text = "输出目录"
        Me.LOut.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'F1
        '
        Me.F1.Controls.Add(Me.VBit)
        Me.F1.Controls.Add(Me.ChSameBit)
        Me.F1.Controls.Add(Me.ChKeepMe)
        Me.F1.Controls.Add(Me.ChConv)
        Me.F1.Controls.Add(Me.CCType)
        Me.F1.Controls.Add(Me.LTime)
        Me.F1.Controls.Add(Me.CmbLogo)
        Me.F1.Controls.Add(Me.LLogo)
        Me.F1.Controls.Add(Me.ChLogo)
        Me.F1.Controls.Add(Me.LHPWD)
        Me.F1.Controls.Add(Me.TMid)
        Me.F1.Controls.Add(Me.ThN)
        Me.F1.Controls.Add(Me.Label16)
        Me.F1.Controls.Add(Me.LMax)
        Me.F1.Controls.Add(Me.Label14)
        Me.F1.Controls.Add(Me.Label12)
        Me.F1.Controls.Add(Me.CmbSize)
        Me.F1.Controls.Add(Me.ChSize)
        Me.F1.Controls.Add(Me.Fail)
        Me.F1.Controls.Add(Me.ChSec)
        Me.F1.Controls.Add(Me.Label11)
        Me.F1.Controls.Add(Me.ChMulDo)
        Me.F1.Controls.Add(Me.Label10)
        Me.F1.Controls.Add(Me.CmbMode)
        Me.F1.Controls.Add(Me.Label7)
        Me.F1.Controls.Add(Me.TQ)
        Me.F1.Controls.Add(Me.CmbTypeOut)
        Me.F1.Controls.Add(Me.ChBE)
        Me.F1.Controls.Add(Me.ChE)
        Me.F1.Controls.Add(Me.ChB)
        Me.F1.Controls.Add(Me.SStep)
        Me.F1.Controls.Add(Me.Label4)
        Me.F1.Controls.Add(Me.Label5)
        Me.F1.Controls.Add(Me.Label3)
        Me.F1.Controls.Add(Me.TS2)
        Me.F1.Controls.Add(Me.Label2)
        Me.F1.Controls.Add(Me.TS1)
        Me.F1.Controls.Add(Me.Label1)
        Me.F1.Controls.Add(Me.Label6)
        Me.F1.Location = New System.Drawing.Point(5, 146)
        Me.F1.Name = "F1"
        Me.F1.Size = New System.Drawing.Size(913, 130)
        Me.F1.TabIndex = 5
        Me.F1.TabStop = False
        Me.F1.Text = "合并设置："
        '
        'CCType
        '
        Me.CCType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CCType.Enabled = False
        Me.CCType.FormattingEnabled = True
        Me.CCType.Items.AddRange(New Object() {"flv", "avi", "mp4", "wmv"})
        Me.CCType.Location = New System.Drawing.Point(843, 40)
        Me.CCType.Name = "CCType"
        Me.CCType.Size = New System.Drawing.Size(52, 21)
        Me.CCType.TabIndex = 23
        '
        'LTime
        '
        Me.LTime.AutoSize = True
        Me.LTime.Location = New System.Drawing.Point(760, 60)
        Me.LTime.Name = "LTime"
        Me.LTime.Size = New System.Drawing.Size(49, 13)
        Me.LTime.TabIndex = 22
        Me.LTime.Text = "00:00:00"
        Me.LTime.Visible = False
        '
        'CmbLogo
        '
        Me.CmbLogo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbLogo.FormattingEnabled = True
        Me.CmbLogo.Items.AddRange(New Object() {"右下角", "右上角", "左上角", "左下角", "顶部中央", "底部中央"})
        Me.CmbLogo.Location = New System.Drawing.Point(787, 76)
        Me.CmbLogo.Name = "CmbLogo"
        Me.CmbLogo.Size = New System.Drawing.Size(105, 21)
        Me.CmbLogo.TabIndex = 21
        '
        'LHPWD
        '
        Me.LHPWD.AutoSize = True
        Me.LHPWD.Location = New System.Drawing.Point(764, 54)
        Me.LHPWD.Name = "LHPWD"
        Me.LHPWD.Size = New System.Drawing.Size(0, 13)
        Me.LHPWD.TabIndex = 18
        Me.LHPWD.Tag = "<PASSWORD>"
        Me.LHPWD.Visible = False
        '
        'TMid
        '
        Me.TMid.Enabled = False
        Me.TMid.Location = New System.Drawing.Point(575, 56)
        Me.TMid.Name = "TMid"
        Me.TMid.ReadOnly = True
        Me.TMid.Size = New System.Drawing.Size(58, 20)
        Me.TMid.TabIndex = 8
        Me.TMid.Text = "00:00:00"
        '
        'LMax
        '
        Me.LMax.AutoSize = True
        Me.LMax.Location = New System.Drawing.Point(573, 26)
        Me.LMax.Name = "LMax"
        Me.LMax.Size = New System.Drawing.Size(49, 13)
        Me.LMax.TabIndex = 15
        Me.LMax.Text = "00:00:00"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(504, 60)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(67, 13)
        Me.Label14.TabIndex = 15
        Me.Label14.Text = "起点时刻："
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(504, 26)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(67, 13)
        Me.Label12.TabIndex = 15
        Me.Label12.Text = "最大时长："
        '
        'CmbSize
        '
        Me.CmbSize.FormattingEnabled = True
        Me.CmbSize.Items.AddRange(New Object() {"640×480 ", "480×480", "144×204", "176×112", "176×144", "216×360", "252×360", "288×432", "320×240", "352×240", "352×288", "352×480", "352×576", "360×504", "72×104", "720×480", "720×576", "792×1008", "800×600", "1024×768", "1280×760", "1280×768", "1360×768", "1366×768", "当前屏幕分辨率", "自定义"})
        Me.CmbSize.Location = New System.Drawing.Point(414, 20)
        Me.CmbSize.Name = "CmbSize"
        Me.CmbSize.Size = New System.Drawing.Size(83, 21)
        Me.CmbSize.TabIndex = 14
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(316, 56)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(19, 13)
        Me.Label11.TabIndex = 11
        Me.Label11.Text = "秒"
        '
        'CmbMode
        '
        Me.CmbMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbMode.FormattingEnabled = True
        Me.CmbMode.Items.AddRange(New Object() {"G1-M1,G2-M2,G3-M3,...,G1-M50,G2-M51,.......G1-M101,...片头视频循环顺序使用模式", "G1-M1,G1-M2,G1-M3,...,G1-Mn 片头视频固定指定模式", "G3-M1,G12-M2,G5-M3,.....片头视频随机选取模式", "G1-M1,G1-M2,G1-M3,...,G1-Mn,G2-M1,G2-M2,...,Gx-M1,Gx-M2,...Gx-Mn 片头视频固定逐一模式"})
        Me.CmbMode.Location = New System.Drawing.Point(78, 102)
        Me.CmbMode.Name = "CmbMode"
        Me.CmbMode.Size = New System.Drawing.Size(478, 21)
        Me.CmbMode.TabIndex = 10
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(5, 105)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(67, 13)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "合并模式："
        '
        'ChBE
        '
        Me.ChBE.AutoSize = True
        Me.ChBE.Location = New System.Drawing.Point(657, 17)
        Me.ChBE.Name = "ChBE"
        Me.ChBE.Size = New System.Drawing.Size(86, 17)
        Me.ChBE.TabIndex = 5
        Me.ChBE.Text = "合并在两端"
        Me.ChBE.UseVisualStyleBackColor = True
        '
        'ChE
        '
        Me.ChE.AutoSize = True
        Me.ChE.Location = New System.Drawing.Point(657, 38)
        Me.ChE.Name = "ChE"
        Me.ChE.Size = New System.Drawing.Size(98, 17)
        Me.ChE.TabIndex = 5
        Me.ChE.Text = "仅合并在末尾"
        Me.ChE.UseVisualStyleBackColor = True
        '
        'ChB
        '
        Me.ChB.AutoSize = True
        Me.ChB.Location = New System.Drawing.Point(657, 59)
        Me.ChB.Name = "ChB"
        Me.ChB.Size = New System.Drawing.Size(98, 17)
        Me.ChB.TabIndex = 5
        Me.ChB.Text = "仅合并在开头"
        Me.ChB.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(315, 25)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(19, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "秒"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(343, 54)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(43, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "输出："
        '
        'TS2
        '
        Me.TS2.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TS2.Location = New System.Drawing.Point(159, 20)
        Me.TS2.MaxLength = 8
        Me.TS2.Name = "TS2"
        Me.TS2.Size = New System.Drawing.Size(62, 20)
        Me.TS2.TabIndex = 1
        Me.TS2.Tag = "0"
        Me.TS2.Text = "00:00:00"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(136, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(13, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "—"
        '
        'TS1
        '
        Me.TS1.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TS1.Location = New System.Drawing.Point(68, 20)
        Me.TS1.MaxLength = 8
        Me.TS1.Name = "TS1"
        Me.TS1.Size = New System.Drawing.Size(62, 20)
        Me.TS1.TabIndex = 1
        Me.TS1.Tag = "0"
        Me.TS1.Text = "00:00:00"
        '
        'LN
        '
        Me.LN.AutoSize = True
        Me.LN.Location = New System.Drawing.Point(808, 33)
        Me.LN.Name = "LN"
        Me.LN.Size = New System.Drawing.Size(61, 13)
        Me.LN.TabIndex = 6
        Me.LN.Text = "文件数：0"
        '
        'OpenD
        '
        Me.OpenD.DefaultExt = "*.mp4"
        Me.OpenD.Filter = "媒体文件|*.mp4;*.flv;*.avi;*.wmv;*.mpg;*.mkv;*.mov;*.swf;*.rm;*.rmvb"
        Me.OpenD.Title = "指定文件类型和输入目录"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(9, 96)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(67, 13)
        Me.Label8.TabIndex = 11
        Me.Label8.Text = "片头视频："
        '
        'CmdAbout
        '
        Me.CmdAbout.Location = New System.Drawing.Point(849, 1)
        Me.CmdAbout.Name = "CmdAbout"
        Me.CmdAbout.Size = New System.Drawing.Size(58, 31)
        Me.CmdAbout.TabIndex = 12
        Me.CmdAbout.Text = "关于/？"
        Me.CmdAbout.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(9, 47)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(67, 13)
        Me.Label13.TabIndex = 11
        Me.Label13.Text = "输入目录："
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(9, 72)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(67, 13)
        Me.Label15.TabIndex = 11
        Me.Label15.Text = "输出目录："
        '
        'CmdUpdate
        '
        Me.CmdUpdate.Enabled = False
        Me.CmdUpdate.ForeColor = System.Drawing.Color.Red
        Me.CmdUpdate.Location = New System.Drawing.Point(739, 1)
        Me.CmdUpdate.Name = "CmdUpdate"
        Me.CmdUpdate.Size = New System.Drawing.Size(52, 31)
        Me.CmdUpdate.TabIndex = 13
        Me.CmdUpdate.Text = "无更新"
        Me.CmdUpdate.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(912, 590)
        Me.Controls.Add(Me.CmdStop)
        Me.Controls.Add(Me.ChKeep)
        Me.Controls.Add(Me.CmdIn)
        Me.Controls.Add(Me.CmdReg)
        Me.Controls.Add(Me.CmdUpdate)
        Me.Controls.Add(Me.CmbAdE)
        Me.Controls.Add(Me.CmbAd)
        Me.Controls.Add(Me.CmdAbout)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.CmdAdClearE)
        Me.Controls.Add(Me.CmdAdClear)
        Me.Controls.Add(Me.ChRndE)
        Me.Controls.Add(Me.ChSubs)
        Me.Controls.Add(Me.ChRnd)
        Me.Controls.Add(Me.LN)
        Me.Controls.Add(Me.F1)
        Me.Controls.Add(Me.LOut)
        Me.Controls.Add(Me.LIn)
        Me.Controls.Add(Me.CmdDo)
        Me.Controls.Add(Me.CmdAd)
        Me.Controls.Add(Me.CmdDel)
        Me.Controls.Add(Me.CmdAdd)
        Me.Controls.Add(Me.CmdOut)
        Me.Controls.Add(Me.CmdRead)
        Me.Controls.Add(Me.CmdType)
        Me.Controls.Add(Me.CmbType)
        Me.Controls.Add(Me.DG)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(928, 629)
        Me.MinimumSize = New System.Drawing.Size(928, 629)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "亿彩视频合并助手V3.0"
        Me.Text = "亿彩视频合并助手V3.0"
        CType(Me.DG, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TQ, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Fail, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SStep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ThN, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VBit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.F1.ResumeLayout(False)
        Me.F1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
