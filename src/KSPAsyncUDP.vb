' Sends and receives short text datagrams over UDP as UTF-8, using one lazily created sending
' client and one receiving client bound to the configured port on all interfaces. Receiving is a
' self-rearming asynchronous loop: each callback decodes one datagram, picks a handler by its
' exact length, drops a repeat of the last sequence number seen for that length, drops the
' process's own last sent text, and then starts the next receive. The synchronous send helpers
' record the last text sent so that the receiver can recognise its own echo. KSPMakeUDPSeqNo
' supplies the numbers that senders put in the first four characters, and KSPUDP_Close closes both
' clients.
Imports System.Net
Imports System.Net.Sockets
Imports System
Imports System.Text
Module KSPAsyncUDP

    Public Const KSDC_UDP_SNDCNT As Integer = 5 'ＵＤＰのキューを使わない時に、同じＵＤＰを複数回送信する回数
    ''' <summary>
    ''' A decoded datagram of exactly this many characters goes to DoJobMenu_ByRemoteUDP.
    ''' </summary>
    Public Const KSPC_UDP_MSGLEN1 As Integer = 18
    ''' <summary>
    ''' A datagram of exactly this many characters goes to DoJobMenu_ByRemoteUDP2;
    ''' "0001#####0005#####$$" as built in Main has 4+5+4+7 = 20 characters.
    ''' </summary>
    Public Const KSPC_UDP_MSGLEN2 As Integer = 20

    Public GC_UDPSENDINI As String = "UDP.INI"
    ''' <summary>
    ''' The counter starts at 0, so the first number issued is 1.
    ''' </summary>
    Dim Loc_UDPSeqNo As Integer = 0      'ユニークUDPシーケンス'
    ''' <summary>
    ''' Last accepted sequence number for 18-character messages; -1 cannot match any accepted
    ''' number, because only numbers above 0 pass.
    ''' </summary>
    Dim Loc_UDPSeqNoFormer As Integer = -1
    Dim Loc_UDPSeqNoFormer2 As Integer = -1
    Public KSD_UDPSendIP As String = "127.0.0.1"
    Public KSD_UDPBroadcastSendIP As String = "255.255.255.255"
    Public KSD_UDPSendPort As Integer = 50002
    Public KSD_UDPRecvPort As Integer = 50002

    Dim udpClient As UdpClient = Nothing
    Dim udpClientRecv As UdpClient = Nothing
    ''' <summary>
    ''' Set only by KSPUDP_Send and KSPUDP_SendBroadcast, not by KSPUDP_SendAsync, so only echoes of
    ''' synchronous sends are filtered.
    ''' </summary>
    Dim Loc_UDPSent As String = ""
    Private KSD_UDP_DummyCmd As String = "#####0000#####$$"

    Public Sub KSPUDP_RecvAsync()
        ' Only one receiver is ever started, and later calls do nothing.
        If udpClientRecv IsNot Nothing Then Return
        Dim localEP As New IPEndPoint(IPAddress.Any, KSD_UDPRecvPort)
        udpClientRecv = New UdpClient(localEP)
        ' The client itself is the async state, so the callback ends and re-arms the receive on
        ' the same object.
        udpClientRecv.BeginReceive(AddressOf KSPUDP_RecvCallback, udpClientRecv)
    End Sub

    Private Sub KSPUDP_RecvCallback(ByVal ar As IAsyncResult)
        Dim udp As UdpClient = CType(ar.AsyncState, UdpClient)
        '
        Dim remoteEP As IPEndPoint = Nothing
        Dim receiveBytes As Byte()
        Try
            ' Returning here does not re-arm, so a socket error, or disposal by KSPUDP_Close, ends
            ' the receive loop for good.
            receiveBytes = udp.EndReceive(ar, remoteEP)
        Catch e As Sockets.SocketException
            Return
        Catch ex As ObjectDisposedException
            Return
        End Try
        '
        Dim receivedText As String = Encoding.UTF8.GetString(receiveBytes)
        '
        Dim rseq As Integer
        ' 完全長の電文のＵＤＰシーケンスがＯＫなら画面を更新する'
        Try
            If receivedText.Length = KSPC_UDP_MSGLEN1 Then
                ' Val reads the leading number of the first four characters, e.g. "0042..." gives
                ' 42; a non-numeric prefix gives 0, which the check below rejects.
                rseq = Convert.ToInt32(Val(receivedText.Substring(0, 4)))
                If rseq > 0 Then
                    ' Only a repeat of the last number is dropped, which removes the copies sent
                    ' KSDC_UDP_SNDCNT times in a row; a number seen earlier but not last is
                    ' accepted again.
                    If Loc_UDPSeqNoFormer <> rseq Then
                        Loc_UDPSeqNoFormer = rseq
                        If receivedText <> Loc_UDPSent Then
                            DoJobMenu_ByRemoteUDP(receivedText)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' A separate Try and a separate tracker mean a failure or sequence value in one message
        ' length never affects the other.
        Try
            If receivedText.Length = KSPC_UDP_MSGLEN2 Then
                rseq = Convert.ToInt32(Val(receivedText.Substring(0, 4)))
                If rseq > 0 Then
                    If Loc_UDPSeqNoFormer2 <> rseq Then
                        Loc_UDPSeqNoFormer2 = rseq
                        If receivedText <> Loc_UDPSent Then
                            DoJobMenu_ByRemoteUDP2(receivedText)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        '
        udp.BeginReceive(AddressOf KSPUDP_RecvCallback, udp)
    End Sub

    Public Sub KSPUDP_SendAsync(ByVal sSendData As String)
        Dim sendBytes As Byte() = Encoding.UTF8.GetBytes(sSendData)
        If udpClient Is Nothing Then udpClient = New UdpClient()
        ' Completion is handled in KSPUDP_SendCallback, and any send error is discarded there.
        udpClient.BeginSend(sendBytes, sendBytes.Length, _
            KSD_UDPSendIP, KSD_UDPSendPort, AddressOf KSPUDP_SendCallback, udpClient)
    End Sub

    Private Sub KSPUDP_SendCallback(ByVal ar As IAsyncResult)
        Dim udp As UdpClient = CType(ar.AsyncState, UdpClient)
        Try
            udp.EndSend(ar)
        Catch e As Sockets.SocketException
            Return
        Catch ex As ObjectDisposedException
            Return
        End Try
    End Sub
    Public Sub KSPUDP_SendBroadcast(ByVal sSendData As String)
        Loc_UDPSent = sSendData
        ' The same client is shared by the synchronous and asynchronous sends.
        If udpClient Is Nothing Then udpClient = New UdpClient()
        Dim sendBytes As Byte() = Encoding.UTF8.GetBytes(sSendData)
        udpClient.Send(sendBytes, sendBytes.Length, KSD_UDPBroadcastSendIP, KSD_UDPSendPort)
    End Sub

    Public Sub KSPUDP_Send(ByVal sSendData As String, ByVal sSendIP As String)
        Loc_UDPSent = sSendData
        If udpClient Is Nothing Then udpClient = New UdpClient()
        Dim sendBytes As Byte() = Encoding.UTF8.GetBytes(sSendData)
        udpClient.Send(sendBytes, sendBytes.Length, sSendIP, KSD_UDPSendPort)
    End Sub

    ''' <summary>
    ''' Closing the receiver makes the pending callback hit ObjectDisposedException, which stops the
    ''' receive loop; close errors are ignored.
    ''' </summary>
    Public Sub KSPUDP_Close()
        Try
            If udpClient IsNot Nothing Then
                udpClient.Close()
            End If
            If udpClientRecv IsNot Nothing Then
                udpClientRecv.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function KSPMakeUDPSeqNo() As Integer
        Loc_UDPSeqNo = Loc_UDPSeqNo + 1
        ' The number wraps from 9999 back to 1, so it always fits "0000" formatting and is never
        ' 0, which receivers reject.
        If Loc_UDPSeqNo > 9999 Then
            Loc_UDPSeqNo = 1
        End If
        Return Loc_UDPSeqNo
    End Function

End Module
