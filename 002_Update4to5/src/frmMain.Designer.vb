<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblEWSMail = New System.Windows.Forms.Label
        Me.txtEWSMail = New System.Windows.Forms.TextBox
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.btnInternetUpdate = New System.Windows.Forms.Button
        Me.lstSteps = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'lblEWSMail
        '
        Me.lblEWSMail.AutoSize = True
        Me.lblEWSMail.Location = New System.Drawing.Point(12, 15)
        Me.lblEWSMail.Name = "lblEWSMail"
        Me.lblEWSMail.Size = New System.Drawing.Size(90, 13)
        Me.lblEWSMail.Text = "Service-Postfach:"
        '
        'txtEWSMail
        '
        Me.txtEWSMail.Location = New System.Drawing.Point(130, 12)
        Me.txtEWSMail.Name = "txtEWSMail"
        Me.txtEWSMail.Size = New System.Drawing.Size(330, 20)
        Me.txtEWSMail.TabIndex = 0
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(12, 44)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(140, 26)
        Me.btnUpdate.TabIndex = 1
        Me.btnUpdate.Text = "Aktualisieren"
        '
        'btnInternetUpdate
        '
        Me.btnInternetUpdate.Location = New System.Drawing.Point(320, 44)
        Me.btnInternetUpdate.Name = "btnInternetUpdate"
        Me.btnInternetUpdate.Size = New System.Drawing.Size(140, 26)
        Me.btnInternetUpdate.TabIndex = 2
        Me.btnInternetUpdate.Text = "Internet Update"
        '
        'lstSteps
        '
        Me.lstSteps.Location = New System.Drawing.Point(12, 80)
        Me.lstSteps.Name = "lstSteps"
        Me.lstSteps.Size = New System.Drawing.Size(448, 160)
        Me.lstSteps.TabIndex = 3
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(472, 252)
        Me.Controls.Add(Me.lstSteps)
        Me.Controls.Add(Me.btnInternetUpdate)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.txtEWSMail)
        Me.Controls.Add(Me.lblEWSMail)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CI-OoF Aktualisierung 4 -> 5"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblEWSMail As System.Windows.Forms.Label
    Friend WithEvents txtEWSMail As System.Windows.Forms.TextBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnInternetUpdate As System.Windows.Forms.Button
    Friend WithEvents lstSteps As System.Windows.Forms.ListBox
End Class
