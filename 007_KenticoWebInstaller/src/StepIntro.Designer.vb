<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StepIntro
    Inherits AbstractStep

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents Panel1 As System.Windows.Forms.Panel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(StepIntro))
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblVersionValue = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.lblSubheader = New System.Windows.Forms.Label
        Me.lblMainHeader = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.lblVersionValue)
        Me.Panel1.Controls.Add(Me.lblVersion)
        Me.Panel1.Controls.Add(Me.lblSubheader)
        Me.Panel1.Controls.Add(Me.lblMainHeader)
        Me.Panel1.Location = New System.Drawing.Point(160, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(440, 304)
        Me.Panel1.TabIndex = 0
        '
        'lblVersionValue
        '
        Me.lblVersionValue.Location = New System.Drawing.Point(120, 112)
        Me.lblVersionValue.Name = "lblVersionValue"
        Me.lblVersionValue.Size = New System.Drawing.Size(104, 23)
        Me.lblVersionValue.TabIndex = 3
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(24, 112)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(104, 23)
        Me.lblVersion.TabIndex = 2
        Me.lblVersion.Text = "Application Version:"
        '
        'lblSubheader
        '
        Me.lblSubheader.Location = New System.Drawing.Point(24, 72)
        Me.lblSubheader.Name = "lblSubheader"
        Me.lblSubheader.Size = New System.Drawing.Size(360, 40)
        Me.lblSubheader.TabIndex = 1
        Me.lblSubheader.Text = "This wizard will guide you through the process of installing Kentico CMS user int" & _
            "erface and database."
        '
        'lblMainHeader
        '
        Me.lblMainHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMainHeader.Location = New System.Drawing.Point(16, 24)
        Me.lblMainHeader.Name = "lblMainHeader"
        Me.lblMainHeader.Size = New System.Drawing.Size(408, 23)
        Me.lblMainHeader.TabIndex = 0
        Me.lblMainHeader.Text = "Welcome to Kentico CMS Web Installer"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(160, 300)
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'StepIntro
        '
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "StepIntro"
        Me.Size = New System.Drawing.Size(600, 300)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblVersionValue As System.Windows.Forms.Label
    Friend WithEvents lblSubheader As System.Windows.Forms.Label
    Friend WithEvents lblMainHeader As System.Windows.Forms.Label

End Class
