' Base class for protocol handlers that run over a ctlTcpRcp connection. Derived classes start a
' connection with TcpConnect, then use TcpSend and TcpDisconnect, and receive the connection's
' callbacks as protected events. The TCP object comes in through IRcp.Init, and only then do the
' Handles methods below start running. Those handlers keep entry 0 of p_losStatus and the local
' and remote host names up to date; the host names feed the endpoint descriptions used in log
' messages.
Option Explicit On
Option Strict On

Imports MideViaLib.MideViaLib
Imports MideViaLib.cObjectMgr
Imports MideViaLib.cLogMgr
Imports System.Net
Imports System.Text

Public MustInherit Class cRcpBase  ' Local derived base class overridden by every Rcp.
  Implements IRcp

  ''' <summary>
  ''' ObjNew registers the instance under the endpoint name. p_losStatus gets its first entry here,
  ''' so later writes to p_losStatus(0) never fail with an out-of-range index.
  ''' </summary>
  Public Sub New(ByRef sLocalRcpEndpoint As String,
                           ByRef sRcpName As String,
                           Optional bIsTcpServer As Boolean = False)

    ObjNew(Me, sLocalRcpEndpoint)
    p_sLocalRcpEndpoint = sLocalRcpEndpoint
    p_sLocalHostName = Dns.GetHostName()

    p_sRcpName = sRcpName
    m_bIsTcpServer = bIsTcpServer

    p_losStatus.Add("Idle")
  End Sub

  ''' <summary>
  ''' evDispose is raised before the TCP reference is dropped, so derived handlers can still reach
  ''' Tcp. If IRcp.DisconnectTcpAtDispose was set False, the reference is dropped and the connection
  ''' stays open.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If ObjDisposed(Me, p_bDisposed) Then Exit Sub

    RaiseEvent evDispose()

    ' Close TCP connection and release TCP object.
    If (m_oTcp IsNot Nothing) Then
      If m_bDisconnectTcpAtDispose Then
        m_oTcp.Disconnect()
      End If
      m_oTcp = Nothing
    End If

  End Sub

  Public Function IsTcpConnected() As Boolean
    If (m_oTcp Is Nothing) Then Return False
    If (m_oTcp.ctlTcpSock1 Is Nothing) Then Return False
    Return m_oTcp.ctlTcpSock1.IsConnected()
  End Function

  ''' <summary>
  ''' Builds "instance@host(ip:port)". The instance name falls back to p_sRcpName when the endpoint
  ''' is empty, and the address part shows "?" until the socket has a real local address.
  ''' </summary>
  Public ReadOnly Property LocalRcpEndpointDescription As String
    Get
      Return GetLocalInstanceName() & _
        "@" & p_sLocalHostName & "(" & GetLocalCep() & ")"
    End Get
  End Property

  Public ReadOnly Property RemoteRcpEndpointDescription As String
    Get
      Return GetRemoteInstanceName() & _
        "@" & p_sRemoteHostName & "(" & GetRemoteCep() & ")"
    End Get
  End Property

  ''' <summary>
  ''' A negative index joins every layer, so {"Connected", "Login"} gives "Connected - Login". An
  ''' index past the end returns "" rather than throwing.
  ''' </summary>
  Public Function GetStatus(Optional iProtocolLayerIdx As Integer = -1) As String
    If (iProtocolLayerIdx < 0) Then
      Dim sbStatus As New StringBuilder
      Dim sState As String
      For Each sState In p_losStatus
        If (sbStatus.Length <> 0) Then sbStatus.Append(" - ")
        sbStatus.Append(sState)
      Next
      Return sbStatus.ToString()
    End If
    If iProtocolLayerIdx < p_losStatus.Count Then Return p_losStatus(iProtocolLayerIdx)
    Return ""
  End Function

#Region "Events to controlling Rcp"

  Protected Event evTcpConnected()  ' IP:Port connection accepted on calling side or solicited by server.
  ''' <summary>
  ''' A handler sets bThisIsForMe True to claim the data; m_oTcp_evTcpReceiveString then reports
  ''' this instance as the receiver.
  ''' </summary>
  Protected Event evTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
  Protected Event evTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean)
  Protected Event evTcpClosed()
  Protected Event evDispose()

