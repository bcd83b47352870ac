Namespace My

    ' The start of LocalDnsIpExplorer: frmMain is the main form, and the program runs until the
    ' last form closes, because frmMain closes itself after opening the segment window.
    Partial Friend Class MyApplication

        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.EnableVisualStyles = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterAllFormsClose
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.LocalDnsIpExplorer.frmMain
        End Sub

    End Class

End Namespace
