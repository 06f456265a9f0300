''' <summary>
''' Drives Form1's loading buttons end to end. Each test makes real clips with Clip in a folder
''' under the temp path whose name is made unique by the current tick count, then clicks a button
''' through Answer, whose queued replies close the message boxes and file dialogs the click opens.
''' Afterwards the test checks the rows, labels and combo boxes that the click filled. Form1 is the
''' default instance, so what one click leaves behind carries into the next click of the same test,
''' and the globals MaxPlay and Fi are set or read directly.
''' </summary>
Public Class LoadTests
    Private ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "mjload" & Now.Ticks)

    <Fact>
    Public Sub CmdReadLoadsEveryFileOfTheTypeWithItsPlayTime()
        Clip(Dir & "/a b.mp4", 2, "160x120")
        Clip(Dir & "/c.mp4", 3, "176x144")
        ' The .mkv clip sits in the same folder, so the *.mp4 filter must leave it out and give
        ' two rows, not three.
        Clip(Dir & "/skip.mkv", 1, "160x120")
        ' MaxPlay starts at zero time; after the read, LMax is expected to show the longer clip's
        ' 3 seconds.
        MaxPlay = "00:00:00"
        Dim F As Form1 = Form1
        F.Show()
        ' Clip returns backslash paths, and the folder field takes the same form with a trailing
        ' backslash.
        F.LIn.Text = Replace(Dir, "/", "\") & "\"
        F.CmbType.Text = "*.mp4"
        Answer(AddressOf F.CmdRead.PerformClick, DialogResult.OK)
        Assert.Equal(2, F.DG.Rows.Count)
        Assert.Equal("a b", F.DG.Rows(0).Cells(0).Value)
        Assert.StartsWith("00:00:02.", F.DG.Rows(0).Cells(3).Value)
        ' Cells 6 and 7 hold width and height as text, here from the second clip's 176x144.
        Assert.Equal("176", F.DG.Rows(1).Cells(6).Value)
        Assert.Equal("144", F.DG.Rows(1).Cells(7).Value)
        Assert.Equal(2, Fi)
        Assert.StartsWith("00:00:03.", F.LMax.Text)
        Assert.Contains("加载完毕", Texts(0))
        ' Reading the same folder a second time must not add rows again; the message box text
        ' changes instead.
        Answer(AddressOf F.CmdRead.PerformClick, DialogResult.OK)
        Assert.Equal(2, F.DG.Rows.Count)
        Assert.Contains("请注意检查", Texts(0))
        F.Dispose()
    End Sub

    <Fact>
    Public Sub CmdTypeTakesTypeAndFolderOfTheChosenFile()
        Dim F As Form1 = Form1
        F.Show()
        Answer(AddressOf F.CmdType.PerformClick, Clip(Dir & "/x.mkv", 1, "160x120"))
        Assert.Equal("*.mkv", F.CmbType.Text)
        Assert.Equal(Replace(Dir, "/", "\") & "\", F.LIn.Text)
        Assert.True(F.CmdRead.Enabled)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub CmdAddAddsFilesWithPlayTimeAndSkipsListedOnes()
        Dim F As Form1 = Form1
        F.Show()
        Dim A As String = Clip(Dir & "/a b.mp4", 2, "160x120")
        Answer(AddressOf F.CmdAdd.PerformClick, A, DialogResult.OK)
        Assert.Equal(1, F.DG.Rows.Count)
        Assert.Equal("a b", F.DG.Rows(0).Cells(0).Value)
        Assert.StartsWith("00:00:02.", F.DG.Rows(0).Cells(3).Value)
        Assert.Equal("160", F.DG.Rows(0).Cells(6).Value)
        Answer(AddressOf F.CmdAdd.PerformClick, A, DialogResult.OK)
        Assert.Equal(1, F.DG.Rows.Count)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub CmdAdAddsIntrosOnYesAndOutrosOnNoWithBothEnds()
        Dim F As Form1 = Form1
        F.Show()
        Answer(AddressOf F.CmdAd.PerformClick, DialogResult.Yes, Clip(Dir & "/g1.mp4", 1, "176x144"), DialogResult.OK)
        Answer(AddressOf F.CmdAd.PerformClick, DialogResult.No)
        Assert.Equal(0, F.CmbAdE.Items.Count)
        F.ChBE.Checked = True
        Answer(AddressOf F.CmdAd.PerformClick, DialogResult.No, Clip(Dir & "/e1.mp4", 2, "160x120"), DialogResult.OK)
        Assert.Equal(Replace(Dir, "/", "\") & "\g1.mp4", F.CmbAd.Text)
        Assert.Equal(Replace(Dir, "/", "\") & "\e1.mp4", F.CmbAdE.Text)
        Assert.Equal("清空 1", F.CmdAdClearE.Text)
        F.Dispose()
    End Sub
End Class
