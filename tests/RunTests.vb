''' <summary>
''' Runs the full join through CmdDo on real clips and checks the results with ffprobe and ffmpeg.
''' Loaded resets the globals Fi, OmitPlay and the Exist lists, adds main clips and intros through
''' the same buttons a user would click, creates an out folder and sets Fail to 1. Each test then
''' answers CmdDo's message boxes in order through Answer. It asserts on the status cell of the
''' rows, the play time of the output and the files left in the folders. MyCustom is switched on
''' only around the runs that need it and back off right after.
''' </summary>
Public Class RunTests
    Private ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "mjrun" & Now.Ticks)

    ''' <summary>What ffprobe reads of a file's Entries, e.g. "format=duration".</summary>
    Private Function Probe(ByVal Entries As String, ByVal Path As String) As String
        ' ffprobe prints only the requested entries, one value per line with no section names
        ' (csv=p=0); the path is quoted because the clip names contain spaces.
        Dim P As Process = Process.Start(New ProcessStartInfo("ffprobe", "-v error -show_entries " & Entries & " -of csv=p=0 """ & Path & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Return P.StandardOutput.ReadToEnd()
    End Function

    ''' <summary>Play time in seconds of a file.</summary>
    Private Function Seconds(ByVal Path As String) As Double
        ' Val reads the leading number and gives 0 when ffprobe prints nothing, e.g. for a missing
        ' file, so the range checks then fail instead of throwing.
        Return Val(Probe("format=duration", Path))
    End Function

    ''' <summary>
    ''' Form1 with main videos (with a space in their names) and intros loaded as a user loads them
    ''' after the program starts, and an output folder.
    ''' </summary>
    Private Function Loaded(ByVal Mains As Integer, ByVal Intros As Integer) As Form1
        ' These globals keep their values between tests, so each test starts from cleared lists
        ' and counters.
        Fi = 0
        OmitPlay = False
        ExistFiles = ""
        ExistAd = ""
        ExistAdE = ""
        Dim F As Form1 = Form1
        F.Show()
        For I = 1 To Mains
            Answer(AddressOf F.CmdAdd.PerformClick, Clip(Dir & "/m " & I & ".mp4", 3 + I, "320x240"), DialogResult.OK)
        Next
        For I = 1 To Intros
            Answer(AddressOf F.CmdAd.PerformClick, DialogResult.Yes, Clip(Dir & "/g" & I & ".mp4", I, "176x144"), DialogResult.OK)
        Next
        IO.Directory.CreateDirectory(Dir & "/out")
        F.LOut.Text = Replace(Dir, "/", "\") & "\out\"
        ' LengthOffByTheErrorMarginFailsAndTakenNamesGetASuffix lowers this to 0 to make the
        ' length check fail.
        F.Fail.Value = 1
        Return F
    End Function

    <Fact>
    Public Sub CmdDoInsertsTheIntroAndMovesTheJoinToTheOutputFolder()
        Dim F As Form1 = Loaded(1, 1)
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        Assert.Equal("Ok", F.DG.Rows(0).Cells(4).Value)
        ' The output is named m1.mp4 although the source is "m 1.mp4"; 4.5 to 5.5 takes the 4
        ' second main plus the 1 second intro.
        Assert.InRange(Seconds(Dir & "/out/m1.mp4"), 4.5, 5.5)
        Assert.True(IO.File.Exists(Dir & "/m 1.mp4"), "the source has its name back")
        ' explorer.log is read from the current folder; its last line must end with the output
        ' folder.
        Assert.EndsWith("explorer: " & F.LOut.Text, IO.File.ReadAllLines("explorer.log").Last())
        F.Dispose()
    End Sub

    <Fact>
    Public Sub LayoutsPutTheIntroFirstLastOrBothEnds()
        Dim F As Form1 = Loaded(1, 1)
        ' ChB and ChE each put the single intro at one end, so each run gives 4 + 1 seconds; the
        ' output is deleted afterwards so the next run does not find its name taken.
        For Each Box As CheckBox In {F.ChB, F.ChE}
            Box.Checked = True
            Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
            Assert.Equal("Ok", F.DG.Rows(0).Cells(4).Value)
            Assert.InRange(Seconds(Dir & "/out/m1.mp4"), 4.5, 5.5)
            IO.File.Delete(Dir & "/out/m1.mp4")
        Next
        F.ChBE.Checked = True
        Answer(AddressOf F.CmdAd.PerformClick, DialogResult.No, Clip(Dir & "/e1.mp4", 2, "160x120"), DialogResult.OK)
        ' Both ends checked again with all lists filled lets the run start.
        F.ChBE.Checked = False
        F.ChBE.Checked = True
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        Assert.Equal("Ok", F.DG.Rows(0).Cells(4).Value)
        ' 6.5 to 7.5 is the 1 second intro, the 4 second main and the 2 second outro.
        Assert.InRange(Seconds(Dir & "/out/m1.mp4"), 6.5, 7.5)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub SizeAndSecondCheckShapeTheOutput()
        Dim F As Form1 = Loaded(1, 1)
        F.ChSize.Checked = True
        ' The size text uses the × sign, not the letter x.
        F.CmbSize.Text = "352×288"
        F.ChSec.Checked = True
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        Assert.Equal("Ok", F.DG.Rows(0).Cells(4).Value)
        Dim Streams As String = Probe("stream=codec_type,width", Dir & "/out/m1.mp4")
        ' Each stream prints as type,width, so "video,352" means the video was scaled to 352 wide,
        ' and a separate audio stream must remain.
        Assert.Contains("video,352", Streams)
        Assert.Contains("audio", Streams)
        ' With the intro first or last the main part keeps its sound and takes the chosen size too.
        For Each Box As CheckBox In {F.ChB, F.ChE}
            IO.File.Delete(Dir & "/out/m1.mp4")
            Box.Checked = True
            Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
            Assert.Contains("video,352", Probe("stream=codec_type,width", Dir & "/out/m1.mp4"))
            ' -select_streams a limits the reading to audio; 4.5 to 5.5 shows the sound lasts
            ' through the whole 5 second join.
            Assert.InRange(Val(Probe("stream=duration -select_streams a", Dir & "/out/m1.mp4")), 4.5, 5.5)
        Next
        F.Dispose()
    End Sub

    <Fact>
    Public Sub AnIntroOfTheOutputSizeIsJoinedAsItIs()
        Dim F As Form1 = Loaded(1, 0)
        ' This intro already has the main clip's 320x240 size; 4 + 2 seconds gives the 5.5 to 6.5
        ' range.
        Answer(AddressOf F.CmdAd.PerformClick, DialogResult.Yes, Clip(Dir & "/s1.mp4", 2, "320x240"), DialogResult.OK)
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        Assert.Equal("Ok", F.DG.Rows(0).Cells(4).Value)
        Assert.InRange(Seconds(Dir & "/out/m1.mp4"), 5.5, 6.5)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub LengthOffByTheErrorMarginFailsAndTakenNamesGetASuffix()
        Dim F As Form1 = Loaded(1, 1)
        ' An empty file holds the output name, so the run must write under a name with the 重名
        ' suffix.
        IO.File.WriteAllText(Dir & "/out/m1.mp4", "")
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        Assert.Single(IO.Directory.GetFiles(Dir & "/out", "m1_重名*.mp4"))
        F.Fail.Value = 0
        ' With Fail at 0 the length check is expected to fail while an output still exists.
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Cancel)
        Assert.Equal("校验失败，有输出，请检查", F.DG.Rows(0).Cells(4).Value)
        F.Fail.Value = 1
        ' A folder that does not exist makes the move fail, so the row must report that there is
        ' no output.
        F.LOut.Text = Replace(Dir, "/", "\") & "\gone\"
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Cancel)
        Assert.Equal("移动失败，无输出", F.DG.Rows(0).Cells(4).Value)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub UnregisteredRunsOneRowRegisteredStepsTheInsertPoint()
        Dim F As Form1 = Loaded(3, 1)
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        Assert.Equal("Ok", F.DG.Rows(0).Cells(4).Value)
        ' Without registration only the first of the three rows runs, and the second keeps an
        ' empty status.
        Assert.Equal("", F.DG.Rows(1).Cells(4).Value)
        ' With MyCustom set and CmdReg disabled, all three rows run; TS1 to TS2 with a step of 1
        ' must leave TMid at 00:00:02.
        MyCustom = True
        F.CmdReg.Enabled = False
        F.TS1.Text = "00:00:01"
        F.TS2.Text = "00:00:02"
        F.SStep.Value = 1
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        MyCustom = False
        Assert.True(IO.File.Exists(Dir & "/out/m2.mp4") And IO.File.Exists(Dir & "/out/m3.mp4"))
        Assert.Equal("00:00:02", F.TMid.Text)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub NoAtTheEndRunsTheFailedRowsAgainWithTheNextType()
        Dim F As Form1 = Loaded(1, 1)
        ' With the intro gone the row must fail. No answers the first box, and Cancel answers the
        ' second, whose text counts one failure.
        IO.File.Delete(Dir & "/g1.mp4")
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.No, DialogResult.Cancel)
        Assert.Equal("主或从视频无法处理，失败，无输出", F.DG.Rows(0).Cells(4).Value)
        Assert.Equal(2, Texts.Count)
        Assert.Contains("共失败1个", Texts(1))
        F.Dispose()
    End Sub

    <Fact>
    Public Sub ModeThreeJoinsEachIntroIntoItsOwnFolder()
        Dim F As Form1 = Loaded(1, 2)
        ' Index 3 puts one output per intro in a subfolder named after that intro: g1 gives 4 + 1
        ' seconds, g2 gives 4 + 2.
        F.CmbMode.SelectedIndex = 3
        MyCustom = True
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        MyCustom = False
        Assert.InRange(Seconds(Dir & "/out/g1/m1.mp4"), 4.5, 5.5)
        Assert.InRange(Seconds(Dir & "/out/g2/m1.mp4"), 5.5, 6.5)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub StopEndsTheRunAfterTheCurrentFileWhileTheClockCounts()
        Dim F As Form1 = Loaded(3, 1)
        Dim Seen As String = ""
        ' About 1.5 seconds into the run the clock label must read 00:00:01, and stopping then
        ' must leave the third row untouched.
        Dim T As New Timer With {.Interval = 1500}
        AddHandler T.Tick, Sub()
                               Seen = F.LTime.Text
                               F.CmdStop.PerformClick()
                               T.Stop()
                           End Sub
        MyCustom = True
        T.Start()
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Cancel)
        MyCustom = False
        Assert.Equal("00:00:01", Seen)
        Assert.Equal("", F.DG.Rows(2).Cells(4).Value)
        F.Dispose()
    End Sub

    <Fact>
    Public Sub WatermarkShowsInTheChosenCorner()
        Dim F As Form1 = Loaded(1, 1)
        Using Logo As New Bitmap(60, 40)
            Graphics.FromImage(Logo).Clear(Color.Red)
            Logo.Save(Dir & "/logo.png")
        End Using
        F.ChLogo.Checked = True
        ' Double-clicking LLogo opens a file dialog, which gets the logo path.
        Answer(Sub() Raise(F.LLogo, "OnDoubleClick", EventArgs.Empty), Dir & "/logo.png")
        F.CmbLogo.SelectedIndex = 2
        Answer(AddressOf F.CmdDo.PerformClick, DialogResult.Yes)
        Assert.Equal("Ok", F.DG.Rows(0).Cells(4).Value)
        ' One frame is taken 3 seconds into the output.
        Process.Start("ffmpeg", "-v error -y -ss 3 -i """ & Dir & "/out/m1.mp4"" -frames:v 1 """ & Dir & "/frame.png""").WaitForExit()
        Using Frame As New Bitmap(Dir & "/frame.png")
            ' The 60x40 red logo covers (10,10) in the top left, while (300,220), near the bottom
            ' right of the 320x240 frame, must not be red.
            Assert.True(Frame.GetPixel(10, 10).R > 200 And Frame.GetPixel(10, 10).G < 60, "top left is the logo")
            Assert.False(Frame.GetPixel(300, 220).R > 200 And Frame.GetPixel(300, 220).G < 60, "bottom right is not")
        End Using
        F.Dispose()
    End Sub
End Class
