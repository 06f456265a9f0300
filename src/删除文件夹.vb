''' <summary>
''' Runs Windows shell file operations (move, copy, delete or rename) through one call. PathOperate
''' fills a SHFILEOPSTRUCT from its arguments, sets flags that hide confirmation, progress and error
''' dialogs, and turns the shell's return code into a Boolean.
''' </summary>
Module 删除文件夹
    Public Const FO_MOVE = &H1
    Public Const FO_COPY = &H2
    Public Const FO_DELETE = &H3
    Public Const FO_RENAME = &H4
    Public Const FOF_NOCONFIRMATION = &H10
    Public Const FOF_SILENT = &H4
    Public Const FOF_NOERRORUI = &H400

    ''' <summary>
    ''' Fields are passed to the ANSI SHFileOperationA entry point, so their order must not change.
    ''' </summary>
    Public Structure SHFILEOPSTRUCT
        Public hWnd As Long
        Public wFunc As Long
        Public pFrom As String
        Public pTo As String
        Public fFlags As Integer
        Public fAnyOperationsAborted As Long
        Public hNameMappings As Long
        Public lpszProgressTitle As String
    End Structure
    Public Declare Function SHFileOperation Lib "shell32.dll" Alias "SHFileOperationA" (ByVal lpFileOp As SHFILEOPSTRUCT) As Long
    ''' <summary>
    ''' sOrder should hold one of the FO_ values; it is converted to a number when assigned to
    ''' wFunc.
    ''' </summary>
    Public Function PathOperate(ByVal FromPath As String, ByVal ToPath As String, ByVal sOrder As String) As Boolean
        Dim ReturnValue
        Dim MySHFile As SHFILEOPSTRUCT
        ' Any runtime error, such as sOrder not converting to a number, is skipped and execution
        ' continues.
        On Error Resume Next
        With MySHFile
            .wFunc = sOrder
            .pFrom = FromPath '原文件
            .pTo = ToPath '新文件路径
            '是和不删除或覆盖文件时给出的提示，发生错误不显示出来，操作目录时产生的提示
            .fFlags = FOF_NOCONFIRMATION Or FOF_SILENT Or FOF_NOERRORUI
            ' Zero gives the operation no owner window.
            .hWnd = 0
        End With
        ReturnValue = SHFileOperation(MySHFile)
        ' SHFileOperation returns 0 on success.
        PathOperate = ReturnValue = 0
    End Function
End Module
