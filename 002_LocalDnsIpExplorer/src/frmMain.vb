Imports System.Net
Imports System.Net.Sockets
''' <summary>
''' Fills a list with the local host's IPv4 addresses and opens a frmLocalSegmentDnsIpExplorer
''' window for the network prefix of the address the user selects. Selecting an address hands the
''' text before its last dot to SetIpSegment and then calls Show.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only IPv4 addresses are listed. If there are none, the list stays empty.
        Dim hosts As IPAddress() = Dns.GetHostAddresses(Dns.GetHostName())
        For Each addr As IPAddress In hosts
            If addr.AddressFamily = AddressFamily.InterNetwork Then
                lbIpAdaptors.Items.Add(addr.ToString())
            End If
        Next

        ' Setting SelectedIndex raises SelectedIndexChanged, which opens the segment window before
        ' this form closes.
        If lbIpAdaptors.Items.Count = 1 Then
            lbIpAdaptors.SelectedIndex = 0
            Me.Close()
        End If
    End Sub

    Private Sub lbIpAdaptors_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbIpAdaptors.SelectedIndexChanged
        If lbIpAdaptors.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim sIpa As String = lbIpAdaptors.SelectedItem.ToString()
        If Len(sIpa) = 0 Then Exit Sub
        Dim isp As Integer = InStrRev(sIpa, ".") - 1
        ' With no dot, InStrRev returns 0, isp is -1, and no window opens.
        If isp > 0 AndAlso isp < sIpa.Length Then
            Dim sIpSeg As String = sIpa.Substring(0, isp)
            ' Each selection change opens a further window.
            Dim ifmLocalSegmentDnsIpExplorer As New frmLocalSegmentDnsIpExplorer()
            ifmLocalSegmentDnsIpExplorer.SetIpSegment(sIpSeg)
            ifmLocalSegmentDnsIpExplorer.Show()
        End If

    End Sub

End Class
