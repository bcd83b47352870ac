''' <summary>
''' Shows one IP address in a list row, passes it to a host-name control and a ping control with
''' interval 60, and ToString joins address, host name and ping info.
''' </summary>
Public Class ctlDnsIpInfoListItem
    Public Sub SetIpa(ByVal sIpa As String)
        labIpa.Text = sIpa
        ctlDnsHostName1.SetIpAddress(sIpa)
        ctlPingInfo1.SetIpAddress(sIpa)
        ctlPingInfo1.SetInterval(60)

    End Sub

    Public Overrides Function ToString() As String
        Return labIpa.Text & ": " & ctlDnsHostName1.GetHostName() & " - " & ctlPingInfo1.GetPingInfo()

    End Function

End Class
