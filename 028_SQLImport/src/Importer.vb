Imports System.Data.SqlClient
Imports System.Xml
Imports Kentico.CMS.TreeEngine

''' <summary>
''' What the steps choose, and the import itself: one document of the target class under the
''' target path for each row of the source query, with the mapped fields.
''' </summary>
Public Class Importer

    ''' <summary>
    ''' Select statement run against the source database (SourceConnectionString).
    ''' </summary>
    Public SelectQuery As String = ""

    ''' <summary>
    ''' ID path of the document under which the new documents are created.
    ''' </summary>
    Public TargetIDPath As String = "/"

    ''' <summary>
    ''' Class name of the created documents (setting TargetDocumentTemplate).
    ''' </summary>
    Public TargetDocumentTemplate As String = System.Configuration.ConfigurationSettings.AppSettings("TargetDocumentTemplate") & ""

    ''' <summary>
    ''' The mappings: /import/mappings/map with the attributes source (column of the query) and
    ''' target (field of the document).
    ''' </summary>
    Public XML As New XmlDocument

    Public Sub New()
        XML.LoadXml("<import><mappings /></import>")
    End Sub

    ''' <summary>
    ''' The mappings as lines "source;target".
    ''' </summary>
    Public Function GetMappingText() As String
        Dim text As String = ""
        For Each map As XmlNode In XML.SelectNodes("/import/mappings/map")
            text &= map.Attributes("source").Value & ";" & map.Attributes("target").Value & ControlChars.NewLine
        Next
        Return text
    End Function

    ''' <summary>
    ''' Reads the rows of the source query and imports them.
    ''' </summary>
    Public Sub Import(ByVal process As StepProcess)
        Dim conn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SourceConnectionString"))
        Dim da As New SqlDataAdapter(SelectQuery, conn)
        Dim ds As New DataSet

        da.Fill(ds)
        ImportRows(ds.Tables(0), process)
    End Sub

    ''' <summary>
    ''' Creates one document per row. The rows that fail are listed with their error in the grid
    ''' of failed records.
    ''' </summary>
    Public Sub ImportRows(ByVal rows As DataTable, ByVal process As StepProcess)
        Dim tree As New TreeProvider()
        Dim failed As DataTable = rows.Clone()
        failed.Columns.Add("Error")

        process.ProgressBar.Minimum = 0
        process.ProgressBar.Maximum = rows.Rows.Count
        process.ProgressBar.Value = 0

        For Each row As DataRow In rows.Rows
            Try
                Dim node As New TreeNode(TargetDocumentTemplate, tree)
                For Each map As XmlNode In XML.SelectNodes("/import/mappings/map")
                    node.SetValue(map.Attributes("target").Value.Trim(), row(map.Attributes("source").Value.Trim()))
                Next
                node.Insert(TargetIDPath, TreePathTypeEnum.IDPath)
            Catch ex As Exception
                Dim values As New ArrayList(row.ItemArray)
                values.Add(ex.Message)
                failed.Rows.Add(values.ToArray())
            End Try
            process.ProgressBar.Value += 1
            Application.DoEvents()
        Next

        If failed.Rows.Count > 0 Then
            process.GridFailedRecords.DataSource = failed
            process.GridFailedRecords.Visible = True
            process.LabelFailedRecords.Visible = True
        End If
    End Sub

End Class
