Imports MideViaLib

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNetworkAdaptors
#Region "Windows Form Designer generated code "
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If ObjDisposed(Me, m_bDisposed) Then
			Exit Sub
		End If

		If disposing Then
			If components IsNot Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
		' further disposal 
		DisposeObj(m_oAdapterList)
	End Sub

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNetworkAdaptors))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.lbNetworkAdapter = New System.Windows.Forms.ListBox
		Me.labHint = New System.Windows.Forms.Label
		Me.SuspendLayout()
		'
		'lbNetworkAdapter
		'
		Me.lbNetworkAdapter.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lbNetworkAdapter.BackColor = System.Drawing.SystemColors.Window
		Me.lbNetworkAdapter.Cursor = System.Windows.Forms.Cursors.Default
		Me.lbNetworkAdapter.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lbNetworkAdapter.IntegralHeight = False
		Me.lbNetworkAdapter.Location = New System.Drawing.Point(0, 80)
		Me.lbNetworkAdapter.Name = "lbNetworkAdapter"
		Me.lbNetworkAdapter.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lbNetworkAdapter.Size = New System.Drawing.Size(378, 105)
		Me.lbNetworkAdapter.TabIndex = 0
		'
		'labHint
		'
		Me.labHint.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.labHint.BackColor = System.Drawing.SystemColors.Control
		Me.labHint.Cursor = System.Windows.Forms.Cursors.Default
		Me.labHint.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labHint.Location = New System.Drawing.Point(0, 1)
		Me.labHint.Name = "labHint"
		Me.labHint.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labHint.Size = New System.Drawing.Size(378, 78)
		Me.labHint.TabIndex = 1
		'
		'frmNetworkAdaptors
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(378, 185)
		Me.Controls.Add(Me.lbNetworkAdapter)
		Me.Controls.Add(Me.labHint)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 23)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmNetworkAdaptors"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = " Verfügbare Netzwerkadapter - Auswahl IP-Adresse"
		Me.ResumeLayout(False)

	End Sub
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents lbNetworkAdapter As System.Windows.Forms.ListBox
	Public WithEvents labHint As System.Windows.Forms.Label
#End Region 
End Class
