' A Windows Forms user control that wraps one asynchronous TCP socket. It can either listen for
' incoming connections and hand each one out, or connect to a host, and then send and receive byte
' arrays. The public calls (Listen, Connect, Accept, Send, Disconnect) start Begin* operations.
' Their callbacks run on pool threads and pass results back to the UI thread with BeginInvoke,
' where StatusHandler updates m_eStatus and the labels and raises the events. Everything shares
' m_sbc, and each callback drops its result unless m_sbc still holds the socket it worked on.
' Receiving starts only when StatusHandler enters TSS_ACCEPTED or TSS_CONNECTED, and it is started
' again after each chunk of data.
Option Strict Off
Option Explicit On

Imports System.Text.StringBuilder
Imports System.Windows.Forms.Form
Imports MideViaLib.MideViaLib
Imports MideViaLib.cObjectMgr

Public Class ctlTcpSock
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The values of m_eStatus. Only StatusHandler writes the field, and some states have side
    ''' effects there: ACCEPTED and CONNECTED start receiving, while the two DISCONNECTED states and
    ''' ERROR dispose m_sbc.
    ''' </summary>
    Public Enum TCP_SOCKET_STATUS
        TSS_IDLE = 0
        TSS_LISTENING = 1
        TSS_ACCEPTED = 2
        TSS_CONNECTING = 3
        TSS_CONNECTED = 4
        TSS_RECEIVED = 5
        TSS_SENDING = 6
        TSS_SENT = 7
        TSS_DISCONNECTING = 8
        TSS_DISCONNECTED_BY_REMOTE_HOST = 9
        TSS_DISCONNECTED_BY_MYSELF = 10
        TSS_ERROR = 11
    End Enum

    ''' <summary>
    ''' Only names who asked for the next BeginReceive, so that BeginReceiveHandler's error text can
    ''' say where the call came from.
    ''' </summary>
    Private Enum BeginReceiveCaller
        BRC_ReceiveCallback = 0
        BRC_StatusHandler_ACCEPTED = 1
        BRC_StatusHandler_CONNECTED = 2
    End Enum

    ''' <summary>
    ''' Signatures for BeginInvoke, which moves callback results from socket threads onto the
    ''' control's UI thread.
    ''' </summary>
    Private Delegate Sub delegateAccept(ByVal sbc As cSockBufCep)
    Private Delegate Sub delegateBeginReceive(ByVal e As BeginReceiveCaller)
    Private Delegate Sub delegateError(ByVal sDescription As String, ByVal ex As Exception)
    Private Delegate Sub delegateNewStatus(ByVal eStatus As TCP_SOCKET_STATUS)
    Private Delegate Sub delegateReceiveData(ByVal bytes As Byte())
    Private Delegate Sub delegateSent(ByVal lCnt As Integer)

    Private Const RECEIVE_BUFSIZE As Integer = 65536    'Empfangs-Buffer (64K)
    Private Const SEND_BUFSIZE As Integer = 65536       'Sende-Buffer (64K)
    ''' <summary>
    ''' Passed to Socket.Listen as the queue length for pending connections.
    ''' </summary>
    Private Const LISTEN_BACKLOG As Integer = 10        'Maximale Anzahl zu beobachtender Connects

    ''' <summary>
    ''' Keeps a socket together with its receive buffer, an endpoint, a server flag and a
    ''' disconnecting flag. For a listener, Cep is the bound local endpoint. For an outgoing socket
    ''' it is the target. An accepted socket copies the listener's Cep and server flag.
    ''' </summary>
    Public Class cSockBufCep
        Implements IDisposable

        Public Socket As System.Net.Sockets.Socket
        ''' <summary>
        ''' VB array bounds are inclusive, so this buffer has 65537 elements, and BeginReceive reads
        ''' up to Buffer.Length bytes at a time.
        ''' </summary>
        Public Buffer(RECEIVE_BUFSIZE) As Byte
        Public Cep As New System.Net.IPEndPoint(0, 0)
        Public bTcpSvr As Boolean = False
        ''' <summary>
        ''' Set by Disconnect before closing. Handlers then stop raising data and send events, and a
        ''' closed connection is reported as closed by myself.
        ''' </summary>
        Public bDisconnecting As Boolean = False
        Private m_bDisposed As Boolean = False

        Public Sub New()
            ' Primäraufruf, falls Instanz erstellt wird
            ObjNew(Me)
        End Sub

        ''' <summary>
        ''' Returns at once when ObjDisposed reports this object as already disposed. Exceptions are
        ''' logged through MideVia_AppError and are not rethrown.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim e As Exception
            If ObjDisposed(Me, m_bDisposed) Then Return
            Try
                If Socket IsNot Nothing Then
                    bDisconnecting = True
                    ' Shutdown runs only on a connected socket, because calling it on an
                    ' unconnected socket throws.
                    If Socket.Connected Then
                        Socket.Shutdown(Net.Sockets.SocketShutdown.Both)
                    End If
                    Socket.Close()
                    Socket.Dispose()    'Wird vermutlich bereits in .Close erledigt
                    Socket = Nothing
                    bDisconnecting = False
                End If
                ' Buffer and Cep are cleared too, so later readers such as LocalCep and RemoteCep
                ' must check Cep for Nothing.
                Buffer = Nothing
                Cep = Nothing
            Catch e
                MideVia_AppError("SockBufCep.Dispose", e.ToString)
            End Try
        End Sub

        Public Function IsDisposed() As Boolean
            Return m_bDisposed
        End Function

    End Class

    ''' <summary>
    ''' The receiver takes ownership of the freshly accepted sbc, for example by passing it to
    ''' Accept.
    ''' </summary>
    Public Event evTcpRequest(ByVal sender As ctlTcpSock, ByVal sbc As cSockBufCep)     'Ereignis Verbindungsanforderung
    Public Event evTcpConnected(ByVal sender As ctlTcpSock)                     'Ereignis Verbindung hergestellt
    ''' <summary>
    ''' bByMyself is True after a local Disconnect and False when the peer closed or reset the
    ''' connection.
    ''' </summary>
    Public Event evTcpClosed(ByVal sender As ctlTcpSock, ByVal bByMyself As Boolean)    'Ereignis Verbindung geschlossen
    Public Event evTcpSendComplete(ByVal sender As ctlTcpSock, ByVal lCnt As Integer)   'Ereignis Senden beendet
    Public Event evTcpDataArrival(ByVal sender As ctlTcpSock, ByVal bytes As Byte())    'Ereignis Daten empfangen
    Public Event evTcpError(ByVal sender As ctlTcpSock, ByVal sMsg As String)           'Ereignis Fehlermeldung
    Public Event evTcpWarning(ByVal sender As ctlTcpSock, ByVal sMsg As String)         'Ereignis Warnung
    ''' <summary>
    ''' Relays ctlDnsHostName1's lookup result unchanged.
    ''' </summary>
    Public Event evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String)

    ''' <summary>
    ''' The current socket, replaced by Listen, Connect and Accept after disposing the old one.
    ''' StatusHandler disposes it on disconnect and on error, so every use checks it for Nothing.
    ''' </summary>
    Dim m_sbc As cSockBufCep = Nothing              'The socket
    Private m_eStatus As TCP_SOCKET_STATUS = TCP_SOCKET_STATUS.TSS_IDLE
    Private m_bNoDelay As Boolean = True
    ''' <summary>
    ''' True for 2000 ms after a disconnect. Meanwhile IsBusy reports True, so Listen and Connect
    ''' are refused until Timer1_Tick clears it.
    ''' </summary>
    Private m_bBlockingTime As Boolean = False
    Private m_iSendsPending As Integer = 0          'BeginSend calls whose callback has not run yet
    Private m_bDisposed As Boolean = False

    Public Sub New()
        ' Primäraufruf, falls Instanz erstellt wird
        InitializeComponent()
        ObjNew(Me)
    End Sub

    'Socket für passive Connections öffnen und Verbindungswünsche beobachten
    Public Function Listen(ByVal sTcpPort As String,
                            Optional ByVal sHostNameOrAddress As String = "",
                            Optional ByVal bNoDelay As Boolean = True) As Boolean
        Dim cep As Net.IPEndPoint
        ' A window handle is required because every callback result reaches the control through
        ' BeginInvoke.
        If Not IsHandleCreated Then
            RaiseEvent evTcpError(Me, "Listen: Cannot listen while handle for usercontrol 'TcpSocket' isn't created")
            Return False
        End If
        ' A blank host listens on all interfaces. GetCEP raises its own evTcpError on failure.
        If Len(sHostNameOrAddress) = 0 Then sHostNameOrAddress = Net.IPAddress.Any.ToString
        cep = GetCEP(sHostNameOrAddress, sTcpPort, "Listen")
        If cep Is Nothing Then
            Return False
        End If
        ' Busy means m_sbc exists or the blocking time is running, so an open socket must be
        ' disconnected before listening again.
        If IsBusy Then
            RaiseEvent evTcpError(Me, "Listen: Cannot listen while socket is busy")
            Return False
        End If
        m_bNoDelay = bNoDelay
        DisposeObj(m_sbc)
        m_sbc = New cSockBufCep
        ' The address family comes from the endpoint, so an IPv6 literal gets an IPv6 socket.
        m_sbc.Socket = New Net.Sockets.Socket(cep.AddressFamily, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        m_sbc.Socket.NoDelay = m_bNoDelay
        m_sbc.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
        m_sbc.Socket.SendBufferSize = SEND_BUFSIZE
        ' Cep must be set before Bind, because ErrorHandler reads m_sbc.Cep.Port to word the
        ' port-in-use message.
        m_sbc.Cep = cep
        Try
            ' A failed Bind goes through ErrorHandler. That raises evTcpError, moves the status to
            ' TSS_ERROR and disposes m_sbc.
            m_sbc.Socket.Bind(cep)
        Catch ex As Exception
            ErrorHandler("Listen: Bind failed - ", ex)
            Return False
        End Try
        m_sbc.Socket.Listen(LISTEN_BACKLOG)
        m_sbc.bTcpSvr = True
        ' AcceptCallback does not issue another BeginAccept, so further connections are taken only
        ' after PrepareForNextConnectionRequest is called again.
        If Not PrepareForNextConnectionRequest() Then Return False
        ' The status is set last, so an earlier failure leaves the status set by ErrorHandler.
        StatusHandler(TCP_SOCKET_STATUS.TSS_LISTENING)
        Return True
    End Function

    'Socket für passive Connections akzeptieren
    Public Function Accept(ByVal sbc As cSockBufCep) As Boolean
        If Not IsHandleCreated Then
            ' Without a handle, sbc is disposed here because no receive could ever be delivered
            ' for it.
            DisposeObj(sbc)
            RaiseEvent evTcpError(Me, "Accept: Cannot accept while handle for usercontrol 'TcpSocket' isn't created")
            Return False
        End If
        If sbc Is Nothing Then
            RaiseEvent evTcpError(Me, "Accept: assigned socket was nothing")
            Return False
        End If
        If sbc.Cep Is Nothing Then
            RaiseEvent evTcpError(Me, "Accept: assigned socket has no cep")
            Return False
        End If
        ' Whatever this control held before is disposed first. If Accept is called on the
        ' listening control itself, its listening socket is closed.
        DisposeObj(m_sbc)
        m_sbc = sbc
        ' Entering TSS_ACCEPTED issues the first BeginReceive. The labels turn green only if that
        ' call succeeded.
        StatusHandler(TCP_SOCKET_STATUS.TSS_ACCEPTED)
        ' The remote address goes to ctlDnsHostName1. Its result comes back through
        ' ctlDnsHostName1_evDnsHostNameResult and RemoteHostName.
        ctlDnsHostName1.SetIpAddress(RemoteCep.Address)
        Return True
    End Function

    'Socket auf eine neue Connection vorbereiten
    Public Function PrepareForNextConnectionRequest() As Boolean
        ' The state object is m_sbc, from which AcceptCallback reads the listening socket, the
        ' endpoint and the server flag.
        If m_sbc Is Nothing OrElse m_sbc.Socket Is Nothing Then
            ErrorHandler("PrepareForNextConnectionRequest: Socket is nothing")
            Return False
        End If
        Try
            m_sbc.Socket.BeginAccept(AddressOf AcceptCallback, m_sbc)
            Return True
        Catch ex As Exception
            ErrorHandler("PrepareForNextConnectionRequest: BeginAccept failed - ", ex)
            Return False
        End Try
    End Function

    'Socket für aktive Connection öffnen
    Public Function Connect(ByVal sHostNameOrAddress As String,
                            ByVal sTcpPort As String,
                            Optional ByVal bNoDelay As Boolean = True) As Boolean
        ' Unlike Listen, a blank host is not replaced here, so GetCEP rejects it.
        Dim cep As Net.IPEndPoint
        If Not IsHandleCreated Then
            RaiseEvent evTcpError(Me, "Connect: Cannot connect while handle for usercontrol 'TcpSocket' isn't created")
            Return False
        End If
        cep = GetCEP(sHostNameOrAddress, sTcpPort, "Connect")
        If cep Is Nothing Then
            ' GetCEP has already raised its own evTcpError, so a bad host or port produces two
            ' error events.
            RaiseEvent evTcpError(Me, "Connect: Cannot create CEP from parameters " & sHostNameOrAddress & ":" & sTcpPort)
            Return False
        End If
        If IsBusy Then
            RaiseEvent evTcpError(Me, "Connect: Cannot connect while socket is busy")
            Return False
        End If
        m_bNoDelay = bNoDelay
        DisposeObj(m_sbc)
        m_sbc = New cSockBufCep
        m_sbc.Socket = New Net.Sockets.Socket(cep.AddressFamily, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        m_sbc.Socket.NoDelay = m_bNoDelay
        m_sbc.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
        m_sbc.Socket.SendBufferSize = SEND_BUFSIZE
        m_sbc.Cep = cep
        Try
            ' Completion is handled in ConnectCallback. It posts TSS_CONNECTED, or routes a
            ' refused or unreachable target to ErrorHandler.
            m_sbc.Socket.BeginConnect(cep, AddressOf ConnectCallback, m_sbc)
        Catch ex As Exception
            ErrorHandler("Connect: BeginConnect failed - ", ex)
            Return False
        End Try
        ' When Connect runs on the UI thread, the posted TSS_CONNECTED can run only after this
        ' method returns, so CONNECTING cannot overwrite it.
        StatusHandler(TCP_SOCKET_STATUS.TSS_CONNECTING)
        ctlDnsHostName1.SetIpAddress(cep.Address)
        Return True
    End Function

    'Senden asynchron abschicken
    Public Function Send(ByVal bytes() As Byte) As Boolean
        ' An empty array is refused and no BeginSend is started.
        If bytes.Length = 0 Then
            RaiseEvent evTcpError(Me, "Send: No bytes to send")
            Return False
        End If
        If m_sbc Is Nothing Then
            RaiseEvent evTcpError(Me, "Send: Socket is nothing")
            Return False
        End If
        ' Socket.Connected reflects the last I/O operation, so a dropped peer may only show up
        ' later, as an error in SendCallback.
        If Not m_sbc.Socket.Connected Then
            RaiseEvent evTcpError(Me, "Send: Socket is not connected")
            Return False
        End If
        Try
            ' The counter is raised before BeginSend, so a send that completes at once cannot
            ' decrement it first. It is rolled back if BeginSend throws. Send itself leaves the
            ' status unchanged, and SentHandler moves it to TSS_SENT.
            Threading.Interlocked.Increment(m_iSendsPending)
            m_sbc.Socket.BeginSend(bytes, 0, bytes.Length, Net.Sockets.SocketFlags.None, AddressOf SendCallback, m_sbc)
        Catch ex As Exception
            Threading.Interlocked.Decrement(m_iSendsPending)
            ErrorHandler("Send: BeginSend failed - ", ex)
            Return False
        End Try
        Return True
    End Function

    'Verbindung trennen
    Public Function Disconnect() As Boolean
        ' A per-instance Static flag. It stops a nested call, for example from a handler of an
        ' event raised during StatusHandler, from starting a second disconnect.
        Static bInside As Boolean = False
        Dim bReturn As Boolean = False
        If bInside Then Return False
        bInside = True
        ' With nothing to close, the control goes to TSS_IDLE and returns False.
        If m_sbc Is Nothing OrElse m_sbc.Socket Is Nothing Then
            StatusHandler(TCP_SOCKET_STATUS.TSS_IDLE)
            m_sbc = Nothing
            bInside = False
            Return bReturn
        End If
        ' Set before the status change, so ReceiveCallback and DisconnectCallback report the close
        ' as TSS_DISCONNECTED_BY_MYSELF.
        m_sbc.bDisconnecting = True
        StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTING)
        Try
            If m_sbc.Socket.Connected Then
                ' Mono may run a BeginDisconnect before earlier BeginSends, so the data still
                ' pending gets up to 2000 ms to go out first.
                Threading.SpinWait.SpinUntil(Function() Threading.Volatile.Read(m_iSendsPending) = 0, 2000)
                ' False means the socket cannot be reused. DisconnectCallback later posts the
                ' final status, which disposes m_sbc and raises evTcpClosed(True). Returning True
                ' only means the close is under way.
                m_sbc.Socket.BeginDisconnect(False, AddressOf DisconnectCallback, m_sbc)
                bReturn = True
            Else
                ' An unconnected socket, such as a listener or one still connecting, is closed
                ' synchronously and the method returns False. ConnectCallback checks for this
                ' status to drop a late connect.
                StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF)
            End If
        Catch ex As Exception
            ErrorHandler("Disconnect: BeginDisconnect failed - ", ex)
            ' ErrorHandler has already set TSS_ERROR, and m_sbc is disposed here as well.
            DisposeObj(m_sbc)
        End Try
        bInside = False
        Return bReturn
    End Function

    Public ReadOnly Property Status() As TCP_SOCKET_STATUS
        Get
            Return m_eStatus
        End Get
    End Property

    'Application kann prüfen, ob Socket connected ist
    Public Function IsConnected() As Boolean
        If m_sbc Is Nothing Then Return False
        Return m_sbc.Socket.Connected   'Muss in Verbindung mit Connected event benutzt werden
    End Function

    'Application kann prüfen, ob Socket beschäftigt ist
    Public ReadOnly Property IsBusy As Boolean
        Get
            ' Example: after the peer closes, m_sbc is disposed, but m_bBlockingTime stays True
            ' for 2000 ms, so IsBusy is True and Connect is refused until Timer1 ticks.
            If m_sbc Is Nothing AndAlso Not m_bBlockingTime Then Return False
            Return True
        End Get
    End Property

    'Application kann prüfen, ob Socket Tcp-Server ist
    Public ReadOnly Property IsTcpSvr As Boolean
        Get
            If m_sbc Is Nothing Then Return False
            Return m_sbc.bTcpSvr
        End Get
    End Property

    'Application kann lokale CEP abfragen
    Public ReadOnly Property LocalCep As Net.IPEndPoint
        Get
            Dim cep As New Net.IPEndPoint(0, 0)
            If m_sbc IsNot Nothing Then
                If m_sbc.Socket IsNot Nothing Then
                    Try
                        cep = If(CType(m_sbc.Socket.LocalEndPoint, Net.IPEndPoint), cep)
                    Catch ex As Exception
                    End Try
                End If
                If Len(cep.ToString) = 0 AndAlso m_sbc.Cep IsNot Nothing Then
                    Try
                        If m_sbc.bTcpSvr Then
                            cep = m_sbc.Cep
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            Return cep
        End Get
    End Property

    'Application kann entfernte CEP abfragen
    Public ReadOnly Property RemoteCep As Net.IPEndPoint
        Get
            Dim cep As New Net.IPEndPoint(0, 0)
            If m_sbc IsNot Nothing Then
                ' RemoteEndPoint is read only while connected, because on an unconnected socket it
                ' throws.
                If m_sbc.Socket IsNot Nothing AndAlso m_sbc.Socket.Connected Then
                    Try
                        cep = CType(m_sbc.Socket.RemoteEndPoint, Net.IPEndPoint)
                    Catch ex As Exception
                    End Try
                End If
                If cep.Port = 0 AndAlso m_sbc.Cep IsNot Nothing Then
                    Try
                        If Not m_sbc.bTcpSvr Then
                            cep = m_sbc.Cep
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            Return cep
        End Get
    End Property

    'Application kann entfernten Hostname abfragen
    Public ReadOnly Property RemoteHostName As String
        Get
            ' The host name comes from ctlDnsHostName1, which Accept and Connect feed with the
            ' peer address.
            Return ctlDnsHostName1.GetHostName
        End Get
    End Property

    Public ReadOnly Property RemoteHostNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return ctlDnsHostName1.GetHostNameStatus
        End Get
    End Property

    'Verbindungsanforderung akzeptieren, sobald uns einer der Will
    Private Sub AcceptCallback(ByVal ar As IAsyncResult)
        ' Runs on a pool thread. The new socket gets the same NoDelay and buffer sizes and copies
        ' the listener's Cep and bTcpSvr, so IsTcpSvr is True on a control that takes it through
        ' Accept.
        Dim sbcNew As cSockBufCep = Nothing
        Dim sbcPrev As cSockBufCep
        If m_bDisposed Then Return
        Try
            sbcPrev = CType(ar.AsyncState, cSockBufCep)
            If sbcPrev Is Nothing Then Return
            If sbcPrev.Socket Is Nothing Then Return
            sbcNew = New cSockBufCep
            sbcNew.Socket = sbcPrev.Socket.EndAccept(ar)
            sbcNew.Socket.NoDelay = m_bNoDelay
            sbcNew.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
            sbcNew.Socket.SendBufferSize = SEND_BUFSIZE
            sbcNew.Cep = sbcPrev.Cep
            sbcNew.bTcpSvr = sbcPrev.bTcpSvr
            If IsHandleCreated Then
                ' Ownership moves to RequestHandler on the UI thread. Without a handle, the socket
                ' is disposed because nobody could take it.
                BeginInvoke(New delegateAccept(AddressOf RequestHandler), sbcNew)
            Else
                DisposeObj(sbcNew)
            End If
        Catch ex As ObjectDisposedException
            DisposeObj(sbcNew)
        Catch ex As NullReferenceException
            DisposeObj(sbcNew)
        Catch ex As Exception
            DisposeObj(sbcNew)
            ' Other errors are reported only while this control still holds a socket.
            If m_sbc IsNot Nothing Then
                If IsHandleCreated Then
                    BeginInvoke(New delegateError(AddressOf ErrorHandler), "AcceptCallback - ", ex)
                End If
            End If
        End Try
    End Sub

    'Verbindung wurde akzeptiert
    Private Sub RequestHandler(ByVal sbc As cSockBufCep)
        If m_bDisposed Then DisposeObj(sbc) : Return
        If m_sbc Is Nothing Then DisposeObj(sbc) : Return
        If m_sbc.bDisconnecting Then DisposeObj(sbc) : Return
        ' The handler takes ownership of sbc. Without a listening socket, or while this control is
        ' disconnecting, it is disposed here without an event.
        RaiseEvent evTcpRequest(Me, sbc)
    End Sub

    'Teilnehmer anrufen
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        If m_bDisposed Then Return
        Try
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            ' Runs on a pool thread. Both conditions in the next line are evaluated because And
            ' does not short-circuit.
            If sbc IsNot Nothing AndAlso sbc.Socket IsNot Nothing Then
                'Ein Disconnect kann nicht mehr verhindert werden. Das Connect wird sich rasch verabschieden...
                If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF And sbc.IsDisposed Then Return
                ' EndConnect throws on a refused or unreachable target. The catch below sends that
                ' to ErrorHandler, which sets TSS_ERROR.
                sbc.Socket.EndConnect(ar)
                ' TSS_CONNECTED is posted only if m_sbc still holds this socket, so an attempt
                ' replaced or closed meanwhile reports nothing.
                If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket Then
                    If IsHandleCreated Then
                        BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_CONNECTED)
                    End If
                End If
            End If
        Catch ex As Exception
            If IsHandleCreated Then
                BeginInvoke(New delegateError(AddressOf ErrorHandler), "ConnectCallback - ", ex)
            End If
        End Try
    End Sub

    'Verbindung beenden
    Private Sub DisconnectCallback(ByVal ar As IAsyncResult)
        If m_bDisposed Then Return
        Try
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            ' The result is classified by bDisconnecting. Disconnect sets that flag before it
            ' calls BeginDisconnect.
            sbc.Socket.EndDisconnect(ar)
            If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket Then
                If IsHandleCreated Then
                    If m_sbc.bDisconnecting Then
                        BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF)
                    Else
                        BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST)
                    End If
                End If
            End If
        Catch ex As Exception
            If m_sbc IsNot Nothing Then
                If IsHandleCreated Then
                    BeginInvoke(New delegateError(AddressOf ErrorHandler), "DisconnectCallback - ", ex)
                End If
            End If
        End Try
    End Sub

    'Senden beendet
    Private Sub SendCallback(ByVal ar As IAsyncResult)
        Dim iCnt As Integer
        ' The counter is decremented before any early return, so Disconnect's wait reaches zero
        ' even when the result is ignored.
        Threading.Interlocked.Decrement(m_iSendsPending)
        If m_bDisposed Then Return
        ' After a remote close or an error, the result is dropped and EndSend is not called.
        If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST Then Return
        If m_eStatus = TCP_SOCKET_STATUS.TSS_ERROR Then Return
        Try
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            ' EndSend returns the number of bytes sent, which SentHandler passes on in
            ' evTcpSendComplete.
            iCnt = sbc.Socket.EndSend(ar)
            If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket Then
                If IsHandleCreated Then
                    BeginInvoke(New delegateSent(AddressOf SentHandler), iCnt)
                End If
            End If
        Catch ex As Exception
            If m_sbc IsNot Nothing Then
                If IsHandleCreated Then
                    BeginInvoke(New delegateError(AddressOf ErrorHandler), "SendCallback - ", ex)
                End If
            End If
        End Try
    End Sub

    'Empfangen beendet
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim iCnt As Integer
        If m_bDisposed Then Return
        If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST Then Return
        If m_eStatus = TCP_SOCKET_STATUS.TSS_ERROR Then Return
        Try
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            ' EndReceive returns the byte count. Zero means the peer closed its side of the
            ' connection.
            iCnt = sbc.Socket.EndReceive(ar)
            If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket Then
                If iCnt > 0 Then
                    ' The data is copied out because the next BeginReceive reuses Buffer. Example:
                    ' 300 bytes arrive, so r has indexes 0 to 299.
                    Dim r(iCnt - 1) As Byte
                    Array.Copy(sbc.Buffer, r, iCnt)
                    If IsHandleCreated Then
                        BeginInvoke(New delegateReceiveData(AddressOf ReceiveHandler), r)
                        If m_sbc IsNot Nothing AndAlso Not m_sbc.bDisconnecting Then
                            ' Posted after the data, so on the UI thread ReceiveHandler runs
                            ' before the next BeginReceive is issued. Only one receive is
                            ' outstanding at a time, and chunks arrive in order.
                            BeginInvoke(New delegateBeginReceive(AddressOf BeginReceiveHandler), BeginReceiveCaller.BRC_ReceiveCallback)
                        End If
                    End If
                Else
                    If IsHandleCreated Then
                        If m_sbc.bDisconnecting Then
                            BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF)
                        Else
                            BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Closing the socket aborts the pending receive, so after a local disconnect that
            ' exception is not reported.
            If m_sbc IsNot Nothing AndAlso m_eStatus <> TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF Then
                If IsHandleCreated Then
                    BeginInvoke(New delegateError(AddressOf ErrorHandler), "ReceiveCallback - " & ex.ToString, ex)
                End If
            End If
        End Try
    End Sub

    'Delegate für Senden beendet
    Private Sub SentHandler(ByVal iCnt As Integer)
        ' Runs on the UI thread. The status moves to TSS_SENT only from a connection state, so a
        ' late completion cannot overwrite LISTENING, DISCONNECTING, a DISCONNECTED state or
        ' ERROR.
        If m_bDisposed Then Return
        If m_sbc Is Nothing Then Return
        If m_sbc.bDisconnecting Then Return
        RaiseEvent evTcpSendComplete(Me, iCnt)
        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_ACCEPTED,
                 TCP_SOCKET_STATUS.TSS_CONNECTING,
                 TCP_SOCKET_STATUS.TSS_CONNECTED,
                 TCP_SOCKET_STATUS.TSS_RECEIVED,
                 TCP_SOCKET_STATUS.TSS_SENDING,
                 TCP_SOCKET_STATUS.TSS_SENT
                StatusHandler(TCP_SOCKET_STATUS.TSS_SENT)
        End Select
    End Sub

    ''' <summary>
    ''' Called on the UI thread only, from StatusHandler and through BeginInvoke from
    ''' ReceiveCallback. A False result keeps StatusHandler from showing the connection as up.
    ''' </summary>
    Private Function BeginReceiveHandler(ByVal e As BeginReceiveCaller) As Boolean
        If m_bDisposed Then Return False
        If m_sbc Is Nothing Then
            ' m_sbc being Nothing after either DISCONNECTED state is expected, because that state
            ' has already disposed it, so no error is raised.
            If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST OrElse _
               m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF Then
                'OK - The other stuff miss detects sometimes, that during BeginReceive the connection lost - by remote or by myself
            Else
                ErrorHandler("BeginReceive called from " & e.ToString & " failed - m_sbc Is Nothing while status=" & m_eStatus.ToString)
            End If
            Return False
        End If
        Try
            ' m_sbc is passed as the state object, so ReceiveCallback can check that the result
            ' still belongs to the current socket.
            m_sbc.Socket.BeginReceive(m_sbc.Buffer, 0, m_sbc.Buffer.Length, Net.Sockets.SocketFlags.None, AddressOf ReceiveCallback, m_sbc)
            Return True
        Catch ex As Exception
            ErrorHandler("BeginReceive called from " & e.ToString & " failed while status=" & m_eStatus.ToString & " - ", ex)
            Return False
        End Try
    End Function

    'Delegate für Receive Daten abholen
    Private Sub ReceiveHandler(ByVal bytes As Byte())
        ' Uses the same guards and the same status rule as SentHandler, but moves the status to
        ' TSS_RECEIVED.
        If m_bDisposed Then Return
        If m_sbc Is Nothing Then Return
        If m_sbc.bDisconnecting Then Return
        RaiseEvent evTcpDataArrival(Me, bytes)
        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_ACCEPTED,
                 TCP_SOCKET_STATUS.TSS_CONNECTING,
                 TCP_SOCKET_STATUS.TSS_CONNECTED,
                 TCP_SOCKET_STATUS.TSS_RECEIVED,
                 TCP_SOCKET_STATUS.TSS_SENDING,
                 TCP_SOCKET_STATUS.TSS_SENT
                StatusHandler(TCP_SOCKET_STATUS.TSS_RECEIVED)
        End Select
    End Sub

    'Fehlerbehandlung
    Private Sub ErrorHandler(ByVal sMsg As String, Optional ByVal ex As Exception = Nothing)
        If m_bDisposed Then Return
        If ex IsNot Nothing Then
            ' The exception is matched by its type name and then by ErrorCode.
            Select Case ex.GetType.Name
                Case "SocketException"
                    Dim se As System.Net.Sockets.SocketException = CType(ex, System.Net.Sockets.SocketException)
                    Select Case se.ErrorCode
                        ' These codes count as a remote close. The status changes, m_sbc is
                        ' disposed, and no evTcpError is raised.
                        Case 10053, 10054   '10054=Connection reset by peer
                            StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST)
                            DisposeObj(m_sbc)
                            Return
                        Case 10048  'Die normalen Fehlermeldungen sind deutsch und unbrauchbar
                            ' Example: Listen on a busy port 8080 gives "Listen: Bind failed -
                            ' Error 10048: Port 8080 is already in use!".
                            sMsg = sMsg & "Error " & se.ErrorCode & ": Port " & m_sbc.Cep.Port & " is already in use!"
                        Case Else
                            '10049: Try other address with same port (same cause as in 10048 but with different IP)
                            '10051: Zielhost nicht erreichbar
                            '10052: Netze beim Zielhost nicht erreichbar
                            sMsg = sMsg & "Error " & se.ErrorCode & ": " & se.Message
                    End Select
                Case Else
                    sMsg = sMsg & ex.ToString & " in status=" & m_eStatus.ToString
            End Select
        End If
        ' The error event comes first. TSS_ERROR then disposes m_sbc and appends the message to
        ' the status label.
        RaiseEvent evTcpError(Me, sMsg)
        StatusHandler(TCP_SOCKET_STATUS.TSS_ERROR, sMsg)
    End Sub

    'Statushandling
    Private Sub StatusHandler(ByVal eStatus As TCP_SOCKET_STATUS,
                              Optional ByVal sCmt As String = "")
        ' Must run on the UI thread because it writes to the labels, so callbacks reach it only
        ' through BeginInvoke. m_eStatus is stored before any side effect.
        If m_bDisposed Then Return
        m_eStatus = eStatus
        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_IDLE
                pbStatus.BackColor = System.Drawing.SystemColors.Control
                labStatus.Text = "Idle"
                labDir.Text = ""
            Case TCP_SOCKET_STATUS.TSS_LISTENING
                pbStatus.BackColor = System.Drawing.Color.Blue
                labStatus.Text = "Listening..."
                labDir.Text = "<--"
            Case TCP_SOCKET_STATUS.TSS_ACCEPTED
                ' If BeginReceive fails, ErrorHandler has already switched to TSS_ERROR inside
                ' this call, and the labels keep the error display.
                If BeginReceiveHandler(BeginReceiveCaller.BRC_StatusHandler_ACCEPTED) Then
                    pbStatus.BackColor = System.Drawing.Color.Lime
                    labStatus.Text = "Connection accepted"
                    labDir.Text = "<--"
                End If
            Case TCP_SOCKET_STATUS.TSS_CONNECTING
                pbStatus.BackColor = System.Drawing.Color.Yellow
                labStatus.Text = "Connecting..."
                labDir.Text = "-->"
            Case TCP_SOCKET_STATUS.TSS_CONNECTED
                If BeginReceiveHandler(BeginReceiveCaller.BRC_StatusHandler_CONNECTED) Then
                    pbStatus.BackColor = System.Drawing.Color.Lime
                    labStatus.Text = "Connect OK"
                    labDir.Text = "-->"
                    ' Only raised for outgoing connections. An accepted connection raises no
                    ' connected event.
                    RaiseEvent evTcpConnected(Me)
                End If
            Case TCP_SOCKET_STATUS.TSS_RECEIVED
                pbStatus.BackColor = System.Drawing.Color.Lime
                labStatus.Text = "Receive OK"
            Case TCP_SOCKET_STATUS.TSS_SENDING
                pbStatus.BackColor = System.Drawing.Color.Yellow
                labStatus.Text = "Sending..."
            Case TCP_SOCKET_STATUS.TSS_SENT
                pbStatus.BackColor = System.Drawing.Color.Lime
                labStatus.Text = "Send OK"
            Case TCP_SOCKET_STATUS.TSS_DISCONNECTING
                pbStatus.BackColor = System.Drawing.Color.DarkGray  'Zwischenzustand nach 'Disconnect 
                labStatus.Text = "Disconnecting"
                labDir.Text = "-#-"
            Case TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST
                StartBlockingTime()    'Wait another cycle to avoid crash while timeout of action in form consumers (must be synchronized with form-internal fixed wait)
                labStatus.Text = "Disconnected by remote host"
                labDir.Text = "--#"
                ' The event is raised while the socket is still open, and the socket is closed
                ' afterwards. The by-myself case below does the reverse and disposes before
                ' raising evTcpClosed.
                RaiseEvent evTcpClosed(Me, False)
                If m_sbc IsNot Nothing Then
                    m_sbc.Socket.Close()        'Muss unmittelbar aufgelöst werden, sonst loopt das External_TcpOperation weiter, wird geschlossen, dann loopt es ins Leere. Also schon vorher...
                    DisposeObj(m_sbc)           'Wird später nochmals aufgerufen von außen?
                End If
            Case TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF
                StartBlockingTime()    'Wait another cycle to avoid crash while timeout of action in form consumers (must be synchronized with form-internal fixed wait)
                labStatus.Text = "Disconnected by myself"
                labDir.Text = "#--"
                DisposeObj(m_sbc)    'Wird später nochmals aufgerufen von außen?
                RaiseEvent evTcpClosed(Me, True)
            ' The error text arrives in sCmt and is appended below.
            Case TCP_SOCKET_STATUS.TSS_ERROR
                DisposeObj(m_sbc)    'Wird später nochmals aufgerufen von außen?
                pbStatus.BackColor = System.Drawing.Color.Red
                labDir.Text = "-?-"
        End Select
        If Len(sCmt) > 0 Then labStatus.Text = labStatus.Text & " " & sCmt
        labLocalAddress.Text = LocalCep.ToString
        labRemoteAddress.Text = RemoteCep.ToString
    End Sub

    'Hostname von MultiHoster aufgelöst ist verfügbar
    Private Sub ctlDnsHostName1_evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String) Handles ctlDnsHostName1.evDnsHostNameResult
        RaiseEvent evDnsHostNameResult(sender, hostnamestatus, sIpa, sHostName)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' One-shot. It ends the blocking window from StartBlockingTime, so IsBusy turns False
        ' again once m_sbc is gone.
        Timer1.Stop()
        pbStatus.BackColor = System.Drawing.Color.White
        m_bBlockingTime = False
    End Sub

    Private Sub ctlTcp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Sets the initial labels once the control loads.
        StatusHandler(TCP_SOCKET_STATUS.TSS_IDLE)
    End Sub

    Private Sub labStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles labStatus.Click
        Dim sLoc As String, sRem As String
        ' A server names the remote side as the origin. A client swaps them, so the text reads
        ' from the local address to the remote one.
        If IsTcpSvr Then
            sLoc = LocalCep.Address.ToString & " (localhost)"
            sRem = RemoteCep.Address.ToString & " (" & ctlDnsHostName1.GetHostName & ")"
        Else
            sLoc = RemoteCep.Address.ToString & " (" & ctlDnsHostName1.GetHostName & ")"
            sRem = LocalCep.Address.ToString & " (localhost)"
        End If
        MideVia_TextDisplay(labStatus.Text, "TCP/IP status for connection from " & sRem & " to " & sLoc, 10, -36, 500, 100)
    End Sub

    'CEP berechnen
    Private Function GetCEP(ByVal sHostNameOrAddress As String,
                            ByVal sTcpPort As String,
                            ByVal sModule As String) As Net.IPEndPoint
        ' Checks the port, then the host, then turns a literal or a DNS name into one endpoint,
        ' returning Nothing after raising an event on any failure.
        Dim bParsed As Boolean
        Dim ipAddr As New Net.IPAddress(0)
        Dim lPort As Integer = 0
        Dim ipEntry() As Net.IPAddress = Nothing
        Dim bMultipleIps As Boolean, bIpV4Found As Boolean
        Dim ipa As Net.IPAddress
        Dim sb As System.Text.StringBuilder

        GetCEP = Nothing
        Try
            sTcpPort = Trim(sTcpPort)
            ' IsNumeric also accepts forms like "80.0", which CInt turns into 80. A value too
            ' large for Integer makes CInt throw, which the catch reports as an invalid format.
            If IsNumeric(sTcpPort) Then
                lPort = CInt(sTcpPort)
            Else
                RaiseEvent evTcpError(Me, sModule & ": TCP-Port '" & sTcpPort & "' is not numeric")
                Return Nothing
            End If
        Catch ex As Exception
            RaiseEvent evTcpError(Me, sModule & ": Invalid TCP-Port format '" & sTcpPort & "'")
            Return Nothing
        End Try
        ' Example: 0 and 70000 are rejected, while 1 and 65535 pass.
        If lPort < 1 Or lPort > 65535 Then
            RaiseEvent evTcpError(Me, sModule & ": Invalid TCP-Port number " & lPort)
            Return Nothing
        End If
        If Len(sHostNameOrAddress) = 0 Then
            RaiseEvent evTcpError(Me, sModule & ": No IP address specified")
            Return Nothing
        End If
        'Try IPAddress.Parse using GetHostAddresses to avoid the reverse DNS query:
        bParsed = False
        Try
            ' An IPv4 or IPv6 literal parses here and skips DNS entirely.
            bParsed = Net.IPAddress.TryParse(sHostNameOrAddress, ipAddr)
        Catch ex As Exception
            RaiseEvent evTcpError(Me, sModule & ": Invalid chars in IP address string")
            Return Nothing
        End Try
        If Not bParsed Then
            Try
                bIpV4Found = False
                bMultipleIps = False
                sb = New System.Text.StringBuilder
                ' Only IPv4 entries count. With two IPv4 entries and one IPv6 entry, the first
                ' IPv4 is used, the warning lists both IPv4 addresses separated by ";", and the
                ' IPv6 entry is ignored.
                ipEntry = Net.Dns.GetHostAddresses(sHostNameOrAddress)
                For Each ipa In ipEntry
                    If (ipa.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                        If bIpV4Found Then
                            bMultipleIps = True
                            sb.Append(";")
                        Else
                            bIpV4Found = True
                            ipAddr = ipa
                        End If
                        sb.Append(ipa.ToString)
                    End If
                Next
                If Not bIpV4Found Then
                    RaiseEvent evTcpError(Me, sModule & ": No suitable IP address entry found in DNS for host '" & sHostNameOrAddress & "'")
                    Return Nothing
                End If
                If bMultipleIps Then
                    RaiseEvent evTcpWarning(Me, "TcpSocket.GetCEP for " & sModule & ": Multiple IP addresses available for '" & sHostNameOrAddress & "': " & sb.ToString & " - we are using the first one!")
                End If
            Catch ex As Exception
                RaiseEvent evTcpError(Me, sModule & ": Invalid host name or IP address '" & sHostNameOrAddress & "': " & ex.ToString)
                Return Nothing
            End Try
        End If
        ' ipAddr has been replaced either by the parsed literal or by the first IPv4 DNS entry.
        Return New System.Net.IPEndPoint(ipAddr, lPort)
    End Function

    Private Sub StartBlockingTime()
        'Used to avoid update errors when program runs very fast on multi-core CPU
        m_bBlockingTime = True
        pbStatus.BackColor = System.Drawing.Color.Black
        Timer1.Interval = 2000
        Timer1.Start()
    End Sub

End Class
