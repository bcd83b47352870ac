<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHostTab
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If cObjectMgr.ObjDisposed(Me, m_bDisposed) Then Return
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(Disposing)

        'clean up all local variables like object
        'references or declared system resources.
        cObjectMgr.DisposeObj(m_oHosts)
    End Sub

    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmHostTab))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tbTcpPort = New System.Windows.Forms.TextBox
        Me.chbEncryption = New System.Windows.Forms.CheckBox
        Me.lbServices = New System.Windows.Forms.CheckedListBox
        Me.tbIpAddress = New System.Windows.Forms.TextBox
        Me.cbOK = New System.Windows.Forms.Button
        Me.cbRename = New System.Windows.Forms.Button
        Me.tbNewHostName = New System.Windows.Forms.TextBox
        Me.cbDelete = New System.Windows.Forms.Button
        Me.cbUp = New System.Windows.Forms.Button
        Me.cbDown = New System.Windows.Forms.Button
        Me.lbHostNames = New System.Windows.Forms.ListBox
        Me.labTcpPort = New System.Windows.Forms.Label
        Me.labRcpPwd = New System.Windows.Forms.Label
        Me.labHostName = New System.Windows.Forms.Label
        Me.labInstalledServices = New System.Windows.Forms.Label
        Me.labIpAddress = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cbNew = New System.Windows.Forms.Button
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel
        Me.tbRcpPwd = New MideViaLib.ctlSecurePwdEdit
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbTcpPort
        '
        Me.tbTcpPort.AcceptsReturn = True
        Me.tbTcpPort.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbTcpPort.BackColor = System.Drawing.SystemColors.Window
        Me.tbTcpPort.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbTcpPort.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbTcpPort.Location = New System.Drawing.Point(223, 119)
        Me.tbTcpPort.MaxLength = 5
        Me.tbTcpPort.Name = "tbTcpPort"
        Me.tbTcpPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbTcpPort.Size = New System.Drawing.Size(214, 20)
        Me.tbTcpPort.TabIndex = 4
        Me.tbTcpPort.Tag = ";#24#"
        Me.ToolTip1.SetToolTip(Me.tbTcpPort, "Geben Sie hier bitte den TCP-Port ein, mit dem die Verbindung zum gewählten PC au" & _
                "fgebaut werden kann")
        '
        'chbEncryption
        '
        Me.chbEncryption.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chbEncryption.BackColor = System.Drawing.SystemColors.Control
        Me.chbEncryption.Cursor = System.Windows.Forms.Cursors.Default
        Me.chbEncryption.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chbEncryption.Location = New System.Drawing.Point(223, 405)
        Me.chbEncryption.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.chbEncryption.Name = "chbEncryption"
        Me.chbEncryption.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chbEncryption.Size = New System.Drawing.Size(214, 23)
        Me.chbEncryption.TabIndex = 17
        Me.chbEncryption.TabStop = False
        Me.chbEncryption.Tag = "#12#;#27#"
        Me.chbEncryption.Text = "Host-Tabelle verschlüsseln"
        Me.ToolTip1.SetToolTip(Me.chbEncryption, "Hiermit aktivieren Sie, dass die Host-Tabelle verschlüsselt gespeichert wird")
        Me.chbEncryption.UseVisualStyleBackColor = False
        '
        'lbServices
        '
        Me.lbServices.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbServices.BackColor = System.Drawing.SystemColors.Window
        Me.lbServices.CheckOnClick = True
        Me.lbServices.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbServices.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lbServices.IntegralHeight = False
        Me.lbServices.Location = New System.Drawing.Point(223, 213)
        Me.lbServices.Name = "lbServices"
        Me.lbServices.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbServices.Size = New System.Drawing.Size(214, 148)
        Me.lbServices.TabIndex = 6
        Me.lbServices.Tag = ";#26#"
        Me.ToolTip1.SetToolTip(Me.lbServices, "Wählen Sie hier, welche Dienste auf dem gewählten Host laufen")
        '
        'tbIpAddress
        '
        Me.tbIpAddress.AcceptsReturn = True
        Me.tbIpAddress.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbIpAddress.BackColor = System.Drawing.SystemColors.Window
        Me.tbIpAddress.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbIpAddress.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbIpAddress.Location = New System.Drawing.Point(223, 72)
        Me.tbIpAddress.MaxLength = 0
        Me.tbIpAddress.Name = "tbIpAddress"
        Me.tbIpAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbIpAddress.Size = New System.Drawing.Size(214, 20)
        Me.tbIpAddress.TabIndex = 3
        Me.tbIpAddress.Tag = ";#23#"
        Me.ToolTip1.SetToolTip(Me.tbIpAddress, "Geben Sie hier bitte die IP-Adresse des gewählten PCs ein")
        '
        'cbOK
        '
        Me.cbOK.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbOK.BackColor = System.Drawing.SystemColors.Control
        Me.cbOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbOK.Location = New System.Drawing.Point(223, 431)
        Me.cbOK.Name = "cbOK"
        Me.cbOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbOK.Size = New System.Drawing.Size(214, 24)
        Me.cbOK.TabIndex = 10
        Me.cbOK.TabStop = False
        Me.cbOK.Tag = "#15#;#28#"
        Me.cbOK.Text = "OK"
        Me.ToolTip1.SetToolTip(Me.cbOK, "Speichern der geänderten Daten und Dialog schließen")
        Me.cbOK.UseVisualStyleBackColor = False
        '
        'cbRename
        '
        Me.cbRename.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbRename.AutoSize = True
        Me.cbRename.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbRename.BackColor = System.Drawing.SystemColors.Control
        Me.TableLayoutPanel2.SetColumnSpan(Me.cbRename, 3)
        Me.cbRename.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbRename.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbRename.Location = New System.Drawing.Point(122, 431)
        Me.cbRename.Name = "cbRename"
        Me.cbRename.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbRename.Size = New System.Drawing.Size(87, 24)
        Me.cbRename.TabIndex = 13
        Me.cbRename.TabStop = False
        Me.cbRename.Tag = "#14#;#22#"
        Me.cbRename.Text = "Umbenennen"
        Me.ToolTip1.SetToolTip(Me.cbRename, "Benennt den gewählten Host um")
        Me.cbRename.UseVisualStyleBackColor = False
        '
        'tbNewHostName
        '
        Me.tbNewHostName.AcceptsReturn = True
        Me.tbNewHostName.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbNewHostName.BackColor = System.Drawing.SystemColors.Window
        Me.TableLayoutPanel2.SetColumnSpan(Me.tbNewHostName, 4)
        Me.tbNewHostName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbNewHostName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbNewHostName.Location = New System.Drawing.Point(3, 405)
        Me.tbNewHostName.MaxLength = 0
        Me.tbNewHostName.Name = "tbNewHostName"
        Me.tbNewHostName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbNewHostName.Size = New System.Drawing.Size(206, 20)
        Me.tbNewHostName.TabIndex = 2
        Me.tbNewHostName.Tag = ";#20#"
        '
        'cbDelete
        '
        Me.cbDelete.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDelete.AutoSize = True
        Me.cbDelete.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbDelete.BackColor = System.Drawing.SystemColors.Control
        Me.TableLayoutPanel2.SetColumnSpan(Me.cbDelete, 2)
        Me.cbDelete.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbDelete.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbDelete.Location = New System.Drawing.Point(3, 367)
        Me.cbDelete.Name = "cbDelete"
        Me.cbDelete.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbDelete.Size = New System.Drawing.Size(134, 24)
        Me.cbDelete.TabIndex = 11
        Me.cbDelete.TabStop = False
        Me.cbDelete.Tag = "#11#;#17#"
        Me.cbDelete.Text = "Löschen"
        Me.cbDelete.UseVisualStyleBackColor = False
        '
        'cbUp
        '
        Me.cbUp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbUp.BackColor = System.Drawing.SystemColors.Control
        Me.cbUp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbUp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbUp.Image = CType(resources.GetObject("cbUp.Image"), System.Drawing.Image)
        Me.cbUp.Location = New System.Drawing.Point(143, 367)
        Me.cbUp.Name = "cbUp"
        Me.cbUp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbUp.Size = New System.Drawing.Size(30, 24)
        Me.cbUp.TabIndex = 14
        Me.cbUp.TabStop = False
        Me.cbUp.Tag = ";#18#"
        Me.cbUp.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cbUp.UseVisualStyleBackColor = False
        '
        'cbDown
        '
        Me.cbDown.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDown.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbDown.BackColor = System.Drawing.SystemColors.Control
        Me.cbDown.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbDown.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbDown.Image = CType(resources.GetObject("cbDown.Image"), System.Drawing.Image)
        Me.cbDown.Location = New System.Drawing.Point(179, 367)
        Me.cbDown.Name = "cbDown"
        Me.cbDown.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbDown.Size = New System.Drawing.Size(30, 24)
        Me.cbDown.TabIndex = 15
        Me.cbDown.TabStop = False
        Me.cbDown.Tag = ";#19#"
        Me.cbDown.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cbDown.UseVisualStyleBackColor = False
        '
        'lbHostNames
        '
        Me.lbHostNames.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbHostNames.BackColor = System.Drawing.SystemColors.Window
        Me.TableLayoutPanel2.SetColumnSpan(Me.lbHostNames, 4)
        Me.lbHostNames.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbHostNames.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lbHostNames.IntegralHeight = False
        Me.lbHostNames.Location = New System.Drawing.Point(3, 72)
        Me.lbHostNames.Name = "lbHostNames"
        Me.lbHostNames.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TableLayoutPanel2.SetRowSpan(Me.lbHostNames, 7)
        Me.lbHostNames.Size = New System.Drawing.Size(206, 289)
        Me.lbHostNames.TabIndex = 1
        Me.lbHostNames.Tag = ";#16#"
        '
        'labTcpPort
        '
        Me.labTcpPort.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labTcpPort.BackColor = System.Drawing.SystemColors.Control
        Me.labTcpPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.labTcpPort.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labTcpPort.Location = New System.Drawing.Point(220, 95)
        Me.labTcpPort.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.labTcpPort.Name = "labTcpPort"
        Me.labTcpPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labTcpPort.Size = New System.Drawing.Size(217, 21)
        Me.labTcpPort.TabIndex = 18
        Me.labTcpPort.Tag = "#8#"
        Me.labTcpPort.Text = "TCP-Port:"
        Me.labTcpPort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labRcpPwd
        '
        Me.labRcpPwd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labRcpPwd.BackColor = System.Drawing.SystemColors.Control
        Me.labRcpPwd.Cursor = System.Windows.Forms.Cursors.Default
        Me.labRcpPwd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labRcpPwd.Location = New System.Drawing.Point(220, 142)
        Me.labRcpPwd.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.labRcpPwd.Name = "labRcpPwd"
        Me.labRcpPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labRcpPwd.Size = New System.Drawing.Size(217, 21)
        Me.labRcpPwd.TabIndex = 16
        Me.labRcpPwd.Tag = "#9#"
        Me.labRcpPwd.Text = "RCP-Passwort:"
        Me.labRcpPwd.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labHostName
        '
        Me.labHostName.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labHostName.BackColor = System.Drawing.SystemColors.Control
        Me.TableLayoutPanel2.SetColumnSpan(Me.labHostName, 4)
        Me.labHostName.Cursor = System.Windows.Forms.Cursors.Default
        Me.labHostName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labHostName.Location = New System.Drawing.Point(0, 48)
        Me.labHostName.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.labHostName.Name = "labHostName"
        Me.labHostName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labHostName.Size = New System.Drawing.Size(209, 21)
        Me.labHostName.TabIndex = 9
        Me.labHostName.Tag = "#6#"
        Me.labHostName.Text = "EBÜS Host-Name:"
        Me.labHostName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labInstalledServices
        '
        Me.labInstalledServices.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labInstalledServices.BackColor = System.Drawing.SystemColors.Control
        Me.labInstalledServices.Cursor = System.Windows.Forms.Cursors.Default
        Me.labInstalledServices.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labInstalledServices.Location = New System.Drawing.Point(220, 189)
        Me.labInstalledServices.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.labInstalledServices.Name = "labInstalledServices"
        Me.labInstalledServices.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labInstalledServices.Size = New System.Drawing.Size(217, 21)
        Me.labInstalledServices.TabIndex = 8
        Me.labInstalledServices.Tag = "#10#"
        Me.labInstalledServices.Text = "Installierte Dienste:"
        Me.labInstalledServices.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labIpAddress
        '
        Me.labIpAddress.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labIpAddress.BackColor = System.Drawing.SystemColors.Control
        Me.labIpAddress.Cursor = System.Windows.Forms.Cursors.Default
        Me.labIpAddress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labIpAddress.Location = New System.Drawing.Point(220, 48)
        Me.labIpAddress.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.labIpAddress.Name = "labIpAddress"
        Me.labIpAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labIpAddress.Size = New System.Drawing.Size(217, 21)
        Me.labIpAddress.TabIndex = 7
        Me.labIpAddress.Tag = "#7#"
        Me.labIpAddress.Text = "IP-Adresse:"
        Me.labIpAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.TableLayoutPanel2.SetColumnSpan(Me.Label1, 6)
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(437, 40)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "#5#"
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'cbNew
        '
        Me.cbNew.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbNew.AutoSize = True
        Me.cbNew.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cbNew.BackColor = System.Drawing.SystemColors.Control
        Me.cbNew.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbNew.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbNew.Location = New System.Drawing.Point(3, 431)
        Me.cbNew.Name = "cbNew"
        Me.cbNew.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbNew.Size = New System.Drawing.Size(113, 24)
        Me.cbNew.TabIndex = 12
        Me.cbNew.TabStop = False
        Me.cbNew.Tag = "#13#;#21#"
        Me.cbNew.Text = "Neu"
        Me.cbNew.UseVisualStyleBackColor = False
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.ColumnCount = 6
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 8.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel2.Controls.Add(Me.cbRename, 1, 13)
        Me.TableLayoutPanel2.Controls.Add(Me.cbUp, 2, 10)
        Me.TableLayoutPanel2.Controls.Add(Me.cbNew, 0, 13)
        Me.TableLayoutPanel2.Controls.Add(Me.cbDown, 3, 10)
        Me.TableLayoutPanel2.Controls.Add(Me.tbNewHostName, 0, 12)
        Me.TableLayoutPanel2.Controls.Add(Me.cbDelete, 0, 10)
        Me.TableLayoutPanel2.Controls.Add(Me.lbHostNames, 0, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.labInstalledServices, 5, 8)
        Me.TableLayoutPanel2.Controls.Add(Me.cbOK, 5, 13)
        Me.TableLayoutPanel2.Controls.Add(Me.tbRcpPwd, 5, 7)
        Me.TableLayoutPanel2.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.labHostName, 0, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.labRcpPwd, 5, 6)
        Me.TableLayoutPanel2.Controls.Add(Me.tbTcpPort, 5, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.labIpAddress, 5, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.tbIpAddress, 5, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.labTcpPort, 5, 4)
        Me.TableLayoutPanel2.Controls.Add(Me.lbServices, 5, 9)
        Me.TableLayoutPanel2.Controls.Add(Me.chbEncryption, 5, 12)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(2, 2)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 14
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(440, 458)
        Me.TableLayoutPanel2.TabIndex = 20
        '
        'tbRcpPwd
        '
        Me.tbRcpPwd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbRcpPwd.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tbRcpPwd.Location = New System.Drawing.Point(223, 166)
        Me.tbRcpPwd.MaxLength = 0
        Me.tbRcpPwd.Name = "tbRcpPwd"
        Me.tbRcpPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbRcpPwd.Size = New System.Drawing.Size(214, 20)
        Me.tbRcpPwd.TabIndex = 5
        Me.tbRcpPwd.Tag = ";#25#"
        Me.tbRcpPwd.ToolTipText = "Geben Sie hier bitte das RCP-Passwort ein, mit dem die Verbindung zum gewählten P" & _
            "C aufgebaut werden kann"
        '
        'Timer1
        '
        Me.Timer1.Interval = 20
        '
        'frmHostTab
        '
        Me.AcceptButton = Me.cbOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(444, 462)
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MinimumSize = New System.Drawing.Size(460, 500)
        Me.Name = "frmHostTab"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = " Host-Tabelle"
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Public ToolTip1 As ToolTip
    Public WithEvents tbRcpPwd As MideViaLib.ctlSecurePwdEdit
    Public WithEvents tbTcpPort As TextBox
    Public WithEvents chbEncryption As CheckBox
    Public WithEvents tbNewHostName As TextBox
    Public WithEvents cbDelete As Button
    Public WithEvents cbUp As Button
    Public WithEvents cbDown As Button
    Public WithEvents lbHostNames As ListBox
    Public WithEvents lbServices As CheckedListBox
    Public WithEvents tbIpAddress As TextBox
    Public WithEvents labTcpPort As Label
    Public WithEvents labRcpPwd As Label
    Public WithEvents labHostName As Label
    Public WithEvents labInstalledServices As Label
    Public WithEvents labIpAddress As Label
    Public WithEvents cbOK As Button
    Public WithEvents cbRename As Button
    Public WithEvents cbNew As Button
    Public WithEvents Label1 As Label
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents Timer1 As Timer
End Class
