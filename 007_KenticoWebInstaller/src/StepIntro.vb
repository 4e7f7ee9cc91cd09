' Intro wizard step that shows localized header texts and the version of the assembly that defines
' LicenseManager. The version is written once on Load, while the header labels are refilled from
' resources each time Panel1 paints.
Imports System.Windows.Forms
Imports Kentico.LicenseProvider

Public Class StepIntro
    Inherits AbstractStep

    ''' <summary>
    ''' Returns step label.
    ''' </summary>
    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepIntro.Label")
        End Get
    End Property


    ''' <summary>
    ''' Returns step description.
    ''' </summary>
    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Displays the version of the license provider assembly.
    ''' </summary>
    Private Sub StepIntro_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objLicense As New LicenseManager

        Me.lblVersionValue.Text = CInt(objLicense.GetType().Assembly.GetName().Version.Major) & "." & CInt(objLicense.GetType().Assembly.GetName().Version.Minor) & "." & CInt(objLicense.GetType().Assembly.GetName().Version.Build)
    End Sub


    ''' <summary>
    ''' Initializes labels.
    ''' </summary>
    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Panel1.Paint
        Me.lblMainHeader.Text = ResMan.GetString("StepIntro.lblMainHeader")
        Me.lblSubheader.Text = ResMan.GetString("StepIntro.lblSubheader")
        Me.lblVersion.Text = ResMan.GetString("StepIntro.lblVersion")
    End Sub
End Class
