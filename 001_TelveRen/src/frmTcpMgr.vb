Option Strict Off
Option Explicit On
Imports System.Text
Imports MideViaLib

Public Class frmTcpMgr
#Region "Variablen & Objekte"
    Private Const cnstTcpHeight As Integer = 16

    Private m_StringEncoder As System.Text.Encoding = System.Text.Encoding.Default
    Private m_lInstances As Integer = 200
    Public WithEvents m_oTcpList As New List(Of ctlTcpRcp)
#End Region

#Region "Startup/Shutdown-Procedures"
    Friend Sub New()
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler ctlTcpRcp.evCheckIpAddress, AddressOf CheckIpAddressHandler
        ' These are Shared events of ctlTcpRcp, so the handlers run for every ctlTcpRcp in the
        ' process, including controls that are not in this pool.
        AddHandler ctlTcpRcp.evConnectionRequest, AddressOf ConnectionRequestHandler
        AddHandler ctlTcpRcp.evAddRcpModules, AddressOf AddRcpModulesHandler
    End Sub

#Region "Events for Control: CateChase"
    Public Event evAddRcpModules(ByVal lstRcp As List(Of IRcp))
    ''' <summary>
    ''' bOk is ByRef so host handlers can change it. The result then travels back through
    ''' CheckIpAddressHandler to the control that asked.
    ''' </summary>
    Public Event evCheckIpAddress(ByVal cep As System.Net.IPEndPoint, ByRef bOk As Boolean)
#End Region

    Public Sub Init(Optional ByVal StringEncoder As Text.Encoding = Nothing, Optional ByVal lInstances As Integer = 200)
        ' neuer Parameter lInstances, Default =200
        ' Vorbesetzung m_StringEncoder von home nach guest verschoben, damit es auf beiden Seiten zur gleichen Konversion kommt!
        LogMgr.LogMsg(Me, "TcpMgr.Init creates " & lInstances & " TCP-controls...", 1)
        m_lInstances = lInstances
        ' Init fills the pool up to the cap at once. A second Init creates only what is missing
        ' and never removes controls when lInstances is lowered.
        For i As Integer = 1 To m_lInstances
            CreateNewTcpInstance()
        Next
        If Not StringEncoder Is Nothing Then m_StringEncoder = StringEncoder
        'avoids visual flickering on startup
        Me.Show()
        Me.Hide()
        LogMgr.LogMsg(Me, "TcpMgr.Init OK!", 1)
    End Sub

    ''' <summary>
    ''' Make TCP connection to a remote socket.
    ''' </summary>
    ''' <param name="oInitiator">The initiator of this connection (a RCP protocol module)</param>
    ''' <param name="sIpAddress">IP-Address of remote socket (can be IPv4 as well as IPv6).</param>
    ''' <param name="sTcpPort">TCP-Port of remote socket.</param>
    ''' <param name="StringEncoder">Character Encoding for transmitted strings</param>
    ''' <param name="bNoDelay">Don't use Nagle-Algorithm for transmitting small data packets</param>
    ''' <returns>An active TCP control-instance for the requested connection, or NOTHING</returns>
    ''' <remarks>Caller should add evHttpRequest-handling.</remarks>
    Public Function Connect(ByVal oInitiator As IRcp, ByVal sIpAddress As String, ByVal sTcpPort As String, Optional ByVal StringEncoder As Text.Encoding = Nothing, Optional ByVal bNoDelay As Boolean = True) As ctlTcpRcp
        Dim sMod As String

        sMod = "TcpMgr.Connect " & oInitiator.Protocol & " -> " & sIpAddress & ":" & sTcpPort
        If StringEncoder Is Nothing Then StringEncoder = m_StringEncoder
        Dim oTcp As ctlTcpRcp = GetFreeTcpCtl(sMod)
        ' Nothing here means the pool is full, and GetFreeTcpCtl has already shown a message.
        If Not oTcp Is Nothing Then
            If oTcp.Connect(oInitiator, sIpAddress, sTcpPort, StringEncoder, bNoDelay) Then Return oTcp
        End If
        Return Nothing
    End Function

    Public Event evHttpRequest(ByRef sPath As String, ByRef sQuery As String)

    ''' <summary>
    ''' ByRef lets handlers rewrite sPath and sQuery for the caller.
    ''' </summary>
    Friend Sub TelveRen_AnnounceHttpRequest(ByRef sPath As String, ByRef sQuery As String)
        RaiseEvent evHttpRequest(sPath, sQuery)
    End Sub

    Friend Sub LanguageHandler()
        Me.Text = " " & MideVia_AppFamily & " " & MideVia_AppComponent & " - " & f_ml.GetRow(106, "TCP/IP Verbindungs Liste")
        labNr.Text = f_ml.GetRow(107, "Nr.")
        LabLocalIP.Text = f_ml.GetRow(108, "lokale IP")
        labRemoteIP.Text = f_ml.GetRow(109, "Gegenstelle IP")
        labRemoteHostName.Text = f_ml.GetRow(116, "Remote hostname (DNS)")
        labTCPstatus.Text = f_ml.GetRow(110, "TCP Status")
        labRCPstatus.Text = f_ml.GetRow(111, "Protocol modules [home <--> guest]: RCP Status")
    End Sub

    ''' <summary>
    ''' Start TCP domain server.
    ''' </summary>
    ''' <param name="sTcpPort">Local TCP-Port to listen to.</param>
    ''' <param name="sHostNameOrAddress">Local interface to listen on (optional, blank=all).</param>
    ''' <param name="bNoDelay">Don't use Nagle-Algorithm for transmitting small data packets</param>
    ''' <returns>An active TCP control-instance waiting for connection requests, or NOTHING</returns>
    Public Function Listen(ByVal sTcpPort As String, Optional ByVal sHostNameOrAddress As String = "", Optional ByVal bNoDelay As Boolean = True) As ctlTcpRcp
        Dim oTcp As ctlTcpRcp = GetFreeTcpCtl("Listen on TCP/IP-Port " & sTcpPort)
        If Not oTcp Is Nothing Then
            If oTcp.Listen(sTcpPort, sHostNameOrAddress, bNoDelay) Then Return oTcp
        End If
        Return Nothing
    End Function

