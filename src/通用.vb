''' <summary>
''' State shared by Form1, FReg and the worker routines, and the file and process helpers they
''' call.
''' </summary>
Module 通用
    Public AppPath As String
    Public AppTitle As String = "MediaJoin"
    Public StrDir As String
    Public Pos, Rc, a As Object
    Public Fi, Fir As Long
    Public MyNext, OmitPlay, MyDrop, MyCustom As Boolean
    Public MaxPlay As String = "00:00:00"
    Public ExistFiles As String = "", ExistAd As String = "", ExistAdE As String = ""
    Public DropFiles, CustomStr As String

    ''' <summary>The Windows short (8.3) name of a path; this platform has none, so the path as it is.</summary>
    Public Function ShortPath(ByVal Path As String) As String
        Return Path
    End Function

    ''' <summary>1 when the file or folder exists, else 0. "\" is this platform's separator too.</summary>
    Public Function PathFileExists(ByVal Path As String) As Integer
        Path = Replace(Path, "\", IO.Path.DirectorySeparatorChar)
        Return If(IO.File.Exists(Path) Or IO.Directory.Exists(Path), 1, 0)
    End Function

    ''' <summary>Creates every folder of Path up to its last "\".</summary>
    Public Function MakeSureDirectoryPathExists(ByVal Path As String) As Boolean
        IO.Directory.CreateDirectory(Replace(Strings.Left(Path, InStrRev(Path, "\")), "\", IO.Path.DirectorySeparatorChar))
        Return True
    End Function

    ''' <summary>True while a process of that program name (e.g. "CutMedia.exe") runs.</summary>
    Public Function CheckApplicationIsRunMe(ByVal Name As String) As Boolean
        Return Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(Name)).Length > 0
    End Function

    Public Sub WriteToFile(ByVal Path As String, ByVal Text As String, ByVal Encoding As String)
        IO.File.WriteAllText(Path, Text, System.Text.Encoding.GetEncoding(Encoding))
    End Sub

    Public Function ReadFile(ByVal Path As String, ByVal Encoding As String) As String
        Return IO.File.ReadAllText(Path, System.Text.Encoding.GetEncoding(Encoding))
    End Function

    ''' <summary>Seconds as "hh:mm:ss", e.g. 3723 gives "01:02:03".</summary>
    Public Function NumberToTime(ByVal Seconds As Long) As String
        Return Format(Seconds \ 3600, "00") & ":" & Format(Seconds \ 60 Mod 60, "00") & ":" & Format(Seconds Mod 60, "00")
    End Function

    ''' <summary>
    ''' Writes the watermark image named in LLogo scaled by Scale into Folder as logo.png, sets W and
    ''' H to its new size and FullPath to its full path, and returns its file name; "" when the image
    ''' cannot be read or written, and then no overlay is added.
    ''' </summary>
    Public Function ImageScale(ByVal Folder As String, ByRef W As Long, ByRef H As Long, ByRef FullPath As String, ByVal Scale As Double) As String
        Try
            Dim Main As Form1 = Application.OpenForms("Form1")
            Using Img As Image = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(Main.LLogo.Text))),
                  Small As New Bitmap(Img, Math.Max(1, CInt(Img.Width * Scale)), Math.Max(1, CInt(Img.Height * Scale))),
                  Out As IO.Stream = IO.File.Create(Folder & "logo.png")
                Small.Save(Out, Imaging.ImageFormat.Png)
                W = Small.Width
                H = Small.Height
            End Using
            FullPath = Folder & "logo.png"
            Return "logo.png"
        Catch
            Return ""
        End Try
    End Function
End Module
