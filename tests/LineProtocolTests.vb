Imports System.Net.Sockets
Imports TelveRen

Public Class LineProtocolTests

    ''' <summary>The host's line-protocol client: keeps the lines that reach subclasses.</summary>
    Private Class TestClient
        Inherits cRcpClntNplBase

        ''' <summary>
        ''' Holds every line passed to evRcpLineReceived, in the order they arrive.
        ''' </summary>
        Public ReadOnly Lines As New List(Of String)

        Public Sub New(ByVal sServerName As String)
            MyBase.New("Tester", sServerName, "tester", TestServer.KEY, "0.0")
        End Sub

        Private Sub OnLine(ByRef sLine As String, ByRef sRsp As String, ByRef sCmdId As String, ByRef bProcessed As Boolean) Handles MyBase.evRcpLineReceived
            Lines.Add(sLine)
            ' Setting bProcessed marks the line as handled by this client.
            bProcessed = True
        End Sub
    End Class

    ''' <summary>
    ''' RcpConnect returning True only means the connection was started; whether login succeeds is
    ''' seen later by polling the connection state.
    ''' </summary>
    Private Shared Function Login(ByVal sServerName As String, ByVal sPwd As String) As TestClient
        TestHost.Start()
        Return Ui.Run(Function()
                          Dim oClient As New TestClient(sServerName)
                          Assert.True(oClient.RcpConnect("127.0.0.1", "localhost", TestHost.PORT, sPwd, Nothing))
                          Return oClient
                      End Function)
    End Function

    ''' <summary>
    ''' Polls the host's server modules until one with this name is in the given state; if WaitFor
    ''' gives up, oServer stays Nothing, which is why callers assert NotNull.
    ''' </summary>
    Private Shared Function ServerIn(ByVal sName As String, ByVal eStat As cRcpSvrNplBase.CONSTAT) As TestServer
        Dim oServer As TestServer = Nothing
        Ui.WaitFor(Function()
                       oServer = TestHost.Servers.FirstOrDefault(Function(s) s.Name = sName AndAlso s.RcpGetConStat() = eStat)
                       Return oServer IsNot Nothing
                   End Function)
        Return oServer
    End Function

    <Fact>
    Public Sub LoginWithPasswordThenLogoutClosesBoth()
        ' "secret" is the password the NAME_PWD server accepts, as the wrong password in the next
        ' test shows.
        Dim oClient As TestClient = Login(TestServer.NAME_PWD, "secret")
        Assert.True(Ui.WaitFor(Function() oClient.RcpGetConStat() = cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID))
        Dim oServer As TestServer = ServerIn(TestServer.NAME_PWD, cRcpSvrNplBase.CONSTAT.CONSTAT_AUTHVALID)
        Assert.NotNull(oServer)

        ' The client's logout must close both ends: the client reaches CLOSED, and the server side
        ' loses its TCP connection and goes back to IDLE.
        Ui.Run(Sub() oClient.RcpLogout())
        Assert.True(Ui.WaitFor(Function() oClient.RcpGetConStat() = cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED))
        ' The server module is disposed with its closed connection.
        Assert.True(Ui.WaitFor(Function() Not oServer.IsTcpConnected() AndAlso oServer.RcpGetConStat() = cRcpSvrNplBase.CONSTAT.CONSTAT_IDLE))
    End Sub

    <Fact>
    Public Sub WrongPasswordEndsInAuthFailedAndClosedClient()
        ' A rejected password shows on the client only as CLOSED, and no server module may reach
        ' AUTHVALID.
        Dim oClient As TestClient = Login(TestServer.NAME_PWD, "wrong")
        Assert.True(Ui.WaitFor(Function() oClient.RcpGetConStat() = cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED))
        Assert.Empty(Ui.Run(Function() TestHost.Servers.Where(Function(s) s.RcpGetConStat() = cRcpSvrNplBase.CONSTAT.CONSTAT_AUTHVALID).ToArray()))
    End Sub

    <Fact>
    Public Sub LoginWithoutPasswordThenCommandsAreAnswered()
        Dim oClient As TestClient = Login(TestServer.NAME_OPEN, "")
        Assert.True(Ui.WaitFor(Function() oClient.RcpGetConStat() = cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID))
        Assert.NotNull(ServerIn(TestServer.NAME_OPEN, cRcpSvrNplBase.CONSTAT.CONSTAT_AUTHVALID))

        ' With an id, the response line carries rsp=, then id=7, then a time= field, separated by
        ' tabs.
        Assert.True(Ui.Run(Function() oClient.RcpSendCmd("get time", "7")))
        Assert.True(Ui.WaitFor(Function() oClient.Lines.Any(Function(s) s.StartsWith("rsp=get time OK" & vbTab & "id=7" & vbTab & "time="))))
        ' Without an id, the response is only "rsp=echo on OK", with no id field.
        Assert.True(Ui.Run(Function() oClient.RcpSendCmd("echo on")))
        Assert.True(Ui.WaitFor(Function() oClient.Lines.Contains("rsp=echo on OK")))
        Ui.Run(Sub() oClient.RcpLogout())
        Assert.True(Ui.WaitFor(Function() oClient.RcpGetConStat() = cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED))
    End Sub

    <Fact>
    Public Sub HostCommandBeforeLoginIsRefused()
        Using oSocket As TcpClient = TestHost.Connect()
            ' The raw socket sends the connect line and a command together, before any login; the
            ' server answers "connect OK" and then refuses the command, keeping its id and adding
            ' a cmt= field.
            TestHost.Send(oSocket, "connect Raw to " & TestServer.NAME_PWD & vbCrLf & "cmd=run job" & vbTab & "id=3" & vbCrLf)
            Assert.Equal("connect OK" & vbCrLf & "rsp=run job failed" & vbTab & "id=3" & vbTab & "cmt=not authorised" & vbCrLf,
                         TestHost.Receive(oSocket, "authorised" & vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub DelayedResponsesFromWorkerThreadsAllArrive()
        Using oSocket As TcpClient = TestHost.Connect()
            TestHost.Send(oSocket, "connect Raw to " & TestServer.NAME_OPEN & vbCrLf)
            Assert.Equal("connect OK" & vbCrLf, TestHost.Receive(oSocket, vbLf))
            ' No login is sent, so the server module stays in NOAUTH and is driven directly with
            ' RcpRespond.
            Dim oServer As TestServer = ServerIn(TestServer.NAME_OPEN, cRcpSvrNplBase.CONSTAT.CONSTAT_NOAUTH)
            ' Three rounds, so that the 100 ms timer takes the buffer in between.
            For iRound As Integer = 0 To 2
                ' 20000 responses per round are queued at the same time from thread-pool threads,
                ' and the 150 ms pause is longer than the 100 ms timer.
                Threading.Tasks.Parallel.For(0, 20000, Sub(i) oServer.RcpRespond("job " & iRound & "." & i, "", True))
                Threading.Thread.Sleep(150)
            Next
            oServer.RcpRespond("end", "", True)
            Dim sAnswer As String = TestHost.Receive(oSocket, "rsp=end" & vbCrLf)
            ' 3 rounds of 20000 jobs plus the "end" line give 60001 distinct lines; a line lost or
            ' cut apart by the concurrent writes would lower this count.
            Assert.Equal(60001, sAnswer.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Distinct().Count())
        End Using
    End Sub

End Class
