''' <summary>
''' Tests drive Form1 and FReg by setting their controls, raising their protected handlers by name
''' through Raise, and passing button clicks with dialog replies or paths to Answer, then checking
''' the controls and the shared fields of module 通用. Each test takes Form1's default instance and
''' disposes it at the end, so the next use of Form1 builds a new form with fresh control state. The
''' shared module fields (MaxPlay, MyCustom, ExistAd and the like) outlive the form, so tests that
''' change MaxPlay or MyCustom set them back before finishing. Dir is a temp folder path unique to
''' each test instance; only tests that write clips or images create it.
''' </summary>
Public Class HandlerTests
    Private ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "mjhand" & Now.Ticks)

    <Fact>
    Public Sub TMidTagFollowsItsTextInSeconds()
        Dim F As Form1 = Form1
        F.TMid.Text = "00:01:05"
        ' The tag holds the text's time in seconds, here 0×3600 + 1×60 + 5 = 65.
        Assert.Equal(65.0, F.TMid.Tag)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub StartTimeGetsTwoDigitFieldsAndStaysWithinTheLongestFile()
        Dim F As Form1 = Form1
        OmitPlay = False
        ' The clamp is checked against an hour and a half, so "2:00:00" is past the longest file
        ' and "1:00:00" is within it.
        MaxPlay = "01:30:00.000"
        F.TS1.Text = "1:00:00"
        Raise(F.TS1, "OnValidating", New ComponentModel.CancelEventArgs())
        Assert.Equal("01:00:00", F.TS1.Text)
        F.TS1.Text = "2:00:00"
        Raise(F.TS1, "OnValidating", New ComponentModel.CancelEventArgs())
        Assert.Equal(MaxPlay, F.TS1.Text)
        ' Restored to the module default so later tests do not inherit the longer limit.
        MaxPlay = "00:00:00"
        F.Dispose()
    End Sub

    <Fact>
    Public Sub RightClickRemovesTheCurrentIntroAndItsInfo()
        Dim F As Form1 = Form1
        F.Show()
        ' Three intros of 1, 2 and 3 seconds are added, so after the second is removed the
        ' 3-second one moves to index 1.
        Answer(AddressOf F.CmdAd.PerformClick, DialogResult.Yes, Clip(Dir & "/g1.mp4", 1, "176x144"), DialogResult.OK)
        Answer(AddressOf F.CmdAd.PerformClick, DialogResult.Yes, Clip(Dir & "/g2.mp4", 2, "160x120"), DialogResult.OK)
        Answer(AddressOf F.CmdAd.PerformClick, DialogResult.Yes, Clip(Dir & "/g3.mp4", 3, "160x120"), DialogResult.OK)
        F.CmbAd.SelectedIndex = 1
        ' Right-clicking the combo box drops the selected entry, its path from ExistAd and its
        ' play time, and the clear button's caption then shows the new count of 2.
        Raise(F.CmbAd, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
        Assert.Equal(2, F.CmbAd.Items.Count)
        Assert.DoesNotContain("g2.mp4", ExistAd)
        Assert.Equal("清空 2", F.CmdAdClear.Text)
        ' The third intro's play time now stands second, as GetMediaInfos would read it.
        F.CmbAd.SelectedIndex = 1
        ' AdArr is private, so it is read through reflection.
        Dim Arr() As String = GetType(Form1).GetField("AdArr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(F)
        Assert.StartsWith("00:00:03.", Arr(F.CmbAd.SelectedIndex))
        F.Dispose()
    End Sub

    <Fact>
    Public Sub SizeTextTakesOnlySizesAndTheScreenSize()
        Dim F As Form1 = Form1
        F.Show()
        F.ChSize.Checked = True
        Dim Key As New KeyPressEventArgs("x"c)
        ' A typed x becomes the × sign that separates width from height, while letters are
        ' swallowed by setting Handled.
        Raise(F.CmbSize, "OnKeyPress", Key)
        Assert.Equal("×"c, Key.KeyChar)
        Key = New KeyPressEventArgs("a"c)
        Raise(F.CmbSize, "OnKeyPress", Key)
        Assert.True(Key.Handled)
        F.CmbSize.Text = "当前屏幕分辨率"
        Raise(F.CmbSize, "OnValidating", New ComponentModel.CancelEventArgs())
        Assert.Equal(Screen.PrimaryScreen.Bounds.Width & "×" & Screen.PrimaryScreen.Bounds.Height, F.CmbSize.Text)
        ' A size without a height is not accepted and is replaced by the list's first entry.
        F.CmbSize.Text = "800×"
        Raise(F.CmbSize, "OnValidating", New ComponentModel.CancelEventArgs())
        Assert.Equal(F.CmbSize.Items(0), F.CmbSize.Text)
        F.ChSize.Checked = False
        Assert.False(F.CmbSize.Enabled)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub MultiThreadAndSubfoldersNeedRegistration()
        Dim F As Form1 = Form1
        ' With MyCustom false, checking either box is undone at once; with it true the subfolder
        ' box stays checked. It is reset to false afterwards for the other tests.
        MyCustom = False
        F.ChMulDo.Checked = True
        F.ChSubs.Checked = True
        Assert.False(F.ChMulDo.Checked Or F.ChSubs.Checked)
        MyCustom = True
        F.ChSubs.Checked = True
        Assert.True(F.ChSubs.Checked)
        MyCustom = False
        F.Dispose()
    End Sub

    <Fact>
    Public Sub RandomPickSetsTheModeOfBothLists()
        Dim F As Form1 = Form1
        ' Checking ChRndE also checks ChRnd and sets mode 2, and unchecking ChRnd sets the mode
        ' back to 0.
        F.ChRndE.Checked = True
        Assert.Equal(2, F.CmbMode.SelectedIndex)
        Assert.True(F.ChRnd.Checked)
        F.ChRnd.Checked = False
        Assert.Equal(0, F.CmbMode.SelectedIndex)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub AboutShowsTheProgramName()
        Dim F As Form1 = Form1
        F.Show()
        Answer(AddressOf F.CmdAbout.PerformClick, DialogResult.OK)
        Assert.Contains(F.Tag, Texts(0))
        F.Dispose()
    End Sub

    <Fact>
    Public Sub CmdInAndCmdOutSetTheInputAndOutputFolders()
        Dim F As Form1 = Form1
        F.Show()
        IO.Directory.CreateDirectory(Dir)
        ' A chosen folder such as /tmp/mjhand1 shows as \tmp\mjhand1\, with "\" separators and a
        ' trailing "\", and enables CmdRead.
        Answer(AddressOf F.CmdIn.PerformClick, Dir)
        Assert.Equal(Replace(Dir, "/", "\") & "\", F.LIn.Text)
        Assert.True(F.CmdRead.Enabled)
        Answer(AddressOf F.CmdOut.PerformClick, Dir)
        Assert.Equal(Replace(Dir, "/", "\") & "\", Replace(F.LOut.Text, "/", "\"))
        ' Cancelling the folder dialog leaves the output folder as it was.
        Answer(AddressOf F.CmdOut.PerformClick, DialogResult.Cancel)
        Assert.Equal(Replace(Dir, "/", "\") & "\", Replace(F.LOut.Text, "/", "\"))
        F.Dispose()
    End Sub

    <Fact>
    Public Sub RegistrationRefusesTheCode()
        Dim F As Form1 = Form1
        F.Show()
        FReg.Show()
        FReg.TReg.Text = "1234-5678"
        Answer(AddressOf FReg.CmdReg.PerformClick, DialogResult.OK)
        Assert.Contains("非法注册码", Texts(0))
        Assert.False(MyCustom)
        Assert.False(F.ChMulDo.Enabled)
        FReg.Dispose()
        F.Dispose()
    End Sub

    <Fact>
    Public Sub WatermarkAndConversionControlsFollowTheirBoxes()
        Dim F As Form1 = Form1
        F.Show()
        F.ChLogo.Checked = True
        F.ChConv.Checked = True
        Assert.True(F.LLogo.Enabled And F.CCType.Enabled)
        Dim Png As String = Dir & "/logo.png"
        IO.Directory.CreateDirectory(Dir)
        ' A 40×20 image gives LogoW 40, and its path is shown with "\" separators.
        Using B As New Bitmap(40, 20)
            B.Save(Png)
        End Using
        Answer(Sub() Raise(F.LLogo, "OnDoubleClick", EventArgs.Empty), Png)
        Assert.Equal(Replace(Png, "/", "\"), F.LLogo.Text)
        Assert.Equal(40L, GetType(Form1).GetField("LogoW", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(F))
        F.Dispose()
    End Sub

    <Fact>
    Public Sub DroppedFilesAreAddedWithPlayTime()
        Dim F As Form1 = Form1
        F.Show()
        ' The dropped clip lasts 2 seconds, so its row's play time reads "00:00:02." plus
        ' milliseconds, and MyDrop is false again once the drop has been handled.
        Dim Data As New DataObject(DataFormats.FileDrop, New String() {Clip(Dir & "/d.mp4", 2, "160x120").Replace("\", "/")})
        Raise(F.DG, "OnDragDrop", New DragEventArgs(Data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Assert.Equal(1, F.DG.Rows.Count)
        Assert.StartsWith("00:00:02.", F.DG.Rows(0).Cells(3).Value)
        Assert.False(MyDrop)
        F.Dispose()
    End Sub
End Class
