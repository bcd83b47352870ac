Imports LocalDnsIpExplorer

Public Class ExplorerTests

    ''' <summary>
    ''' Finds every open segment explorer window through Application.OpenForms; the tests use it
    ''' both to find the window frmMain opened and to close all of them afterwards.
    ''' </summary>
    Private Shared Function SegmentWindows() As frmLocalSegmentDnsIpExplorer()
        Return Application.OpenForms.OfType(Of frmLocalSegmentDnsIpExplorer)().ToArray()
    End Function

    <Fact>
    Public Sub MainWithOneAdapterOpensSegmentWindowAndCloses()
        ' frmMain is shown on the UI thread and left running; with the test machine's single
        ' adapter address in 127.0.0.x it is expected to open one segment window and then close or
        ' hide itself.
        Dim frm As frmMain = Ui.Run(Function()
                                        Dim f As New frmMain
                                        f.Show()
                                        Return f
                                    End Function)
        ' The window title names the segment with "x" in place of the last byte.
        Assert.True(Ui.WaitFor(Function() SegmentWindows().Any(Function(w) w.Text = "DNS IP Segment Explorer - 127.0.0.x")))
        ' Either outcome passes: frmMain disposed after closing, or only hidden.
        Assert.True(Ui.WaitFor(Function() frm.IsDisposed OrElse Not frm.Visible))
        ' Segment windows left open would be found by later tests that look through
        ' Application.OpenForms, so all of them are closed here.
        Ui.Run(Sub()
                   For Each w As Form In SegmentWindows()
                       w.Close()
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub SegmentShows256RowsWithNameAndPing()
        Dim frm As frmLocalSegmentDnsIpExplorer = Nothing
        ' frm is set inside the lambda so that the Finally block can close it even when an
        ' assertion fails; Single throws unless the form holds exactly one ctlUserControlList
        ' among its direct controls.
        Dim aoRows() As ctlDnsIpInfoListItem = Ui.Run(Function()
                                                          frm = New frmLocalSegmentDnsIpExplorer
                                                          frm.SetIpSegment("127.0.0")
                                                          frm.Show()
                                                          Dim oList As AccCsLib.ctlUserControlList = frm.Controls.OfType(Of AccCsLib.ctlUserControlList)().Single()
                                                          Return oList.Controls.OfType(Of ctlDnsIpInfoListItem)().ToArray()
                                                      End Function)
        Try
            ' One row for each last byte, 0 to 255.
            Assert.Equal(256, aoRows.Length)
            Assert.Equal(Enumerable.Range(0, 256).Select(Function(i) "127.0.0." & i), Ui.Run(Function() aoRows.Select(Function(r) r.ToString().Split(":"c)(0)).ToArray()))
            Assert.True(Ui.WaitFor(Function() aoRows(1).ToString().StartsWith("127.0.0.1: localhost - OK: ")))
        Finally
            Ui.Run(Sub() frm.Close())
        End Try
    End Sub

    <Fact>
    Public Sub InvalidAddressShowsInvalidInBothControls()
        ' A byte above 255 makes the row report "invalid ip address" for both the name part and
        ' the ping part, and this happens at once, without a form or a wait.
        Assert.Equal("999.0.0.1: invalid ip address - invalid ip address", Ui.Run(Function()
                                                                                       Dim oRow As New ctlDnsIpInfoListItem
                                                                                       oRow.SetIpa("999.0.0.1")
                                                                                       Return oRow.ToString()
                                                                                   End Function))
    End Sub

End Class
