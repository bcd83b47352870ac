Option Explicit On

Imports MideViaLib

Public Class cRcpClntSmtp
    Inherits cRcpBase
    Implements ITimer

  '-------------------------------------------------------------------------------
  ' Klasse: cRcpClntSmtp
  '-------------------------------------------------------------------------------

#Region "Constants"
  Const cnstLocalRcpEndpoint As String = "SMTP Client"
  Const cnstRcpName As String = "SMTP"
  Const cnstRcpPort As Short = 25
  Const cnstRcpTimeout As Short = 60 '60s
#End Region

#Region "Type Declarations"
    ''' <summary>
    ''' Session states in protocol order; SetStatus turns each name into display text by dropping
    ''' the SMTPSTAT_ prefix and underscores.
    ''' </summary>
    Enum SMTP_STATUS
        SMTPSTAT_Idle = 0
        SMTPSTAT_Disconnected
        SMTPSTAT_Waiting_for_SMTP_server
        SMTPSTAT_Wait_for_Hello
        SMTPSTAT_Start_authentication
        SMTPSTAT_Wait_for_Password_request
        SMTPSTAT_Wait_for_Login_OK
        SMTPSTAT_Wait_for_function_list
        SMTPSTAT_Specify_Sender
        SMTPSTAT_Specify_Receiver
        SMTPSTAT_Prepare_Data
        SMTPSTAT_Send_Data
        SMTPSTAT_Connection_to_SMTP_server_is_OK
        SMTPSTAT_Email_was_sent_successful
        SMTPSTAT_Error
    End Enum 'SMTP_STATUS

    ''' <summary>
    ''' What the current session is for; any value other than Idle makes IsBusy true and rejects new
    ''' CheckServer or SendEmail calls.
    ''' </summary>
    Enum SMTP_MODE
        SMTPMODE_Idle = 0
        SMTPMODE_CheckServer
        SMTPMODE_SendEmail
    End Enum
#End Region

