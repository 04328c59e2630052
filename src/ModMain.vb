' Runs as a one-shot command-line sender. Main exits at once if another instance is running, then
' loads settings, reads the arguments and sends two UDP messages in the 20-character
' "seq#####code#####$$" form. The first message carries the dummy code 0000 and the second carries
' the command from the first argument. Each message goes KSDC_UDP_SNDCNT times to the IP given as
' the second argument, or to the broadcast address if there is none, and then the sockets are
' closed. The module also wraps the kernel32 private-profile functions for INI access and holds a
' comma-separated field parser. Both remote-message handlers have no body.
Imports System
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Module ModMain
    Public G_MyPath As String

    Public Const GC_MaxCmdCnt As Integer = 10
    Public G_CmdCnt As Integer

    Private Const C_DEFAULT_COMMAND As String = "0001"

    <DllImport("kernel32", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function GetPrivateProfileString( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As StringBuilder, _
        ByVal nSize As UInt32, _
        ByVal lpFileName As String) As Integer
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function GetPrivateProfileInt( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal nDefault As Integer, _
        ByVal lpFileName As String) As Integer
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function WritePrivateProfileString( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, _
        ByVal lpFileName As String) As Integer
    End Function

    Public G_Cmd(GC_MaxCmdCnt) As String
    Sub Main()
        ' End stops the process before any setting or socket is touched.
        If KSPCheckDuplicateRun() < 0 Then
            End
        End If

        G_MyPath = My.Application.Info.DirectoryPath

        ' This must follow the G_MyPath assignment, because the INI path is built from it.
        DoInitDefault_MENUACTION()

        Dim sRETURN As String = C_DEFAULT_COMMAND
        Dim nDummyCode As Integer = 0

        Dim sSendIPAd As String = ""

        ' cnt counts user arguments only; 0 means just the executable path was given.
        Dim cnt As Integer = DoGetCommandLine()

        Try
            If cnt < 1 Then
                ' NOT AVAILABLE'
                End
            End If

            ' G_Cmd(1) is the first user argument.
            sRETURN = DoRetSndCMD(G_Cmd(1))
            If cnt > 1 Then
                sSendIPAd = G_Cmd(2)
            End If
            Dim i As Integer
            Dim useq As Integer
            Dim wksdata As String
            useq = KSPMakeUDPSeqNo()
            ' For example, sequence 1 gives "0001#####0000#####$$". It is sent before the real
            ' command.
            wksdata = useq.ToString("0000") & "#####" & nDummyCode.ToString("0000") & "#####$$"
            For i = 1 To KSDC_UDP_SNDCNT
                Call DoSendUDPCmd(wksdata, sSendIPAd)
            Next i

            useq = KSPMakeUDPSeqNo()
            ' For example, sequence 2 with argument "5" gives "0002#####0005#####$$".
            wksdata = useq.ToString("0000") & "#####" & sRETURN & "#####$$"

            For i = 1 To KSDC_UDP_SNDCNT
                Call DoSendUDPCmd(wksdata, sSendIPAd)
            Next i
            '
            KSPUDP_Close()
        Catch ex As Exception
            ' An error such as an unresolvable IP prints the message and exits with code 1.
            Console.Error.WriteLine(ex.Message)
            Environment.Exit(1)
        End Try
        End

    End Sub
    ''' <summary>
    ''' Turns the first argument into the command code. Text starting with a digit becomes a number
    ''' padded to four digits: "12abc" gives "0012", but "12345" stays five digits and makes the
    ''' message 21 characters long. Text longer than three characters that starts with a quote loses
    ''' its first and last characters, and other text is returned as is. Empty text gives "0001".
    ''' </summary>
    Private Function DoRetSndCMD(ByVal sPAR1 As String) As String
        If sPAR1.Length > 0 Then
            Dim nd As Integer
            ' This is an ordinal check of the first character against "0" to "9".
            If sPAR1.Substring(0, 1) >= "0" And sPAR1.Substring(0, 1) <= "9" Then
                nd = Convert.ToInt32(Val(sPAR1))
                Return nd.ToString("0000")
            End If
            If sPAR1.Length > 3 Then
                If sPAR1.Substring(0, 1) = ControlChars.Quote Then
                    Return sPAR1.Substring(1, sPAR1.Length - 2)
                End If
                Return sPAR1
            End If
            Return sPAR1
        End If
        Return C_DEFAULT_COMMAND
    End Function
    ''' <summary>
    ''' An empty IP chooses broadcast; any other value is passed on as the target host.
    ''' </summary>
    Private Sub DoSendUDPCmd(ByVal sCMD As String, ByVal sSendIP As String)
        ' UDP SEND'
        If sSendIP <> "" Then
            KSPUDP_Send(sCMD, sSendIP)
        Else
            KSPUDP_SendBroadcast(sCMD)
        End If
    End Sub
    ''' <summary>
    ''' Works the same way as KSPGetCommandLine, but fills G_Cmd and G_CmdCnt.
    ''' </summary>
    Private Function DoGetCommandLine() As Integer
        Dim i As Integer = -1
        Dim s As String
        Dim vArgs() As String
        vArgs = Environment.GetCommandLineArgs()
        For Each s In vArgs
            i = i + 1
            If i >= 0 And i < GC_MaxCmdCnt Then
                G_Cmd(i) = s
            End If
        Next s
        G_CmdCnt = i
        Return i
    End Function

    ''' <summary>
    ''' Returns one comma-separated field of lin starting at the 1-based position Loc, and moves Loc
    ''' past it so that repeated calls walk the line. For example, with ab,"c,d",e the calls give
    ''' "ab" (Loc 4), then "c,d" (Loc 10), then "e" (Loc 12), then "" once Loc passes the end.
    ''' </summary>
    Public Function KspGetField(ByRef Loc As Integer, ByVal lin As String) As String
        Dim lng As Integer
        lng = lin.Length
        ' Trailing characters below code 32, such as CR or LF, are left out of the effective
        ' length lng.
        While lng > 0
            If Asc(lin.Substring(lng - 1, 1)) >= 32 Then Exit While
            lng = lng - 1
        End While
        Dim fld As String = ""
        Dim ret As String
        ' Past the end, the result is "" and Loc is unchanged.
        If Loc > lng Then
            ret = fld
            GoTo Returns
        End If
        Dim pstr, i, j As Integer
        pstr = InStr(Loc, lin, ",")
        If pstr < 1 Then
            pstr = lng + 1
        End If
        ' Two adjacent commas give an empty field.
        If pstr = Loc Then
            Loc = Loc + 1
            ret = fld
            GoTo Returns
        End If
        i = InStr(Loc, lin, ControlChars.Quote)
        ' A quote just before the next comma gives an empty field and skips that comma.
        If pstr = i + 1 Then
            Loc = pstr + 1
            ret = ""
            GoTo Returns
        End If
        ' A quote before the next comma starts a quoted field, so commas inside the quotes are
        ' kept.
        If i >= Loc And i <= pstr Then
            '
            '  reflect " field
            i = i + 1
            If i < lng Then
                j = InStr(i, lin, ControlChars.Quote)
                If j = i Then
                    fld = ""
                End If
                If j > i Then
                    fld = Mid(lin, i, j - i)
                    Loc = j + 1
                    pstr = InStr(Loc, lin, ",")
                Else
                    pstr = InStr(i, lin, ",")
                    If pstr > 0 Then
                        fld = Mid(lin, i, pstr - i)
                        Loc = pstr + 1
                        ret = fld
                        GoTo Returns
                    End If
                    pstr = lng
                    fld = Mid(lin, i, pstr - i + 1)
                    Loc = pstr + 1
                    ret = fld
                    GoTo Returns
                End If
                ' After a closing quote, any text before the next comma is skipped.
                If pstr > 0 Then
                    Loc = pstr + 1
                Else
                    Loc = lng + 1
                End If
            End If
            ret = fld
            GoTo Returns
        End If
        ' A plain field runs up to the comma.
        If pstr > Loc Then
            fld = Mid(lin, Loc, pstr - Loc)
            Loc = pstr + 1
            ret = fld
            GoTo Returns
        End If
        ' A last unquoted field runs to lng, so trailing control characters are excluded.
        pstr = lng
        fld = Mid(lin, Loc, pstr - Loc + 1)
        Loc = pstr + 1
        ret = fld
Returns:
        Return ret
    End Function

    Public Function KSPDoGetIniString(ByVal iSec As String, _
                                      ByVal iKey As String, _
                                      ByVal iDef As String, _
                                      ByVal iniFullPath As String) As String
        ' VistaではなぜかIniが空文字で返ってくるので強制的にCからはんだ状態で使う'
        On Error GoTo L1
        ' Values longer than the 255 characters that fit in this buffer are cut short by the API.
        Dim sb As New StringBuilder(256)

        GetPrivateProfileString(iSec, iKey, "", sb, Convert.ToUInt32(sb.Capacity), iniFullPath)

        Dim sWork As String = sb.ToString()
        ' A missing key or one with an empty value is written back with iDef, so the file fills
        ' with defaults. If an error occurs, Resume L0 returns the unset result, which is Nothing.
        If sWork = "" Then
            WritePrivateProfileString(iSec, iKey, iDef, iniFullPath)
            sWork = iDef
        End If

        KSPDoGetIniString = Trim(sWork)

L0:
        On Error GoTo 0
        Exit Function
L1:
        Resume L0
    End Function

    ''' <summary>
    ''' Unlike KSPDoGetIniString, the default is passed to the API and the file is never written.
    ''' </summary>
    Public Function KSPDoGetIniString2(ByVal iSec As String, _
                                       ByVal iKey As String, _
                                       ByVal iDef As String, _
                                       ByVal iniFullPath As String) As String
        On Error GoTo L1
        Dim sb As New StringBuilder(256)

        GetPrivateProfileString(iSec, iKey, iDef, sb, Convert.ToUInt32(sb.Capacity), iniFullPath)

        KSPDoGetIniString2 = Trim(sb.ToString())

L0:
        On Error GoTo 0
        Exit Function
L1:
        Resume L0
    End Function

    Public Sub KSPDoSetIniString(ByVal iSec As String, _
                                 ByVal iKey As String, _
                                 ByVal iStr As String, _
                                 ByVal iniFullPath As String)
        ' Write errors are ignored, and the caller gets no status.
        On Error GoTo L1
        WritePrivateProfileString(iSec, iKey, iStr, iniFullPath)

L0:
        On Error GoTo 0
        Exit Sub
L1:
        Resume L0
    End Sub

    ''' <summary>
    ''' This handler has no body, so 18-character messages have no effect in this program.
    ''' </summary>
    Public Sub DoJobMenu_ByRemoteUDP(ByVal rcvMsg As String)
    End Sub


    ''' <summary>
    ''' This handler has no body either.
    ''' </summary>
    Public Sub DoJobMenu_ByRemoteUDP2(ByVal rcvMsg As String)
    End Sub

End Module
