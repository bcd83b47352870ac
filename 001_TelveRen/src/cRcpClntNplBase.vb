' Implements the client side of a line-based protocol over TCP, taking a connection from TCP
' connect through a version exchange, login and authentication, and then keeping it alive.
' RcpConnect opens TCP, and the base class events drive the rest. Incoming data is reassembled
' into lines by m_oDefragLines, and each line is handled in m_oDefragLines_evLineComplete, which
' sends the next command and moves m_eConStat forward. Every sent command can arm the shared
' deadline m_i64SecTimeout, which the 10-second timer checks before closing the connection.
' Subclasses take part through the protected events, mainly evRcpLineReceived once authenticated.
Imports MideViaLib
Imports MideViaLib.MideViaLib

Public Class cRcpClntNplBase
  Inherits cRcpBase
  Implements ITimer

  'Grundlegende Verbindungsdaten 
  '-----------------------------
  Private m_sRcpKey As String = ""
  Private m_sRcpPwd As String = ""

  'Connection state.
  '----------------
  Enum CONSTAT
    ''' <summary>
    ''' The values are in handshake order: IDLE, then CONNECT_TCP, CONNECT_RCP, CHECKVER, LOGIN,
    ''' AUTH and AUTHVALID. LOGOUT and CLOSED are only reached through RcpLogout and
    ''' CloseConnection.
    ''' </summary>
    CONSTAT_IDLE = 0 'Zero state on client
    CONSTAT_CONNECT_TCP 'Going Idle to Connection status change (Login State) State: TCP-Connection requested
    CONSTAT_CONNECT_RCP 'Going Connect to Check status change (Check State) State: Requesting connection on RCP level
    CONSTAT_CHECKVER 'Going Check to Login status change (LoginState) State: RCP-Connection established, requested remote party version
    CONSTAT_LOGIN 'Going Login to Auth state status change (LoginState) State: Remote version received, requesting login
    CONSTAT_AUTH   'Going Auth to AuthVal state status change (LoginState) State: Login OK, requested authentication
    CONSTAT_AUTHVALID  'State: Authentication OK, ready for normal communication
    CONSTAT_LOGOUT
    CONSTAT_CLOSED
  End Enum
  ''' <summary>
  ''' Write this only through SetStatus, apart from RcpLogout, so that the text in p_losStatus stays
  ''' in step.
  ''' </summary>
  Private m_eConStat As CONSTAT = CONSTAT.CONSTAT_IDLE

  'Logininfos. 
  Private m_sMyLoginName As String = ""
  Private m_sMinRemoteVersion As String = ""
  ''' <summary>
  ''' Each entry is appended, followed by a tab, to the end of the "get version" command. Nothing is
  ''' appended when this is Nothing.
  ''' </summary>
  Private m_losAdditionalVersionInfo As List(Of String)

  ''' <summary>
  ''' Used only to name the pending command in timeout messages and log text.
  ''' </summary>
  Private m_sLastSentCmd As String = ""

  'Timeout-Überwachung
  Private m_iMyStatusIdx As Int32
  ''' <summary>
  ''' Absolute deadline in seconds, as counted by DAT_GetCurrentSecond. 0 means no deadline is
  ''' armed.
  ''' </summary>
  Private m_i64SecTimeout As Int64 = 0

  ''' <summary>
  ''' Splits the TCP stream into complete lines and raises evLineComplete once for each line.
  ''' </summary>
  Private WithEvents m_oDefragLines As New cDefragLines

  Public Sub New(ByRef sLocalRcpEndpoint As String, ByRef sRcpName As String, ByRef sMyLoginName As String, ByRef sRcpKey As String, ByRef sMinRemoteVersion As String)
    MyBase.New(sLocalRcpEndpoint, sRcpName, True)

    m_sMyLoginName = sMyLoginName
    m_sRcpKey = sRcpKey
    m_sMinRemoteVersion = sMinRemoteVersion

    'Add the status.
    m_iMyStatusIdx = p_losStatus.Count
    p_losStatus.Add("Idle")

    'Add handlers for the base class event.
    AddHandler evTcpConnected, AddressOf EventhandlerTcpConnected
    AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    AddHandler evTcpError, AddressOf EventhandlerTcpError
    AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
    AddHandler evDispose, AddressOf EventhandlerDispose

    'Timeoutüberwachung
    TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_ALIVE, True)
    ' ALIVE drives the keep-alive command, and PERIODIC_10 drives the deadline check in
    ' ITimer_TimerHandler.
    TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_PERIODIC_10, True)
  End Sub

  ''' <summary>
  ''' Stellt eine Verbindung zum Server her und startet automatisch den Anmeldeprozess.
  ''' </summary>
  Public Function RcpConnect( _
                             ByRef sIpAddress As String, _
                             ByRef sRemoteHostName As String, _
                             ByRef sTcpPort As String, _
                             ByRef sRcpPwd As String, _
                             ByRef losMyAdditionalVersionInfo As List(Of String), _
                             Optional ByVal i64TimeoutSeconds As Int64 = 30) As Boolean
    ' A disposed object has already unsubscribed from the timers and released m_oDefragLines, so
    ' it refuses to connect.
    If p_bDisposed Then Return False

    m_sRcpPwd = sRcpPwd
    p_sRemoteHostName = sRemoteHostName
    LogMgr.LogMsg(Me, "cRcpClntNplBase.RcpConnect from " & p_sRcpName & "@" & p_sLocalHostName & " to " & p_sRcpName & "@" & sRemoteHostName & "(" & sIpAddress & ":" & sTcpPort & ")")

    ' Only the TCP level is started here. The protocol handshake begins when the base class raises
    ' evTcpConnected.
    If Not TcpConnect(sIpAddress, sTcpPort, System.Text.Encoding.Default, True) Then
      Return False
    End If

    SetStatus(CONSTAT.CONSTAT_CONNECT_TCP)

    ' Unlike RcpSendCmd, a timeout of 0 here still arms a deadline, equal to the current second,
    ' so the next periodic check after that second closes the connection.
    m_i64SecTimeout = DAT_GetCurrentSecond() + i64TimeoutSeconds
    m_losAdditionalVersionInfo = losMyAdditionalVersionInfo

    Return True
  End Function 'RcpConnect

  Public Function RcpGetConStat() As CONSTAT
    Return m_eConStat
  End Function

  ''' <summary>
  ''' Sendet das komplette Kommando zum Server.
  ''' </summary>
  Public Function RcpSendCmd(ByRef sCmd As String, _
                             Optional ByVal sId As String = "", _
                             Optional ByVal i64TimeoutSeconds As Int64 = 30) As Boolean
    ' A non-empty id without a leading tab is turned into a field, so "42" becomes vbTab &
    ' "id=42". A value that already starts with a tab is sent unchanged.
    If Len(sId) Then
      If Left(sId, 1) <> vbTab Then sId = vbTab & "id=" & sId
    End If

    If Not IsTcpConnected() Then
      LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpSendCmd: Could not send following command to '" & RemoteRcpEndpointDescription & " cause TCP[" & TcpIndex & "] is not connected: " & sCmd & sId, LOGLEVEL_UNEXPECTED)

      Return False
    End If

    ' Example: sCmd "alive" with no id goes on the wire as "cmd=alive" followed by CR LF.
    Dim sOut As String = "cmd=" & sCmd & sId & vbCrLf
    If Not TcpSend(sOut) Then
      LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpSendCmd: Could not send following command to '" & RemoteRcpEndpointDescription & " cause TcpSend failed: " & sCmd & sId, LOGLEVEL_UNEXPECTED)

      Return False
    End If

    m_sLastSentCmd = sCmd

    ' Each successful send replaces any earlier deadline. For example, sending at second 1000 with
    ' 30 arms 1030, and the check at 1031 closes the connection. A timeout of 0 or less disarms
    ' it.
    If i64TimeoutSeconds > 0 Then
      m_i64SecTimeout = DAT_GetCurrentSecond() + i64TimeoutSeconds
    Else
      m_i64SecTimeout = 0
    End If


    Return True
  End Function


  ''' <summary>
  ''' Indications are sent only once authenticated, and they neither touch the deadline nor change
  ''' m_sLastSentCmd. Example: sTyp "x" with defaults gives "cmd=evt", tab, "idx=0", tab, "typ=x",
  ''' tab, "txt=" and CR LF.
  ''' </summary>
  Public Function RcpSendEvent(ByVal sTyp As String, Optional ByVal lIdx As Int32 = 0, Optional ByVal sTxt As String = "") As Boolean
    Dim sOut As String = "cmd=evt" & vbTab & "idx=" & lIdx & vbTab & "typ=" & sTyp & vbTab & "txt=" & sTxt & vbCrLf

    If Not IsTcpConnected() Then
      LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpSendCmd: Could not send following indication to '" & RemoteRcpEndpointDescription & " cause TCP/IP is not connected: " & sOut, LOGLEVEL_UNEXPECTED)
      Return False
    End If

    If m_eConStat <> CONSTAT.CONSTAT_AUTHVALID Then
      LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpSendCmd: Could not send following indication to '" & RemoteRcpEndpointDescription & " cause RCP is not authenticated: " & sOut, LOGLEVEL_UNEXPECTED)
      Return False
    End If

    If Not TcpSend(sOut) Then
      LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpSendCmd: Could not send following indication to '" & RemoteRcpEndpointDescription & " cause TcpSend failed: " & sOut, LOGLEVEL_UNEXPECTED)

      Return False
    End If

    Return True
  End Function


  ''' <summary>
  ''' Disarms the deadline without sending anything, for callers that expect no reply.
  ''' </summary>
  Public Sub RcpResetTimeout()
    m_i64SecTimeout = 0
  End Sub


  ''' <summary>
  ''' When authenticated, sends logout with a 5-second deadline and waits for "logout OK". In any
  ''' other state it closes and disconnects at once. The state is set directly, so the status text
  ''' is not updated to the logout entry.
  ''' </summary>
  Public Sub RcpLogout()
    If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
      'Wait for answer "logout OK", close the connection when this was received.
      RcpSendCmd("logout", , 5)
      'State transition.
      m_eConStat = CONSTAT.CONSTAT_LOGOUT
    Else
      'We are not online yet, disconnect immediately.
      CloseConnection("RcpLogout", True)
    End If
  End Sub


  ''' <summary>
  ''' evGetRcpTimeout and evGetRcpPassword are declared but never raised in this class.
  ''' </summary>
  Protected Event evGetRcpTimeout(ByRef i64RcpTimeout As Int64)
  Protected Event evGetRcpPassword(ByRef sPwd As String, ByVal bPwdEncryption As Boolean)

  Protected Event evRcpRemoteVersion(ByRef sVersion As String, ByRef sLine As String)
  Protected Event evRcpLoginOk()
  Protected Event evRcpLineReceived(ByRef sLine As String, ByRef sRsp As String, ByRef sCmdId As String, ByRef bProcessed As Boolean)
  Protected Event evRcpAliveOk()
  Protected Event evRcpLogoutOK()
  Protected Event evRcpError(ByRef sModule As String, ByRef sMsg As String)
  Protected Event evRcpDisconnect()
  Protected Event evRcpTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double)

  ''' <summary>
  ''' Logs a response that arrived in a state that did not ask for it. The connection stays open.
  ''' </summary>
  Protected Sub UnrequestedResponse(ByRef sLine As String)
    LogMgr.LogMsg(Me, RemoteRcpEndpointDescription & " has sent '" & MideVia_Escaping(sLine) & "', but " & LocalRcpEndpointDescription & " was not expecting this.", LOGLEVEL_UNEXPECTED)
  End Sub

