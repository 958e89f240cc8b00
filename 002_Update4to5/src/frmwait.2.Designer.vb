<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmwait
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmwait))
        Me.processPanel = New System.Windows.Forms.Panel()
        Me.lbl2ndLine = New System.Windows.Forms.Label()
        Me.lbProcess = New System.Windows.Forms.Label()
        Me.OfficeFormAdorner1 = New Janus.Windows.Ribbon.OfficeFormAdorner(Me.components)
        Me.LoadingCircle1 = New Update4to5.LoadingCircle()
        Me.processPanel.SuspendLayout()
        CType(Me.OfficeFormAdorner1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'processPanel
        '
        Me.processPanel.BackColor = System.Drawing.SystemColors.Window
        Me.processPanel.Controls.Add(Me.LoadingCircle1)
        Me.processPanel.Controls.Add(Me.lbl2ndLine)
        Me.processPanel.Controls.Add(Me.lbProcess)
        Me.processPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.processPanel.Location = New System.Drawing.Point(0, 0)
        Me.processPanel.Name = "processPanel"
        Me.processPanel.Size = New System.Drawing.Size(382, 86)
        Me.processPanel.TabIndex = 10
        Me.processPanel.Visible = False
        '
        'lbl2ndLine
        '
        Me.lbl2ndLine.AutoSize = True
        Me.lbl2ndLine.Location = New System.Drawing.Point(47, 34)
        Me.lbl2ndLine.Name = "lbl2ndLine"
        Me.lbl2ndLine.Size = New System.Drawing.Size(0, 13)
        Me.lbl2ndLine.TabIndex = 2
        '
        'lbProcess
        '
        Me.lbProcess.AutoSize = True
        Me.lbProcess.Location = New System.Drawing.Point(47, 11)
        Me.lbProcess.Name = "lbProcess"
        Me.lbProcess.Size = New System.Drawing.Size(87, 13)
        Me.lbProcess.TabIndex = 1
        Me.lbProcess.Text = "bralaria GmbH"
        '
        'OfficeFormAdorner1
        '
        Me.OfficeFormAdorner1.Form = Me
        Me.OfficeFormAdorner1.OfficeColorScheme = Janus.Windows.Ribbon.OfficeColorScheme.Silver
        Me.OfficeFormAdorner1.VisualStyle = Janus.Windows.Ribbon.VisualStyle.Office2010
        '
        'LoadingCircle1
        '
        Me.LoadingCircle1.Active = False
        Me.LoadingCircle1.Color = System.Drawing.Color.DarkGray
        Me.LoadingCircle1.InnerCircleRadius = 9
        Me.LoadingCircle1.Location = New System.Drawing.Point(4, 4)
        Me.LoadingCircle1.Name = "LoadingCircle1"
        Me.LoadingCircle1.NumberSpoke = 12
        Me.LoadingCircle1.OuterCircleRadius = 15
        Me.LoadingCircle1.RotationSpeed = 100
        Me.LoadingCircle1.Size = New System.Drawing.Size(37, 40)
        Me.LoadingCircle1.SpokeThickness = 2
        Me.LoadingCircle1.StylePreset = Update4to5.LoadingCircle.StylePresets.MacOSX
        Me.LoadingCircle1.TabIndex = 3
        Me.LoadingCircle1.Text = "LoadingCircle1"
        '
        'frmwait
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(382, 86)
        Me.ControlBox = False
        Me.Controls.Add(Me.processPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmwait"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Out-of-Office Manager | Bitte warten..."
        Me.processPanel.ResumeLayout(False)
        Me.processPanel.PerformLayout()
        CType(Me.OfficeFormAdorner1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
