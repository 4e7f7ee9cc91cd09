Partial Class StepDatabase
    Inherits Kentico.WebInstaller.AbstractStep

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Windows Form Designer generated code
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.radCreateNew = New System.Windows.Forms.RadioButton()
        Me.radUseExisting = New System.Windows.Forms.RadioButton()
        Me.lblNewDatabaseName = New System.Windows.Forms.Label()
        Me.lblExistingDatabaseName = New System.Windows.Forms.Label()
        Me.txtNewDatabaseName = New System.Windows.Forms.TextBox()
        Me.txtExistingDatabaseName = New System.Windows.Forms.TextBox()
        Me.chkCreateDatabaseObjects = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'radCreateNew
        '
        Me.radCreateNew.Checked = True
        Me.radCreateNew.Location = New System.Drawing.Point(24, 16)
        Me.radCreateNew.Name = "radCreateNew"
        Me.radCreateNew.Size = New System.Drawing.Size(408, 24)
        Me.radCreateNew.TabIndex = 0
        Me.radCreateNew.TabStop = True
        Me.radCreateNew.Text = "Create a new database"
        '
        'radUseExisting
        '
        Me.radUseExisting.Location = New System.Drawing.Point(24, 72)
        Me.radUseExisting.Name = "radUseExisting"
        Me.radUseExisting.Size = New System.Drawing.Size(400, 24)
        Me.radUseExisting.TabIndex = 1
        Me.radUseExisting.Text = "Use an existing database"
        '
        'lblNewDatabaseName
        '
        Me.lblNewDatabaseName.Location = New System.Drawing.Point(48, 48)
        Me.lblNewDatabaseName.Name = "lblNewDatabaseName"
        Me.lblNewDatabaseName.TabIndex = 2
        Me.lblNewDatabaseName.Text = "Database name:"
        '
        'lblExistingDatabaseName
        '
        Me.lblExistingDatabaseName.Location = New System.Drawing.Point(48, 104)
        Me.lblExistingDatabaseName.Name = "lblExistingDatabaseName"
        Me.lblExistingDatabaseName.TabIndex = 3
        Me.lblExistingDatabaseName.Text = "Database name:"
        '
        'txtNewDatabaseName
        '
        Me.txtNewDatabaseName.Location = New System.Drawing.Point(152, 48)
        Me.txtNewDatabaseName.Name = "txtNewDatabaseName"
        Me.txtNewDatabaseName.Size = New System.Drawing.Size(168, 20)
        Me.txtNewDatabaseName.TabIndex = 4
        Me.txtNewDatabaseName.Text = "KenticoCMS"
        '
        'txtExistingDatabaseName
        '
        Me.txtExistingDatabaseName.Location = New System.Drawing.Point(152, 104)
        Me.txtExistingDatabaseName.Name = "txtExistingDatabaseName"
        Me.txtExistingDatabaseName.Size = New System.Drawing.Size(168, 20)
        Me.txtExistingDatabaseName.TabIndex = 5
        Me.txtExistingDatabaseName.Text = ""
        '
        'chkCreateDatabaseObjects
        '
        Me.chkCreateDatabaseObjects.Checked = True
        Me.chkCreateDatabaseObjects.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCreateDatabaseObjects.Location = New System.Drawing.Point(24, 152)
        Me.chkCreateDatabaseObjects.Name = "chkCreateDatabaseObjects"
        Me.chkCreateDatabaseObjects.Size = New System.Drawing.Size(568, 24)
        Me.chkCreateDatabaseObjects.TabIndex = 6
        Me.chkCreateDatabaseObjects.Text = "Create Kentico CMS database tables, procedures and views (recommended)"
        '
        'StepDatabase
        '
        Me.Controls.Add(Me.chkCreateDatabaseObjects)
        Me.Controls.Add(Me.txtExistingDatabaseName)
        Me.Controls.Add(Me.txtNewDatabaseName)
        Me.Controls.Add(Me.lblExistingDatabaseName)
        Me.Controls.Add(Me.lblNewDatabaseName)
        Me.Controls.Add(Me.radUseExisting)
        Me.Controls.Add(Me.radCreateNew)
        Me.Name = "StepDatabase"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents radCreateNew As System.Windows.Forms.RadioButton
    Friend WithEvents radUseExisting As System.Windows.Forms.RadioButton
    Friend WithEvents txtNewDatabaseName As System.Windows.Forms.TextBox
    Friend WithEvents txtExistingDatabaseName As System.Windows.Forms.TextBox
    Friend WithEvents chkCreateDatabaseObjects As System.Windows.Forms.CheckBox
    Friend WithEvents lblNewDatabaseName As System.Windows.Forms.Label
    Friend WithEvents lblExistingDatabaseName As System.Windows.Forms.Label

End Class
