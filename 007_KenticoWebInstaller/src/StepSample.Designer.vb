<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class StepSample
  Inherits Kentico.WebInstaller.AbstractStep

  'UserControl overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  Friend WithEvents chkInstallSample As System.Windows.Forms.CheckBox
  Friend WithEvents boxWebSite As System.Windows.Forms.GroupBox
  Friend WithEvents txtDiskPath As System.Windows.Forms.TextBox
  Friend WithEvents radLanguageVB As System.Windows.Forms.RadioButton
  Friend WithEvents radLanguageCS As System.Windows.Forms.RadioButton
  Friend WithEvents lblLanguage As System.Windows.Forms.Label
  Friend WithEvents btnBrowse As System.Windows.Forms.Button
  Friend WithEvents lblDiskPath As System.Windows.Forms.Label

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.chkInstallSample = New System.Windows.Forms.CheckBox
    Me.boxWebSite = New System.Windows.Forms.GroupBox
    Me.radLanguageCS = New System.Windows.Forms.RadioButton
    Me.radLanguageVB = New System.Windows.Forms.RadioButton
    Me.lblLanguage = New System.Windows.Forms.Label
    Me.btnBrowse = New System.Windows.Forms.Button
    Me.txtDiskPath = New System.Windows.Forms.TextBox
    Me.lblDiskPath = New System.Windows.Forms.Label
    Me.boxWebSite.SuspendLayout()
    Me.SuspendLayout()
    '
    'chkInstallSample
    '
    Me.chkInstallSample.Checked = True
    Me.chkInstallSample.CheckState = System.Windows.Forms.CheckState.Checked
    Me.chkInstallSample.Location = New System.Drawing.Point(16, 8)
    Me.chkInstallSample.Name = "chkInstallSample"
    Me.chkInstallSample.Size = New System.Drawing.Size(384, 24)
    Me.chkInstallSample.TabIndex = 0
    Me.chkInstallSample.Text = "Install Sample MobileStore Web Site and Insert Sample Data"
    '
    'boxWebSite
    '
    Me.boxWebSite.Controls.Add(Me.radLanguageCS)
    Me.boxWebSite.Controls.Add(Me.radLanguageVB)
    Me.boxWebSite.Controls.Add(Me.lblLanguage)
    Me.boxWebSite.Controls.Add(Me.btnBrowse)
    Me.boxWebSite.Controls.Add(Me.txtDiskPath)
    Me.boxWebSite.Controls.Add(Me.lblDiskPath)
    Me.boxWebSite.Location = New System.Drawing.Point(16, 40)
    Me.boxWebSite.Name = "boxWebSite"
    Me.boxWebSite.Size = New System.Drawing.Size(568, 120)
    Me.boxWebSite.TabIndex = 2
    Me.boxWebSite.TabStop = False
    Me.boxWebSite.Text = "Web Application Properties"
    '
    'radLanguageCS
    '
    Me.radLanguageCS.Location = New System.Drawing.Point(96, 72)
    Me.radLanguageCS.Name = "radLanguageCS"
    Me.radLanguageCS.Size = New System.Drawing.Size(112, 24)
    Me.radLanguageCS.TabIndex = 8
    Me.radLanguageCS.Text = "C#"
    '
    'radLanguageVB
    '
    Me.radLanguageVB.Checked = True
    Me.radLanguageVB.Location = New System.Drawing.Point(96, 48)
    Me.radLanguageVB.Name = "radLanguageVB"
    Me.radLanguageVB.Size = New System.Drawing.Size(128, 24)
    Me.radLanguageVB.TabIndex = 7
    Me.radLanguageVB.TabStop = True
    Me.radLanguageVB.Text = "Visual Basic.NET"
    '
    'lblLanguage
    '
    Me.lblLanguage.Location = New System.Drawing.Point(8, 48)
    Me.lblLanguage.Name = "lblLanguage"
    Me.lblLanguage.Size = New System.Drawing.Size(88, 23)
    Me.lblLanguage.TabIndex = 6
    Me.lblLanguage.Text = "Language:"
    '
    'btnBrowse
    '
    Me.btnBrowse.Location = New System.Drawing.Point(480, 24)
    Me.btnBrowse.Name = "btnBrowse"
    Me.btnBrowse.TabIndex = 5
    Me.btnBrowse.Text = "Browse..."
    '
    'txtDiskPath
    '
    Me.txtDiskPath.Location = New System.Drawing.Point(96, 24)
    Me.txtDiskPath.Name = "txtDiskPath"
    Me.txtDiskPath.Size = New System.Drawing.Size(376, 20)
    Me.txtDiskPath.TabIndex = 2
    Me.txtDiskPath.Text = ""
    '
    'lblDiskPath
    '
    Me.lblDiskPath.Location = New System.Drawing.Point(8, 24)
    Me.lblDiskPath.Name = "lblDiskPath"
    Me.lblDiskPath.Size = New System.Drawing.Size(88, 23)
    Me.lblDiskPath.TabIndex = 0
    Me.lblDiskPath.Text = "Disk path:"
    '
    'StepSample
    '
    Me.Controls.Add(Me.boxWebSite)
    Me.Controls.Add(Me.chkInstallSample)
    Me.Name = "StepSample"
    Me.Size = New System.Drawing.Size(584, 304)
    Me.boxWebSite.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
End Class