#End Region

#Region "Internal Eventhandling"
    Private Sub CheckIpAddressHandler(ByVal sender As ctlTcpRcp, ByVal cep As System.Net.IPEndPoint, ByRef bOk As Boolean)
        RaiseEvent evCheckIpAddress(cep, bOk)
    End Sub

    Private Sub ConnectionRequestHandler(ByVal sender As ctlTcpRcp, ByVal sbc As ctlTcpSock.cSockBufCep)
        Dim oTcp As ctlTcpRcp = GetFreeTcpCtl("Connection Request from " & sbc.Socket.RemoteEndPoint.ToString)
        If Not oTcp Is Nothing Then
            ' The listener's pool index is passed on. IndexOf returns -1 if the sender is not in
            ' m_oTcpList, which the shared events make possible. If the pool is full, this manager
            ' accepts nothing.
            oTcp.Accept(m_oTcpList.IndexOf(sender), sbc, m_StringEncoder)
        End If
    End Sub

    Private Sub AddRcpModulesHandler(ByVal lstRcp As List(Of IRcp))
        RaiseEvent evAddRcpModules(lstRcp)
    End Sub

    Private Sub frmTcpMgr_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only on ABEND does the close go ahead. Otherwise the window is just hidden, so the pool
        ' and its open connections stay alive.
        If MideVia_AppStatus = APPSTATUS.ABEND Then
            m_oTcpList.Clear()
        Else
            Me.Hide()
            e.Cancel = True
        End If
    End Sub
#End Region

#Region "private Functions"
    ''' <summary>
    ''' Get a free element of the TCP-pool, resp. add a new element if "not enough"
    ''' </summary>
    ''' <param name="sRequester">Description of requester (for tracing only)</param>
    ''' <returns>The object reference of a free pool element, resp. NOTHING on error or overflow</returns>
    Private Function GetFreeTcpCtl(ByVal sRequester As String) As ctlTcpRcp
        Dim oTcp As ctlTcpRcp

        ' The lowest-indexed idle control is reused first. A new one is created only when all are
        ' busy.
        For Each oTcp In m_oTcpList
            If Not oTcp.IsBusy Then Return oTcp
        Next
        oTcp = CreateNewTcpInstance()
        If oTcp Is Nothing Then
            'Maximale Anzahl an Polling Threads erreicht!
            MideVia_Msg(Me, 4, f_ml.GetRow(112, "TCP-Manager"), f_ml.GetRow(113, "Die maximale Anzahl TCP/IP-Verbindungen ist erreicht.\rDie aktuelle Verbindungsanforderung von ") & sRequester & f_ml.GetRow(114, " kann daher nicht mehr bedient werden."), f_ml.GetRow(115, "Beenden Sie andere Verbindungen und versuchen Sie es dann erneut!"), Nothing, "", "GetFreeTcpCtl", 4, False, False)
        End If
        Return oTcp
    End Function

    ''' <summary>
    ''' Add a TCP-control to the pool and display it on screen.
    ''' </summary>
    ''' <returns>The object reference of the new TCP-instance</returns>
    Private Function CreateNewTcpInstance() As ctlTcpRcp
        Dim lIdx As Integer
        Dim ctlTcp As ctlTcpRcp

        lIdx = m_oTcpList.Count
        'check for max. number of instances
        If lIdx >= m_lInstances Then Return Nothing
        ctlTcp = New ctlTcpRcp
        m_oTcpList.Add(ctlTcp)
        ctlTcp.Parent = Me
        ' Rows sit below the header labels at y=5, one per index. For example, index 0 is at y=20
        ' and index 3 is at y=20+16*3=68.
        ctlTcp.Location = New System.Drawing.Point(2, 20 + cnstTcpHeight * lIdx)
        ctlTcp.Height = cnstTcpHeight
        ' This index is the same position that IndexOf later reports for this control.
        ctlTcp.Init(lIdx)
        ctlTcp.Visible = True
        Me.Controls.Add(ctlTcp)
        Return ctlTcp
    End Function
#End Region

End Class
