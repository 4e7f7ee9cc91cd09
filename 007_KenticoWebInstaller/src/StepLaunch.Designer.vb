<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StepLaunch
    Inherits AbstractStep

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lblCMSDeskDescription As System.Windows.Forms.Label
    Friend WithEvents lblCMSDesk As System.Windows.Forms.Label
    Friend WithEvents lnkCMSTutorial As System.Windows.Forms.LinkLabel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lnkCMSDesk As System.Windows.Forms.LinkLabel
    Friend WithEvents lblWebsite As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lnkCMSTutorial = New System.Windows.Forms.LinkLabel
        Me.lblCMSDeskDescription = New System.Windows.Forms.Label
        Me.lblCMSDesk = New System.Windows.Forms.Label
        Me.lblWebsite = New System.Windows.Forms.Label
        Me.lnkCMSDesk = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'lnkCMSTutorial
        '
        Me.lnkCMSTutorial.Location = New System.Drawing.Point(24, 40)
        Me.lnkCMSTutorial.Name = "lnkCMSTutorial"
        Me.lnkCMSTutorial.Size = New System.Drawing.Size(440, 23)
        Me.lnkCMSTutorial.TabIndex = 0
        Me.lnkCMSTutorial.TabStop = True
        Me.lnkCMSTutorial.Text = "Launch Kentico CMS Desk"
        '
        'lblCMSDeskDescription
        '
        Me.lblCMSDeskDescription.Location = New System.Drawing.Point(8, 128)
        Me.lblCMSDeskDescription.Name = "lblCMSDeskDescription"
        Me.lblCMSDeskDescription.Size = New System.Drawing.Size(584, 23)
        Me.lblCMSDeskDescription.TabIndex = 2
        Me.lblCMSDeskDescription.Text = "The default user account is administrator with blank password."
        '
        'lblCMSDesk
        '
        Me.lblCMSDesk.Location = New System.Drawing.Point(8, 16)
        Me.lblCMSDesk.Name = "lblCMSDesk"
        Me.lblCMSDesk.Size = New System.Drawing.Size(264, 23)
        Me.lblCMSDesk.TabIndex = 3
        Me.lblCMSDesk.Text = "Launch Kentico CMS with tutorial (recommended): "
        '
        'lblWebsite
        '
        Me.lblWebsite.Location = New System.Drawing.Point(8, 72)
        Me.lblWebsite.Name = "lblWebsite"
        Me.lblWebsite.Size = New System.Drawing.Size(144, 23)
        Me.lblWebsite.TabIndex = 4
        Me.lblWebsite.Text = "Launch Web site: "
        '
        'lnkCMSDesk
        '
        Me.lnkCMSDesk.Location = New System.Drawing.Point(24, 96)
        Me.lnkCMSDesk.Name = "lnkCMSDesk"
        Me.lnkCMSDesk.Size = New System.Drawing.Size(440, 23)
        Me.lnkCMSDesk.TabIndex = 5
        Me.lnkCMSDesk.TabStop = True
        Me.lnkCMSDesk.Text = "Launch Kentico CMS Desk"
        '
        'StepLaunch
        '
        Me.Controls.Add(Me.lnkCMSDesk)
        Me.Controls.Add(Me.lblWebsite)
        Me.Controls.Add(Me.lblCMSDesk)
        Me.Controls.Add(Me.lblCMSDeskDescription)
        Me.Controls.Add(Me.lnkCMSTutorial)
        Me.Name = "StepLaunch"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub

End Class
