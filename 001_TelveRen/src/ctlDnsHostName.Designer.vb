<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlDnsHostName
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
        Me.labDnsHostName = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'labDnsHostName
        '
        Me.labDnsHostName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labDnsHostName.Location = New System.Drawing.Point(0, 0)
        Me.labDnsHostName.Margin = New System.Windows.Forms.Padding(0)
        Me.labDnsHostName.Name = "labDnsHostName"
        Me.labDnsHostName.Size = New System.Drawing.Size(141, 17)
        Me.labDnsHostName.TabIndex = 0
        Me.labDnsHostName.Text = "-"
        Me.labDnsHostName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.labDnsHostName, "Host name from domain name service (DNS)")
        '
        'ctlDnsHostName
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.labDnsHostName)
        Me.Name = "ctlDnsHostName"
        Me.Size = New System.Drawing.Size(141, 17)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labDnsHostName As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
