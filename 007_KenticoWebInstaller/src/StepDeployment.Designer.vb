<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StepDeployment
    Inherits AbstractStep

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtStatus = New System.Windows.Forms.TextBox
        Me.lblDeploymentLog = New System.Windows.Forms.Label
        Me.progBar = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'txtStatus
        '
        Me.txtStatus.Location = New System.Drawing.Point(8, 32)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtStatus.Size = New System.Drawing.Size(576, 224)
        Me.txtStatus.TabIndex = 0
        Me.txtStatus.Text = ""
        '
        'lblDeploymentLog
        '
        Me.lblDeploymentLog.Location = New System.Drawing.Point(8, 8)
        Me.lblDeploymentLog.Name = "lblDeploymentLog"
        Me.lblDeploymentLog.Size = New System.Drawing.Size(160, 23)
        Me.lblDeploymentLog.TabIndex = 1
        Me.lblDeploymentLog.Text = "Deployment Log:"
        '
        'progBar
        '
        Me.progBar.Location = New System.Drawing.Point(8, 264)
        Me.progBar.Name = "progBar"
        Me.progBar.Size = New System.Drawing.Size(576, 23)
        Me.progBar.TabIndex = 2
        '
        'StepDeployment
        '
        Me.Controls.Add(Me.progBar)
        Me.Controls.Add(Me.lblDeploymentLog)
        Me.Controls.Add(Me.txtStatus)
        Me.Name = "StepDeployment"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents progBar As System.Windows.Forms.ProgressBar
    Friend WithEvents lblDeploymentLog As System.Windows.Forms.Label

End Class