#End Region

#Region "Derived Rcp functions"

  Protected ReadOnly Property Tcp As ctlTcpRcp
    Get
      Return m_oTcp
    End Get
  End Property

  ''' <summary>
  ''' The target is stored so GetRemoteCep can show it before the socket reports a remote address.
  ''' The result is True whenever TcpMgr.Connect returns an object, which happens before
  ''' evTcpConnected arrives.
  ''' </summary>
  Protected Function TcpConnect(sIpAddress As String, sPort As String, _
                                Optional StringEncoder As Encoding = Nothing, Optional bNoDelay As Boolean = True) As Boolean
    If (p_bDisposed) Then Return False
    p_sIpaToConnect = sIpAddress
    p_sPortToConnect = sPort
    p_losStatus(0) = "Connecting..."
    Return TcpMgr.Connect(Me, sIpAddress, sPort, StringEncoder, bNoDelay) IsNot Nothing
  End Function

  ''' <summary>
  ''' Returns False when disposed or when there is no TCP object or socket; otherwise returns the
  ''' result of Send.
  ''' </summary>
  Protected Function TcpSend(ByRef aby() As Byte) As Boolean
    If (p_bDisposed) Then Return False
    If (m_oTcp Is Nothing) Then Return False
    If (m_oTcp.ctlTcpSock1 Is Nothing) Then Return False
    Return m_oTcp.Send(aby)
  End Function

  Protected Function TcpSend(ByRef sData As String) As Boolean
    If (p_bDisposed) Then Return False
    If (m_oTcp Is Nothing) Then Return False
    If (m_oTcp.ctlTcpSock1 Is Nothing) Then Return False
    Return m_oTcp.Send(sData)
  End Function

  ''' <summary>
  ''' p_bDisconnecting blocks re-entry, and it also makes m_oTcp_evTcpError ignore errors raised
  ''' while the socket is being shut down.
  ''' </summary>
  Protected Function TcpDisconnect() As Boolean
    If (p_bDisposed) Then Return False

    If p_bDisconnecting Then Return False

    p_bDisconnecting = True
    p_losStatus(0) = "Disconnecting..."

    Dim sFromOrTo As String = "to"
    ' A server instance logs the remote side as "from" and a client logs it as "to".
    If m_bIsTcpServer Then sFromOrTo = "from"
    LogMgr.LogMsg(Me, Me.GetType().ToString &
      ".TcpDisconnect '" & LocalRcpEndpointDescription & "', connected via " & _
      p_sRcpName & " on TCP[" & GetTcpIndex() & "] " & sFromOrTo & " " & RemoteRcpEndpointDescription, 10)

    ' Clearing the field afterwards makes IsTcpConnected, TcpSend and TcpIndex treat the
    ' connection as gone.
    If (m_oTcp IsNot Nothing) Then
      m_oTcp.Disconnect()
      m_oTcp = Nothing
    End If
    p_sRemoteHostName = ""
    p_bDisconnecting = False

    Return True
  End Function

  Protected Function TcpDisableLogging() As Boolean
    If (m_oTcp Is Nothing) Then Return False
    m_oTcp.Logging = False
    Return True
  End Function

  ''' <summary>
  ''' Returns -1 while no TCP object is attached.
  ''' </summary>
  Protected ReadOnly Property TcpIndex As Integer
    Get
      If (m_oTcp Is Nothing) Then Return -1
      Return m_oTcp.index
    End Get
  End Property

#End Region

