<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StepSummary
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
    Friend WithEvents lblSummary As System.Windows.Forms.Label
    Friend WithEvents txtSummary As System.Windows.Forms.TextBox

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' Required method for Control Designer support - do not modify
    ' the following method
    ' You can modify it using the Control Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblSummary = New System.Windows.Forms.Label
        Me.txtSummary = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lblSummary
        '
        Me.lblSummary.Location = New System.Drawing.Point(8, 8)
        Me.lblSummary.Name = "lblSummary"
        Me.lblSummary.TabIndex = 0
        Me.lblSummary.Text = "lblSummary"
        '
        'txtSummary
        '
        Me.txtSummary.Location = New System.Drawing.Point(8, 32)
        Me.txtSummary.Multiline = True
        Me.txtSummary.Name = "txtSummary"
        Me.txtSummary.ReadOnly = True
        Me.txtSummary.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSummary.Size = New System.Drawing.Size(576, 248)
        Me.txtSummary.TabIndex = 1
        Me.txtSummary.Text = ""
        '
        'StepSummary
        '
        Me.Controls.Add(Me.txtSummary)
        Me.Controls.Add(Me.lblSummary)
        Me.Name = "StepSummary"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub

End Class