#Region "Private Declarations"
  Private m_eStatus As SMTP_STATUS
  Private m_eMode As SMTP_MODE
  ''' <summary>
  ''' Deadline in seconds from DAT_GetCurrentSecond for the next server reply; 0 means no deadline
  ''' is armed, and TimerHandler ignores it.
  ''' </summary>
  Private m_i64SecTimeout As Int64
  ''' <summary>
  ''' Last line sent successfully, used only to name the command in a timeout message.
  ''' </summary>
  Private m_sLastCmd As String
  Private m_sEmailFrom As String
  Private m_sEmailTo As String
  Private m_sSmtpServer As String
  Private m_sSmtpUsr As String
  Private m_sSmtpPwd As String
  Private m_sEmailSubject As String
  Private m_sEmailContent As String
    ''' <summary>
    ''' Maximum body line length passed to MideVia_LineLengthLimiter; 0 or less leaves the body
    ''' unchanged.
    ''' </summary>
    Private m_iMaxLineLength As Int32
    ''' <summary>
    ''' True for CheckServer; SmtpConnect then skips the sender, receiver, subject and content
    ''' checks.
    ''' </summary>
    Private m_bTestServer As Boolean
    ''' <summary>
    ''' Index of this instance's entry in the inherited p_losStatus list, which SetStatus overwrites
    ''' on each change.
    ''' </summary>
    Private m_iMyStatusIdx As Integer
    ''' <summary>
    ''' Collects TCP fragments and raises evLineComplete once per complete server line; WithEvents
    ''' wires that handler.
    ''' </summary>
    WithEvents m_oDefragLines As cDefragLines
#End Region

#Region "Public Interfaces"
    Public Sub New()
        MyBase.New(cnstLocalRcpEndpoint, cnstRcpName)
        ' Count is read before Add, so the index points at the entry added next; with 2 entries
        ' present the index is 2.
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("Idle")

        ' The base class raises these TCP events; the handlers feed replies into the state machine
        ' and turn failures into the Error state.
        AddHandler evTcpConnected, AddressOf EventhandlerTcpConnected
        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evTcpError, AddressOf EventhandlerTcpError
        AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
        AddHandler evDispose, AddressOf EventhandlerDispose

        m_oDefragLines = New cDefragLines
        ' The TTY_SMTP timer drives TimerHandler, which enforces the reply deadline;
        ' EventhandlerDispose unsubscribes it.
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TTY_SMTP, True)
    End Sub

    Public Event evLineSent(sLine As String)
    Public Event evLineReceived(sLine As String)
    Public Event evStatusChanged(ByVal estat As SMTP_STATUS, ByVal emode As SMTP_MODE, ByRef sStatus As String)

    Public Function CheckServer(ByVal sSmtpServer As String, ByVal sSmtpUsr As String, ByVal sSmtpPwd As String) As Boolean
        If IsBusy() Then
            LogMgr.LogMsg(Me, "RcpClntSmtp: Couldn't check mail server because SMTP connection is busy", 2)
            Return False
        End If

        m_eMode = SMTP_MODE.SMTPMODE_CheckServer
        m_sEmailFrom = ""
        m_sEmailTo = ""
        m_sSmtpServer = sSmtpServer
        m_sSmtpUsr = sSmtpUsr
        m_sSmtpPwd = sSmtpPwd
        m_sEmailSubject = ""
        m_sEmailContent = ""
        ' An empty m_sEmailTo also makes the 250 and 235 handlers send QUIT instead of MAIL FROM,
        ' so the session only greets and, with a user, logs in.
        m_bTestServer = True
        SmtpConnect()
        Return True
    End Function

    Public Function SendEmail( _
        ByVal sEmailFrom As String, _
        ByVal sEmailTo As String, _
        ByVal sSmtpServer As String, _
        ByVal sSmtpUsr As String, _
        ByVal sSmtpPwd As String, _
        ByVal sEmailSubject As String, _
        ByVal sEmailContent As String, _
        Optional ByVal iMaxLineLength As Int32 = 0 _
      ) As Boolean

        ' Checked before IsBusy, so a missing receiver is rejected even while a session runs.
        If Len(sEmailTo) = 0 Then
            LogMgr.LogMsg(Me, "RcpClntSmtp: Couldn't send email because address of email receiver was not specified", 2)
            Return False
        End If

        If IsBusy() Then
            LogMgr.LogMsg(Me, "RcpClntSmtp: Couldn't send email because SMTP connection is busy", 2)
            Return False
        End If

        m_eMode = SMTP_MODE.SMTPMODE_SendEmail
        m_sEmailFrom = sEmailFrom
        m_sEmailTo = sEmailTo
        m_sSmtpServer = sSmtpServer
        m_sSmtpUsr = sSmtpUsr
        m_sSmtpPwd = sSmtpPwd
        m_sEmailSubject = sEmailSubject
        m_sEmailContent = sEmailContent
        m_iMaxLineLength = iMaxLineLength
        m_bTestServer = False
        SmtpConnect()
        ' True only means the request was accepted; validation and protocol failures arrive later
        ' through evStatusChanged as SMTPSTAT_Error.
        Return True
    End Function

    ''' <summary>
    ''' The mode returns to Idle only in SetStatus, when a session reaches OK, sent or Error.
    ''' </summary>
    Public Function IsBusy() As Boolean
        Return m_eMode <> SMTP_MODE.SMTPMODE_Idle
    End Function

#Region "ITimer Impl."
  Private ReadOnly Property SubscriberName() As String _
  Implements ITimer.SubscriberName
    Get
      Return Me.GetType().ToString
    End Get
  End Property

  Private Sub TimerHandler(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double) _
  Implements ITimer.TimerHandler
    ' Fires once per expiry because the deadline is cleared before ErrorHandler sets the Error
    ' state.
    If m_i64SecTimeout <> 0 AndAlso DAT_GetCurrentSecond() > m_i64SecTimeout Then
      m_i64SecTimeout = 0

      ' Names the last sent command when there is one, otherwise the state in which the reply was
      ' awaited.
      If Len(m_sLastCmd) > 0 Then
        ErrorHandler("", f_ml.GetRow(86, "Timeout nach senden von") & " '" & m_sLastCmd & "'")
      Else
        ErrorHandler("", f_ml.GetRow(87, "Timeout im Zustand") & " " & m_eStatus.ToString())
      End If
    End If
  End Sub
#End Region

#End Region

