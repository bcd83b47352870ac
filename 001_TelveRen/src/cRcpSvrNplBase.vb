Imports System.Text
Imports System.Security.Cryptography
Imports MideViaLib
Imports MideViaLib.frmTimerMgr

''' <summary>
''' Server side of the line-based RCP protocol, built on cRcpBase: it checks the connection header
''' and licence, runs login and challenge authentication, answers the built-in commands, and hands
''' every other command to derived classes through the protected events. Its state lives in
''' m_eConStat, which moves from IDLE to NOAUTH, AUTHPENDING, AUTHVALID, LOGOUT and CLOSED.
''' </summary>
Public Class cRcpSvrNplBase : Inherits cRcpBase : Implements ITimer

#Region "Declarations"
  Public Enum CONSTAT
    CONSTAT_IDLE
    CONSTAT_NOAUTH
    CONSTAT_AUTHPENDING
    CONSTAT_AUTHVALID
    CONSTAT_LOGOUT
    CONSTAT_CLOSED
  End Enum

  ''' <summary>
  ''' Key passed to cSEC when an "auth" value arrives hex-encoded.
  ''' </summary>
  Private m_sRcpKey As String = ""
  Private m_eConStat As CONSTAT = CONSTAT.CONSTAT_IDLE
  Private m_sRemoteLoginName As String = ""
  ''' <summary>
  ''' Challenge number sent as aid= on login; it stays the same until the next login, including
  ''' after a failed auth.
  ''' </summary>
  Private m_lRcpAuthId As Integer = 0

  ''' <summary>
  ''' Second of the most recent incoming data. A value of 0 turns off the timeout check in the
  ''' TMR_21900 tick.
  ''' </summary>
  Private m_i64LastActivity As Long = 0L

  ' sammelt TCP-Aus-Puffer im Worker-Thread und sendet ihn ausserhalb des Thread; TCP-Daten, die innerhalb des Threads raus gegangen sind und dort nicht gesendet werden konnten
  Private m_sbDelayedResponse As New StringBuilder


  ''' <summary>
  ''' Index of this object's own slot in the shared p_losStatus list; SetStatus only ever overwrites
  ''' this slot.
  ''' </summary>
  Private m_iMyStatusIdx As Integer


  Protected Delegate Sub evCheckLicenceEventHandler(ByRef bLicenceOk As Boolean)
  Protected Event evCheckLicence As evCheckLicenceEventHandler

  Protected Delegate Sub evCheckVersionEventHandler(ByRef sRemoteVersionInfo As String, ByRef losMyAdditionalVersionInfo As List(Of String))
  Protected Event evCheckVersion As evCheckVersionEventHandler

  Protected Delegate Sub evGetRcpTimeoutEventHandler(ByRef i64RcpTimeout As Long)
  Protected Event evGetRcpTimeout As evGetRcpTimeoutEventHandler

  ''' <summary>
  ''' A handler returns the expected password in sPwd. An empty password means login needs no
  ''' authentication.
  ''' </summary>
  Protected Delegate Sub evGetRcpPasswordEventHandler(ByRef sPwd As String, bPwdEncryption As Boolean)
  Protected Event evGetRcpPassword As evGetRcpPasswordEventHandler


  ''' <summary>
  ''' Handlers that take the command must set bProcessed to True; otherwise the client gets an
  ''' "unknown ... command" reply.
  ''' </summary>
  Protected Delegate Sub evRcpLineReceivedEventHandler(ByRef sLine As String, ByRef sCmd As String, ByRef sCmdId As String, ByRef bProcessed As Boolean)
  Protected Event evRcpLineReceived As evRcpLineReceivedEventHandler

  Protected Delegate Sub evRcpLogoutEventHandler()
  Protected Event evRcpLogout As evRcpLogoutEventHandler

  Protected Delegate Sub evRcpErrorEventHandler(ByRef sModule As String, ByRef sMsg As String)
  Protected Event evRcpError As evRcpErrorEventHandler

  Protected Delegate Sub evRcpDisconnectEventHandler()
  Protected Event evRcpDisconnect As evRcpDisconnectEventHandler

  ' to be raised in Timer events only
  Protected Delegate Sub evRcpTimerEventHandler(ByRef eTimerType As TIMER_TYPE, ByRef dblTimerValue As Double)
  Protected Event evRcpTimer As evRcpTimerEventHandler

  Private WithEvents m_oDefragLines As cDefragLines

#End Region ' Declarations

  Public Sub New(ByRef sLocalRcpEndpoint As String, ByRef sRcpName As String, ByRef sRcpKey As String)
    MyBase.New(sLocalRcpEndpoint, sRcpName, True)
    m_sRcpKey = sRcpKey
    ' The slot index is taken before Add, so it points at the "Idle" entry added next.
    m_iMyStatusIdx = p_losStatus.Count
    p_losStatus.Add("Idle")

    AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    AddHandler evTcpError, AddressOf EventhandlerTcpError
    AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
    AddHandler evDispose, AddressOf EventhandlerDispose

    m_oDefragLines = New cDefragLines

    ' Timer fuer TCP abholen und dorthin verteilen
    TimerMgr.Subscribe(Me, TIMER_TYPE.TMR_0100, True)
    ' Second subscription drives the inactivity timeout check.
    TimerMgr.Subscribe(Me, TIMER_TYPE.TMR_21900, True)
  End Sub


  Public Function RcpGetConStat() As CONSTAT
    RcpGetConStat = m_eConStat
  End Function


  ''' <summary>
  ''' Sends "rsp=" + sRsp, then the id and extra fields, then CRLF. With bDelayed the message only
  ''' goes into the buffer, and the TMR_0100 tick sends it. Returns False only when TCP is not
  ''' connected, even for delayed messages.
  ''' </summary>
  Public Function RcpRespond( _
                            ByVal sRsp As String, _
                   Optional ByVal sId As String = "", _
                   Optional ByVal bDelayed As Boolean = False) As Boolean
    ' A bare id gets its prefix: sId "7" becomes TAB+"id=7". Callers can append fields, so
    ' "7"+TAB+"time=..." becomes TAB+"id=7"+TAB+"time=...". When the id is empty, the appended
    ' fields start with a tab and are kept as they are.
    If Len(sId) AndAlso Left(sId, 1) <> vbTab Then sId = vbTab + "id=" + sId
    Dim sMsg As String

    If Not IsTcpConnected() Then
      LogMgr.LogMsg(Me, Me.GetType.ToString + ".RcpRespond: Could not send following response to '" + RemoteRcpEndpointDescription + " cause TCP/IP is not connected: " + sRsp + sId, 2)
      Return False
    End If

    sMsg = "rsp=" + sRsp + sId + vbCrLf

    If bDelayed Then
      ' Appended from worker threads while the 100 ms timer takes the buffer, so both lock it.
      SyncLock m_sbDelayedResponse
        m_sbDelayedResponse.Append(sMsg)
      End SyncLock
      Return True
    End If

    ' Immediate sends return TcpSend's result as it is.
    Return TcpSend(sMsg)
  End Function


  Protected Function GetRemoteLoginName() As String
    Return m_sRemoteLoginName
  End Function

  Protected Sub MsgNoLicence(ByRef sOptionName As String)
    MideVia_Msg(Me, MSGLEVEL.S_ERROR, f_ml.GetRow(128, "Lizenzprüfung") + " " + p_sRcpName, _
      f_ml.GetRow(129, "Von %0 erfolgt ein Aufschaltungswunsch für %1 über %2, der abgelehnt wurde, weil dafür keine Lizenz freigeschaltet ist.", RemoteRcpEndpointDescription, p_sRemoteRcpEndpoint, p_sRcpName), _
      f_ml.GetRow(130, "Bitte bestellen Sie eine Lizenz '%0' für Ihren PC", sOptionName), Nothing, "", _
      Me.GetType.ToString + "_NOLICENCEFOR_" + sOptionName, MSG_ACCEPTSTAT.OK_IMMER, True, False)
  End Sub


  Private ReadOnly Property SubscriberName As String Implements ITimer.SubscriberName
    Get
      Return Me.GetType.ToString
    End Get
  End Property

  ' this is executed inside the worker thread, it may not contact the GUI or do other extring actions
  Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
    ' Static locals of an instance method are kept per object, so header detection happens once
    ' for each object, not once for each call.
    Static bGotFirstCompleteLine As Boolean = False

    ' Every chunk refreshes the timestamp, even before the header is accepted, so partial data
    ' also keeps the connection alive.
    m_i64LastActivity = DAT_GetCurrentSecond()

    If bGotFirstCompleteLine Then
      ' After dispose the line splitter is gone, and late data is dropped.
      If m_oDefragLines Is Nothing Then
        Return
      Else
        m_oDefragLines.Analyse(sData)
      End If
    Else
      ' ankommende Daten so lang in sUnprocessedData aufsammeln und auf
      ' den Header pruefen, bis das Ende des Headers erreicht ist
      Static sUnprocessedData As String = ""
      sUnprocessedData += sData
      ' Chunks are concatenated until the header check succeeds, so a header split across several
      ' TCP reads is still recognised.
      bGotFirstCompleteLine = MideVia_IsThisForMe(sUnprocessedData, p_sRemoteRcpEndpoint, p_sLocalRcpEndpoint, p_sRcpName)
      If bGotFirstCompleteLine Then
        ' Empfangsdaten richtig und intakt angekommen
        bThisIsForMe = True
        p_sRemoteHostName = HostTab.GetNameFromIpAddress(Tcp.RemoteIP)

        ' Starts as True, so with no licence handler attached the connection is accepted.
        Dim bLicenceOk As Boolean = True
        RaiseEvent evCheckLicence(bLicenceOk) ' licensecheck
        If Not bLicenceOk Then
          ' Rejection reply: "connect failed", "no licence" and the protocol name, separated by
          ' tabs.
          TcpSend("connect failed" + vbTab + "no licence" + vbTab + p_sRcpName + vbCrLf)
          TcpDisconnect()
        Else
          ' send acknowledgement for tcp-connect
          If TcpSend("connect OK" + vbCrLf) = True Then
            ' NOAUTH is set only after the acknowledgement went out. From here every command
            ' except alive, echo, time, version, login, auth and disconnect is refused until
            ' authentication succeeds.
            SetStatus(CONSTAT.CONSTAT_NOAUTH)
            ' now, that we have sent the acknowledgement verification, process the supressed data
            EventhandlerTcpIncomingData(sUnprocessedData, False)
            sUnprocessedData = ""
          Else
            ErrorHandler("", "could not send protocol acknowledgement to " + RemoteRcpEndpointDescription)
          End If
        End If
      End If
    End If
  End Sub


  Private Sub EventhandlerTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean)
    ' Claims the error for this class before handing it to ErrorHandler, which also closes the
    ' connection.
    bProcessed = True
    ErrorHandler(sModule, sMsg)
  End Sub


  Private Sub EventhandlerTcpClosed()
    ' No TcpDisconnect is requested here, because this runs when the TCP link reports it is
    ' closed.
    CloseConnection("EventhandlerTcpClosed", False)
  End Sub


  Private Sub EventhandlerDispose()
    ' Timers are dropped first so that no tick runs against the state being torn down.
    TimerMgr.Unsubscribe(Me, TIMER_TYPE.TMR_ALL)

    SetStatus(CONSTAT.CONSTAT_IDLE)

    m_i64LastActivity = 0L

    cObjectMgr.DisposeObj(m_oDefragLines)
  End Sub


  ''' <summary>
  ''' Called once for each complete line. The line is split at tabs and cmd and id are read, both
  ''' empty when missing. bProcessed stays True for built-in commands; only the authorised Case Else
  ''' path can leave it False.
  ''' </summary>
  Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
    Dim loParams As New cStringList(sLine, vbTab)
    Dim sCmd As String = loParams.GetValue("cmd", "")
    Dim sCmdId As String = loParams.GetValue("id", "")
    Dim bProcessed As Boolean = True

    Try
      Select Case sCmd
      Case "alive"
        Call RcpRespond("alive OK", sCmdId)
      Case "test alive"
        Call RcpRespond("test alive OK", sCmdId)

      Case "echo on"
        Tcp.Echo = True
        Call RcpRespond("echo on OK", sCmdId)

      Case "echo off"
        Tcp.Echo = False
        Call RcpRespond("echo off OK", sCmdId)

      Case "get time"
        Call RcpRespond("get time OK", sCmdId + vbTab + "time=" + DAT_GetCurrentTimeInCanonicFormat())

      Case "get version"
        Dim losMyAdditionalVersionInfo As New List(Of String)
        Dim sbMyAdditionalVersionInfo As New StringBuilder()
        ' The raw line goes to the handler, which can read the client's own version fields. Each
        ' extra entry is added as a tab-terminated field.
        RaiseEvent evCheckVersion(sLine, losMyAdditionalVersionInfo)

        For Each sMyAdditionalVersionInfo As String In losMyAdditionalVersionInfo
          sbMyAdditionalVersionInfo.Append(sMyAdditionalVersionInfo)
          sbMyAdditionalVersionInfo.Append(ControlChars.Tab)
        Next

        Call RcpRespond("get version OK", sCmdId _
          + vbTab + "product=" + MideVia_AppFamily + "_" + MideVia_AppComponent _
          + vbTab + "version=" + My.Application.Info.Version.ToString _
          + vbTab + "protocol=" + p_sRcpName _
          + vbTab + "localipa=" + Tcp.LocalIP _
          + vbTab + "elapsedoperatingtime=" + DAT_GetElapsedOperatingTime() _
          + vbTab + sbMyAdditionalVersionInfo.ToString)

      Case "login"
        m_sRemoteLoginName = loParams.GetValue("name", "")
        Dim sExpectedAuth As String = ""
        Dim bPwdEncryption As Boolean = False
        RaiseEvent evGetRcpPassword(sExpectedAuth, bPwdEncryption)
        If Len(sExpectedAuth) Then
          ' Four random bytes are read as an unsigned 32-bit value and reduced modulo 100000001.
          ' The challenge therefore lies in 0..100000000, which always fits in Integer.
          Dim abRandom(3) As Byte
          Using oRng As RandomNumberGenerator = RandomNumberGenerator.Create()
            oRng.GetBytes(abRandom)
          End Using
          m_lRcpAuthId = CInt(BitConverter.ToUInt32(abRandom, 0) Mod 100000001UI)
          SetStatus(CONSTAT.CONSTAT_AUTHPENDING)
          Call RcpRespond("please authenticate", sCmdId + vbTab + "aid=" + CStr(m_lRcpAuthId), False)
        Else
          ' With no password configured, login succeeds at once, whatever name was sent.
          SetStatus(CONSTAT.CONSTAT_AUTHVALID)
          Call RcpRespond("login OK", sCmdId, False)
        End If

      Case "auth"
        ' Auth is accepted only as the answer to a pending login challenge.
        If m_eConStat = CONSTAT.CONSTAT_AUTHPENDING Then
          Dim sReceivedAuthentication As String = ""
          Dim bAuthValid As Boolean = False
          Dim sExpectedAuth As String = ""
          Dim bPwdEncryption As Boolean = False
          RaiseEvent evGetRcpPassword(sExpectedAuth, bPwdEncryption)
          If Not bPwdEncryption Then
            ' check plain mode
            sReceivedAuthentication = loParams.GetValue("auth", "")
            ' Plain mode expects the password followed by the challenge in decimal: password "abc"
            ' with aid 4711 needs auth=abc4711.
            If sReceivedAuthentication = sExpectedAuth & CStr(m_lRcpAuthId) Then
              bAuthValid = True
            End If
          End If
          ' check hex/encoded mode
          If Not bAuthValid Then
            sReceivedAuthentication = MideVia_Hex2String(loParams.GetValue("auth", ""))
            Dim loCrypt As New cSEC(m_sRcpKey)
            If loCrypt.Decode(sReceivedAuthentication, False) Then
              If sReceivedAuthentication = sExpectedAuth & CStr(m_lRcpAuthId) Then
                bAuthValid = True
              End If
            End If
          End If
          If bAuthValid Then
            SetStatus(CONSTAT.CONSTAT_AUTHVALID)
            Call RcpRespond("login OK", sCmdId, False)
          Else
            ' A failed auth returns to NOAUTH, so the client must send login again before a new
            ' auth is considered.
            SetStatus(CONSTAT.CONSTAT_NOAUTH)
            MideVia_Msg(Me, MSGLEVEL.S_ERROR, f_ml.GetRow(123, "Authentifizierungsprüfung für %0", p_sRcpName), f_ml.GetRow(124, "Login von '%0' wurde abgelehnt, weil sich die Gegenstelle mit dem falschen Passwort angemeldet hat.", RemoteRcpEndpointDescription), f_ml.GetRow(125, "Bitte prüfen Sie die Einstellungen für das RCP-Passwort bei allen beteiligten %APPFAMILY%-Komnponenten"), Nothing, "", p_sRcpName + " invalid pwd from " + RemoteRcpEndpointDescription, MSG_ACCEPTSTAT.OK_IMMER, True, False)
            Call RcpRespond("auth failed", sCmdId + vbTab + "cmt=invalid authentication", False)
          End If
        Else
          SetStatus(CONSTAT.CONSTAT_NOAUTH)
          MideVia_Msg(Me, MSGLEVEL.S_ERROR, f_ml.GetRow(123, "Authentifizierungsprüfung für %0", p_sRcpName), f_ml.GetRow(126, "Login von '%0' wurde abgelehnt, weil die Gegenstelle die Authentifizierungsdaten ohne vorangehendes Login gesendet hat.", RemoteRcpEndpointDescription), "?", Nothing, "", "", MSG_ACCEPTSTAT.OK_IMMER, True, True)
          Call RcpRespond("auth failed", sCmdId + vbTab + "cmt=wrong status for authentication")
        End If

      Case "logout"
        If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
          ' Handlers run while the state is still AUTHVALID; afterwards the login name is cleared.
          RaiseEvent evRcpLogout()
          SetStatus(CONSTAT.CONSTAT_LOGOUT)
          m_sRemoteLoginName = ""
          Call RcpRespond("logout OK", sCmdId, False)
        Else
          Call RcpRespond("logout failed", sCmdId + vbTab + "cmt=not authorised")
        End If

        ' disconnect, close out the tcp-connection
      Case "disconnect"
        ' Closes and also drops the TCP link, with no response sent.
        Call CloseConnection("cmd=disconnect received", True)

        ' all other commands
      Case Else
        If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
          bProcessed = False
          RaiseEvent evRcpLineReceived(sLine, sCmd, sCmdId, bProcessed)
        Else
          ' Before authentication, every unknown or application command gets "<cmd> failed" rather
          ' than the unknown-command reply.
          Call RcpRespond(sCmd + " failed", sCmdId + vbTab + "cmt=not authorised")
        End If
      End Select

      If Not bProcessed Then
        LogMgr.LogMsg(Me, Me.LocalRcpEndpointDescription + " has received an unknown command from " + RemoteRcpEndpointDescription + " via " + p_sRcpName + ": " + MideVia_Escaping(sLine), 2)
        ' The offending line is echoed back escaped in rpt=, so tabs inside it do not split the
        ' reply's fields.
        Call RcpRespond("unknown " + p_sRcpName + " command", sCmdId + vbTab + "rpt=" + MideVia_Escaping(sLine))
      End If

    Catch ex As Exception
      Dim sConnectionIndex As String = ""
      If Not Tcp Is Nothing Then sConnectionIndex = "Connection index: " + CStr(Tcp.index) + vbCr
      ' Exceptions from any command, including those in derived handlers, are reported with
      ' connection context instead of reaching the TCP worker.
      MideVia_Msg(Me, MSGLEVEL.HIGH, Me.GetType.ToString + ".cRcpSvrNplBase", ex.ToString, "?", Nothing, "Remote endpoint: " + RemoteRcpEndpointDescription + vbCr + "Login name: " + m_sRemoteLoginName + vbCr + sConnectionIndex + "Connection status: " + m_eConStat.ToString + vbCr + "Received RCP line: " + MideVia_Escaping(sLine), "", MSG_ACCEPTSTAT.OK_IMMER, True, True)
    End Try

    ' Runs after the Try block, so the parameter list is disposed whether or not a command threw.
    cObjectMgr.DisposeObj(loParams)
  End Sub


  ''' <summary>
  ''' Keeps the enum and its status slot text in step. Any value outside the enum is shown as an
  ''' error string.
  ''' </summary>
  Private Sub SetStatus(eConStat As CONSTAT)
    m_eConStat = eConStat
    Select Case m_eConStat
    Case CONSTAT.CONSTAT_IDLE
      p_losStatus(m_iMyStatusIdx) = "Idle"
    Case CONSTAT.CONSTAT_LOGOUT
      p_losStatus(m_iMyStatusIdx) = "Logout"
    Case CONSTAT.CONSTAT_NOAUTH
      p_losStatus(m_iMyStatusIdx) = "Waiting for Login"
    Case CONSTAT.CONSTAT_AUTHPENDING
      p_losStatus(m_iMyStatusIdx) = "Authentication pending"
    Case CONSTAT.CONSTAT_AUTHVALID
      p_losStatus(m_iMyStatusIdx) = "Authentication is valid"
    Case CONSTAT.CONSTAT_CLOSED
      p_losStatus(m_iMyStatusIdx) = "Connection closed"
    Case Else
      p_losStatus(m_iMyStatusIdx) = "Error: Invalid Status " + m_eConStat.ToString
    End Select
  End Sub


  Private Sub ErrorHandler(sModule As String, sMsg As String)
    ' Errors while logged out or while the base is already disconnecting are ignored, so an
    ' expected teardown does not report errors or close the connection twice.
    If m_eConStat = CONSTAT.CONSTAT_LOGOUT Or p_bDisconnecting Then Return

    Dim sModulePrefix As String = sModule
    If Len(sModulePrefix) > 0 Then sModulePrefix += ": "
    sMsg += ", " + f_ml.GetRow(127, "Gegenstelle") + ": " + RemoteRcpEndpointDescription

    LogMgr.LogMsg(Me, Me.GetType.ToString + " with protocol " + p_sLocalRcpEndpoint + " receives TcpError: Status=" + GetStatus(-1) + ", Msg=" + sModulePrefix + sMsg, 3)

    RaiseEvent evRcpError(sModule, sMsg)

    ' Every reported TCP error ends the connection, including the TCP link.
    CloseConnection("ErrorHandler", True)
  End Sub


  Private Sub CloseConnection(ByRef sReason As String, Optional bDisconnect As Boolean = False)
    ' The reason is logged before the guards, so calls that are ignored still leave a trace.
    LogMgr.LogMsg(Me, "cRcpSvrNplBase.CloseConnection: Reason=" + sReason, 10)

    If m_eConStat = CONSTAT.CONSTAT_CLOSED Then Return

    ' Re-entry guard: a nested call made while this one runs, for example from an evRcpDisconnect
    ' handler, returns at once.
    Static bClosingConnection As Boolean = False
    If bClosingConnection Then Return
    bClosingConnection = True

    RaiseEvent evRcpDisconnect()
    If bDisconnect Then Call TcpDisconnect()
    SetStatus(CONSTAT.CONSTAT_CLOSED)
    p_sRemoteRcpEndpoint = ""
    ' Clearing the activity stamp stops the timeout tick from firing again on a closed connection.
    m_i64LastActivity = 0L

    bClosingConnection = False
  End Sub


  Private Sub ITimer_TimerHandler(ByRef eTimerType As TIMER_TYPE, ByRef dblTimerValue As Double) Implements ITimer.TimerHandler
    Select Case eTimerType

    Case TIMER_TYPE.TMR_0100 ' TimerTCP timer
      ' Two-stage buffer. First, text collected on an earlier tick is sent when TCP is connected;
      ' otherwise it is kept. Then new delayed responses are moved in under the lock. A delayed
      ' response therefore goes out one tick later at the earliest.
      Static sb As New StringBuilder
      If sb.Length Then
        If IsTcpConnected() Then
          TcpSend(sb.ToString)
          sb.Clear()
        End If
      End If

      SyncLock m_sbDelayedResponse
        If m_sbDelayedResponse.Length Then
          sb.Append(m_sbDelayedResponse.ToString)
          m_sbDelayedResponse.Clear()
        End If
      End SyncLock

    Case TIMER_TYPE.TMR_21900 ' check for timeout
      Dim i64RcpTimeout As Long = 0L
      RaiseEvent evGetRcpTimeout(i64RcpTimeout)
      ' do nothing if RcpTimeout = 0
      If i64RcpTimeout > 0 AndAlso m_i64LastActivity Then
        If DAT_GetCurrentSecond() > m_i64LastActivity + i64RcpTimeout Then
          MideVia_Msg(Me, MSGLEVEL.S_ERROR, p_sLocalRcpEndpoint, f_ml.GetRow(121, "Seit mehr als %0 Sekunden wurden von '%1' keine Daten mehr empfangen. Die Verbindung wird deshalb getrennt.", CStr(i64RcpTimeout), RemoteRcpEndpointDescription), f_ml.GetRow(122, "Bitte prüfen Sie die Netzwerkverbindungen"), Nothing, "", p_sRcpName + "_Timeout", MSG_ACCEPTSTAT.OK_IMMER, True, False)
          CloseConnection("Timeout: No incoming data for " + CStr(i64RcpTimeout) + " seconds", True)
        End If
      End If

    End Select

    ' Derived classes get every tick after this class has done its own work for it.
    RaiseEvent evRcpTimer(eTimerType, dblTimerValue)
  End Sub
End Class ' cRcpSvrNplBase
