' Each test runs the real program as a user does: it writes SYSTEM.INI beside SENDUDPCMD.exe,
' starts it under mono and reads what arrives at 127.0.0.1. One class, so they run one after
' another: they share SYSTEM.INI.
Public Class SENDUDPCMDTests
    ''' <summary>
    ''' The tests expect SENDUDPCMD.exe in the test assembly's base directory, and SYSTEM.INI is
    ''' written there too.
    ''' </summary>
    Private ReadOnly ProgramDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ExitCode As Integer
    ''' <summary>
    ''' This is a format string: Run puts the listening port in place of {0} with String.Format.
    ''' </summary>
    Private Const LoopbackIni As String = "[SYSTEM]" & vbCrLf & "BROADCASIPAD=127.0.0.1" & vbCrLf & "BROADCASEPORT={0}" & vbCrLf

    ' Writes SYSTEM.INI ({0} is the port), runs the program, keeps its exit code and returns the
    ' frames received at 127.0.0.1 on the port given, or on a free one.
    Private Function Run(ByVal ini As String, ByVal args As String, Optional ByVal port As Integer = 0) As List(Of String)
        Dim frames As New List(Of String)
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
            port = CType(udp.Client.LocalEndPoint, IPEndPoint).Port
            ' SYSTEM.INI is written after the socket is bound, so the INI names a port that is
            ' already listening when the program starts.
            File.WriteAllText(Path.Combine(ProgramDir, "SYSTEM.INI"), String.Format(ini, port))
            Dim start As New ProcessStartInfo("mono", "SENDUDPCMD.exe " & args)
            start.WorkingDirectory = ProgramDir
            start.UseShellExecute = False
            Using p As Process = Process.Start(start)
                ' Frames are read only after the program exits; until then they wait in the
                ' socket's receive buffer.
                Assert.True(p.WaitForExit(30000))
                ExitCode = p.ExitCode
            End Using
            ' The loop's only way out is a receive that times out after one second with nothing,
            ' which throws the caught SocketException.
            udp.Client.ReceiveTimeout = 1000
            Try
                Do
                    Dim from As IPEndPoint = Nothing
                    frames.Add(Encoding.UTF8.GetString(udp.Receive(from)))
                Loop
            Catch ex As SocketException
            End Try
        End Using
        Return frames
    End Function

    <Fact>
    Public Sub BroadcastSendsTenFrames()
        ' The expected frames are five with 0001 and 0000, then five with 0002 and the argument
        ' padded to four digits, so "7" gives 0007.
        Dim expected As New List(Of String)
        For i As Integer = 1 To 5
            expected.Add("0001#####0000#####$$")
        Next
        For i As Integer = 1 To 5
            expected.Add("0002#####0007#####$$")
        Next
        Assert.Equal(expected, Run(LoopbackIni, "7"))
    End Sub

    <Fact>
    Public Sub SendsToTheGivenIP()
        Dim frames As List(Of String) = Run(LoopbackIni.Replace("127.0.0.1", "127.0.0.2"), "31 127.0.0.1")
        Assert.Equal(10, frames.Count)
        Assert.Equal("0002#####0031#####$$", frames(9))
    End Sub

    ''' <summary>
    ''' Each case gives a code argument and the code expected in the last frame, for example 12ab
    ''' giving 0012.
    ''' </summary>
    <Theory>
    <InlineData("12ab", "0012")>
    <InlineData("\""ABCD\""", "ABCD")>
    <InlineData("AB", "AB")>
    <InlineData("""""", "0001")>
    Public Sub CodeForms(ByVal arg As String, ByVal code As String)
        Dim frames As List(Of String) = Run(LoopbackIni, arg)
        Assert.Equal(10, frames.Count)
        Assert.Equal("0002#####" & code & "#####$$", frames(9))
    End Sub

    <Fact>
    Public Sub WritesMissingPortBackToSystemIni()
        ' The INI has no BROADCASEPORT line, so the listener uses the fixed port 50002, which the
        ' program must fall back to and write into the file.
        Dim frames As List(Of String) = Run("[SYSTEM]" & vbCrLf & "BROADCASIPAD=127.0.0.1" & vbCrLf, "5", 50002)
        Assert.Equal(10, frames.Count)
        Dim ini As String = File.ReadAllText(Path.Combine(ProgramDir, "SYSTEM.INI"))
        Assert.Contains("BROADCASEPORT=50002", ini)
        Assert.DoesNotContain("EXEACTION", ini)
        Assert.DoesNotContain("ENDACTION", ini)
        Assert.DoesNotContain("REMACTION", ini)
    End Sub

    <Fact>
    Public Sub OverflowingCodeSendsNothingAndExitsWithAnError()
        ' An eleven-digit code must produce no frames and exit code 1.
        Assert.Empty(Run(LoopbackIni, "99999999999"))
        Assert.Equal(1, ExitCode)
    End Sub

    <Fact>
    Public Sub NoArgumentsSendsNothing()
        ' Only the absence of frames is checked here, not the exit code.
        Assert.Empty(Run(LoopbackIni, ""))
    End Sub
End Class
