''' <summary>
''' Returns -1 when another process with the current process's name is running, and 0 otherwise.
''' </summary>
Module KSPDuplicateRun
    Public Function KSPCheckDuplicateRun() As Integer
        Dim ps As Process() = _
        Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName)
        ' The current process is in the list itself, so only more than one entry means a second
        ' instance.
        If ps.Length > 1 Then
            ' 2重起動'
            Return -1
        End If
        Return 0
    End Function
End Module
