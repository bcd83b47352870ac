''' <summary>
''' Builds a window listing every address of one IP segment: SetIpSegment creates a row per address,
''' adds each row to the list and to Panel1, then starts Timer1, whose first tick empties and hides
''' Panel1.
''' </summary>
Public Class frmLocalSegmentDnsIpExplorer

    Public Sub SetIpSegment(ByVal sIpSegment As String)
        Me.Text = "DNS IP Segment Explorer - " & sIpSegment & ".x"
        CtlUserControlList1.BeginUpdate()

        CtlUserControlList1.AdaptControlWidth = True
        For iIpa As Integer = 0 To 255
            Dim ix As New ctlDnsIpInfoListItem()
            ix.SetIpa(sIpSegment & "." & iIpa)
            CtlUserControlList1.Add(ix)
            Panel1.Controls.Add(ix)
        Next
        CtlUserControlList1.EndUpdate()
        Timer1.Start()
    End Sub

    Private Sub frmLocalSegmentDnsIpExplorer_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        CtlUserControlList1.Rebuild()
    End Sub

    Private Sub ctlUserControlList1_OnControlSelected(ByVal C As System.Windows.Forms.Control) Handles CtlUserControlList1.OnControlSelected

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes this handler run only once per Start.
        Timer1.Stop()
        Panel1.Controls.Clear()
        Panel1.Visible = False
    End Sub
End Class
