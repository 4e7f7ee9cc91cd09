' Final review step. ShowSummary collects the settings from earlier steps and the configuration
' into one text box. The settings are the source and target connection strings, the select query,
' the document template, the field mappings and the target ID path. Each entry is a localized
' label followed by its value and a blank line.
Option Explicit On
Option Strict On

Public Class StepSummary
    Inherits AbstractStep


#Region " Properties"

    ''' <summary>
    ''' Descriptive label for this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepSummary.Step")
        End Get
    End Property


    ''' <summary>
    ''' Long description of this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepSummary.Description")
        End Get
    End Property

#End Region

#Region " Validation methods"

    ''' <summary>
    ''' Indicates if this page is valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        ' Nothing here can be invalid, because the step only displays data.
        Return True
    End Function

#End Region

#Region " Form events"

    Private Sub StepSummary_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblSummary.Text = ResMan.GetString("StepSummary.Summary")

    End Sub

#End Region

#Region " Interface methods"

    ''' <summary>
    ''' Rebuilds the text from scratch on each call, so calling it again after earlier steps change
    ''' shows current values rather than appending to old ones.
    ''' </summary>
    Public Sub ShowSummary()

        'Clear summary
        txtSummary.Text = ""

        ' Connection strings are shown verbatim from AppSettings, including anything they contain
        ' such as credentials.
        txtSummary.Text &= ResMan.GetString("StepSummary.Source") + " " + System.Configuration.ConfigurationSettings.AppSettings("SourceConnectionString") + ControlChars.NewLine + ControlChars.NewLine
        txtSummary.Text &= ResMan.GetString("StepSummary.Target") + " " + System.Configuration.ConfigurationSettings.AppSettings("CMSConnectionString") + ControlChars.NewLine + ControlChars.NewLine
        txtSummary.Text &= ResMan.GetString("StepSummary.Select") + " " + Importer.SelectQuery + ControlChars.NewLine + ControlChars.NewLine
        txtSummary.Text &= ResMan.GetString("StepSummary.TargetDocumentTemplate") + " " + Importer.TargetDocumentTemplate + ControlChars.NewLine + ControlChars.NewLine
        ' The mapping label stands on its own line, because GetMappingText can span several lines.
        txtSummary.Text &= ResMan.GetString("StepSummary.MapFields") + ControlChars.NewLine + Importer.GetMappingText() + ControlChars.NewLine + ControlChars.NewLine
        txtSummary.Text &= ResMan.GetString("StepSummary.TargetIDPath") + " " + Importer.TargetIDPath + ControlChars.NewLine + ControlChars.NewLine

    End Sub

#End Region

End Class
