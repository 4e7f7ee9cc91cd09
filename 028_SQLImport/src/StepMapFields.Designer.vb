<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StepMapFields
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
    Friend WithEvents lblMapFields As System.Windows.Forms.Label
    Friend WithEvents txtMapping As System.Windows.Forms.TextBox

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' Required method for Control Designer support - do not modify
    ' the following method
    ' You can modify it using the Control Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblMapFields = New System.Windows.Forms.Label
        Me.txtMapping = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lblMapFields
        '
        Me.lblMapFields.Location = New System.Drawing.Point(8, 8)
        Me.lblMapFields.Name = "lblMapFields"
        Me.lblMapFields.TabIndex = 0
        Me.lblMapFields.Text = "lblMapFields"
        '
        'txtMapping
        '
        Me.txtMapping.Location = New System.Drawing.Point(8, 32)
        Me.txtMapping.Multiline = True
        Me.txtMapping.Name = "txtMapping"
        Me.txtMapping.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMapping.Size = New System.Drawing.Size(568, 240)
        Me.txtMapping.TabIndex = 1
        Me.txtMapping.Text = ""
        '
        'StepMapFields
        '
        Me.Controls.Add(Me.txtMapping)
        Me.Controls.Add(Me.lblMapFields)
        Me.Name = "StepMapFields"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub

End Class
