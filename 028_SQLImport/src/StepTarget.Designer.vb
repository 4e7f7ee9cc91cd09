<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StepTarget
    Inherits SQLImport.AbstractStep

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblTargetIDPath As System.Windows.Forms.Label
    Friend WithEvents txtTargetIDPath As System.Windows.Forms.TextBox

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' Required method for Control Designer support - do not modify
    ' the following method
    ' You can modify it using the Control Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblTargetIDPath = New System.Windows.Forms.Label
        Me.txtTargetIDPath = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lblTargetIDPath
        '
        Me.lblTargetIDPath.Location = New System.Drawing.Point(8, 24)
        Me.lblTargetIDPath.Name = "lblTargetIDPath"
        Me.lblTargetIDPath.Size = New System.Drawing.Size(136, 40)
        Me.lblTargetIDPath.TabIndex = 0
        Me.lblTargetIDPath.Text = "lblTargetIDPath"
        '
        'txtTargetIDPath
        '
        Me.txtTargetIDPath.Location = New System.Drawing.Point(144, 24)
        Me.txtTargetIDPath.Name = "txtTargetIDPath"
        Me.txtTargetIDPath.Size = New System.Drawing.Size(400, 20)
        Me.txtTargetIDPath.TabIndex = 1
        Me.txtTargetIDPath.Text = "/"
        '
        'StepTarget
        '
        Me.Controls.Add(Me.txtTargetIDPath)
        Me.Controls.Add(Me.lblTargetIDPath)
        Me.Name = "StepTarget"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub

End Class
