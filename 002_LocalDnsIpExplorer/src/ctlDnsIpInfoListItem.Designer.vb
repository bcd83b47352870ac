<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlDnsIpInfoListItem
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.labIpa = New System.Windows.Forms.Label()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.ctlDnsHostName1 = New TelveRen.ctlDnsHostName()
        Me.ctlPingInfo1 = New TelveRen.ctlPingInfo()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'labIpa
        '
        Me.labIpa.Location = New System.Drawing.Point(2, 0)
        Me.labIpa.Name = "labIpa"
        Me.labIpa.Size = New System.Drawing.Size(92, 16)
        Me.labIpa.TabIndex = 1
        Me.labIpa.Text = "192.168.200.1"
        Me.labIpa.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.labIpa, "IP address")
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(100, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.ctlDnsHostName1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.ctlPingInfo1)
        Me.SplitContainer1.Size = New System.Drawing.Size(300, 16)
        Me.SplitContainer1.SplitterDistance = 152
        Me.SplitContainer1.TabIndex = 4
        '
        'ctlDnsHostName1
        '
        Me.ctlDnsHostName1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlDnsHostName1.Location = New System.Drawing.Point(0, 0)
        Me.ctlDnsHostName1.Name = "ctlDnsHostName1"
        Me.ctlDnsHostName1.Size = New System.Drawing.Size(152, 16)
        Me.ctlDnsHostName1.TabIndex = 3
        '
        'ctlPingInfo1
        '
        Me.ctlPingInfo1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlPingInfo1.Location = New System.Drawing.Point(0, 0)
        Me.ctlPingInfo1.Name = "ctlPingInfo1"
        Me.ctlPingInfo1.Size = New System.Drawing.Size(144, 16)
        Me.ctlPingInfo1.TabIndex = 4
        '
        'ctlDnsIpInfoListItem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.labIpa)
        Me.Name = "ctlDnsIpInfoListItem"
        Me.Size = New System.Drawing.Size(400, 16)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labIpa As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ctlDnsHostName1 As TelveRen.ctlDnsHostName
    Friend WithEvents ctlPingInfo1 As TelveRen.ctlPingInfo
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