#Region "IRcp interface functions"

  ''' <summary>
  ''' Assigning the WithEvents field attaches every Handles m_oTcp method below to the new object.
  ''' </summary>
  Private Sub IRcp_Init(ByVal oTCP As ctlTcpRcp) Implements IRcp.Init
    m_oTcp = oTCP
  End Sub

  Private ReadOnly Property IRcp_TCP() As ctlTcpRcp Implements IRcp.TCP
    Get
      Return m_oTcp
    End Get
  End Property

  Private ReadOnly Property IRcp_Protocol() As String Implements IRcp.Protocol
    Get
      Return p_sLocalRcpEndpoint
    End Get
  End Property

  Private WriteOnly Property IRcp_DisconnectTcpAtDispose() As Boolean Implements IRcp.DisconnectTcpAtDispose
    Set(bValue As Boolean)
      m_bDisconnectTcpAtDispose = bValue
    End Set
  End Property

#End Region

#Region "ctlTcpRcp events"

  ''' <summary>
  ''' Each of these three handlers adds ", " only when the string already holds text, so answers
  ''' from several handlers build up into a list such as "a, b".
  ''' </summary>
  Private Sub m_oTcp_evGetRcpLocalProtocol(Sender As Object, ByRef s As String) Handles m_oTcp.evGetRcpLocalProtocol
    If (Len(s) <> 0) Then s &= ", "
    s &= p_sLocalRcpEndpoint
  End Sub

  Private Sub m_oTcp_evGetRcpRemoteProtocol(Sender As Object, ByRef s As String) Handles m_oTcp.evGetRcpRemoteProtocol
    If (Len(s) <> 0) Then s &= ", "
    s &= GetRemoteInstanceName()
    If (Len(p_sRemoteHostName) <> 0) Then
      s &= "@" & p_sRemoteHostName
    End If
  End Sub

  Private Sub m_oTcp_evGetRcpStatus(Sender As Object, ByRef s As String) Handles m_oTcp.evGetRcpStatus
    If (Len(s) <> 0) Then s &= ", "
    s &= GetStatus()
  End Sub

  ''' <summary>
  ''' The status changes to "Connected" only after the derived handler has run. Setting bHandled
  ''' tells the raiser that this instance consumed the event.
  ''' </summary>
  Private Sub m_oTcp_evTcpConnected(ByVal Sender As Object, ByRef bHandled As Boolean) Handles m_oTcp.evTcpConnected
    If p_bDisposed Then Exit Sub
    LogMgr.LogMsg(Me, "TCP[" & m_oTcp.index & "].Connected from '" & p_sLocalRcpEndpoint & _
      "' to " & m_oTcp.RemoteIP & ":" & m_oTcp.RemotePort & " with protocol " & p_sRcpName, 10)

    p_sLocalHostName = m_oTcp.LocalHost

    RaiseEvent evTcpConnected()

    p_losStatus(0) = "Connected"
    bHandled = True
  End Sub

  ''' <summary>
  ''' Only the first valid host name is kept. Later results are ignored until TcpDisconnect or a
  ''' close clears p_sRemoteHostName.
  ''' </summary>
  Private Sub m_oTcp_evDnsHostNameResult(ByVal sender As ctlDnsHostName, _
                                         ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, _
                                         ByRef sIpa As String, ByRef sHostName As String) _
                                         Handles m_oTcp.evDnsHostNameResult
    If (hostnamestatus <> ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid) Then Exit Sub
    If (Len(p_sRemoteHostName) = 0) Then
      p_sRemoteHostName = sHostName
    End If
  End Sub

  ''' <summary>
  ''' oRcp is left alone unless the derived class claims the data, in which case the caller learns
  ''' that this instance accepted the connection.
  ''' </summary>
  Private Sub m_oTcp_evTcpReceiveString(ByVal Sender As Object, ByRef sData As String, ByRef oRcp As IRcp) _
                                        Handles m_oTcp.evTcpReceiveString
    If p_bDisposed Then Exit Sub

    Dim bThisIsForMe As Boolean = False

    RaiseEvent evTcpIncomingData(sData, bThisIsForMe)

    ' The derived handler may have called TcpDisconnect, which sets m_oTcp to Nothing, so the
    ' field is checked again before it is used.
    If (m_oTcp Is Nothing) Then Exit Sub

    If bThisIsForMe Then
      oRcp = Me
      p_sLocalHostName = m_oTcp.LocalHost
      p_losStatus(0) = "Connection accepted"
    End If
  End Sub

  ''' <summary>
  ''' Errors during disposal or during this instance's own disconnect are dropped. Otherwise the
  ''' derived class sees the error first and can set bProcessed.
  ''' </summary>
  Private Sub m_oTcp_evTcpError(ByVal Sender As Object, ByVal sModule As String, _
                               ByVal sMsg As String, ByRef bProcessed As Boolean) Handles m_oTcp.evTcpError
    If p_bDisposed Then Exit Sub
    If p_bDisconnecting Then Exit Sub

    RaiseEvent evTcpError(sModule, sMsg, bProcessed)

    p_losStatus(0) = "Error"
  End Sub

  ''' <summary>
  ''' Logging happens before the disposed check, so every close is logged. The state is reset only
  ''' after derived classes have handled evTcpClosed.
  ''' </summary>
  Private Sub m_oTcp_evTcpClosed(ByVal Sender As Object) Handles m_oTcp.evTcpClosed
    LogMgr.LogMsg(Me, "TCP[" & m_oTcp.index & "].Closed for '" & p_sLocalRcpEndpoint & "', connected via " & _
                        p_sRcpName & " to " & RemoteRcpEndpointDescription, 10)

    If p_bDisposed Then Exit Sub

    RaiseEvent evTcpClosed()

    m_oTcp = Nothing
    p_losStatus(0) = "Closed"
    p_sLocalHostName = ""
    p_sRemoteHostName = ""

  End Sub

#End Region

  Private Function GetLocalInstanceName() As String
    If (Len(p_sLocalRcpEndpoint) = 0) Then Return p_sRcpName
    Return p_sLocalRcpEndpoint
  End Function '------------------------------------------------------------------------------------
  Private Function GetRemoteInstanceName() As String
    If (Len(p_sRemoteRcpEndpoint) = 0) Then Return p_sRcpName
    Return p_sRemoteRcpEndpoint
  End Function '------------------------------------------------------------------------------------
  Private Function GetLocalCep() As String
    If (m_oTcp Is Nothing) OrElse (m_oTcp.LocalIP = "0.0.0.0") Then Return "?"
    Return m_oTcp.LocalIP & ":" & m_oTcp.LocalPort
  End Function '------------------------------------------------------------------------------------
  Private Function GetRemoteCep() As String
    If (m_oTcp Is Nothing) OrElse (m_oTcp.RemoteIP = "0.0.0.0") Then
      If (Len(p_sIpaToConnect) <> 0) Then Return p_sIpaToConnect & ":" & p_sPortToConnect
      Return "?"
    End If
    Return m_oTcp.RemoteIP & ":" & m_oTcp.RemotePort
  End Function '------------------------------------------------------------------------------------
  Private Function GetTcpIndex() As String
    If (m_oTcp Is Nothing) Then Return "?"
    Return m_oTcp.index.ToString
  End Function '------------------------------------------------------------------------------------

  ''' <summary>
  ''' The field must be WithEvents for the Handles clauses above to compile and attach.
  ''' </summary>
  Private WithEvents m_oTcp As ctlTcpRcp
  Private m_bIsTcpServer As Boolean
  ''' <summary>
  ''' Defaults to True, so Dispose closes the connection unless IRcp.DisconnectTcpAtDispose turns
  ''' this off.
  ''' </summary>
  Private m_bDisconnectTcpAtDispose As Boolean = True

  Protected p_sIpaToConnect As String = ""
  Protected p_sPortToConnect As String = ""
  Protected p_sRcpName As String = ""

  Protected p_sLocalRcpEndpoint As String = ""
  Protected p_sLocalHostName As String = ""

  Protected p_sRemoteRcpEndpoint As String = ""
  Protected p_sRemoteHostName As String = ""

  ''' <summary>
  ''' Entry 0 holds the TCP connection state. Derived classes may append entries for further layers,
  ''' which GetStatus reports by index.
  ''' </summary>
  Protected p_losStatus As New List(Of String)
  Protected p_bDisconnecting As Boolean = False
  Protected p_bDisposed As Boolean = False

End Class
