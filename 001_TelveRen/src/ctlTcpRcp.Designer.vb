<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlTcpRcp
    Inherits System.Windows.Forms.UserControl

    'Diskardiert eventuell überschriebene Methode, um Komponente zu bereinigen
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If MideViaLib.cObjectMgr.ObjDisposed(Me, m_bDisposed) Then
            Exit Sub
        End If
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)

        Call MideViaLib.cObjectMgr.DisposeObj(m_oRcp)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ctlTcpSock1 = New ctlTcpSock()
        Me.labIndex = New System.Windows.Forms.Label()
        Me.labStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'ctlTcpSock1
        '
        Me.ctlTcpSock1.Location = New System.Drawing.Point(30, 0)
        Me.ctlTcpSock1.Margin = New System.Windows.Forms.Padding(0)
        Me.ctlTcpSock1.Name = "ctlTcpSock1"
        Me.ctlTcpSock1.Size = New System.Drawing.Size(595, 18)
        Me.ctlTcpSock1.TabIndex = 0
        '
        'labIndex
        '
        Me.labIndex.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labIndex.Location = New System.Drawing.Point(0, 0)
        Me.labIndex.Margin = New System.Windows.Forms.Padding(0)
        Me.labIndex.Name = "labIndex"
        Me.labIndex.Size = New System.Drawing.Size(30, 16)
        Me.labIndex.TabIndex = 2
        Me.labIndex.Text = "1."
        Me.labIndex.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'labStatus
        '
        Me.labStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labStatus.Location = New System.Drawing.Point(625, 0)
        Me.labStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(4000, 16)
        Me.labStatus.TabIndex = 4
        Me.labStatus.Text = "Status"
        '
        'ctlTcpRcp
        '
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.labIndex)
        Me.Controls.Add(Me.ctlTcpSock1)
        Me.Name = "ctlTcpRcp"
        Me.Size = New System.Drawing.Size(3367, 18)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ctlTcpSock1 As ctlTcpSock
    Friend WithEvents labIndex As System.Windows.Forms.Label
    Friend WithEvents labStatus As System.Windows.Forms.Label

End Class
