''' <summary>
''' Test helpers: makes clips with ffmpeg, and answers the dialogs that the program opens while a
''' test's action runs, as a user would.
''' </summary>
Module Ui
    ''' <summary>Texts of the message boxes answered.</summary>
    Public Texts As New List(Of String)

    ''' <summary>
    ''' Runs Action; each dialog it opens takes the next reply: a DialogResult answers a message
    ''' box, a path is chosen in a file or folder dialog.
    ''' </summary>
    Public Sub Answer(ByVal Action As Action, ByVal ParamArray Replies() As Object)
        Dim Left As New Queue(Of Object)(Replies)
        Dim T As New Timer With {.Interval = 100}
        AddHandler T.Tick, Sub()
                               For Each D As Form In Application.OpenForms
                                   If Not D.Modal Or Left.Count = 0 Then Continue For
                                   Dim R As Object = Left.Dequeue()
                                   If TypeOf R Is String Then
                                       Form1.FoldD.SelectedPath = R
                                       Form1.OpenD.FileName = R
                                       D.DialogResult = DialogResult.OK
                                   Else
                                       Texts.Add(D.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(D))
                                       D.DialogResult = R
                                   End If
                                   Exit For
                               Next
                           End Sub
        Texts.Clear()
        T.Start()
        Action()
        T.Dispose()
    End Sub

    ''' <summary>Raises a control's event as a user's action would, e.g. Raise(C, "OnMouseUp", Args).</summary>
    Public Sub Raise(ByVal C As Control, ByVal Name As String, ByVal Args As EventArgs)
        GetType(Control).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(C, {Args})
    End Sub

    ''' <summary>A test clip of that length and size, with sound.</summary>
    Public Function Clip(ByVal Path As String, ByVal Seconds As Integer, ByVal Size As String) As String
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
        Process.Start("ffmpeg", "-v error -y -f lavfi -i testsrc=size=" & Size & ":rate=25 -f lavfi -i sine -t " & Seconds & " -pix_fmt yuv420p """ & Path & """").WaitForExit()
        Return Replace(Path, "/", "\")
    End Function
End Module
