Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks
Imports TelveRen

Public Class SmtpTests

    ''' <summary>
    ''' A small SMTP server on 127.0.0.1:25 (the client's fixed port) for one session: answers each
    ''' command, refuses the command that starts with sRefuse, and records every line it gets.
    ''' </summary>
    Private Class SmtpPeer
        Implements IDisposable

        ''' <summary>
        ''' The listener binds loopback port 25, so the test needs that port to be free.
        ''' </summary>
        Private ReadOnly m_oListener As New TcpListener(IPAddress.Loopback, 25)
        Private ReadOnly m_loLines As New List(Of String)
        ''' <summary>
        ''' The default "-" matches no command the client sends, so nothing is refused unless a
        ''' prefix is given.
        ''' </summary>
        Private ReadOnly m_sRefuse As String
        ''' <summary>
        ''' The accepted connection is kept so that Dispose can close it.
        ''' </summary>
        Private m_oClient As TcpClient

        Public Sub New(Optional ByVal sRefuse As String = "-")
            m_sRefuse = sRefuse
            m_oListener.Start()
            ' Serve runs on a thread-pool thread; the listener is already started, so a client may
            ' connect as soon as the constructor returns.
            Task.Run(AddressOf Serve)
        End Sub

        Public Function Lines() As String()
            SyncLock m_loLines
                ' The lines are copied under the lock because Serve adds to them on its own
                ' thread.
                Return m_loLines.ToArray()
            End SyncLock
        End Function

        Private Sub Serve()
            ' Exactly one connection is accepted; the session ends with it.
            m_oClient = m_oListener.AcceptTcpClient()
            Using oClient As TcpClient = m_oClient
                Dim oReader As New StreamReader(oClient.GetStream(), Encoding.ASCII)
                ' AutoFlush sends each reply at once, and NewLine makes every reply end with CR
                ' LF.
                Dim oWriter As New StreamWriter(oClient.GetStream(), Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim bData As Boolean = False
                Dim iAuthStep As Integer = 0
                oWriter.WriteLine("220 localhost ready")
                Do
                    Dim sLine As String = oReader.ReadLine()
                    ' ReadLine returns Nothing once the client closes its side.
                    If sLine Is Nothing Then Exit Do
                    SyncLock m_loLines
                        m_loLines.Add(sLine)
                    End SyncLock
                    ' In data mode every line is recorded as sent, dot-stuffed lines included, and
                    ' only a line holding just "." ends it.
                    If bData Then
                        If sLine = "." Then bData = False : oWriter.WriteLine("250 queued")
                    ElseIf sLine.StartsWith(m_sRefuse) Then
                        oWriter.WriteLine("550 refused")
                    ElseIf iAuthStep > 0 Then
                        ' After AUTH LOGIN, the step is 1: the next line, the user name, gets the
                        ' 334 reply and step 2; the line after that, the password, gets 235, and
                        ' (2 + 1) Mod 3 brings the step back to 0, ending the login.
                        oWriter.WriteLine(If(iAuthStep = 1, "334 UGFzc3dvcmQ6", "235 authenticated"))
                        iAuthStep = (iAuthStep + 1) Mod 3
                    ElseIf sLine.StartsWith("EHLO") Then
                        ' The multi-line EHLO reply offers AUTH LOGIN.
                        oWriter.WriteLine("250-localhost" & vbCrLf & "250-AUTH LOGIN PLAIN" & vbCrLf & "250 OK")
                    ElseIf sLine = "AUTH LOGIN" Then
                        iAuthStep = 1
                        oWriter.WriteLine("334 VXNlcm5hbWU6")
                    ElseIf sLine = "DATA" Then
                        bData = True
                        oWriter.WriteLine("354 end with a dot")
                    ElseIf sLine = "QUIT" Then
                        oWriter.WriteLine("221 bye")
                        ' Leaving the loop closes the connection through the Using block, which
                        ' the client sees as a disconnect.
                        Exit Do
                    Else
                        oWriter.WriteLine("250 OK")
                    End If
                Loop
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener also ends a Serve that is still waiting to accept, and closing
            ' the client ends a session that is still open.
            m_oListener.Stop()
            If m_oClient IsNot Nothing Then m_oClient.Close()
        End Sub
    End Class

    Private Shared Function NewClient(ByVal loStatus As List(Of String)) As cRcpClntSmtp
        TestHost.Start()
        Return Ui.Run(Function()
                          Dim oSmtp As New cRcpClntSmtp
                          ' Every status text is added to loStatus in the order the client raises
                          ' them.
                          AddHandler oSmtp.evStatusChanged, Sub(eStat As cRcpClntSmtp.SMTP_STATUS, eMode As cRcpClntSmtp.SMTP_MODE, ByRef sStatus As String) loStatus.Add(sStatus)
                          Return oSmtp
                      End Function)
    End Function

    <Fact>
    Public Sub SendEmailWithoutUserDeliversOneMail()
        Dim loStatus As New List(Of String)
        Using oPeer As New SmtpPeer
            Dim oSmtp As cRcpClntSmtp = NewClient(loStatus)
            ' Without a user the client greets with HELO and skips authentication; the body line
            ' ".dot" must go out as "..dot", so that a lone "." still ends the data.
            Assert.True(Ui.Run(Function() oSmtp.SendEmail("a@x.test", "b@y.test", "127.0.0.1", "", "", "Hi", "Line 1" & vbCrLf & ".dot")))
            ' The peer closes after QUIT, so all its lines are in once the client is disconnected.
            Assert.True(Ui.WaitFor(Function() loStatus.Contains("Disconnected")))
            Assert.Equal({"HELO 127.0.0.1", "MAIL FROM: <a@x.test>", "RCPT TO: <b@y.test>", "DATA",
                          "From: <a@x.test>", "To: <b@y.test>", "Subject: Hi", "", "Line 1", "..dot", ".", "QUIT"}, oPeer.Lines())
        End Using
        ' The first seven statuses must follow the session step by step, ending with success
        ' before the disconnect.
        Assert.Equal({"Waiting for SMTP server", "Wait for Hello", "Specify Sender", "Specify Receiver", "Prepare Data", "Send Data",
                      "Email was sent successful"}, Ui.Run(Function() loStatus.Take(7).ToArray()))
    End Sub

    <Fact>
    Public Sub CheckServerWithUserLogsIn()
        Dim loStatus As New List(Of String)
        Using oPeer As New SmtpPeer
            Dim oSmtp As cRcpClntSmtp = NewClient(loStatus)
            ' With a user the client greets with EHLO and logs in with AUTH LOGIN, sending the
            ' user name and then the password, each as Base64 of its ASCII bytes, and quits
            ' without sending mail.
            Assert.True(Ui.Run(Function() oSmtp.CheckServer("127.0.0.1", "user", "pa55")))
            Assert.True(Ui.WaitFor(Function() loStatus.Contains("Disconnected")))
            Assert.Contains("Connection to SMTP server is OK", Ui.Run(Function() loStatus.ToArray()))
            Assert.Equal({"EHLO 127.0.0.1", "AUTH LOGIN", Convert.ToBase64String(Encoding.ASCII.GetBytes("user")),
                          Convert.ToBase64String(Encoding.ASCII.GetBytes("pa55")), "QUIT"}, oPeer.Lines())
            Assert.False(Ui.Run(Function() oSmtp.IsBusy()))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedReceiverEndsInError()
        Dim loStatus As New List(Of String)
        ' The peer refuses the line starting with "RCPT"; the status then carries the server's
        ' reply after "Error: ", and the client stops before DATA and is no longer busy.
        Using oPeer As New SmtpPeer("RCPT")
            Dim oSmtp As cRcpClntSmtp = NewClient(loStatus)
            Ui.Run(Sub() oSmtp.SendEmail("a@x.test", "b@y.test", "127.0.0.1", "", "", "Hi", "text"))
            Assert.True(Ui.WaitFor(Function() loStatus.Contains("Error: 550 refused")))
            Assert.DoesNotContain("DATA", oPeer.Lines())
            Assert.False(Ui.Run(Function() oSmtp.IsBusy()))
        End Using
    End Sub

    ''' <summary>
    ''' A missing subject, a missing content or a recipient with a line break in it must each end in
    ''' their own single error status.
    ''' </summary>
    <Theory>
    <InlineData("b@y.test", "", "text", "Error: Missing subject")>
    <InlineData("b@y.test", "Hi", "", "Error: Missing content")>
    <InlineData("b@y.test" & vbCrLf & "RCPT TO: <c@z.test>", "Hi", "text", "Error: Invalid 'mailto'")>
    Public Sub InvalidInputEndsInErrorWithoutConnecting(ByVal sTo As String, ByVal sSubject As String, ByVal sText As String, ByVal sError As String)
        Dim loStatus As New List(Of String)
        Dim oSmtp As cRcpClntSmtp = NewClient(loStatus)
        ' No SmtpPeer runs in these cases; the single status below shows the input is rejected
        ' before any connection is tried.
        Ui.Run(Sub() oSmtp.SendEmail("a@x.test", sTo, "127.0.0.1", "", "", sSubject, sText))
        Assert.Equal({sError}, Ui.Run(Function() loStatus.ToArray()))
        Assert.False(Ui.Run(Function() oSmtp.IsBusy()))
    End Sub

End Class
