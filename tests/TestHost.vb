Imports System.Net.Sockets
Imports System.Text
Imports TelveRen

''' <summary>
''' The host program's part, as the tests need it: the TCP manager's pool, the protocol modules
''' handed in through evAddRcpModules, one listening port; and a raw TCP client for the tests.
''' </summary>
Friend Module TestHost

    Public Const PORT As String = "47110"
    Public HttpRoot As String
    Public ReadOnly Servers As New List(Of TestServer)
    Private s_bStarted As Boolean

    Public Sub Start()
        SyncLock Servers
            If s_bStarted Then Return
            s_bStarted = True
            HttpRoot = IO.Path.Combine(IO.Path.GetTempPath(), "telveren-http-" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(HttpRoot)
            Ui.Run(Sub()
                       TcpMgr.Init(Nothing, 20)
                       AddHandler TcpMgr.evAddRcpModules, AddressOf AddModules
                       If TcpMgr.Listen(PORT) Is Nothing Then Throw New InvalidOperationException("Listen failed")
                   End Sub)
        End SyncLock
    End Sub

    Private Sub AddModules(ByVal lstRcp As List(Of IRcp))
        lstRcp.Add(New cRcpSvrHttp(HttpRoot))
        lstRcp.Add(New cRcpSvrMirror)
        For Each oServer As TestServer In {New TestServer(TestServer.NAME_PWD, "secret"), New TestServer(TestServer.NAME_OPEN, "")}
            lstRcp.Add(oServer)
            SyncLock Servers
                Servers.Add(oServer)
            End SyncLock
        Next
    End Sub

    Public Function Connect() As TcpClient
        Start()
        Dim oClient As New TcpClient("127.0.0.1", CInt(PORT))
        oClient.ReceiveTimeout = 10000
        Return oClient
    End Function

    Public Sub Send(ByVal oClient As TcpClient, ByVal s As String)
        Dim ab() As Byte = Encoding.GetEncoding(28591).GetBytes(s)
        oClient.GetStream().Write(ab, 0, ab.Length)
    End Sub

    ''' <summary>Reads until the text holds sUntil, the peer closes or the timeout runs out.</summary>
    Public Function Receive(ByVal oClient As TcpClient, Optional ByVal sUntil As String = Nothing) As String
        Dim sb As New StringBuilder
        Dim ab(65535) As Byte
        Try
            Do
                Dim iCnt As Integer = oClient.GetStream().Read(ab, 0, ab.Length)
                If iCnt = 0 Then Exit Do
                sb.Append(Encoding.GetEncoding(28591).GetString(ab, 0, iCnt))
            Loop Until sUntil IsNot Nothing AndAlso sb.ToString().Contains(sUntil)
        Catch ex As IO.IOException
        End Try
        Return sb.ToString()
    End Function

End Module
