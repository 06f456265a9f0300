''' <summary>
''' Builds Form1 through the application's own startup. StartApp exposes the protected
''' OnCreateMainForm, so the main form is made and read back without running the message loop, and
''' then its loaded settings are checked.
''' </summary>
Public Class StartTests
    Private Class StartApp
        Inherits My.MyApplication
        Public Function Created() As Form
            OnCreateMainForm()
            Return MainForm
        End Function
    End Class

    <Fact>
    Public Sub MainFormIsForm1WithLoadSettings()
        Dim F As Form1 = New StartApp().Created()
        F.Show()
        Assert.Equal("常用", F.CmbType.Text)
        Assert.Equal(0, F.CmbSize.SelectedIndex)
        Assert.Equal("flv", F.CCType.Text)
        Assert.EndsWith("\", AppPath)
        Assert.Equal(Strings.Left(Environ("windir"), 3) & "tmp", 递归读取文件.TmpDir)
        Assert.Equal(MaxPlay, F.LMax.Text)
        Assert.False(F.ChMulDo.Enabled)
        F.Close()
    End Sub
End Class
