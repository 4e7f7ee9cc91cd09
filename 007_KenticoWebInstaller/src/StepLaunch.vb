' Final wizard step that offers links to CMSDesk and the tutorial, with both URLs read from the
' shared Installer object. Static label texts are set once on Load from resources. Link texts and
' visibility are refreshed on each Paint, so they follow the Installer's state when shown.
' Clicking a link passes its URL from Installer to Process.Start.
Imports System.Windows.Forms

Public Class StepLaunch
    Inherits AbstractStep

    ''' <summary>
    ''' Returns step label.
    ''' </summary>
    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepLaunch.Label")
        End Get
    End Property


    ''' <summary>
    ''' Returns step description.
    ''' </summary>
    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepLaunch.Description")
        End Get
    End Property


    ''' <summary>
    ''' Initializes the links.
    ''' </summary>
    Private Sub StepLaunch_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        ' Without a created web site, the CMSDesk link and its labels are hidden; the tutorial
        ' link's visibility is left alone, but its text is filled only in this branch.
        If (Me.Installer.CreateWebSite) Then
            Me.lnkCMSDesk.Visible = True
            Me.lnkCMSDesk.Text = Me.Installer.CMSDeskURL
            Me.lnkCMSTutorial.Text = Me.Installer.TutorialURL
            Me.lblCMSDeskDescription.Visible = True
            Me.lblCMSDesk.Visible = True
        Else
            Me.lblCMSDesk.Visible = False
            Me.lnkCMSDesk.Visible = False
            Me.lblCMSDeskDescription.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Opens tutorial in the browser.
    ''' </summary>
    Private Sub lnkCMSTutorial_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkCMSTutorial.LinkClicked
        ' Process.Start with a URL opens it through the shell in the default browser; the URL is
        ' read again from Installer rather than from the link text.
        System.Diagnostics.Process.Start(Me.Installer.TutorialURL)
    End Sub

    ''' <summary>
    ''' Opens CMSDesk in the browser.
    ''' </summary>
    Private Sub lnkCMSDesk_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkCMSDesk.LinkClicked
        System.Diagnostics.Process.Start(Me.Installer.CMSDeskURL)
    End Sub


    ''' <summary>
    ''' Initializes the labels
    ''' </summary>
    Private Sub StepLaunch_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lblCMSDesk.Text = ResMan.GetString("StepLaunch.lblCMSDesk")
        Me.lblCMSDeskDescription.Text = ResMan.GetString("StepLaunch.lblCMSDeskDescription")
        Me.lblWebsite.Text = ResMan.GetString("StepLaunch.lblWebsite")
    End Sub
End Class
