Option Strict On
Option Explicit On


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlPingInfo
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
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
		Me.components = New System.ComponentModel.Container
		Me.labPingInfo = New System.Windows.Forms.Label
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.SuspendLayout()
		'
		'labPingInfo
		'
		Me.labPingInfo.Dock = System.Windows.Forms.DockStyle.Fill
		Me.labPingInfo.Location = New System.Drawing.Point(0, 0)
		Me.labPingInfo.Name = "labPingInfo"
		Me.labPingInfo.Size = New System.Drawing.Size(139, 16)
		Me.labPingInfo.TabIndex = 0
		Me.labPingInfo.Text = "-"
		Me.ToolTip1.SetToolTip(Me.labPingInfo, "Ping information from last ICMP request")
		'
		'ctlPingInfo
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.labPingInfo)
		Me.Name = "ctlPingInfo"
		Me.Size = New System.Drawing.Size(139, 16)
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents labPingInfo As System.Windows.Forms.Label
	Friend WithEvents Timer1 As System.Windows.Forms.Timer
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
