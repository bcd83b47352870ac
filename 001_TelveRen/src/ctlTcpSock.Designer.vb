<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlTcpSock
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    'Ereignis-Wrapper OnDispose
    Protected Overrides Sub Dispose(disposing As Boolean)
        Dim e As Exception
        If ObjDisposed(Me, m_bDisposed) Then Return
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Catch e
        Finally
            Try
                MyBase.Dispose(disposing)
                DisposeObj(m_sbc)
            Catch e
            End Try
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
        Me.labStatus = New System.Windows.Forms.Label()
        Me.pbStatus = New System.Windows.Forms.PictureBox()
        Me.labLocalAddress = New System.Windows.Forms.Label()
        Me.labDir = New System.Windows.Forms.Label()
        Me.labRemoteAddress = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ctlDnsHostName1 = New ctlDnsHostName()
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'labStatus
        '
        Me.labStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labStatus.Location = New System.Drawing.Point(422, 0)
        Me.labStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(111, 16)
        Me.labStatus.TabIndex = 0
        Me.labStatus.Text = "Statusanzeige"
        '
        'pbStatus
        '
        Me.pbStatus.BackColor = System.Drawing.Color.Lime
        Me.pbStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pbStatus.Location = New System.Drawing.Point(406, 0)
        Me.pbStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.pbStatus.Name = "pbStatus"
        Me.pbStatus.Size = New System.Drawing.Size(16, 16)
        Me.pbStatus.TabIndex = 1
        Me.pbStatus.TabStop = False
        '
        'labLocalAddress
        '
        Me.labLocalAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labLocalAddress.Location = New System.Drawing.Point(0, 0)
        Me.labLocalAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labLocalAddress.Name = "labLocalAddress"
        Me.labLocalAddress.Size = New System.Drawing.Size(120, 16)
        Me.labLocalAddress.TabIndex = 0
        Me.labLocalAddress.Text = "127.0.0.1"
        Me.labLocalAddress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'labDir
        '
        Me.labDir.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labDir.Location = New System.Drawing.Point(120, 0)
        Me.labDir.Margin = New System.Windows.Forms.Padding(0)
        Me.labDir.Name = "labDir"
        Me.labDir.Size = New System.Drawing.Size(23, 16)
        Me.labDir.TabIndex = 0
        Me.labDir.Text = "-->"
        Me.labDir.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'labRemoteAddress
        '
        Me.labRemoteAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labRemoteAddress.Location = New System.Drawing.Point(143, 0)
        Me.labRemoteAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labRemoteAddress.Name = "labRemoteAddress"
        Me.labRemoteAddress.Size = New System.Drawing.Size(120, 16)
        Me.labRemoteAddress.TabIndex = 0
        Me.labRemoteAddress.Text = "127.0.0.1"
        Me.labRemoteAddress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'ctlDnsHostName1
        '
        Me.ctlDnsHostName1.Location = New System.Drawing.Point(263, 0)
        Me.ctlDnsHostName1.Name = "ctlDnsHostName1"
        Me.ctlDnsHostName1.Size = New System.Drawing.Size(143, 16)
        Me.ctlDnsHostName1.TabIndex = 2
        '
        'ctlTcpSock
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ctlDnsHostName1)
        Me.Controls.Add(Me.pbStatus)
        Me.Controls.Add(Me.labDir)
        Me.Controls.Add(Me.labRemoteAddress)
        Me.Controls.Add(Me.labLocalAddress)
        Me.Controls.Add(Me.labStatus)
        Me.Name = "ctlTcpSock"
        Me.Size = New System.Drawing.Size(533, 16)
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labStatus As System.Windows.Forms.Label
    Friend WithEvents pbStatus As System.Windows.Forms.PictureBox
    Friend WithEvents labLocalAddress As System.Windows.Forms.Label
    Friend WithEvents labDir As System.Windows.Forms.Label
    Friend WithEvents labRemoteAddress As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ctlDnsHostName1 As ctlDnsHostName

End Class
