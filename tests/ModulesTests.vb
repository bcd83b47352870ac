Imports System.Net.Sockets
Imports TelveRen

Public Class ModulesTests

    <Fact>
    Public Sub HttpServesFileThroughTcpMgr()
        ' The host is started before anything is written into its HTTP root folder.
        TestHost.Start()
        IO.File.WriteAllText(IO.Path.Combine(TestHost.HttpRoot, "index.html"), "<p>hello</p>")
        Dim loRequests As New List(Of String)
        ' The handler records path and query joined by "?"; the expected "index.html?x=1" shows
        ' the path arrives without its leading slash and the query without its "?".
        Dim hRequest As frmTcpMgr.evHttpRequestEventHandler = Sub(ByRef sPath As String, ByRef sQuery As String) loRequests.Add(sPath & "?" & sQuery)
        AddHandler TcpMgr.evHttpRequest, hRequest
        Try
            Using oClient As TcpClient = TestHost.Connect()
                TestHost.Send(oClient, "GET /index.html?x=1 HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf)
                ' Receive reads until "</p>", the end of the body.
                Dim sAnswer As String = TestHost.Receive(oClient, "</p>")
                Assert.StartsWith("HTTP/1.1 200 OK" & vbCrLf, sAnswer)
                ' "<p>hello</p>" is 12 characters: 3 for "<p>", 5 for "hello" and 4 for "</p>".
                Assert.Contains("Content-Length: 12" & vbCrLf, sAnswer)
                Assert.Contains("Content-Type: text/html" & vbCrLf, sAnswer)
                Assert.Contains(vbCrLf & vbCrLf & "<p>hello</p>", sAnswer)
            End Using
            ' The recorded requests are read on the UI thread, where the list is filled.
            Assert.Contains("index.html?x=1", Ui.Run(Function() loRequests.ToArray()))
        Finally
            ' The handler is removed in Finally so that later tests' requests do not reach it.
            RemoveHandler TcpMgr.evHttpRequest, hRequest
        End Try
    End Sub

    ''' <summary>
    ''' A missing file gives 404; a parent folder step, plain or percent-encoded, a path starting
    ''' with several slashes and a drive letter all point outside the root and give 403.
    ''' </summary>
    <Theory>
    <InlineData("/missing.html", "404 Not Found")>
    <InlineData("/../secret.txt", "403 Forbidden")>
    <InlineData("/%2e%2e/secret.txt", "403 Forbidden")>
    <InlineData("///server/share/x.txt", "403 Forbidden")>
    <InlineData("/C:/boot.ini", "403 Forbidden")>
    Public Sub HttpRefusesMissingAndOutsideFiles(ByVal sPath As String, ByVal sStatus As String)
        Using oClient As TcpClient = TestHost.Connect()
            ' The response's HTTP version follows the request's, here HTTP/1.0.
            TestHost.Send(oClient, "GET " & sPath & " HTTP/1.0" & vbCrLf & vbCrLf)
            ' The module closes the connection after an error status; the header block ends.
            Dim sAnswer As String = TestHost.Receive(oClient)
            Assert.StartsWith("HTTP/1.0 " & sStatus & vbCrLf, sAnswer)
            Assert.EndsWith(vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf, sAnswer)
        End Using
    End Sub

    <Fact>
    Public Sub HttpSendsJpegAsImage()
        TestHost.Start()
        ' The ".jpg" extension alone decides the content type here.
        IO.File.WriteAllBytes(IO.Path.Combine(TestHost.HttpRoot, "pic.jpg"), New Byte() {&HFF, &HD8, &HFF})
        Using oClient As TcpClient = TestHost.Connect()
            TestHost.Send(oClient, "GET /pic.jpg HTTP/1.1" & vbCrLf & vbCrLf)
            ' Receive stops at the last two body bytes, read as characters, so it returns only
            ' once the whole three-byte body has arrived.
            Dim sAnswer As String = TestHost.Receive(oClient, ChrW(&HD8) & ChrW(&HFF))
            Assert.Contains("Content-Type: image/jpeg" & vbCrLf, sAnswer)
        End Using
    End Sub

    <Fact>
    Public Sub EchoMirrorsAfterHandshake()
        Using oClient As TcpClient = TestHost.Connect()
            ' The handshake line and "first", which has no line end, go out in one send; the
            ' answer shows that data after the handshake is mirrored as it stands, even without a
            ' line end.
            TestHost.Send(oClient, "connect ME to Mirror" & vbCrLf & "first")
            Assert.Equal("connect OK" & vbCrLf & "first", TestHost.Receive(oClient, "first"))
            ' The connection list shows the module that took the connection.
            Assert.True(Ui.WaitFor(Function() TcpMgr.m_oTcpList.Any(Function(c) c.Rcp IsNot Nothing AndAlso c.Rcp.Protocol = "Mirror")))
            TestHost.Send(oClient, "second line" & vbCrLf)
            ' Later lines are mirrored back unchanged, line end included.
            Assert.Equal("second line" & vbCrLf, TestHost.Receive(oClient, vbLf))
        End Using
    End Sub

End Class
