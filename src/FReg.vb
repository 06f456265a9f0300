' Registration dialog that hands the typed code to a hidden helper program through a registry
' setting and waits for its answer. The register button is usable only while TReg holds non-blank
' text. On a "1" answer the code is stored in the registry and in a text file, and the main form's
' register button is turned off. On a "0" answer the dialog stays open for another try.
Partial Public Class FReg

    Private Sub CmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdCancel.Click
        Me.Close()
    End Sub

    Private Sub TReg_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TReg.TextChanged
        ' Text that is only whitespace counts as empty, so the button stays disabled.
        If TReg.Text.Trim <> "" Then
            CmdReg.Enabled = True
        Else
            CmdReg.Enabled = False
        End If
    End Sub

    Private Sub CmdReg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdReg.Click
        ' TCode is filled from CustomStr on load; if it is empty, beep and stop before anything is
        ' written.
        If TCode.Text = "" Then
            Beep()
            Return
        End If
        CmdReg.Enabled = False
        On Error Resume Next
        ' The request value is "V", a carriage return, then the code; the loop below waits for the
        ' helper to replace it.
        SaveSetting("MediaJoin", "Default", "Reg", "V" & vbCr & TReg.Text)
        Shell(AppPath & "GetMediaTime.exe", vbHide)
        Dim MyRet As String
        ' Ends only once the setting reads "0" or "1"; DoEvents keeps the form responsive while
        ' polling.
        Do
            Application.DoEvents()
            MyRet = GetSetting("MediaJoin", "Default", "Reg")
        Loop Until MyRet = "0" Or MyRet = "1"
        MyCustom = (MyRet = "1")
        If MyCustom Then
            MsgBox("恭喜您在本机注册成功！请保存好您的注册码，" & vbCrLf & "将来本机重装原系统直接导入本注册码即可恢复。", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "消息")
            On Error Resume Next
            SaveSetting("MediaJoin", "Default", "App", TReg.Text)
            On Error Resume Next
            WriteToFile(AppPath & "我的注册码.txt", TReg.Text, "GB2312")
            Form1.CmdReg.Enabled = False
            On Error Resume Next
            ' Clears the request/result value after a successful registration.
            SaveSetting("MediaJoin", "Default", "Reg", "")
            Form1.ChMulDo.Enabled = True
            Dispose()
        Else
            MsgBox("非法注册码！", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "消息")
            CmdReg.Enabled = True
        End If
    End Sub

    Private Sub FReg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TCode.Text = CustomStr
    End Sub
End Class