#Region "Eventhandler"
  Private Sub EventhandlerTcpConnected()
    TcpDisableLogging()
  End Sub

  Private Sub EventhandlerTcpIncomingData( _
    ByRef sData As String, _
    ByRef bThisIsForMe As Boolean _
  )
      ' Fragments may split or join server lines; each complete line comes back through
      ' m_oDefragLines_evLineComplete.
      m_oDefragLines.Analyse(sData)
  End Sub

  Private Sub EventhandlerTcpError( _
    ByRef sModule As String, _
    ByRef sMsg As String, _
    ByRef bProcessed As Boolean _
  )
    bProcessed = True 'we assume, the error was already processed here.
    ErrorHandler(sModule, sMsg)
  End Sub

  ''' <summary>
  ''' Disconnected is not a final state, so this does not reset the mode or the deadline.
  ''' </summary>
  Private Sub EventhandlerTcpClosed()
    SetStatus(SMTP_STATUS.SMTPSTAT_Disconnected, "")
  End Sub

  ''' <summary>
  ''' Releases the timer subscription and the line collector when the base class disposes.
  ''' </summary>
  Private Sub EventhandlerDispose()
    MideViaLib.TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TTY_SMTP)
    DisposeObj(m_oDefragLines)
  End Sub

  ''' <summary>
  ''' Drives the SMTP dialogue: each server reply, read with the current state, decides the next
  ''' state and command.
  ''' </summary>
  Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete

        Dim iCmd As Int32
        Dim sEmailContent As String

        RaiseEvent evLineReceived(sLine)

        ' The reply code is the first three characters, so "250-AUTH LOGIN" and "250 OK" both give
        ' 250.
        iCmd = MideVia_String2Int32(Left(sLine, 3))

        Select Case iCmd
            Case 220 'Service ready
                'Now we are ready to send our data.

                If Len(m_sSmtpUsr) Then
                    'Start with authentication
                    SetStatus(SMTP_STATUS.SMTPSTAT_Wait_for_function_list, "")
                    ' A user name switches to EHLO, whose 250 lines list the server's extensions,
                    ' including AUTH.
                    SendCmd("EHLO " & m_sSmtpServer) 'Extended SMTP
                Else
                    'Start with out authenticaation
                    SetStatus(SMTP_STATUS.SMTPSTAT_Wait_for_Hello, "")
                    SendCmd("HELO " & m_sSmtpServer) 'simple SMTP
                End If

            Case 221 'closing transmission channel
                ' A 221 counts as a normal end only after the OK or sent state; in any other state
                ' the session ends in Error.
                If m_eStatus = SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK Or _
                   m_eStatus = SMTP_STATUS.SMTPSTAT_Email_was_sent_successful Then
                    'Everything is fine
                    m_i64SecTimeout = 0
                Else
                    SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Goodbye before session was completed")
                End If

            ' The 250 reply is matched against the state to tell which command it confirms: HELO,
            ' MAIL FROM, RCPT TO or the data block.
            Case 250 'Request action completed
                If m_eStatus = SMTP_STATUS.SMTPSTAT_Wait_for_Hello Then
                    'Welcome complete

                    If Len(m_sEmailTo) > 0 Then
                        SetStatus(SMTP_STATUS.SMTPSTAT_Specify_Sender, "")
                        SendCmd("MAIL FROM: <" & m_sEmailFrom & ">")
                    Else
                        SetStatus(SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK, "")
                        SendCmd("QUIT")
                    End If

                ElseIf m_eStatus = SMTP_STATUS.SMTPSTAT_Specify_Sender Then
                    SetStatus(SMTP_STATUS.SMTPSTAT_Specify_Receiver, "")
                    SendCmd("RCPT TO: <" & m_sEmailTo & ">")

                ElseIf m_eStatus = SMTP_STATUS.SMTPSTAT_Specify_Receiver Then
                    SetStatus(SMTP_STATUS.SMTPSTAT_Prepare_Data, "")
                    SendCmd("DATA")

                ElseIf m_eStatus = SMTP_STATUS.SMTPSTAT_Send_Data Then
                    'Mail was sent
                    SetStatus(SMTP_STATUS.SMTPSTAT_Email_was_sent_successful, "")
                    SendCmd("QUIT")

                ElseIf InStr(sLine, "AUTH") Then
                    'Extended hello: List of functions supported by this SMTP server
                    If InStr(sLine, "LOGIN") Then
                        ' Reached for an EHLO line containing both AUTH and LOGIN; if no line has
                        ' them, nothing is sent and TimerHandler ends the session at the deadline.
                        If m_eStatus = SMTP_STATUS.SMTPSTAT_Wait_for_function_list Then
                            SetStatus(SMTP_STATUS.SMTPSTAT_Start_authentication, "")
                            SendCmd("AUTH LOGIN")
                        End If
                    End If
                End If

            ' After a successful login, the same branch as a HELO reply: send mail or, with no
            ' receiver, quit as a server check.
            Case 235 'Authentication successful
                If Len(m_sEmailTo) Then 'not only 'Check Server'
                    SetStatus(SMTP_STATUS.SMTPSTAT_Specify_Sender, "")
                    SendCmd("MAIL FROM: <" & m_sEmailFrom & ">")
                Else
                    SetStatus(SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK, "")
                    SendCmd("QUIT")
                End If

            ' AUTH LOGIN asks twice with 334: the first answer is the user name, the second the
            ' password.
            Case 334 '' Password request --> continue authentication
                If m_eStatus = SMTP_STATUS.SMTPSTAT_Start_authentication Then
                    SetStatus(SMTP_STATUS.SMTPSTAT_Wait_for_Password_request, "")
                    ' The user name is converted with Encoding.Default and sent Base64-encoded, as
                    ' AUTH LOGIN expects.
                    SendCmd(System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(m_sSmtpUsr)))

                ElseIf m_eStatus = SMTP_STATUS.SMTPSTAT_Wait_for_Password_request Then
                    SetStatus(SMTP_STATUS.SMTPSTAT_Wait_for_Login_OK, "")
                    SendCmd(System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(m_sSmtpPwd)))
                End If

            ' The server now accepts the message; headers, a blank line, the body and a lone "."
            ' are sent as one block.
            Case 354 ' Start mail input, end with <crlf>.<crlf>
                SetStatus(SMTP_STATUS.SMTPSTAT_Send_Data, "")
                sEmailContent = m_sEmailContent
                ' Lines are limited before dot-stuffing, so every line produced by the limiter is
                ' also checked for a leading dot.
                If m_iMaxLineLength > 0 Then
                    sEmailContent = MideVia_LineLengthLimiter(sEmailContent, m_iMaxLineLength)
                End If
                ' Keeps a body line such as "." from being taken as the end of the data.
                sEmailContent = DotStuffContent(sEmailContent)
                'end the last line with a single dot
                SendCmd("From: <" & m_sEmailFrom & ">" & vbCrLf & _
                         "To: <" & m_sEmailTo & ">" & vbCrLf & _
                         "Subject: " & ToSingleLine(m_sEmailSubject) & vbCrLf & vbCrLf & _
                         sEmailContent & vbCrLf & _
                         ".")


            ' Any 4xx or 5xx reply ends the session: the Error state frees the mode, then the TCP
            ' link is closed.
            Case 400 To 599
                SetStatus(SMTP_STATUS.SMTPSTAT_Error, sLine)
                TcpDisconnect()

            Case Else
                'do nothing

        End Select
    End Sub

