<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StepQuery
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
    Friend WithEvents lblQuery As System.Windows.Forms.Label
    Friend WithEvents txtQuery As System.Windows.Forms.TextBox

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' Required method for Control Designer support - do not modify
    ' the following method
    ' You can modify it using the Control Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblQuery = New System.Windows.Forms.Label
        Me.txtQuery = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lblQuery
        '
        Me.lblQuery.Location = New System.Drawing.Point(8, 8)
        Me.lblQuery.Name = "lblQuery"
        Me.lblQuery.Size = New System.Drawing.Size(552, 16)
        Me.lblQuery.TabIndex = 0
        Me.lblQuery.Text = "lblQuery"
        '
        'txtQuery
        '
        Me.txtQuery.Location = New System.Drawing.Point(8, 24)
        Me.txtQuery.Multiline = True
        Me.txtQuery.Name = "txtQuery"
        Me.txtQuery.Size = New System.Drawing.Size(576, 256)
        Me.txtQuery.TabIndex = 1
        Me.txtQuery.Text = ""
        '
        'StepQuery
        '
        Me.Controls.Add(Me.txtQuery)
        Me.Controls.Add(Me.lblQuery)
        Me.Name = "StepQuery"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub

End Class