#Region "ITimer interface"
  Private ReadOnly Property ITimer_SubscriberName() As String Implements ITimer.SubscriberName
    Get
      Return Me.GetType().ToString
    End Get
  End Property
  ''' <summary>
  ''' Raises evRcpTimer after this class's own handling, for every timer type.
  ''' </summary>
  Private Sub ITimer_TimerHandler(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double) Implements ITimer.TimerHandler


    Select Case eTimerType
      Case frmTimerMgr.TIMER_TYPE.TIMER_ALIVE
        ' The keep-alive goes out only when authenticated, with a 30-second deadline that the
        ' "alive OK" reply disarms.
        If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
          RcpSendCmd("alive", , 30)
        End If
      Case frmTimerMgr.TIMER_TYPE.TIMER_PERIODIC_10
        If m_i64SecTimeout <> 0 AndAlso DAT_GetCurrentSecond() > m_i64SecTimeout Then
          ' A timeout during logout closes the connection without the user message, since no
          ' answer to logout is needed any more.
          Select Case m_eConStat
            Case CONSTAT.CONSTAT_LOGOUT
            Case Else
              MideVia_Msg(Me, MSGLEVEL.S_ERROR, p_sLocalRcpEndpoint, f_ml.GetRow(142, "Timeout bei Verbindung zu '%0' im Zustand %1 nach Absenden des Kommandos %2", New String() {RemoteRcpEndpointDescription, m_eConStat.ToString, m_sLastSentCmd}), f_ml.GetRow(122, "Bitte prüfen Sie die Netzwerkverbindungen"), Nothing, "", p_sRcpName & "_Timeout", MSG_ACCEPTSTAT.OK_IMMER, True, False)
          End Select
          CloseConnection("Timeout in state " & m_eConStat.ToString & " after sending " & m_sLastSentCmd, True)
        End If
    End Select

    RaiseEvent evRcpTimer(eTimerType, dblTimerValue)
  End Sub
#End Region


#Region "Event-Handling von der Basisklasse"
  Private Sub EventhandlerTcpConnected()


    ' This first line is raw text without the "cmd=" prefix, so it is sent through TcpSend rather
    ' than RcpSendCmd.
    m_sLastSentCmd = "connect " & p_sLocalRcpEndpoint & " to " & p_sRcpName

    ' Arms a fixed 30-second deadline for the "connect OK" reply, independent of the value passed
    ' to RcpConnect.
    m_i64SecTimeout = DAT_GetCurrentSecond() + 30


    If TcpSend(m_sLastSentCmd & vbCrLf) Then
      '** Set Login State from Idle to Connect
      SetStatus(CONSTAT.CONSTAT_CONNECT_RCP)
    Else
      ' ErrorHandler closes and disconnects, so a failed first send ends the attempt.
      ErrorHandler("", f_ml.GetRow(141, "Absenden der Protokoll-Anmeldung ist fehlgeschlagen."))
    End If
  End Sub

  Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
    m_oDefragLines.Analyse(sData)
  End Sub


  ''' <summary>
  ''' Marks the error as handled before routing it to ErrorHandler, which raises evRcpError and
  ''' closes.
  ''' </summary>
  Private Sub EventhandlerTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean)
    bProcessed = True

    ErrorHandler(sModule, sMsg)
  End Sub
  Private Sub EventhandlerTcpClosed()
    ' The socket is already gone, so CloseConnection is told not to disconnect again.
    CloseConnection("EventhandlerTcpClosed", False)
  End Sub


  Private Sub EventhandlerDispose()
    TimerMgr.Unsubscribe(Me)

    'Event to class that the connection is closed now:
    '-------------------------------------------------
    SetStatus(CONSTAT.CONSTAT_IDLE)

    m_i64SecTimeout = 0

    DisposeObj(m_oDefragLines)
  End Sub
#End Region

  ''' <summary>
  ''' Empfang der Antwort auf Connect-Kommando (Auth nach einem aktiven Connect-Kommando).
  ''' </summary>
  ''' <param name="sLine"></param>
  Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
    Dim sRsp As String
    Dim sCmdId As String
    Dim bProcessed As Boolean = True

    ' "connect OK" is matched as the whole raw line, and only in CONNECT_RCP. Every other line is
    ' parsed as tab-separated fields.
    If m_eConStat = cRcpClntNplBase.CONSTAT.CONSTAT_CONNECT_RCP AndAlso sLine = "connect OK" Then
      Dim sbVersionInfo As New Text.StringBuilder
      If Not m_losAdditionalVersionInfo Is Nothing Then
        For Each sInfo As String In m_losAdditionalVersionInfo
          sbVersionInfo.Append(sInfo)
          sbVersionInfo.Append(vbTab)
        Next
      End If

      ' The reply, "get version OK", is accepted only in CHECKVER, so the state is set straight
      ' after sending.
      RcpSendCmd("get version" & vbTab & _
                 "product=" & MideVia_AppFamily & "_" & MideVia_AppComponent & vbTab & _
                 "version=" & My.Application.Info.Version.ToString & vbTab & _
                 "protocol=" & p_sRcpName & vbTab & _
                 "elapsedoperatingtime=" & DAT_GetElapsedOperatingTime() & vbTab & _
                 sbVersionInfo.ToString, , 30)
      SetStatus(cRcpClntNplBase.CONSTAT.CONSTAT_CHECKVER)
      Exit Sub
    End If

    ' Raised for every line after the connect reply, not only for "alive OK".
    RaiseEvent evRcpAliveOk()

    Dim oSL As New cStringList(sLine, vbTab)
    ' Both fields read as empty when absent, so a line without rsp falls through to Case Else.
    sRsp = oSL.GetValue("rsp", "")

    sCmdId = oSL.GetValue("id", "")

    Try

      Select Case sRsp
        Case "alive OK"
          'Unsere Lebendanfrage wurde zufriedenstellend beantwortet. RCP muss weiter laufen.
          m_i64SecTimeout = 0
        Case "get version OK"
          'This should be the first line after connecting with the remote RCP server.
          If m_eConStat = CONSTAT.CONSTAT_CHECKVER Then
            Dim sRemoteSWVersion As String = oSL.GetValue("version", "")
            ' An older remote version produces a message but does not stop the handshake. Login
            ' proceeds anyway.
            If Not MideVia_CheckVersion(sRemoteSWVersion, m_sMinRemoteVersion) Then
              MideVia_Msg(Me, MSGLEVEL.S_ERROR, f_ml.GetRow(146, "Versionskontrolle Protokoll") & " " & p_sRcpName, f_ml.GetRow(144, "Der Arbeitsplatz '%0' läuft noch mit der veralteten Softwareversion %1.\rDie Funktionssicherheit ist dadurch eventuell beeinträchtigt.", New String() {p_sRemoteHostName, sRemoteSWVersion}), f_ml.GetRow(145, "Bitte bringen Sie alle Arbeitsplätze auf den neuesten Softwarestand"), Nothing, "", Me.GetType.ToString & "_outdatetremoteswversion", MSG_ACCEPTSTAT.OK_IMMER, True, False)
            End If
            RaiseEvent evRcpRemoteVersion(sRemoteSWVersion, sLine)

            'Login.
            RcpSendCmd("login" & vbTab & "name=" & m_sMyLoginName, , 30)
            SetStatus(CONSTAT.CONSTAT_LOGIN)
          Else
            UnrequestedResponse(sLine)
          End If
        Case "please authenticate"
          If m_eConStat = CONSTAT.CONSTAT_LOGIN Then
            'Authentifizieren.
            Dim sAuth As String = m_sRcpPwd & oSL.GetValue("aid", "")
            Dim oSec As New cSEC(m_sRcpKey)
            oSec.Encode(sAuth)
            sAuth = MideVia_String2Hex(sAuth)
            RcpSendCmd("auth" & vbTab & "auth=" & sAuth, , 30)
            SetStatus(CONSTAT.CONSTAT_AUTH)
          Else
            UnrequestedResponse(sLine)
          End If
        Case "auth failed"
          'ErrorHandler wird den Login dann abbrechen, es soll able Logins verhindern, wenn keine RCP-Authentifizierung erfolgt ist.
          ErrorHandler("", f_ml.GetRow(143, "Authentifizierung bei Gegenstelle %0 ist fehlgeschlagen. Bitte RCP-Passwort prüfen!", New String() {RemoteRcpEndpointDescription}))
        Case "login OK"
          ' LOGIN is accepted as well as AUTH, so a login completes even when the server sends
          ' "login OK" without asking for authentication.
          If m_eConStat = CONSTAT.CONSTAT_AUTH OrElse m_eConStat = CONSTAT.CONSTAT_LOGIN Then
            SetStatus(CONSTAT.CONSTAT_AUTHVALID)
            RaiseEvent evRcpLoginOk()
          Else
            UnrequestedResponse(sLine)
          End If
        Case "logout OK"
          If m_eConStat = CONSTAT.CONSTAT_LOGOUT Then
            RaiseEvent evRcpLogoutOK()
            ' evRcpLogoutOK is raised before closing, while the connection is still open.
            CloseConnection("logout OK", True)
          Else
            UnrequestedResponse(sLine)
          End If
        Case Else
          ' Unknown responses go to the subclass only when authenticated. A subscriber must set
          ' bProcessed to True, or the line is logged as unknown.
          If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
            bProcessed = False
            RaiseEvent evRcpLineReceived(sLine, sRsp, sCmdId, bProcessed)
          Else
            LogMgr.LogMsg(Me, RemoteRcpEndpointDescription & " has sent '" & MideVia_Escaping(sLine) & "', but " & LocalRcpEndpointDescription & " was not logged in.", LOGLEVEL_UNEXPECTED)
          End If
      End Select

      ' bProcessed starts as True and only Case Else clears it, so this log covers only lines that
      ' no evRcpLineReceived subscriber claimed.
      If Not bProcessed Then
        LogMgr.LogMsg(Me, LocalRcpEndpointDescription & " has received an unknown response from " & RemoteRcpEndpointDescription & " via " & p_sRcpName & ": " & MideVia_Escaping(sLine), LOGLEVEL_UNEXPECTED)
      End If
    Catch ex As Exception
      Dim sConInd As String = ""
      If Not Tcp Is Nothing Then sConInd = "Connection index: " & Tcp.index & vbCr
      MideVia_Msg(Me, MSGLEVEL.HIGH, Me.GetType().ToString & ".cRcpSvrNplBase", ex.ToString, "?", Nothing, "Remote endpoint: " & RemoteRcpEndpointDescription & vbCr & _
       "Login name: " & m_sMyLoginName & vbCr & _
       sConInd & _
       "Connection status: " & m_eConStat.ToString & vbCr & _
       "Received RCP line: " & MideVia_Escaping(sLine), , MSG_ACCEPTSTAT.OK_IMMER, True, True)
    End Try

    DisposeObj(oSL)
  End Sub

  ''' <summary>
  ''' Each state maps to one text in this instance's slot of p_losStatus. Case Else is reached only
  ''' by a value outside the enum, such as one cast from an integer.
  ''' </summary>
  Private Sub SetStatus(ByVal eConStat As CONSTAT)
    m_eConStat = eConStat
    Select Case m_eConStat
      Case CONSTAT.CONSTAT_IDLE
        p_losStatus(m_iMyStatusIdx) = "Idle"
      Case CONSTAT.CONSTAT_CONNECT_TCP
        p_losStatus(m_iMyStatusIdx) = "Connecting on TCP level..."
      Case CONSTAT.CONSTAT_CONNECT_RCP
        p_losStatus(m_iMyStatusIdx) = "Connecting on RCP level..."
      Case CONSTAT.CONSTAT_CHECKVER
        p_losStatus(m_iMyStatusIdx) = "Waiting for version info..."
      Case CONSTAT.CONSTAT_LOGIN
        p_losStatus(m_iMyStatusIdx) = "Login requested..."
      Case CONSTAT.CONSTAT_AUTH
        p_losStatus(m_iMyStatusIdx) = "Authentication sent..."
      Case CONSTAT.CONSTAT_AUTHVALID
        p_losStatus(m_iMyStatusIdx) = "Authentication is valid"
      Case CONSTAT.CONSTAT_LOGOUT
        p_losStatus(m_iMyStatusIdx) = "Logout sent..."
      Case CONSTAT.CONSTAT_CLOSED
        p_losStatus(m_iMyStatusIdx) = "Connection was closed"
      Case Else
        p_losStatus(m_iMyStatusIdx) = "Error: Invalid Status " & m_eConStat.ToString
    End Select
  End Sub

  Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)
    ' Errors that arrive during logout or while the base class is disconnecting are dropped, so a
    ' closing connection does not raise evRcpError or close a second time.
    If m_eConStat = CONSTAT.CONSTAT_LOGOUT Or p_bDisconnecting Then
      Exit Sub
    End If

    Dim sModulePrefix As String = sModule
    If Len(sModulePrefix) > 0 Then sModulePrefix &= ": "

    ' Appends the remote endpoint to the message, so both the log entry and evRcpError carry it.
    sMsg = sMsg & ", " & f_ml.GetRow(127, "Gegenstelle") & ": " & RemoteRcpEndpointDescription

    LogMgr.LogMsg(Me, Me.GetType.ToString & " with protocol " & p_sLocalRcpEndpoint & " receives TcpError: Status=" & _
    GetStatus() & ", Msg=" & sModulePrefix & sMsg)
    RaiseEvent evRcpError(sModule, sMsg)

    CloseConnection("ErrorHandler", True)
  End Sub

  ''' <summary>
  ''' Logout im Objekt darstellen. 
  ''' </summary>
  Private Sub CloseConnection(ByRef sReason As String, Optional ByVal bDisconnect As Boolean = False)
    '26.3.2008 Das kam bei einem Commtesttool mit mehreren Verbindungen mehrmals vor:
    '  System.NullReferenceException bei Prozedur cRcpClntQolvBase.EventhandlerTcpClosed()
    '  in TelveRen.exe
    'Dieser Fehler kam jedesmal beim Beenden des Programms! (Als Debugger Clientprogramme gemeinsam
    'mit TelveRen und FieldLogicServer beendet wurden.)
    '2009-07-10 Verschärfte Fehlerbehandlung, weil dieser Fehler immer wieder auftrat.

    LogMgr.LogMsg(Me, "cRcpClntNplBase.CloseConnection: Reason=" & sReason)

    'Not possible except if debugger is running: We should however try it.
    If m_eConStat = CONSTAT.CONSTAT_CLOSED Then
      ' Repeated closes after the first are no-ops, so the timeout, error and TCP-closed paths can
      ' all call this freely.
      Exit Sub
    End If

    ' A Static local in an instance method belongs to this instance. Any nested call made while a
    ' close is running, for example from an evRcpDisconnect handler, returns at once.
    Static s_bActive As Boolean = False
    If s_bActive Then Exit Sub
    s_bActive = True

    ' Subscribers are told before the socket is disconnected and before the state becomes CLOSED.
    RaiseEvent evRcpDisconnect()

    If bDisconnect Then TcpDisconnect()

    SetStatus(cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED)

    p_sRemoteRcpEndpoint = ""

    'Timeout-Überwachung ausschalten.
    m_i64SecTimeout = 0

    ' Cleared only on the normal path, so an exception above would leave later calls returning at
    ' the guard.
    s_bActive = False
  End Sub

End Class
