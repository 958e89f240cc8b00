<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IUpdate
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim JanusColorScheme1 As Janus.Windows.Common.JanusColorScheme = New Janus.Windows.Common.JanusColorScheme
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IUpdate))
    Me.Label1 = New System.Windows.Forms.Label
    Me.ProgressBar1 = New Janus.Windows.EditControls.UIProgressBar
    Me.VisualStyleManager1 = New Janus.Windows.Common.VisualStyleManager(Me.components)
    Me.txtFileName = New Janus.Windows.GridEX.EditControls.EditBox
    Me.btnDownload = New Janus.Windows.EditControls.UIButton
    Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
    Me.Label4 = New System.Windows.Forms.Label
    Me.btnCancel = New Janus.Windows.EditControls.UIButton
    Me.OfficeFormAdorner1 = New Janus.Windows.Ribbon.OfficeFormAdorner(Me.components)
    Me.lblVersion = New System.Windows.Forms.Label
    Me.UiGroupBox1 = New Janus.Windows.EditControls.UIGroupBox
    Me.Label2 = New System.Windows.Forms.Label
    Me.btnCheck = New Janus.Windows.EditControls.UIButton
    Me.lblversionInternet = New System.Windows.Forms.Label
    Me.UiGroupBox2 = New Janus.Windows.EditControls.UIGroupBox
    Me.Label5 = New System.Windows.Forms.Label
    Me.Label6 = New System.Windows.Forms.Label
    Me.txtstatus = New Janus.Windows.GridEX.EditControls.EditBox
    Me.UiGroupBox3 = New Janus.Windows.EditControls.UIGroupBox
    Me.txtProxyPort = New Janus.Windows.GridEX.EditControls.EditBox
    Me.lblProxyPort = New System.Windows.Forms.Label
    Me.txtDomain = New Janus.Windows.GridEX.EditControls.EditBox
    Me.lblDomain = New System.Windows.Forms.Label
    Me.lblPassword = New System.Windows.Forms.Label
    Me.lblUserName = New System.Windows.Forms.Label
    Me.txtPassword = New Janus.Windows.GridEX.EditControls.EditBox
    Me.txtUserName = New Janus.Windows.GridEX.EditControls.EditBox
    Me.txtProxyAddress = New Janus.Windows.GridEX.EditControls.EditBox
    Me.chkUseProxy = New Janus.Windows.EditControls.UICheckBox
    Me.lblProxy = New System.Windows.Forms.Label
    Me.lblSupportInfo = New System.Windows.Forms.Label
    Me.lblUserInfo = New System.Windows.Forms.Label
    CType(Me.OfficeFormAdorner1, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.UiGroupBox1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.UiGroupBox1.SuspendLayout()
    CType(Me.UiGroupBox2, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.UiGroupBox3, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.UiGroupBox3.SuspendLayout()
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(33, 140)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(91, 13)
    Me.Label1.TabIndex = 0
    Me.Label1.Text = "File (Download):"
    '
    'ProgressBar1
    '
    Me.ProgressBar1.Location = New System.Drawing.Point(19, 46)
    Me.ProgressBar1.Name = "ProgressBar1"
    Me.ProgressBar1.OfficeColorScheme = Janus.Windows.UI.OfficeColorScheme.Office2007
    Me.ProgressBar1.Size = New System.Drawing.Size(495, 23)
    Me.ProgressBar1.TabIndex = 3
    Me.ProgressBar1.VisualStyleManager = Me.VisualStyleManager1
    '
    'VisualStyleManager1
    '
    JanusColorScheme1.HighlightTextColor = System.Drawing.SystemColors.HighlightText
    JanusColorScheme1.Name = "Scheme2k7"
    JanusColorScheme1.OfficeColorScheme = Janus.Windows.Common.OfficeColorScheme.Office2007
    JanusColorScheme1.OfficeCustomColor = System.Drawing.Color.Empty
    JanusColorScheme1.VisualStyle = Janus.Windows.Common.VisualStyle.Office2007
    Me.VisualStyleManager1.ColorSchemes.Add(JanusColorScheme1)
    '
    'txtFileName
    '
    Me.txtFileName.BackColor = System.Drawing.SystemColors.Control
    Me.txtFileName.Location = New System.Drawing.Point(130, 137)
    Me.txtFileName.Name = "txtFileName"
    Me.txtFileName.Size = New System.Drawing.Size(368, 22)
    Me.txtFileName.TabIndex = 4
    Me.txtFileName.VisualStyleManager = Me.VisualStyleManager1
    '
    'btnDownload
    '
    Me.btnDownload.Icon = CType(resources.GetObject("btnDownload.Icon"), System.Drawing.Icon)
    Me.btnDownload.ImageHorizontalAlignment = Janus.Windows.EditControls.ImageHorizontalAlignment.Far
    Me.btnDownload.Location = New System.Drawing.Point(511, 136)
    Me.btnDownload.Name = "btnDownload"
    Me.btnDownload.OfficeColorScheme = Janus.Windows.UI.OfficeColorScheme.Office2007
    Me.btnDownload.Size = New System.Drawing.Size(89, 36)
    Me.btnDownload.TabIndex = 5
    Me.btnDownload.Text = "Download"
    Me.btnDownload.VisualStyleManager = Me.VisualStyleManager1
    '
    'BackgroundWorker1
    '
    Me.BackgroundWorker1.WorkerReportsProgress = True
    Me.BackgroundWorker1.WorkerSupportsCancellation = True
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.Location = New System.Drawing.Point(19, 72)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(26, 13)
    Me.Label4.TabIndex = 6
    Me.Label4.Text = "lbl4"
    '
    'btnCancel
    '
    Me.btnCancel.Enabled = False
    Me.btnCancel.Icon = CType(resources.GetObject("btnCancel.Icon"), System.Drawing.Icon)
    Me.btnCancel.ImageHorizontalAlignment = Janus.Windows.EditControls.ImageHorizontalAlignment.Far
    Me.btnCancel.Location = New System.Drawing.Point(511, 178)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.OfficeColorScheme = Janus.Windows.UI.OfficeColorScheme.Office2007
    Me.btnCancel.Size = New System.Drawing.Size(89, 36)
    Me.btnCancel.TabIndex = 9
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.VisualStyleManager = Me.VisualStyleManager1
    '
    'OfficeFormAdorner1
    '
    Me.OfficeFormAdorner1.Form = Me
    Me.OfficeFormAdorner1.OfficeColorScheme = Janus.Windows.Ribbon.OfficeColorScheme.Office2007
    Me.OfficeFormAdorner1.VisualStyle = Janus.Windows.Ribbon.VisualStyle.Office2007
    '
    'lblVersion
    '
    Me.lblVersion.AutoSize = True
    Me.lblVersion.Location = New System.Drawing.Point(33, 71)
    Me.lblVersion.Name = "lblVersion"
    Me.lblVersion.Size = New System.Drawing.Size(96, 13)
    Me.lblVersion.TabIndex = 10
    Me.lblVersion.Text = "Local Versioninfo"
    '
    'UiGroupBox1
    '
    Me.UiGroupBox1.Controls.Add(Me.Label2)
    Me.UiGroupBox1.Controls.Add(Me.ProgressBar1)
    Me.UiGroupBox1.Controls.Add(Me.Label4)
    Me.UiGroupBox1.Location = New System.Drawing.Point(49, 256)
    Me.UiGroupBox1.Name = "UiGroupBox1"
    Me.UiGroupBox1.OfficeColorScheme = Janus.Windows.UI.OfficeColorScheme.Office2007
    Me.UiGroupBox1.Size = New System.Drawing.Size(536, 91)
    Me.UiGroupBox1.TabIndex = 11
    Me.UiGroupBox1.Text = "Options"
    Me.UiGroupBox1.VisualStyleManager = Me.VisualStyleManager1
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(19, 27)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(99, 13)
    Me.Label2.TabIndex = 1
    Me.Label2.Text = "Download Speed:"
    '
    'btnCheck
    '
    Me.btnCheck.Icon = CType(resources.GetObject("btnCheck.Icon"), System.Drawing.Icon)
    Me.btnCheck.ImageHorizontalAlignment = Janus.Windows.EditControls.ImageHorizontalAlignment.Far
    Me.btnCheck.Location = New System.Drawing.Point(511, 71)
    Me.btnCheck.Name = "btnCheck"
    Me.btnCheck.OfficeColorScheme = Janus.Windows.UI.OfficeColorScheme.Office2007
    Me.btnCheck.Size = New System.Drawing.Size(89, 36)
    Me.btnCheck.TabIndex = 12
    Me.btnCheck.Text = "Check"
    Me.btnCheck.VisualStyleManager = Me.VisualStyleManager1
    '
    'lblversionInternet
    '
    Me.lblversionInternet.AutoSize = True
    Me.lblversionInternet.Location = New System.Drawing.Point(33, 89)
    Me.lblversionInternet.Name = "lblversionInternet"
    Me.lblversionInternet.Size = New System.Drawing.Size(366, 13)
    Me.lblversionInternet.TabIndex = 13
    Me.lblversionInternet.Text = "--- Click on Check-Button to check curent available internet version ---"
    '
    'UiGroupBox2
    '
    Me.UiGroupBox2.FrameStyle = Janus.Windows.EditControls.FrameStyle.Top
    Me.UiGroupBox2.Location = New System.Drawing.Point(27, 114)
    Me.UiGroupBox2.Name = "UiGroupBox2"
    Me.UiGroupBox2.OfficeColorScheme = Janus.Windows.UI.OfficeColorScheme.Office2007
    Me.UiGroupBox2.Size = New System.Drawing.Size(572, 10)
    Me.UiGroupBox2.TabIndex = 14
    Me.UiGroupBox2.VisualStyleManager = Me.VisualStyleManager1
    '
    'Label5
    '
    Me.Label5.Location = New System.Drawing.Point(33, 181)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(465, 33)
    Me.Label5.TabIndex = 7
    Me.Label5.Text = "Download:"
    '
    'Label6
    '
    Me.Label6.Location = New System.Drawing.Point(33, 214)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(465, 41)
    Me.Label6.TabIndex = 8
    Me.Label6.Text = "Save to:"
    '
    'txtstatus
    '
    Me.txtstatus.Location = New System.Drawing.Point(514, 232)
    Me.txtstatus.Name = "txtstatus"
    Me.txtstatus.Size = New System.Drawing.Size(85, 22)
    Me.txtstatus.TabIndex = 15
    Me.txtstatus.Visible = False
    Me.txtstatus.VisualStyleManager = Me.VisualStyleManager1
    '
    'UiGroupBox3
    '
    Me.UiGroupBox3.Controls.Add(Me.txtProxyPort)
    Me.UiGroupBox3.Controls.Add(Me.lblProxyPort)
    Me.UiGroupBox3.Controls.Add(Me.txtDomain)
    Me.UiGroupBox3.Controls.Add(Me.lblDomain)
    Me.UiGroupBox3.Controls.Add(Me.lblPassword)
    Me.UiGroupBox3.Controls.Add(Me.lblUserName)
    Me.UiGroupBox3.Controls.Add(Me.txtPassword)
    Me.UiGroupBox3.Controls.Add(Me.txtUserName)
    Me.UiGroupBox3.Controls.Add(Me.txtProxyAddress)
    Me.UiGroupBox3.Controls.Add(Me.chkUseProxy)
    Me.UiGroupBox3.Controls.Add(Me.lblProxy)
    Me.UiGroupBox3.Location = New System.Drawing.Point(49, 353)
    Me.UiGroupBox3.Name = "UiGroupBox3"
    Me.UiGroupBox3.OfficeColorScheme = Janus.Windows.UI.OfficeColorScheme.Office2007
    Me.UiGroupBox3.Size = New System.Drawing.Size(536, 108)
    Me.UiGroupBox3.TabIndex = 16
    Me.UiGroupBox3.Text = "Proxy"
    Me.UiGroupBox3.VisualStyleManager = Me.VisualStyleManager1
    '
    'txtProxyPort
    '
    Me.txtProxyPort.Location = New System.Drawing.Point(462, 16)
    Me.txtProxyPort.Name = "txtProxyPort"
    Me.txtProxyPort.Size = New System.Drawing.Size(48, 22)
    Me.txtProxyPort.TabIndex = 37
    Me.txtProxyPort.VisualStyleManager = Me.VisualStyleManager1
    '
    'lblProxyPort
    '
    Me.lblProxyPort.AutoSize = True
    Me.lblProxyPort.Location = New System.Drawing.Point(430, 20)
    Me.lblProxyPort.Name = "lblProxyPort"
    Me.lblProxyPort.Size = New System.Drawing.Size(31, 13)
    Me.lblProxyPort.TabIndex = 36
    Me.lblProxyPort.Text = "Port:"
    '
    'txtDomain
    '
    Me.txtDomain.Location = New System.Drawing.Point(270, 82)
    Me.txtDomain.Name = "txtDomain"
    Me.txtDomain.Size = New System.Drawing.Size(136, 22)
    Me.txtDomain.TabIndex = 35
    Me.txtDomain.VisualStyleManager = Me.VisualStyleManager1
    '
    'lblDomain
    '
    Me.lblDomain.AutoSize = True
    Me.lblDomain.Location = New System.Drawing.Point(190, 86)
    Me.lblDomain.Name = "lblDomain"
    Me.lblDomain.Size = New System.Drawing.Size(50, 13)
    Me.lblDomain.TabIndex = 34
    Me.lblDomain.Text = "Domain:"
    '
    'lblPassword
    '
    Me.lblPassword.AutoSize = True
    Me.lblPassword.Location = New System.Drawing.Point(190, 64)
    Me.lblPassword.Name = "lblPassword"
    Me.lblPassword.Size = New System.Drawing.Size(59, 13)
    Me.lblPassword.TabIndex = 33
    Me.lblPassword.Text = "Password:"
    '
    'lblUserName
    '
    Me.lblUserName.AutoSize = True
    Me.lblUserName.Location = New System.Drawing.Point(190, 42)
    Me.lblUserName.Name = "lblUserName"
    Me.lblUserName.Size = New System.Drawing.Size(33, 13)
    Me.lblUserName.TabIndex = 32
    Me.lblUserName.Text = "User:"
    '
    'txtPassword
    '
    Me.txtPassword.Location = New System.Drawing.Point(270, 60)
    Me.txtPassword.Name = "txtPassword"
    Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.txtPassword.Size = New System.Drawing.Size(136, 22)
    Me.txtPassword.TabIndex = 31
    Me.txtPassword.VisualStyleManager = Me.VisualStyleManager1
    '
    'txtUserName
    '
    Me.txtUserName.Location = New System.Drawing.Point(270, 38)
    Me.txtUserName.Name = "txtUserName"
    Me.txtUserName.Size = New System.Drawing.Size(136, 22)
    Me.txtUserName.TabIndex = 30
    Me.txtUserName.VisualStyleManager = Me.VisualStyleManager1
    '
    'txtProxyAddress
    '
    Me.txtProxyAddress.Location = New System.Drawing.Point(270, 16)
    Me.txtProxyAddress.Name = "txtProxyAddress"
    Me.txtProxyAddress.Size = New System.Drawing.Size(136, 22)
    Me.txtProxyAddress.TabIndex = 29
    Me.txtProxyAddress.VisualStyleManager = Me.VisualStyleManager1
    '
    'chkUseProxy
    '
    Me.chkUseProxy.Location = New System.Drawing.Point(22, 19)
    Me.chkUseProxy.Name = "chkUseProxy"
    Me.chkUseProxy.OfficeColorScheme = Janus.Windows.UI.OfficeColorScheme.Office2007
    Me.chkUseProxy.Size = New System.Drawing.Size(136, 18)
    Me.chkUseProxy.TabIndex = 28
    Me.chkUseProxy.Text = "Use Proxy"
    Me.chkUseProxy.VisualStyleManager = Me.VisualStyleManager1
    '
    'lblProxy
    '
    Me.lblProxy.AutoSize = True
    Me.lblProxy.Location = New System.Drawing.Point(190, 20)
    Me.lblProxy.Name = "lblProxy"
    Me.lblProxy.Size = New System.Drawing.Size(74, 13)
    Me.lblProxy.TabIndex = 27
    Me.lblProxy.Text = "Proxy Adress:"
    '
    'lblSupportInfo
    '
    Me.lblSupportInfo.BackColor = System.Drawing.SystemColors.Info
    Me.lblSupportInfo.Dock = System.Windows.Forms.DockStyle.Top
    Me.lblSupportInfo.Font = New System.Drawing.Font("Tahoma", 9.75!)
    Me.lblSupportInfo.ForeColor = System.Drawing.Color.DarkRed
    Me.lblSupportInfo.ImeMode = System.Windows.Forms.ImeMode.NoControl
    Me.lblSupportInfo.Location = New System.Drawing.Point(0, 25)
    Me.lblSupportInfo.Name = "lblSupportInfo"
    Me.lblSupportInfo.Size = New System.Drawing.Size(652, 25)
    Me.lblSupportInfo.TabIndex = 46
    Me.lblSupportInfo.Text = "Information about Support"
    Me.lblSupportInfo.Visible = False
    '
    'lblUserInfo
    '
    Me.lblUserInfo.BackColor = System.Drawing.SystemColors.Info
    Me.lblUserInfo.Dock = System.Windows.Forms.DockStyle.Top
    Me.lblUserInfo.Font = New System.Drawing.Font("Tahoma", 9.75!)
    Me.lblUserInfo.ForeColor = System.Drawing.Color.DarkRed
    Me.lblUserInfo.ImeMode = System.Windows.Forms.ImeMode.NoControl
    Me.lblUserInfo.Location = New System.Drawing.Point(0, 0)
    Me.lblUserInfo.Name = "lblUserInfo"
    Me.lblUserInfo.Size = New System.Drawing.Size(652, 25)
    Me.lblUserInfo.TabIndex = 45
    Me.lblUserInfo.Text = "Registered for:"
    Me.lblUserInfo.Visible = False
    '
    'IUpdate
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(652, 480)
    Me.Controls.Add(Me.lblSupportInfo)
    Me.Controls.Add(Me.lblUserInfo)
    Me.Controls.Add(Me.UiGroupBox3)
    Me.Controls.Add(Me.txtstatus)
    Me.Controls.Add(Me.UiGroupBox2)
    Me.Controls.Add(Me.lblversionInternet)
    Me.Controls.Add(Me.btnCheck)
    Me.Controls.Add(Me.UiGroupBox1)
    Me.Controls.Add(Me.lblVersion)
    Me.Controls.Add(Me.btnCancel)
    Me.Controls.Add(Me.Label6)
    Me.Controls.Add(Me.Label5)
    Me.Controls.Add(Me.btnDownload)
    Me.Controls.Add(Me.txtFileName)
    Me.Controls.Add(Me.Label1)
    Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "IUpdate"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Internet Update"
    CType(Me.OfficeFormAdorner1, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.UiGroupBox1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.UiGroupBox1.ResumeLayout(False)
    Me.UiGroupBox1.PerformLayout()
    CType(Me.UiGroupBox2, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.UiGroupBox3, System.ComponentModel.ISupportInitialize).EndInit()
    Me.UiGroupBox3.ResumeLayout(False)
    Me.UiGroupBox3.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