#End Region

#Region "Private Methods"
  ''' <summary>
  ''' Validates the session fields and opens TCP to the server on port 25; any failure ends in the
  ''' Error state without connecting.
  ''' </summary>
  Private Sub SmtpConnect()
    If Len(m_sSmtpServer) = 0 Then
      SetStatus(SMTP_STATUS.SMTPSTAT_Error, "No SMTP server specified")
      Exit Sub
    End If
    ' A CR or LF in a value placed in a command line would end that line and start another, so
    ' such values are refused.
    If ContainsLineBreak(m_sSmtpServer) Then SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Invalid SMTP server name") : Exit Sub

    If Not m_bTestServer Then
      If Len(m_sEmailFrom) = 0 Then SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Missing 'mailfrom'") : Exit Sub
      If Len(m_sEmailTo) = 0 Then SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Missing 'mailto'") : Exit Sub
      If ContainsLineBreak(m_sEmailFrom) Then SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Invalid 'mailfrom'") : Exit Sub
      If ContainsLineBreak(m_sEmailTo) Then SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Invalid 'mailto'") : Exit Sub
      If Len(m_sEmailSubject) = 0 Then SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Missing subject") : Exit Sub
      If Len(m_sEmailContent) = 0 Then SetStatus(SMTP_STATUS.SMTPSTAT_Error, "Missing content") : Exit Sub
    End If

    ' The greeting 220 from the server continues the dialogue in m_oDefragLines_evLineComplete.
    SetStatus(SMTP_STATUS.SMTPSTAT_Waiting_for_SMTP_server, "")
    TcpConnect(m_sSmtpServer, cnstRcpPort, Nothing, True)
  End Sub

    ''' <summary>
    ''' Stores the state, writes its display text into this instance's p_losStatus entry, raises
    ''' evStatusChanged and finishes the session in a final state.
    ''' </summary>
    Private Sub SetStatus(ByVal estat As SMTP_STATUS, ByVal sStatus As String)
        Dim sPrefix As String, iPos As Int32

        m_eStatus = estat

        If m_eStatus = SMTP_STATUS.SMTPSTAT_Error Then
            p_losStatus(m_iMyStatusIdx) = "Error: " & sStatus
        Else
            p_losStatus(m_iMyStatusIdx) = m_eStatus.ToString()
            If Len(p_losStatus(m_iMyStatusIdx)) = 0 Then
                p_losStatus(m_iMyStatusIdx) = "No status specified"
            End If

            ' Example: "SMTPSTAT_Wait_for_Hello" gives InStr 1 and Substring(1 + 9 - 1 = 9), so
            ' "Wait_for_Hello", then "Wait for Hello".
            sPrefix = "SMTPSTAT_"
            iPos = InStr(p_losStatus(m_iMyStatusIdx), sPrefix)

            If iPos Then
                p_losStatus(m_iMyStatusIdx) = p_losStatus(m_iMyStatusIdx).Substring(iPos + Len(sPrefix) - 1) 'Extract last part of event name
                p_losStatus(m_iMyStatusIdx) = Replace(p_losStatus(m_iMyStatusIdx), "_", " ")
            Else
                p_losStatus(m_iMyStatusIdx) = "Invalid status expression: " & p_losStatus(m_iMyStatusIdx)
            End If
        End If

        ' Raised before the mode is reset, so listeners still see the mode of the session that is
        ' ending.
        RaiseEvent evStatusChanged(estat, m_eMode, p_losStatus(m_iMyStatusIdx))

        ' Only OK, sent and Error are final: they free the connection for the next request and
        ' cancel the reply deadline.
        Select Case estat
            Case SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK, SMTP_STATUS.SMTPSTAT_Email_was_sent_successful, SMTP_STATUS.SMTPSTAT_Error
                m_eMode = SMTP_MODE.SMTPMODE_Idle
                m_i64SecTimeout = 0
        End Select
    End Sub

    ''' <summary>
    ''' Sends one line ending in CRLF and arms the reply deadline; returns False and sets Error if
    ''' the link is closed or the send fails.
    ''' </summary>
    Private Function SendCmd(ByVal sCmd As String) As Boolean


        If IsTcpConnected() = False Then
            ErrorHandler("", f_ml.GetRow(91, "Kommando konnte nicht gesendet werden, weil Verbindung nicht geöffnet ist: '%0'.", sCmd))
            Return False
        End If

        ' Arms the deadline before sending, so a reply lost after a send failure still leads to a
        ' timeout.
        m_i64SecTimeout = DAT_GetCurrentSecond() + cnstRcpTimeout

        ' Raised before TcpSend, so listeners also see a line whose send then fails.
        RaiseEvent evLineSent(sCmd)

        If TcpSend(sCmd & vbCrLf) = False Then
            ErrorHandler("", f_ml.GetRow(92, "Fehler beim Senden von '%0'.", sCmd))
            Return False
        End If

        ' Set only after a successful send, so a timeout names the last line that actually went
        ' out.
        m_sLastCmd = sCmd
        Return True
    End Function

  ''' <summary>
  ''' Prefixes the module when one is given: ("Tcp", "refused") becomes "Error: Tcp: refused" in the
  ''' status text.
  ''' </summary>
  Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)
    If Len(sModule) > 0 Then sModule = sModule & ": "
    SetStatus(SMTP_STATUS.SMTPSTAT_Error, sModule & sMsg)
  End Sub

  ''' <summary>
  ''' Nothing counts as having no line break.
  ''' </summary>
  Private Shared Function ContainsLineBreak(ByVal sText As String) As Boolean
    If sText Is Nothing Then Return False
    Return sText.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}) >= 0
  End Function

  Private Shared Function ToSingleLine(ByVal sText As String) As String
    If sText Is Nothing Then Return ""
    ' CRLF is replaced first, so "a" CRLF "b" gives "a b" with one space, not two.
    Return sText.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
  End Function

  ''' <summary>
  ''' Normalises all line endings to CRLF and doubles a leading dot on each line: "a" LF ".b"
  ''' becomes "a" CRLF "..b".
  ''' </summary>
  Private Shared Function DotStuffContent(ByVal sText As String) As String
    If sText Is Nothing Then Return ""
    Dim asLines() As String = sText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
    For i As Integer = 0 To asLines.Length - 1
      If asLines(i).StartsWith(".") Then asLines(i) = "." & asLines(i)
    Next
    Return String.Join(vbCrLf, asLines)
  End Function

#End Region

End Class 'cRcpClntSmtp
