''' <summary>
''' The host program's part for the TelveRen library, started from the command line:
'''   serve PORT ROOT [PASSWORD]        HTTP (files under ROOT), echo and line-protocol server
'''   login HOST PORT PASSWORD          line-protocol client: logs in, then out
'''   mail SERVER FROM TO SUBJECT TEXT [USER PASSWORD]
'''   check SERVER [USER PASSWORD]      SMTP client
'''   hosts FILE                        host-table check and editor
''' </summary>
Module Program

    ''' <summary>
    ''' Runs one command-line action of the TelveRen library and returns its exit code. Main picks
    ''' the action, which registers its event handlers and starts its work; Main then runs the
    ''' Windows message loop until some handler calls Finish. Finish stores the exit code, marks the
    ''' run as done and ends the loop. s_iExitCode and s_bDone are shared by all handlers, so a
    ''' handler only sets 0 on success and leaves the final call to Finish.
    ''' </summary>
    Private Const NPL_NAME As String = "ExampleNpl"
    Private Const NPL_KEY As String = "TelveRen example key"

    ''' <summary>
    ''' Starts at 1, so any end that never reached a success state reports failure.
    ''' </summary>
    Private s_iExitCode As Integer = 1
    ''' <summary>
    ''' Set by Finish, so Main skips Application.Run when an action has already finished before the
    ''' loop starts.
    ''' </summary>
    Private s_bDone As Boolean = False

    ''' <summary>The line-protocol server, answering the password given to serve.</summary>
    Private Class ExampleServer
        Inherits cRcpSvrNplBase

        Private ReadOnly m_sPwd As String

        Public Sub New(ByVal sPwd As String)
            MyBase.New(NPL_NAME, NPL_NAME, NPL_KEY)
            m_sPwd = sPwd
        End Sub

        ''' <summary>
        ''' Answers each password request with the password given to serve; it is "" when serve had
        ''' no PASSWORD.
        ''' </summary>
        Private Sub OnGetRcpPassword(ByRef sPwd As String, ByVal bPwdEncryption As Boolean) Handles MyBase.evGetRcpPassword
            sPwd = m_sPwd
        End Sub
    End Class

    Function Main(ByVal asArgs() As String) As Integer
        ' Lowercased so "Serve" also matches; with no arguments it is "", which falls through to
        ' the usage text.
        Dim sCmd As String = If(asArgs.Length > 0, LCase(asArgs(0)), "")
        ' Missing optional arguments are empty.
        Dim asOpt() As String = asArgs.Concat({"", "", ""}).ToArray()
        TcpMgr.Init(Nothing, 20)
        Select Case True
            Case sCmd = "serve" AndAlso asArgs.Length >= 3
                ' For "serve 8080 C:\www", asArgs has 3 entries, so asOpt(3) is one of the padding
                ' entries and the password is "".
                Serve(asArgs(1), asArgs(2), asOpt(3))
            Case sCmd = "login" AndAlso asArgs.Length = 4
                Login(asArgs(1), asArgs(2), asArgs(3))
            ' Smtp gets the padded array, so USER and PASSWORD are "" when absent: for "check
            ' host", asOpt(2) and asOpt(3) are both "".
            Case sCmd = "mail" AndAlso asArgs.Length >= 6, sCmd = "check" AndAlso asArgs.Length >= 2
                Smtp(sCmd, asOpt)
            Case sCmd = "hosts" AndAlso asArgs.Length = 2
                ' Attached before Check, so the event is still caught if Check raises it at once;
                ' Finish then stops Main from entering the loop.
                AddHandler HostTab.evHostTabReady, Sub(sName, sIp)
                                                       Console.WriteLine("Host table ready: " & sName & " " & sIp)
                                                       Finish(0)
                                                   End Sub
                HostTab.Check(asArgs(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostServices.txt"), "NPL,HTTP,ECHO")
            Case Else
                Console.WriteLine("usage: serve PORT ROOT [PASSWORD] | login HOST PORT PASSWORD | mail SERVER FROM TO SUBJECT TEXT [USER PASSWORD] | check SERVER [USER PASSWORD] | hosts FILE")
                ' Returns before the loop, so no handler is left waiting.
                Return 2
        End Select
        If Not s_bDone Then Application.Run()
        Return s_iExitCode
    End Function

    Private Sub Finish(ByVal iExitCode As Integer)
        s_iExitCode = iExitCode
        s_bDone = True
        ' Ends Application.Run. If Run has not started yet, s_bDone keeps Main from starting it.
        Application.ExitThread()
    End Sub

    Private Sub Serve(ByVal sPort As String, ByVal sRoot As String, ByVal sPwd As String)
        ' Registered before Listen, so it is in place whenever TcpMgr raises evAddRcpModules.
        AddHandler TcpMgr.evAddRcpModules, Sub(lstRcp As List(Of IRcp))
                                               lstRcp.Add(New cRcpSvrHttp(sRoot))
                                               lstRcp.Add(New cRcpSvrMirror)
                                               lstRcp.Add(New ExampleServer(sPwd))
                                           End Sub
        If TcpMgr.Listen(sPort) Is Nothing Then
            Finish(1)
            Return
        End If
        Console.WriteLine("Serving HTTP, Mirror and " & NPL_NAME & " on port " & sPort & "; close the connection list to end.")
        TcpMgr.Show()
        ' Hiding or closing the connection list ends the program with 0.
        AddHandler TcpMgr.VisibleChanged, Sub() If Not TcpMgr.Visible Then Finish(0)
    End Sub

    Private Sub Login(ByVal sHost As String, ByVal sPort As String, ByVal sPwd As String)
        Dim oClient As New cRcpClntNplBase("Example", NPL_NAME, Environment.UserName, NPL_KEY, "0.0")
        Dim sLastStatus As String = ""
        ' After a valid login it sets 0 and logs out; on CONSTAT_CLOSED it finishes with that
        ' code. So the exit code is 0 only if the login was valid before the connection closed,
        ' and 1 otherwise.
        Dim hIdle As EventHandler = Sub()
                                        If oClient.GetStatus() <> sLastStatus Then
                                            sLastStatus = oClient.GetStatus()
                                            Console.WriteLine("Status: " & sLastStatus)
                                        End If
                                        Select Case oClient.RcpGetConStat()
                                            Case cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID
                                                Console.WriteLine("Logged in, logging out")
                                                s_iExitCode = 0
                                                oClient.RcpLogout()
                                            Case cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED
                                                Finish(s_iExitCode)
                                        End Select
                                    End Sub
        ' Idle comes after each batch of messages, so every status the client takes is seen.
        AddHandler Application.Idle, hIdle
        ' If the connect cannot be started, the program ends with 1 before any status is seen.
        If Not oClient.RcpConnect(sHost, sHost, sPort, sPwd, Nothing) Then Finish(1)
    End Sub

    ''' <summary>Prints each status of the SMTP client and ends on the last one.</summary>
    Private Sub Smtp(ByVal sCmd As String, ByVal asArgs() As String)
        Dim oSmtp As New cRcpClntSmtp
        ' A success status sets 0 and a later Disconnected ends with 0. An Error or Disconnected
        ' that comes before any success ends with 1.
        AddHandler oSmtp.evStatusChanged, Sub(eStat As cRcpClntSmtp.SMTP_STATUS, eMode As cRcpClntSmtp.SMTP_MODE, ByRef sStatus As String)
                                              Console.WriteLine("SMTP status: " & sStatus)
                                              Select Case eStat
                                                  Case cRcpClntSmtp.SMTP_STATUS.SMTPSTAT_Email_was_sent_successful, cRcpClntSmtp.SMTP_STATUS.SMTPSTAT_Connection_to_SMTP_server_is_OK
                                                      s_iExitCode = 0
                                                  Case cRcpClntSmtp.SMTP_STATUS.SMTPSTAT_Disconnected, cRcpClntSmtp.SMTP_STATUS.SMTPSTAT_Error
                                                      Finish(s_iExitCode)
                                              End Select
                                          End Sub
        Dim bStarted As Boolean
        If sCmd = "mail" Then
            ' Passes FROM, TO, SERVER, USER, PASSWORD, SUBJECT and TEXT in that order.
            bStarted = oSmtp.SendEmail(asArgs(2), asArgs(3), asArgs(1), asArgs(6), asArgs(7), asArgs(4), asArgs(5))
        Else
            bStarted = oSmtp.CheckServer(asArgs(1), asArgs(2), asArgs(3))
        End If
        If Not bStarted Then Finish(1)
    End Sub

End Module
