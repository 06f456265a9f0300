' Declares the main window's controls and form-level state, and on load prepares shared paths,
' picks default choices, then decides whether the registered mode is on. The registered check is a
' handshake through saved settings. The form writes a request under "Reg", starts GetMediaTime.exe
' hidden, and polls the same setting until the helper answers "0" or "1". The answer is kept in
' MyCustom, which then switches CmdReg and ChMulDo.
Option Explicit On

Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each control is declared WithEvents so that Handles clauses in other parts of this partial
    ''' class can attach to its events.
    ''' </summary>
    Friend WithEvents DG As System.Windows.Forms.DataGridView
    Friend WithEvents CmbType As System.Windows.Forms.ComboBox
    Friend WithEvents CmdType As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents CmdRead As System.Windows.Forms.Button
    Friend WithEvents CmdAdd As System.Windows.Forms.Button
    Friend WithEvents CmdDel As System.Windows.Forms.Button
    Friend WithEvents CmdDo As System.Windows.Forms.Button
    Friend WithEvents CmdOut As System.Windows.Forms.Button
    Friend WithEvents LIn As System.Windows.Forms.Label
    Friend WithEvents LOut As System.Windows.Forms.Label
    Friend WithEvents CmdAd As System.Windows.Forms.Button
    Friend WithEvents F1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TS1 As System.Windows.Forms.TextBox
    Friend WithEvents TS2 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents SStep As System.Windows.Forms.NumericUpDown
    Friend WithEvents LN As System.Windows.Forms.Label
    Friend WithEvents ChBE As System.Windows.Forms.CheckBox
    Friend WithEvents ChE As System.Windows.Forms.CheckBox
    Friend WithEvents ChB As System.Windows.Forms.CheckBox
    Friend WithEvents CmbTypeOut As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents CmbAd As System.Windows.Forms.ComboBox
    Friend WithEvents CmbAdE As System.Windows.Forms.ComboBox
    Friend WithEvents ChRnd As System.Windows.Forms.CheckBox
    Friend WithEvents ChRndE As System.Windows.Forms.CheckBox
    Friend WithEvents ChSubs As System.Windows.Forms.CheckBox
    Friend WithEvents FoldD As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents OpenD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents CmdAdClear As System.Windows.Forms.Button
    Friend WithEvents CmdAdClearE As System.Windows.Forms.Button
    Friend WithEvents TQ As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TMid As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents CmbMode As System.Windows.Forms.ComboBox
    Friend WithEvents ChMulDo As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents CmdAbout As System.Windows.Forms.Button
    Friend WithEvents ChSec As System.Windows.Forms.CheckBox
    Friend WithEvents Fail As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents ChSize As System.Windows.Forms.CheckBox
    Friend WithEvents CmbSize As System.Windows.Forms.ComboBox
    Friend WithEvents LMax As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents ThN As System.Windows.Forms.NumericUpDown
    Friend WithEvents CmdUpdate As System.Windows.Forms.Button
    Friend WithEvents CmdReg As System.Windows.Forms.Button
    Friend WithEvents CmdIn As System.Windows.Forms.Button
    Friend WithEvents ChKeep As System.Windows.Forms.CheckBox
    Friend WithEvents LHPWD As System.Windows.Forms.Label
    Friend WithEvents CmdStop As System.Windows.Forms.Button
    Friend WithEvents ChLogo As System.Windows.Forms.CheckBox
    Friend WithEvents LLogo As System.Windows.Forms.Label
    Friend WithEvents CmbLogo As System.Windows.Forms.ComboBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents LTime As System.Windows.Forms.Label
    Friend WithEvents C1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C8 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CCType As System.Windows.Forms.ComboBox
    Friend WithEvents ChConv As System.Windows.Forms.CheckBox
    Friend WithEvents ChKeepMe As System.Windows.Forms.CheckBox
    Friend WithEvents ChSameBit As System.Windows.Forms.CheckBox
    Friend WithEvents VBit As System.Windows.Forms.NumericUpDown

    Dim AddTo As Integer
    Dim MeRun As Boolean
    Dim AdInfoS As String
    Dim AdEInfoS As String
    Dim AdArr() As String
    Dim AdEArr() As String
    ''' <summary>
    ''' In VB.NET every name in such a list takes the trailing type, so StN and FirstLoad are both
    ''' Boolean, and likewise in the similar lines below.
    ''' </summary>
    Dim StN, FirstLoad As Boolean
    Dim ScrWidth, ScrHeight As Integer
    Dim DoI As Long
    Dim NewWW, NewHH As String
    ''' <summary>
    ''' Both arrays have indices 0 to 8, which is nine Boolean slots each, all False at start.
    ''' </summary>
    Dim RunCut(8), RunCutOver(8) As Boolean
    Dim AdBegins, AdEnd As String
    Dim MustShut As Boolean
    Dim AdI, AdEI As Long
    Dim OldModDate As Date

    Dim LogoW, LogoH As Long
    Dim PubOut As String = ""
    Dim PosLogo As Integer = 0
    Dim TPosStart As String = ""
    Dim StTime As DateTime
    Dim DoMeAg, NoOut As Boolean

    Dim CmbOutConvTypeText As String = "flv"

    Const MyNewHttp As String = "http://203.0.113.10/app/downs/"

    Const MyNewHttp2 As String = "http://downloads.example/downs/"

    Dim MyVBit As String

    Dim shutMe As Boolean

    Dim Win7OrAbove As Boolean

    ''' <summary>
    ''' Binds the ANSI entry point, so the path strings are marshalled as ANSI text, and a nonzero
    ''' return means the move succeeded.
    ''' </summary>
    Private Declare Function MoveFile Lib "kernel32" Alias "MoveFileA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String) As Long

    ''' <summary>
    ''' InitializeComponent must run first, because Form1_Load sets SelectedIndex on combo boxes
    ''' that it creates.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim MyRet As String = ""
        ' Turns off the debug-time check on cross-thread control access, so code on other threads
        ' can touch these controls without raising InvalidOperationException.
        Control.CheckForIllegalCrossThreadCalls = False
        AppPath = My.Application.Info.DirectoryPath & "\"
        ' Keeps only the first three characters of the Windows folder, for example "C:\" from
        ' "C:\Windows", so TmpDir becomes "C:\tmp".
        StrDir = Strings.Left(Environ("windir"), 3)
        递归读取文件.TmpDir = StrDir & "tmp"
        CustomStr = Environment.MachineName
        ScrWidth = Screen.PrimaryScreen.Bounds.Width
        ScrHeight = Screen.PrimaryScreen.Bounds.Height
        ' Each combo box must already hold at least one item, or setting SelectedIndex to 0 throws
        ' ArgumentOutOfRangeException.
        CmbType.SelectedIndex = 0
        CmbTypeOut.SelectedIndex = 0
        CmbMode.SelectedIndex = 0
        CmbSize.SelectedIndex = 0
        CmbLogo.SelectedIndex = 0
        CCType.SelectedIndex = 0
        TS1.Tag = 0
        TS2.Tag = 0
        TMid.Tag = 0
        LMax.Text = MaxPlay
        ' The code FReg saved is checked again through GetMediaTime.exe, as FReg checks it.
        If GetSetting(AppTitle, "Default", "App", "") <> "" And Dir(AppPath & "GetMediaTime.exe") <> "" Then
            ' The request is "V", a carriage return, then the stored App code, all written to the
            ' "Reg" slot that the helper reads.
            SaveSetting(AppTitle, "Default", "Reg", "V" & vbCr & GetSetting(AppTitle, "Default", "App", ""))
            Shell(AppPath & "GetMediaTime.exe", vbHide)
            ' DoEvents keeps the window pumping messages while it waits. The loop only ends when
            ' the helper has replaced the request with "0" or "1".
            Do
                Application.DoEvents()
                MyRet = GetSetting(AppTitle, "Default", "Reg")
            Loop Until MyRet = "0" Or MyRet = "1"
            ' Clears the slot once the answer is read, so no result is left behind in the
            ' settings.
            SaveSetting(AppTitle, "Default", "Reg", "")
        End If
        ' MyRet stays empty when no App code is stored or the helper file is missing, so MyCustom
        ' is True only after an explicit "1".
        MyCustom = (MyRet = "1")
        ' CmdReg and ChMulDo take opposite states. When registered, CmdReg is disabled and ChMulDo
        ' is enabled, and when not, the reverse.
        CmdReg.Enabled = Not MyCustom
        ChMulDo.Enabled = MyCustom
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Designer components are released only when disposing is True, which is an explicit
        ' Dispose rather than finalization.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' It sits in Finally so the base form is always disposed, even if releasing the
            ' components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
