Option Explicit On 

Public Class StepLicenseKey
  Inherits Kentico.WebInstaller.AbstractStep

#Region " Properties "

  Public Overrides ReadOnly Property StepLabel() As String
    Get
      Return ResMan.GetString("StepLicenseKey.Label")
    End Get
  End Property

  Public Overrides ReadOnly Property StepDescription() As String
    Get
      Return ResMan.GetString("StepLicenseKey.Description")
    End Get
  End Property

  Public ReadOnly Property LicenseKey() As String
    Get
      ' Surrounding spaces are dropped, so validation and the installer both see the trimmed key.
      Return Me.txtLicenseKey.Text.Trim()
    End Get
  End Property

#End Region

#Region " Public methods "

  Public Overrides Function IsValid() As Boolean

    ' The key is stored before any check, so after a failed attempt the installer still holds the
    ' empty or rejected key.
    Me.Installer.LicenseKey = Me.LicenseKey

    If Me.LicenseKey & "" = "" Then
      MsgBox(ResMan.GetString("StepLicenseKey.ErrorNoLicKey"))
      Return False
    End If

    ' Any result other than OK blocks the step.
    If Not LicenseProvider.LicenseValidator.ValidateLicense(Me.LicenseKey, "") = LicenseProvider.LicenseValidityResultEnum.OK Then
      MsgBox(ResMan.GetString("StepLicenseKey.ErrorInvalidKey"))
      Return False
    End If

    Return True

  End Function

#End Region

#Region " Event handlers "

  Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
    ' This opens the same resource text shown as the link, so the label and its target stay
    ' matched.
    System.Diagnostics.Process.Start(ResMan.GetString("StepLicenseKey.LinkLabel1"))
  End Sub

  Private Sub StepLicenseKey_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Me.lblKeyInfo.Text = ResMan.GetString("StepLicenseKey.lblKeyInfo")
    Me.lblLicenseKey.Text = ResMan.GetString("StepLicenseKey.lblLicenseKey")
    Me.LinkLabel1.Text = ResMan.GetString("StepLicenseKey.LinkLabel1")
  End Sub

#End Region

End Class
