''' <summary>
''' Wraps the socket control ctlTcpSock1 and ties one IRcp protocol module to its connection. Init
''' hooks the socket's events to private handlers, which log them and raise them again as this
''' control's events. An outgoing connection gets its module in Connect. An accepted connection
''' starts with none: on its first received data a cRcpDispatcher is built, and the first module
''' that a receive subscriber returns is attached, which ends the dispatcher. ResetConnectionParams
''' clears this per-connection state when the connection is closed or disconnected, and Timer1 polls
''' the socket and rewrites the status label from the evGetRcp* events.
''' </summary>
Public Class ctlTcpRcp
    ''' <summary>
    ''' Set once by Init, this index is the n in every "TCP[n]" log prefix and is returned by the
    ''' index property.
    ''' </summary>
    Private m_lIdx As Integer = 0
    ''' <summary>
    ''' Set either directly by Connect or by ReceiveHandler when a dispatched connection picks a
    ''' module. ResetConnectionParams clears it.
    ''' </summary>
    Private m_oRcp As IRcp = Nothing        'Pointer auf Rcp-Modul; äussert die Art des Protokollmoduls, diese ctlRcpTcpSocket verwaltet

    ''' <summary>
    ''' When True, ReceiveHandler sends each received block back unchanged before any subscriber
    ''' sees it. ResetConnectionParams sets it back to False.
    ''' </summary>
    Private m_bEcho As Boolean = False              'Datenechos anzeigen?
    ''' <summary>
    ''' ResetConnectionParams sets this back to True for every new connection.
    ''' </summary>
    Private m_bLogging As Boolean = True            'Logging des Verkehrs auf Applikationsebene? 
    ''' <summary>
    ''' Connect and Accept set this for each connection, and ResetConnectionParams does not clear
    ''' it. Nothing disables the string path, so Send(String) fails and evTcpReceiveString is not
    ''' raised.
    ''' </summary>
    Private m_StringEncoder As System.Text.Encoding = Nothing   'String encoder/decoder

    Private m_bDisposed As Boolean = False          'Zweimaliges Disposing verhindern

    ''' <summary>
    ''' Only updated while an encoder is set. DisplayConStatus shows it while a dispatcher is still
    ''' waiting for a module.
    ''' </summary>
    Private m_sReceivedData As String = ""            'Last received Data as string
    ''' <summary>
    ''' Non-Nothing only from the first data after a successful Accept until a module is chosen or
    ''' the connection is reset. ReceiveHandler attaches a module only while this exists.
    ''' </summary>
    Private m_oRcpDispatcher As cRcpDispatcher      'RCP dispatcher (only one for entire class, only needed for listening sockets)
    ''' <summary>
    ''' Set by a successful Accept. Cleared by the first ReceiveHandler call, which then builds the
    ''' dispatcher, or by ResetConnectionParams.
    ''' </summary>
    Private m_bAccepting As Boolean = False         'Handles the first Receive() after a Listen or Accept => Instance new Dispatcher

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        Call InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MideViaLib.cObjectMgr.ObjNew(Me)

    End Sub

#Region "Events via ctlTcpSock ----------------------------------------------------------------------------------------------- "

    ''' <summary>
    ''' A subscriber sets bHandled to True to suppress the default "Connected to" log line.
    ''' </summary>
    Delegate Sub evTcpConnectedEventHandler(Sender As ctlTcpRcp, ByRef bHandled As Boolean)
    Public Event evTcpConnected As evTcpConnectedEventHandler

    Delegate Sub evTcpClosedEventHandler(Sender As ctlTcpRcp)
    Public Event evTcpClosed As evTcpClosedEventHandler

    Delegate Sub evTcpSentEventHandler(Sender As ctlTcpRcp)
    Public Event evTcpSent As evTcpSentEventHandler

    ''' <summary>
    ''' A subscriber that wants this connection returns its module through oRcp. ReceiveHandler only
    ''' attaches it while a dispatcher exists.
    ''' </summary>
    Delegate Sub evTcpReceiveEventHandler(Sender As ctlTcpRcp, ByRef bytes As Byte(), ByRef oRcp As IRcp)
    Public Event evTcpReceive As evTcpReceiveEventHandler

    Delegate Sub evTcpReceiveStringEventHandler(Sender As ctlTcpRcp, ByRef sData As String, ByRef oRcp As IRcp)
    Public Event evTcpReceiveString As evTcpReceiveStringEventHandler

    ''' <summary>
    ''' Setting bProcessed to True stops ErrorHandler from showing its own error message.
    ''' </summary>
    Delegate Sub evTcpErrorEventHandler(Sender As ctlTcpRcp, sModule As String, sMsg As String, ByRef bProcessed As Boolean)
    Public Event evTcpError As evTcpErrorEventHandler

    ''' <summary>
    ''' Forwards the socket's DNS lookup result unchanged, so sender is the ctlDnsHostName and not
    ''' this control.
    ''' </summary>
    Delegate Sub evDnsHostNameResultEventHandler(ByVal sender As ctlDnsHostName, hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String)
    Public Event evDnsHostNameResult As evDnsHostNameResultEventHandler

#End Region

    ''' <summary>
    ''' This event and the two protocol events below are raised on every timer tick by
    ''' DisplayConStatus; Connect and ReceiveHandler also raise the protocol events for log text.
    ''' The ByRef string stays empty if no subscriber fills it.
    ''' </summary>
    Delegate Sub evGetRcpStatusEventHandler(Sender As ctlTcpRcp, ByRef sStatus As String)
    Public Event evGetRcpStatus As evGetRcpStatusEventHandler

    Delegate Sub evGetRcpLocalProtocolEventHandler(Sender As ctlTcpRcp, ByRef s As String)
    Public Event evGetRcpLocalProtocol As evGetRcpLocalProtocolEventHandler

    Delegate Sub evGetRcpRemoteProtocolEventHandler(Sender As ctlTcpRcp, ByRef s As String)
    Public Event evGetRcpRemoteProtocol As evGetRcpRemoteProtocolEventHandler

    ''' <summary>
    ''' Goes straight to the socket, with no encoder and no logging.
    ''' </summary>
    Public Function Send(ByRef aby() As Byte) As Boolean
        Return ctlTcpSock1.Send(aby)
    End Function

    ''' <summary>
    ''' Needs the encoder from Connect or Accept. Without one it reports an app error and returns
    ''' False without sending. Otherwise it logs the escaped text at level 11, encodes it and sends
    ''' it through the byte overload.
    ''' </summary>
    Public Function Send(sData As String) As Boolean
        If m_StringEncoder Is Nothing Then
            Call MideViaLib.MideVia_AppError("TCP[" & m_lIdx & "].Send(String)", "No codetable defined!")
            Return False
        End If
        If m_bLogging Then
            Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] --> " & MideViaLib.MideVia_Escaping(sData), 11)
        End If
        Dim aby() As Byte = m_StringEncoder.GetBytes(sData)
        Return Send(aby)
    End Function

    Public Sub Disconnect()
        ' The Static flag belongs to this instance, so a nested Disconnect made while one is
        ' already running returns at once.
        Static bRunning As Boolean
        If bRunning Then Exit Sub
        bRunning = True
        Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Disconnect", 10)
        ctlTcpSock1.Disconnect()
        ' The reset can run again from ClosedHandler. That is harmless, because each step checks
        ' for Nothing and m_oRcp is cleared after it is disposed.
        Call ResetConnectionParams()
        bRunning = False
    End Sub

    Public Property Echo() As Boolean
        Get
            Return m_bEcho
        End Get
        Set(value As Boolean)
            m_bEcho = value
        End Set
    End Property

    Public Property Logging() As Boolean
        Get
            Return m_bLogging
        End Get
        Set(value As Boolean)
            m_bLogging = value
        End Set
    End Property

    Public ReadOnly Property Rcp() As IRcp
        Get
            Return m_oRcp
        End Get
    End Property

    ''' <summary>
    ''' Any exception while reading the remote endpoint is logged at level 2 and gives an empty
    ''' string instead of an error.
    ''' </summary>
    Public ReadOnly Property RemoteIP() As String
        Get
            Try
                Return ctlTcpSock1.RemoteCep.Address.ToString 'current Remote IPaddress
            Catch ex As Exception
                Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & index & "]: Could not evaluate RemoteIP:" & ex.Message, 2)
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as RemoteIP, with 0 as the fallback port.
    ''' </summary>
    Public ReadOnly Property RemotePort() As Integer
        Get
            Try
                Return ctlTcpSock1.RemoteCep.Port
            Catch ex As Exception
                Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & index & "]: Could not evaluate RemotePort:" & ex.Message, 2)
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property RemoteHost() As String
        Get
            Return ctlTcpSock1.RemoteHostName
        End Get
    End Property

    Public ReadOnly Property RemoteHostNameStatus() As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return ctlTcpSock1.RemoteHostNameStatus
        End Get
    End Property

    ''' <summary>
    ''' Same fallback pattern for the local endpoint, giving an empty string.
    ''' </summary>
    Public ReadOnly Property LocalIP() As String
        Get
            Try
                Return ctlTcpSock1.LocalCep.Address.ToString  'current local IPaddress
            Catch ex As Exception
                Call MideViaLib.LogMgr.LogMsg(Me, "LocalIP:" & ex.Message, 2)
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same fallback pattern, giving port 0.
    ''' </summary>
    Public ReadOnly Property LocalPort() As Integer
        Get
            Try
                Return ctlTcpSock1.LocalCep.Port
            Catch ex As Exception
                Call MideViaLib.LogMgr.LogMsg(Me, "TelveRen.TcpRcp.LocalPort: " & ex.Message, 2)
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the machine's DNS host name, not the socket, so it has a value even with no connection.
    ''' </summary>
    Public ReadOnly Property LocalHost() As String
        Get
            Return System.Net.Dns.GetHostName()
        End Get
    End Property

    Public ReadOnly Property index() As Integer
        Get
            Return m_lIdx
        End Get
    End Property

    ''' <summary>
    ''' Must run before the socket's events reach this control, since nothing is forwarded until
    ''' these handlers are attached. The per-instance Static flag turns a second call into an app
    ''' error, so the handlers are never added twice.
    ''' </summary>
    Friend Sub Init(iIndex As Integer)
        Static bInitialized As Boolean
        If bInitialized Then
            Call MideViaLib.MideVia_AppError("TCP", "Multiple call of Sub 'Init' is not allowed!")
            Exit Sub
        End If
        bInitialized = True

        m_lIdx = iIndex
        labIndex.Text = iIndex & ":"
        AddHandler ctlTcpSock1.evTcpRequest, AddressOf RequestHandler
        AddHandler ctlTcpSock1.evTcpConnected, AddressOf ConnectedHandler
        AddHandler ctlTcpSock1.evTcpClosed, AddressOf ClosedHandler
        AddHandler ctlTcpSock1.evTcpSendComplete, AddressOf SentHandler
        AddHandler ctlTcpSock1.evTcpDataArrival, AddressOf ReceiveHandler
        AddHandler ctlTcpSock1.evTcpWarning, AddressOf WarningHandler
        AddHandler ctlTcpSock1.evTcpError, AddressOf ErrorHandler

    End Sub

    Friend Function IsBusy() As Boolean
        Return ctlTcpSock1.IsBusy
    End Function

    'Connects oRcp Protocol module to this TCP connection and 
    'Connects this TCP socket to the remote IP socket. 
    Friend Function Connect(oRcp As IRcp, sIpAddress As String, sTcpPort As String, Optional StringEncoder As System.Text.Encoding = Nothing, Optional bNoDelay As Boolean = True) As Boolean
        ' The module is stored and initialised with this control before the socket connects, so it
        ' is ready when the first socket events arrive. If the socket connect returns False,
        ' m_oRcp stays set until the next reset.
        m_oRcp = oRcp
        Call m_oRcp.Init(Me)
        m_StringEncoder = StringEncoder

        Dim sLocalProtocol As String = ""
        ' The local protocol name is asked for only to build the log line.
        RaiseEvent evGetRcpLocalProtocol(Me, sLocalProtocol)
        Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Connect " & sLocalProtocol & " -> " & sIpAddress & ":" & sTcpPort, 10)
        Return ctlTcpSock1.Connect(sIpAddress, sTcpPort, bNoDelay)
    End Function

    ''' <summary>
    ''' These three Shared events are raised by every instance, so one subscriber serves all
    ''' connections. evConnectionRequest passes on the pending client socket, evCheckIpAddress can
    ''' veto it through bOk, and evAddRcpModules collects candidate modules for a new dispatcher.
    ''' </summary>
    Friend Shared Event evConnectionRequest(sender As ctlTcpRcp, sbc As ctlTcpSock.cSockBufCep)
    Friend Shared Event evCheckIpAddress(sender As ctlTcpRcp, cep As System.Net.IPEndPoint, ByRef bOk As Boolean)
    Friend Shared Event evAddRcpModules(lstRcp As List(Of IRcp))

    'Listen starts TCP/IP stack listening on a particular TCP port. 
    'If a request comes in, SckEvent/TcpRequest is raised
    Friend Function Listen(sTcpPort As String, Optional sHostNameOrAddress As String = "", Optional bNoDelay As Boolean = True) As Boolean
        ' On success it logs the bound local address and the machine name. On failure it goes
        ' through ErrorHandler, so evTcpError subscribers can take it or a message is shown.
        If Me.ctlTcpSock1.Listen(sTcpPort, sHostNameOrAddress, bNoDelay) Then
            Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Listen on port " & sTcpPort & ", IP address from TCP/IP socket: " & ctlTcpSock1.LocalCep.Address.ToString & ", windows host name: " & My.Computer.Name, 10)
            Return True
        End If
        Call ErrorHandler(Me, "Listen failed on Port " & sTcpPort)
        Return False
    End Function

    'Accept connects cTcpSocket / TCP Control to cSockBufCep (that identifies the client socket)
    Friend Function Accept(lIndexOfListenCon As Integer, sbc As ctlTcpSock.cSockBufCep, Optional StringEncoder As System.Text.Encoding = Nothing) As Boolean
        ' The encoder is stored even if the accept fails.
        m_StringEncoder = StringEncoder
        If ctlTcpSock1.Accept(sbc) Then
            Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Accept connection from " & RemoteIP & ":" & RemotePort & " -> " & LocalHost & "(" & LocalIP & ":" & LocalPort & ") from listening socket TCP[" & lIndexOfListenCon & "]", 10)
            ' The dispatcher is not built here but in ReceiveHandler, so an accepted connection
            ' that closes before sending data never gets one.
            m_bAccepting = True 'Prepare for RcpDispatcher
            Return True
        End If
        Call ErrorHandler(Me, "Accept failed")
        Return False
    End Function

    Private Sub RequestHandler(sender As Object, sbc As ctlTcpSock.cSockBufCep)
        ' This early exit happens before the Try, so the Finally does not run and
        ' PrepareForNextConnectionRequest is not called during shutdown.
        If MideViaLib.MideVia_AppStatus > MideViaLib.APPSTATUS.ASTAT_RUNNING Then Exit Sub 'Shutdown, 
        Dim bOK As Boolean
        Try
            'Connection request has been received from remote IP
            Dim cep As System.Net.IPEndPoint = sbc.Socket.RemoteEndPoint
            ' bOK starts as True, so with no evCheckIpAddress subscriber every request goes on to
            ' evConnectionRequest.
            bOK = True
            Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].RequestHandler - " & "Check connection request from " & cep.ToString, 10)
            RaiseEvent evCheckIpAddress(Me, cep, bOK) 'Check wether this remote IP is allowed to connect
            If bOK Then
                RaiseEvent evConnectionRequest(Me, sbc) 'confirm TcpRequest, open a new cTcpRcp instance if in server mode
            Else
                ' A rejected caller's socket is closed here, so it never reaches an instance.
                sbc.Socket.Close() 'Discard connection
            End If
        Catch ex As Exception
            ' Any exception in the check, such as being unable to read the remote endpoint,
            ' becomes a warning message and not an error.
            Call MideViaLib.MideVia_Msg(Me, MideViaLib.MSGLEVEL.MSGL_WARNING, "Annahme von TCP Verbindungen", "IP-Adresse des Anrufers konnte nicht ermittelt werden." + vbCr, "", Nothing, ex.ToString, "TcpAcceptFailed_NoIpaAvailable", MideViaLib.MSG_ACCEPTSTAT.MAS_UNDEFINED, True, True)
        Finally
            ' Runs after an accept, a rejection or an exception alike, so the listener keeps
            ' taking requests.
            Call ctlTcpSock1.PrepareForNextConnectionRequest()
        End Try
    End Sub

    Private Sub ConnectedHandler(sender As Object)
        Dim bHandled As Boolean
        RaiseEvent evTcpConnected(Me, bHandled)

        If Not bHandled Then      'When already handled, logging has been done via usercode. If not listen for incoming traffic
            Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Connected to " & ctlTcpSock1.RemoteCep.ToString, 10)
        End If

    End Sub

    ''' <summary>
    ''' The byte count from the socket is not passed on.
    ''' </summary>
    Private Sub SentHandler(sender As Object, lCnt As Integer)
        RaiseEvent evTcpSent(Me)
    End Sub

    Private Sub ReceiveHandler(sender As Object, bytes As Byte())
        If MideViaLib.MideVia_AppStatus > MideViaLib.APPSTATUS.ASTAT_RUNNING Then Exit Sub 'Shutdown,
        ' On the first data after an Accept, modules are gathered from the shared evAddRcpModules
        ' subscribers and a new dispatcher is built with this control and that list.
        If m_bAccepting Then
            m_bAccepting = False                                'Received data after a listen or accept? then instance newly created rcp-dispatcher 
            Dim lstRcp As New List(Of IRcp)
            RaiseEvent evAddRcpModules(lstRcp)
            m_oRcpDispatcher = New cRcpDispatcher(Me, lstRcp)
        End If

        If m_bEcho Then Call ctlTcpSock1.Send(bytes)        'Echo that we received something

        'Distribute incoming data to event handlers -------------------------------------------------------------------
        Dim oRcp As IRcp = Nothing                          'Set by a subscriber that wants to handle the data
        ' The raw event runs first, then the string event. Both share the same oRcp variable, so a
        ' module chosen by either subscriber is seen below.
        RaiseEvent evTcpReceive(Me, bytes, oRcp)            'Distribute raw received data to the subscribers

        If Not m_StringEncoder Is Nothing Then              'When a codetable is defined, the data is additionally sent as string to the subscribers
            ' Each received block is decoded on its own and kept for the status display.
            m_sReceivedData = m_StringEncoder.GetString(bytes)
            If m_bLogging Then Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] <-- " & MideViaLib.MideVia_Escaping(m_sReceivedData), 11)
            RaiseEvent evTcpReceiveString(Me, m_sReceivedData, oRcp)    'Data has been handled or failed to handle?
        End If

        'Define the target module that should handle this connection --------------------------------------------------
        Dim sRemoteProtocol As String = ""

        ' Nothing happens when no subscriber returned a module. Example: after an Accept, the
        ' first data comes in and a subscriber returns module A. The dispatcher exists, so A is
        ' attached and the dispatcher is dropped. If later data makes a subscriber return B, there
        ' is no dispatcher, so only the "already attached" line is logged.
        If Not oRcp Is Nothing Then
            If m_oRcpDispatcher Is Nothing Then
                If m_oRcp Is Nothing Then
                    Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & oRcp.Protocol & " would like to handle data from this connection, but connection was terminated already.", 2)
                Else
                    Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & oRcp.Protocol & " would like to handle data from this connection, but protocol module '" & m_oRcp.Protocol & "' is already attached to this connection.", 2)
                End If
            Else
                m_oRcp = oRcp 'Local protocol successfully selected
                ' The chosen module is passed to the dispatcher's Dispose. ResetConnectionParams
                ' passes Nothing instead.
                Call m_oRcpDispatcher.Dispose(m_oRcp)
                m_oRcpDispatcher = Nothing
                ' The remote protocol name is used only in the log line below.
                RaiseEvent evGetRcpRemoteProtocol(Me, sRemoteProtocol)
                Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & m_oRcp.Protocol & "' will handle data from " & sRemoteProtocol & "(" & RemoteIP & ").", 10)
            End If
        End If

    End Sub

    Private Sub ClosedHandler(sender As Object, bByMyself As Boolean)
        Dim s As String
        s = If(bByMyself, "by myself", "by remote host")
        Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] was closed " & s, 10)
        ' evTcpClosed is raised before the reset, so subscribers still see Rcp and the connection
        ' state.
        RaiseEvent evTcpClosed(Me)
        Call ResetConnectionParams()
    End Sub

    Private Sub WarningHandler(sender As Object, sMsg As String)
        ' Warnings are only logged and are not raised as events.
        Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Warning " & sMsg, 2)
    End Sub

    ''' <summary>
    ''' Listen and Accept also call this directly with Me as sender. The error is logged, offered to
    ''' evTcpError subscribers, and shown as a message only if none set bProcessed.
    ''' </summary>
    Private Sub ErrorHandler(sender As Object, sMsg As String)
        Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Error " & sMsg, 2)
        Dim bProcessed As Boolean = False
        RaiseEvent evTcpError(Me, "TCP[" & m_lIdx & "]", sMsg, bProcessed)
        If Not bProcessed Then Call MideViaLib.MideVia_Msg(Me, MideViaLib.MSGLEVEL.S_ERROR, "TCP[" & m_lIdx & "]", sMsg, "?", Nothing, "", "", MideViaLib.MSG_ACCEPTSTAT.MAS_UNDEFINED, True, True)
    End Sub

    Private Sub ctlTcpSock1_evDnsHostNameResult(sender As ctlDnsHostName, hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String) Handles ctlTcpSock1.evDnsHostNameResult
        ' Only valid host names are logged, but every result is forwarded.
        If hostnamestatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid Then
            Call MideViaLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].RemoteHostName = " & sHostName & " (" & sIpa & ")", 10)
        End If
        RaiseEvent evDnsHostNameResult(sender, hostnamestatus, sIpa, sHostName)
    End Sub

    Private Sub labStatus_Click(sender As Object, e As System.EventArgs) Handles labStatus.Click
        ' Shows the whole status label text in a text window, so long status lines can be read in
        ' full.
        Call MideViaLib.MideVia_TextDisplay(labStatus.Text, "RCP status for TCP[" & m_lIdx & "]", 10, -36, 500, 100)
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As System.EventArgs) Handles Timer1.Tick
        ' This calls the socket's own Disconnect, not this control's, so ResetConnectionParams is
        ' not called here.
        If ctlTcpSock1.Status = ctlTcpSock.TCP_SOCKET_STATUS.TSS_ERROR Then
            Call ctlTcpSock1.Disconnect()
        End If
        Call DisplayConStatus()
    End Sub

    ''' <summary>
    ''' Builds "local, direction, remote: status". Example: a busy client with local "A" and no
    ''' remote name gives "A --&gt; ?:" plus padding and the status. A busy server shows " &lt;-- ".
    ''' A socket that is not busy has no arrow, giving "A?:".
    ''' </summary>
    Private Sub DisplayConStatus()
        Dim sLocalProtocol As String = ""
        Dim sDirection As String
        Dim sRemoteProtocol As String
        Dim sStatus As String = ""

        Dim sLocalProtocolDisplay As String

        sRemoteProtocol = ""
        RaiseEvent evGetRcpStatus(Me, sStatus)        'Ask for the status of the protocol module
        RaiseEvent evGetRcpLocalProtocol(Me, sLocalProtocol)
        RaiseEvent evGetRcpRemoteProtocol(Me, sRemoteProtocol)
        ' While a dispatcher is waiting, its name and the last unknown data replace what the
        ' subscribers reported.
        If Not m_oRcpDispatcher Is Nothing Then
            sLocalProtocol = "Dispatcher"                   'Protocol module waits for protocol determination
            sStatus = "Unknown data received: " & m_sReceivedData
        End If

        sDirection = ""
        sLocalProtocolDisplay = ""

        If ctlTcpSock1.IsBusy Then
            sDirection = " --> "
            If ctlTcpSock1.IsTcpSvr Then sDirection = " <-- "
        End If
        ' With no local protocol, only the status text is shown.
        If Len(sLocalProtocol) <> 0 Then
            If Len(sRemoteProtocol) = 0 Then sRemoteProtocol = "?"
            sLocalProtocolDisplay = sLocalProtocol & sDirection & sRemoteProtocol & ":        "
        End If
        Me.labStatus.Text = sLocalProtocolDisplay & sStatus
    End Sub

    Private Sub ResetConnectionParams()
        ' A dispatcher that never chose a module is disposed with Nothing.
        If Not m_oRcpDispatcher Is Nothing Then
            Call m_oRcpDispatcher.Dispose(Nothing) 'Kill RCP-Dispatcher if it still exists without reference to an RCP protocol module
            m_oRcpDispatcher = Nothing
        End If

        m_bAccepting = False                        'Prepare for next accept
        ' Only the server side disposes the attached module. A client's module is just
        ' unreferenced here and not disposed.
        If Me.ctlTcpSock1.IsTcpSvr Then
            If Not m_oRcp Is Nothing Then
                Call m_oRcp.Dispose() 'only servers may dispose protocol modules. Clients are usually reconnected and don't get disposed
            End If
        End If

        ' Received text, module, echo and logging go back to their defaults. The encoder stays
        ' until the next Connect or Accept.
        m_sReceivedData = ""
        m_oRcp = Nothing
        m_bEcho = False
        m_bLogging = True
    End Sub

End Class
