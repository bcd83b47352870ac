''' <summary>
''' TCP-RCP-Server for Echo protocol
''' </summary>
''' <remarks></remarks>
Public Class cRcpSvrMirror
    Inherits cRcpBase

    Private Const cnstLocalEndpoint As String = "Mirror"
    Private Const cnstRcpName As String = "Mirror"

    Private m_iMyStatusIdx As Integer

    ''' <summary>
    ''' Running total of echoed characters, counted with Len, shown in the status text.
    ''' </summary>
    Private m_i64Bytes As Long

    Public Sub New()
        MyBase.New(cnstLocalEndpoint, cnstRcpName, True)
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("Idle")

        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evTcpError, AddressOf EventhandlerTcpError
    End Sub

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)

        ' Before the handshake is recognised, incoming data accumulates in sbAll; bPlain stays
        ' True afterwards.
        Static bPlain As Boolean = False
        Static sbAll As String = ""

        If bPlain Then
            AnalyseData(sData)
            GoTo hell
        End If

        sbAll &= sData

        ' Uses the local endpoint name for both local arguments; while this returns False, the
        ' text keeps accumulating.
        bPlain = MideViaLib.MideVia_IsThisForMe(sbAll, p_sRemoteRcpEndpoint, p_sLocalRcpEndpoint, p_sLocalRcpEndpoint)

        If bPlain = False Then
            '  need more data
            GoTo hell
        End If

        bThisIsForMe = True

        ' After the confirmation, logging is switched off and the buffered text is replayed
        ' through the bPlain branch, so the handshake text itself is echoed back too.
        If TcpSend("connect OK" & vbCrLf) Then
            p_losStatus(m_iMyStatusIdx) = "OK"
            TcpDisableLogging()
            EventhandlerTcpIncomingData(sbAll, False)
            sbAll = ""
        Else
            ' On a failed send, the buffer is kept and the problem is reported through
            ' ErrorHandler.
            ErrorHandler("", f_ml.GetRow(98, "Konnte keine Protokolbestätigung schicken"))
        End If

hell:

    End Sub

    Private Sub EventhandlerTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean)

        ' Sets bProcessed and routes the error into the same status update and message as protocol
        ' errors.
        bProcessed = True

        ErrorHandler(sModule, sMsg)

    End Sub

    Private Sub AnalyseData(ByVal sData As String)

        If Len(sData) = 0 Then Exit Sub

        If TcpSend(sData) Then
            ' The counter grows only when the send succeeded.
            m_i64Bytes += Len(sData)
            p_losStatus(m_iMyStatusIdx) = "OK - " & m_i64Bytes & " bytes mirrored!"
        Else
            p_losStatus(m_iMyStatusIdx) = "Error - could not send data via TCP!"
        End If

    End Sub

    Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)

        If Len(sModule) <> 0 Then sModule &= ": "
        p_losStatus(m_iMyStatusIdx) = "Error: " & sModule & sMsg

        ' The status entry shows the message without the remote endpoint; only the user message
        ' gets it appended.
        sMsg &= f_ml.GetRow(97, ", Gegenstelle: ") & RemoteRcpEndpointDescription

        MideViaLib.MideVia_Msg(Me, MideViaLib.MSGLEVEL.S_ERROR, f_ml.GetRow(99, "Protokoll-Modul") & " " & p_sLocalRcpEndpoint, sModule & sMsg,
                           "", Nothing, "", "", MideViaLib.MSG_ACCEPTSTAT.ask, True, True)

    End Sub

End Class
