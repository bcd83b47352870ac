<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLocalSegmentDnsIpExplorer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLocalSegmentDnsIpExplorer))
        Me.ctlUserControlList1 = New AccCsLib.ctlUserControlList()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'ctlUserControlList1
        '
        Me.ctlUserControlList1.AdaptControlHeight = False
        Me.ctlUserControlList1.AdaptControlWidth = True
        Me.ctlUserControlList1.Comparer = Nothing
        Me.ctlUserControlList1.CurrentSelected = Nothing
        Me.ctlUserControlList1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlUserControlList1.Location = New System.Drawing.Point(0, 0)
        Me.ctlUserControlList1.Name = "ctlUserControlList1"
        Me.ctlUserControlList1.Orientation = AccCsLib.ctlUserControlList.eOrientation.Vertical
        Me.ctlUserControlList1.Size = New System.Drawing.Size(458, 764)
        Me.ctlUserControlList1.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.Location = New System.Drawing.Point(371, 12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(62, 38)
        Me.Panel1.TabIndex = 2
        '
        'Timer1
        '
        '
        'frmLocalSegmentDnsIpExplorer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(458, 764)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ctlUserControlList1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmLocalSegmentDnsIpExplorer"
        Me.Text = "DNS IP Segment Explorer"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ctlUserControlList1 As AccCsLib.ctlUserControlList
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
