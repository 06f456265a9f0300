' Shared by the CutMedia and GetMediaTime stand-ins: the program's Windows-like paths on this machine.
Module Paths
    ' Windows-like path -> absolute Unix path ("\" -> "/", relative to the current folder).
    Function UnixPath(p As String) As String
        p = p.Replace("\", "/")
        If p.StartsWith("/") Then Return p
        Return Path.GetFullPath(Path.Combine(CurDir(), p))
    End Function
End Module
