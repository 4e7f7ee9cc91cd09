' Wizard step that turns the user's mapping text, one "source;target" pair per line, into map
' elements under /import/mappings in the Importer's shared XML document. On load the text box is
' filled from Importer.GetMappingText, and IsValid rebuilds the XML from the edited text. The XML
' therefore reflects the text only after IsValid has run. Validation fails on a malformed line, or
' when no line targets the nodename column.
Option Explicit On 
Option Strict On

Imports System.Data.SqlClient
Imports Kentico.CMS.DataEngine
Imports System.Xml

Public Class StepMapFields
    Inherits AbstractStep


#Region " Properties"

    ''' <summary>
    ''' Descriptive label for this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepMapFields.Step")
        End Get
    End Property


    ''' <summary>
    ''' Long description of this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepMapFields.Description")
        End Get
    End Property

#End Region

#Region " Validation methods"

    ''' <summary>
    ''' Indicates if this page is valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Dim i As Integer
        Dim Mappings() As String
        Dim SingleMapping() As String
        ' Set when any mapping targets nodename. The step refuses to pass without one.
        Dim BooleanNodeName As Boolean = False

        'Read each line of the Mapping parameter.
        Mappings = Split(txtMapping.Text, ControlChars.NewLine)

        Dim parentNode As XmlNode = Importer.XML.SelectSingleNode("/import/mappings")
        ' Clearing first means each run of IsValid replaces the earlier mappings instead of
        ' appending duplicates. RemoveAll also drops any attributes on the mappings element.
        parentNode.RemoveAll()

        ' Blank lines, such as the one a trailing newline leaves, are skipped. Appending "" turns
        ' a Nothing entry into an empty string before Trim.
        For i = 0 To Mappings.GetUpperBound(0)

            'Is separated by ";"
            'field from select ; column in CMS_Document
            If Trim(Mappings(i) & "") <> "" Then

                SingleMapping = Mappings(i).Split(CChar(";"))
                ' A line without ";" has upper bound 0 and fails before index 1 is read, so the
                ' right side can safely index both parts. For example, "a;" fails on its empty
                ' target, while "a;b;c" passes and c is ignored.
                If SingleMapping.GetUpperBound(0) = 0 OrElse (SingleMapping(0).Trim = "" Or SingleMapping(1).Trim = "") Then
                    MsgBox(ResMan.GetString("StepMapFields.ErrorMappingFormat") & " " & Mappings(i))
                    Return False
                End If


                'Add mapping to XML
                Dim newMapping As XmlNode = parentNode.AppendChild(Importer.XML.CreateElement("map"))
                newMapping.Attributes.Append(Importer.XML.CreateAttribute("source"))
                newMapping.Attributes.Append(Importer.XML.CreateAttribute("target"))
                ' Values are stored untrimmed, so " Name ; DocumentName" keeps its spaces in the
                ' XML. The nodename test below trims and lowercases, so " NodeName " matches.
                newMapping.Attributes("source").Value = SingleMapping(0)
                newMapping.Attributes("target").Value = SingleMapping(1)

                If SingleMapping(1).Trim.ToLower = "nodename" Then
                    BooleanNodeName = True
                End If

            End If
        Next

        If Not BooleanNodeName Then
            MsgBox(ResMan.GetString("StepMapFields.NodeNameNotAssigned"))
            Return False
        End If

        Return True

    End Function


#End Region

#Region " Form events"

    Private Sub StepMapFields_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Shows the same mapping text that the summary step later displays.
        txtMapping.Text = Importer.GetMappingText()
        lblMapFields.Text = ResMan.GetString("StepMapFields.MapFields")
    End Sub

#End Region

End Class
