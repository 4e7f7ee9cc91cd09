<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StepProcess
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
    Friend WithEvents progBar As System.Windows.Forms.ProgressBar
    Friend WithEvents lblImportingData As System.Windows.Forms.Label
    Friend WithEvents gridFailed As System.Windows.Forms.DataGrid
    Friend WithEvents lblFailedRecords As System.Windows.Forms.Label

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' Required method for Control Designer support - do not modify
    ' the following method
    ' You can modify it using the Control Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.progBar = New System.Windows.Forms.ProgressBar
        Me.lblImportingData = New System.Windows.Forms.Label
        Me.gridFailed = New System.Windows.Forms.DataGrid
        Me.lblFailedRecords = New System.Windows.Forms.Label
        CType(Me.gridFailed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'progBar
        '
        Me.progBar.Location = New System.Drawing.Point(8, 32)
        Me.progBar.Name = "progBar"
        Me.progBar.Size = New System.Drawing.Size(576, 23)
        Me.progBar.TabIndex = 0
        '
        'lblImportingData
        '
        Me.lblImportingData.Location = New System.Drawing.Point(8, 8)
        Me.lblImportingData.Name = "lblImportingData"
        Me.lblImportingData.Size = New System.Drawing.Size(192, 23)
        Me.lblImportingData.TabIndex = 1
        Me.lblImportingData.Text = "lblImportingData"
        '
        'gridFailed
        '
        Me.gridFailed.DataMember = ""
        Me.gridFailed.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.gridFailed.Location = New System.Drawing.Point(8, 80)
        Me.gridFailed.Name = "gridFailed"
        Me.gridFailed.Size = New System.Drawing.Size(576, 208)
        Me.gridFailed.TabIndex = 2
        Me.gridFailed.Visible = False
        '
        'lblFailedRecords
        '
        Me.lblFailedRecords.Location = New System.Drawing.Point(8, 64)
        Me.lblFailedRecords.Name = "lblFailedRecords"
        Me.lblFailedRecords.Size = New System.Drawing.Size(520, 16)
        Me.lblFailedRecords.TabIndex = 3
        Me.lblFailedRecords.Text = "lblFailedRecords"
        '
        'StepProcess
        '
        Me.Controls.Add(Me.lblFailedRecords)
        Me.Controls.Add(Me.gridFailed)
        Me.Controls.Add(Me.lblImportingData)
        Me.Controls.Add(Me.progBar)
        Me.Name = "StepProcess"
        Me.Size = New System.Drawing.Size(600, 300)
        CType(Me.gridFailed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
