''' <summary>
''' Loads and saves the menu action settings and the UDP broadcast address and port in SYSTEM.INI in
''' the SYSTEM section under G_MyPath, so G_MyPath must be set first. Loading pushes the broadcast
''' address and port into the UDP module, so it must run before any UDP client is created.
''' </summary>
Module ModMENUCOMMON
    Private Const C_INISYSTEM = "SYSTEM.INI"
    ' MENU ACTION'
    Public G_EXEACTION As Integer = 0
    Public G_ENDACTION As Integer = 0
    Public G_REMACTION As Integer = 1

    ' MENU: BROADCAST IP PORT'
    Public G_UDP_BROADCASTIP As String
    Public G_UDP_BROADCASTPORT As Integer

    Public Sub DoInitDefault_MENUACTION()
        Dim inifmn As String = G_MyPath & "\" & C_INISYSTEM
        ' INIT DEFAULT'
        Dim isec As String = "SYSTEM"

        ' 実行後の動作'
        G_EXEACTION = Convert.ToInt32(Val(KSPDoGetIniString2(isec, "EXEACTION", G_EXEACTION.ToString(), inifmn)))
        ' KSPDoGetIniString2 returns the file value or the current field as a default without
        ' writing the file; Val turns non-numeric text into 0.
        G_ENDACTION = Convert.ToInt32(Val(KSPDoGetIniString2(isec, "ENDACTION", G_ENDACTION.ToString(), inifmn)))
        ' 実行中のリモートからの動作'
        G_REMACTION = Convert.ToInt32(Val(KSPDoGetIniString2(isec, "REMACTION", G_REMACTION.ToString(), inifmn)))

        G_UDP_BROADCASTIP = KSD_UDPBroadcastSendIP
        G_UDP_BROADCASTPORT = KSD_UDPSendPort
        ' These two keys use KSPDoGetIniString, which writes the default back when the key is
        ' missing or empty, so the first run adds them to the file.
        G_UDP_BROADCASTIP = KSPDoGetIniString(isec, "BROADCASIPAD", G_UDP_BROADCASTIP, inifmn)
        G_UDP_BROADCASTPORT = Convert.ToInt32(Val(KSPDoGetIniString(isec, "BROADCASEPORT", G_UDP_BROADCASTPORT.ToString(), inifmn)))

        KSD_UDPBroadcastSendIP = G_UDP_BROADCASTIP
        KSD_UDPSendPort = G_UDP_BROADCASTPORT
        ' The same port is used for both sending and receiving.
        KSD_UDPRecvPort = G_UDP_BROADCASTPORT
    End Sub

    ''' <summary>
    ''' Writes all five keys back from the current fields, including the broadcast values as loaded
    ''' rather than as last used by the UDP module.
    ''' </summary>
    Public Sub DoIniSave_MENUACTION()
        Dim inifmn As String = G_MyPath & "\" & C_INISYSTEM
        Dim isec As String = "SYSTEM"
        KSPDoSetIniString(isec, "EXEACTION", G_EXEACTION.ToString(), inifmn)
        KSPDoSetIniString(isec, "ENDACTION", G_ENDACTION.ToString(), inifmn)
        KSPDoSetIniString(isec, "REMACTION", G_REMACTION.ToString(), inifmn)
        KSPDoSetIniString(isec, "BROADCASIPAD", G_UDP_BROADCASTIP, inifmn)
        KSPDoSetIniString(isec, "BROADCASEPORT", G_UDP_BROADCASTPORT.ToString(), inifmn)
    End Sub


End Module
