<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CleanUp2003Form
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents LabelProject As System.Windows.Forms.Label
    Friend WithEvents TextBoxProject As System.Windows.Forms.TextBox
    Friend WithEvents ButtonProject As System.Windows.Forms.Button
    Friend WithEvents TextBoxProgres As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxEndTag As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxhtmlXmlns As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLowerCase As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxFirstPageDirect As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxMS_POSITIONING As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxConfigurationSetings As System.Windows.Forms.CheckBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents ButtonStart As System.Windows.Forms.Button
    Friend WithEvents CheckBoxQuotationMarks As System.Windows.Forms.CheckBox
    Friend WithEvents pnlSettings As System.Windows.Forms.Panel
    Friend WithEvents pnlProgress As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents TextBoxType As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxValue As System.Windows.Forms.TextBox
    Friend WithEvents LabelType As System.Windows.Forms.Label
    Friend WithEvents LabelValue As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxInitializeVariables As System.Windows.Forms.CheckBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.LabelProject = New System.Windows.Forms.Label
        Me.TextBoxProject = New System.Windows.Forms.TextBox
        Me.ButtonProject = New System.Windows.Forms.Button
        Me.CheckBoxQuotationMarks = New System.Windows.Forms.CheckBox
        Me.TextBoxProgres = New System.Windows.Forms.TextBox
        Me.CheckBoxEndTag = New System.Windows.Forms.CheckBox
        Me.CheckBoxhtmlXmlns = New System.Windows.Forms.CheckBox
        Me.CheckBoxLowerCase = New System.Windows.Forms.CheckBox
        Me.CheckBoxFirstPageDirect = New System.Windows.Forms.CheckBox
        Me.CheckBoxMS_POSITIONING = New System.Windows.Forms.CheckBox
        Me.CheckBoxConfigurationSetings = New System.Windows.Forms.CheckBox
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.ButtonStart = New System.Windows.Forms.Button
        Me.pnlSettings = New System.Windows.Forms.Panel
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.LabelType = New System.Windows.Forms.Label
        Me.LabelValue = New System.Windows.Forms.Label
        Me.TextBoxType = New System.Windows.Forms.TextBox
        Me.TextBoxValue = New System.Windows.Forms.TextBox
        Me.CheckBoxInitializeVariables = New System.Windows.Forms.CheckBox
        Me.pnlProgress = New System.Windows.Forms.Panel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.pnlSettings.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.pnlProgress.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelProject
        '
        Me.LabelProject.Location = New System.Drawing.Point(16, 8)
        Me.LabelProject.Name = "LabelProject"
        Me.LabelProject.Size = New System.Drawing.Size(104, 16)
        Me.LabelProject.TabIndex = 0
        Me.LabelProject.Text = "Select project :"
        '
        'TextBoxProject
        '
        Me.TextBoxProject.Location = New System.Drawing.Point(96, 8)
        Me.TextBoxProject.Name = "TextBoxProject"
        Me.TextBoxProject.Size = New System.Drawing.Size(336, 20)
        Me.TextBoxProject.TabIndex = 1
        Me.TextBoxProject.Text = ""
        '
        'ButtonProject
        '
        Me.ButtonProject.Location = New System.Drawing.Point(440, 8)
        Me.ButtonProject.Name = "ButtonProject"
        Me.ButtonProject.TabIndex = 2
        Me.ButtonProject.Text = "Select..."
        '
        'CheckBoxQuotationMarks
        '
        Me.CheckBoxQuotationMarks.Checked = True
        Me.CheckBoxQuotationMarks.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxQuotationMarks.Location = New System.Drawing.Point(16, 40)
        Me.CheckBoxQuotationMarks.Name = "CheckBoxQuotationMarks"
        Me.CheckBoxQuotationMarks.Size = New System.Drawing.Size(496, 24)
        Me.CheckBoxQuotationMarks.TabIndex = 3
        Me.CheckBoxQuotationMarks.Text = "Add quotation marks to HTML attributes"
        '
        'TextBoxProgres
        '
        Me.TextBoxProgres.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxProgres.Location = New System.Drawing.Point(16, 0)
        Me.TextBoxProgres.Multiline = True
        Me.TextBoxProgres.Name = "TextBoxProgres"
        Me.TextBoxProgres.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxProgres.Size = New System.Drawing.Size(496, 223)
        Me.TextBoxProgres.TabIndex = 4
        Me.TextBoxProgres.Text = ""
        '
        'CheckBoxEndTag
        '
        Me.CheckBoxEndTag.Checked = True
        Me.CheckBoxEndTag.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxEndTag.Location = New System.Drawing.Point(16, 72)
        Me.CheckBoxEndTag.Name = "CheckBoxEndTag"
        Me.CheckBoxEndTag.Size = New System.Drawing.Size(496, 24)
        Me.CheckBoxEndTag.TabIndex = 5
        Me.CheckBoxEndTag.Text = "Close HTML tags"
        '
        'CheckBoxhtmlXmlns
        '
        Me.CheckBoxhtmlXmlns.Checked = True
        Me.CheckBoxhtmlXmlns.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxhtmlXmlns.Location = New System.Drawing.Point(16, 104)
        Me.CheckBoxhtmlXmlns.Name = "CheckBoxhtmlXmlns"
        Me.CheckBoxhtmlXmlns.Size = New System.Drawing.Size(496, 24)
        Me.CheckBoxhtmlXmlns.TabIndex = 6
        Me.CheckBoxhtmlXmlns.Text = "Add the xmlns namespace to the <html> tag"
        '
        'CheckBoxLowerCase
        '
        Me.CheckBoxLowerCase.Checked = True
        Me.CheckBoxLowerCase.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxLowerCase.Location = New System.Drawing.Point(16, 136)
        Me.CheckBoxLowerCase.Name = "CheckBoxLowerCase"
        Me.CheckBoxLowerCase.Size = New System.Drawing.Size(496, 24)
        Me.CheckBoxLowerCase.TabIndex = 7
        Me.CheckBoxLowerCase.Text = "Convert tag names to lower case"
        '
        'CheckBoxFirstPageDirect
        '
        Me.CheckBoxFirstPageDirect.Checked = True
        Me.CheckBoxFirstPageDirect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxFirstPageDirect.Location = New System.Drawing.Point(16, 168)
        Me.CheckBoxFirstPageDirect.Name = "CheckBoxFirstPageDirect"
        Me.CheckBoxFirstPageDirect.Size = New System.Drawing.Size(496, 24)
        Me.CheckBoxFirstPageDirect.TabIndex = 8
        Me.CheckBoxFirstPageDirect.Text = "Move the <%@ Page ... %> directive to the top"
        '
        'CheckBoxMS_POSITIONING
        '
        Me.CheckBoxMS_POSITIONING.Checked = True
        Me.CheckBoxMS_POSITIONING.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxMS_POSITIONING.Location = New System.Drawing.Point(16, 200)
        Me.CheckBoxMS_POSITIONING.Name = "CheckBoxMS_POSITIONING"
        Me.CheckBoxMS_POSITIONING.Size = New System.Drawing.Size(496, 24)
        Me.CheckBoxMS_POSITIONING.TabIndex = 9
        Me.CheckBoxMS_POSITIONING.Text = "Remove the MS_POSITIONING attribute from the <body> tag"
        '
        'CheckBoxConfigurationSetings
        '
        Me.CheckBoxConfigurationSetings.Checked = True
        Me.CheckBoxConfigurationSetings.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxConfigurationSetings.Location = New System.Drawing.Point(16, 232)
        Me.CheckBoxConfigurationSetings.Name = "CheckBoxConfigurationSetings"
        Me.CheckBoxConfigurationSetings.Size = New System.Drawing.Size(496, 24)
        Me.CheckBoxConfigurationSetings.TabIndex = 10
        Me.CheckBoxConfigurationSetings.Text = "Update the obsolete ""ConfigurationSettings.AppSettings"" method"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ProgressBar1.Location = New System.Drawing.Point(16, 223)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(496, 23)
        Me.ProgressBar1.TabIndex = 11
        '
        'ButtonStart
        '
        Me.ButtonStart.Location = New System.Drawing.Point(16, 328)
        Me.ButtonStart.Name = "ButtonStart"
        Me.ButtonStart.Size = New System.Drawing.Size(120, 23)
        Me.ButtonStart.TabIndex = 12
        Me.ButtonStart.Text = "Start the Clean-Up"
        '
        'pnlSettings
        '
        Me.pnlSettings.Controls.Add(Me.Panel4)
        Me.pnlSettings.Controls.Add(Me.CheckBoxInitializeVariables)
        Me.pnlSettings.Controls.Add(Me.TextBoxProject)
        Me.pnlSettings.Controls.Add(Me.ButtonProject)
        Me.pnlSettings.Controls.Add(Me.CheckBoxQuotationMarks)
        Me.pnlSettings.Controls.Add(Me.CheckBoxEndTag)
        Me.pnlSettings.Controls.Add(Me.CheckBoxhtmlXmlns)
        Me.pnlSettings.Controls.Add(Me.CheckBoxLowerCase)
        Me.pnlSettings.Controls.Add(Me.CheckBoxFirstPageDirect)
        Me.pnlSettings.Controls.Add(Me.CheckBoxMS_POSITIONING)
        Me.pnlSettings.Controls.Add(Me.CheckBoxConfigurationSetings)
        Me.pnlSettings.Controls.Add(Me.ButtonStart)
        Me.pnlSettings.Controls.Add(Me.LabelProject)
        Me.pnlSettings.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSettings.Location = New System.Drawing.Point(0, 0)
        Me.pnlSettings.Name = "pnlSettings"
        Me.pnlSettings.Size = New System.Drawing.Size(528, 360)
        Me.pnlSettings.TabIndex = 13
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.LabelType)
        Me.Panel4.Controls.Add(Me.LabelValue)
        Me.Panel4.Controls.Add(Me.TextBoxType)
        Me.Panel4.Controls.Add(Me.TextBoxValue)
        Me.Panel4.Location = New System.Drawing.Point(16, 288)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(480, 24)
        Me.Panel4.TabIndex = 18
        '
        'LabelType
        '
        Me.LabelType.Location = New System.Drawing.Point(32, 3)
        Me.LabelType.Name = "LabelType"
        Me.LabelType.Size = New System.Drawing.Size(64, 14)
        Me.LabelType.TabIndex = 16
        Me.LabelType.Text = "Type name:"
        '
        'LabelValue
        '
        Me.LabelValue.Location = New System.Drawing.Point(240, 3)
        Me.LabelValue.Name = "LabelValue"
        Me.LabelValue.Size = New System.Drawing.Size(96, 14)
        Me.LabelValue.TabIndex = 17
        Me.LabelValue.Text = "Initialization value:"
        '
        'TextBoxType
        '
        Me.TextBoxType.Location = New System.Drawing.Point(104, 0)
        Me.TextBoxType.Name = "TextBoxType"
        Me.TextBoxType.TabIndex = 14
        Me.TextBoxType.Text = "String"
        '
        'TextBoxValue
        '
        Me.TextBoxValue.Location = New System.Drawing.Point(344, 0)
        Me.TextBoxValue.Name = "TextBoxValue"
        Me.TextBoxValue.TabIndex = 15
        Me.TextBoxValue.Text = "Nothing"
        '
        'CheckBoxInitializeVariables
        '
        Me.CheckBoxInitializeVariables.Checked = True
        Me.CheckBoxInitializeVariables.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxInitializeVariables.Location = New System.Drawing.Point(16, 264)
        Me.CheckBoxInitializeVariables.Name = "CheckBoxInitializeVariables"
        Me.CheckBoxInitializeVariables.Size = New System.Drawing.Size(496, 24)
        Me.CheckBoxInitializeVariables.TabIndex = 13
        Me.CheckBoxInitializeVariables.Text = "Initialize variables"
        '
        'pnlProgress
        '
        Me.pnlProgress.Controls.Add(Me.TextBoxProgres)
        Me.pnlProgress.Controls.Add(Me.ProgressBar1)
        Me.pnlProgress.Controls.Add(Me.Panel1)
        Me.pnlProgress.Controls.Add(Me.Panel2)
        Me.pnlProgress.Controls.Add(Me.Panel3)
        Me.pnlProgress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlProgress.Location = New System.Drawing.Point(0, 360)
        Me.pnlProgress.Name = "pnlProgress"
        Me.pnlProgress.Size = New System.Drawing.Size(528, 262)
        Me.pnlProgress.TabIndex = 14
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(16, 246)
        Me.Panel1.TabIndex = 12
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel2.Location = New System.Drawing.Point(512, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(16, 246)
        Me.Panel2.TabIndex = 14
        '
        'Panel3
        '
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel3.Location = New System.Drawing.Point(0, 246)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(528, 16)
        Me.Panel3.TabIndex = 15
        '
        'CleanUp2003Form
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(528, 622)
        Me.Controls.Add(Me.pnlProgress)
        Me.Controls.Add(Me.pnlSettings)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.Name = "CleanUp2003Form"
        Me.Text = "Kentico CleanUp 2003 Utility"
        Me.pnlSettings.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.pnlProgress.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
