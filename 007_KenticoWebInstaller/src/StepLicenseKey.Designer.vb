<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class StepLicenseKey
  Inherits Kentico.WebInstaller.AbstractStep

  'UserControl overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  Friend WithEvents txtLicenseKey As System.Windows.Forms.TextBox
  Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.lblLicenseKey = New System.Windows.Forms.Label
    Me.txtLicenseKey = New System.Windows.Forms.TextBox
    Me.lblKeyInfo = New System.Windows.Forms.Label
    Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
    Me.SuspendLayout()
    '
    'lblLicenseKey
    '
    Me.lblLicenseKey.Location = New System.Drawing.Point(16, 16)
    Me.lblLicenseKey.Name = "lblLicenseKey"
    Me.lblLicenseKey.Size = New System.Drawing.Size(104, 23)
    Me.lblLicenseKey.TabIndex = 0
    Me.lblLicenseKey.Text = "Your license key:"
    '
    'txtLicenseKey
    '
    Me.txtLicenseKey.Location = New System.Drawing.Point(120, 16)
    Me.txtLicenseKey.Name = "txtLicenseKey"
    Me.txtLicenseKey.Size = New System.Drawing.Size(296, 20)
    Me.txtLicenseKey.TabIndex = 1
    Me.txtLicenseKey.Text = ""
    '
    'lblKeyInfo
    '
    Me.lblKeyInfo.Location = New System.Drawing.Point(16, 56)
    Me.lblKeyInfo.Name = "lblKeyInfo"
    Me.lblKeyInfo.Size = New System.Drawing.Size(176, 23)
    Me.lblKeyInfo.TabIndex = 2
    Me.lblKeyInfo.Text = "You can obtain the license key at "
    '
    'LinkLabel1
    '
    Me.LinkLabel1.Location = New System.Drawing.Point(184, 56)
    Me.LinkLabel1.Name = "LinkLabel1"
    Me.LinkLabel1.Size = New System.Drawing.Size(240, 23)
    Me.LinkLabel1.TabIndex = 3
    Me.LinkLabel1.TabStop = True
    Me.LinkLabel1.Text = "http://www.vendor.example/download.aspx"
    '
    'StepLicenseKey
    '
    Me.Controls.Add(Me.LinkLabel1)
    Me.Controls.Add(Me.lblKeyInfo)
    Me.Controls.Add(Me.txtLicenseKey)
    Me.Controls.Add(Me.lblLicenseKey)
    Me.Name = "StepLicenseKey"
    Me.Size = New System.Drawing.Size(600, 300)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents lblLicenseKey As System.Windows.Forms.Label
  Friend WithEvents lblKeyInfo As System.Windows.Forms.Label

End Class
