Imports TelveRen

Public Class ControlsTests

    <Fact>
    Public Sub DnsHostNameResolvesLoopback()
        ' The control is created, given its window handle by CreateControl and fed the address on
        ' the UI thread; the name lookup then finishes later, so the test polls the status instead
        ' of reading the name at once.
        Dim ctl As ctlDnsHostName = Ui.Run(Function()
                                               Dim c As New ctlDnsHostName
                                               c.CreateControl()
                                               c.SetIpAddress("127.0.0.1")
                                               Return c
                                           End Function)
        ' WaitFor keeps polling the status until it turns HNS_HostNameValid; the assertion fails
        ' if it returns false.
        Assert.True(Ui.WaitFor(Function() ctl.GetHostNameStatus() = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid))
        Assert.Equal("localhost", Ui.Run(Function() ctl.GetHostName()))
    End Sub

End Class
