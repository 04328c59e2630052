''' <summary>
''' Copies the process's command-line arguments into a fixed array, keeping the index of the last
''' one, and takes the last three characters of a file name as an uppercase extension.
''' </summary>
Module KSPCmdLine
    ''' <summary>
    ''' This is the index of the last argument (argument count minus one), because element 0 holds
    ''' the executable path.
    ''' </summary>
    Public KSD_CmdCnt As Integer
    Public Const KSDC_MaxCmdCnt As Integer = 10
    ''' <summary>
    ''' The array has indices 0 to 10, but only 0 to 9 are filled.
    ''' </summary>
    Public KSD_Cmd(KSDC_MaxCmdCnt) As String

    Public Function KSPGetCommandLine() As Integer
        Dim i As Integer = -1
        Dim s As String
        Dim vArgs() As String
        vArgs = Environment.GetCommandLineArgs()
        For Each s In vArgs
            i = i + 1
            ' Arguments past the tenth are dropped but still counted.
            If i >= 0 And i < KSDC_MaxCmdCnt Then
                KSD_Cmd(i) = s
            End If
        Next s
        ' For example, "app.exe A B" gives 2.
        KSD_CmdCnt = i
        Return i
    End Function

    Public Function KSPGetFileExt(ByVal sFileName As String) As String
        Dim sAns As String = ""
        Dim ln As Integer = sFileName.Length
        ' Names under five characters give "". Otherwise the last three characters are taken
        ' without looking for a dot, so "data.ini" gives "INI" and "file.js" gives ".JS".
        If ln < 5 Then
            Return sAns
        End If
        sAns = sFileName.Substring(ln - 3, 3).ToUpper
        Return sAns
    End Function
End Module
