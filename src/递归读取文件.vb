''' <summary>Loads the files of a folder into Form1's list, with their play times.</summary>
Module 递归读取文件
    ''' <summary>Folder of tmp.tmp and the join lists.</summary>
    Public TmpDir As String

    ''' <summary>
    ''' Adds every file of the type in CmbType ("常用": all the types the dialogs list) found in
    ''' Folder & SubDir, and in its subfolders when ChSubs is checked, as CmdAdd_Click adds them.
    ''' The outer call (SubDir "") then reads their play times through GetMediaTime.exe.
    ''' </summary>
    Public Sub SearchFile(ByVal Folder As String, ByVal SubDir As String)
        Dim Name, Here, Ext, K As String, Subs As New List(Of String), Tm As Date, Ps() As String
        Dim RowN As Integer = Form1.DG.Rows.Count
        Here = Folder & SubDir
        If Right(Here, 1) <> "\" Then Here = Here & "\"
        Name = Dir(Here & "*", FileAttribute.Directory)
        Do While Name <> ""
            Ext = "*." & LCase(Mid(Name, InStrRev(Name, ".") + 1))
            If IO.Directory.Exists(Replace(Here & Name, "\", IO.Path.DirectorySeparatorChar)) Then
                If Name <> "." And Name <> ".." Then Subs.Add(Name)
            ElseIf InStrRev(Name, ".") > 0 And InStr(1, ExistFiles, Here & Name & vbCr) = 0 And
                   (LCase(Form1.CmbType.Text) = Ext Or Form1.CmbType.Text = "常用" And InStr(";*.mp4;*.flv;*.avi;*.wmv;*.mpg;*.mkv;*.mov;*.swf;*.rm;*.rmvb;", ";" & Ext & ";") > 0) Then
                With Form1.DG.Rows(Form1.DG.Rows.Add())
                    .Cells(0).Value = Strings.Left(Name, InStrRev(Name, ".") - 1)
                    .Cells(1).Value = "*" & Mid(Name, InStrRev(Name, "."))
                    .Cells(2).Value = Here
                    .Cells(5).Value = Here & Name & vbCr
                End With
                ExistFiles = ExistFiles & Here & Name & vbCr
            End If
            Name = Dir()
        Loop
        If Form1.ChSubs.Checked Then
            For Each Name In Subs
                SearchFile(Here, Name)
            Next
        End If
        If SubDir <> "" Then Exit Sub
        K = ""
        For i = RowN To Form1.DG.Rows.Count - 1
            K = K & Replace(Form1.DG.Rows(i).Cells(5).Value, vbCr, vbCrLf)
        Next
        If K = "" Then Exit Sub
        On Error Resume Next
        Kill(TmpDir & "\tmp.tmp")
        SaveSetting(AppTitle, "Default", "Cmd", "Do")
        WriteToFile(TmpDir & "\tmp.tmp", K, "GB2312")
        Shell(AppPath & "GetMediaTime.exe", AppWinStyle.Hide)
        Tm = Now()
        Do
            Form1.Text = Form1.Tag & "  正在读取媒体播放时长，请稍候..."
            Application.DoEvents()
        Loop While DateDiff(DateInterval.Second, Tm, Now()) <= 1800 And GetSetting(AppTitle, "Default", "Cmd", "") <> "Over"
        SaveSetting(AppTitle, "Default", "Cmd", "")
        a = Split(ReadFile(TmpDir & "\tmp.tmp", "GB2312"), vbCrLf)
        For i = RowN To Form1.DG.Rows.Count - 1
            Ps = Split(a(i - RowN) & "|||", "|")
            Form1.DG.Rows(i).Cells(3).Value = Ps(0)
            If MaxPlay < Ps(0) Then MaxPlay = Ps(0)
            Form1.DG.Rows(i).Cells(6).Value = Ps(1)
            Form1.DG.Rows(i).Cells(7).Value = Ps(2)
            Form1.DG.Rows(i).Cells(8).Value = Ps(3)
        Next
        Kill(TmpDir & "\tmp.tmp")
        Form1.LN.Text = "文件数：" & Form1.DG.Rows.Count
    End Sub
End Module
