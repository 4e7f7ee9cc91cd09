Option Explicit On 
Option Strict On

Imports System.Data.SqlClient
Imports Kentico.CMS.DataEngine
Imports Kentico.CMS.TreeEngine

Public Class StepTarget
    Inherits AbstractStep


#Region " Properties"

    ''' <summary>
    ''' Descriptive label for this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepTarget.Step")
        End Get
    End Property


    ''' <summary>
    ''' Long description of this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepTarget.Description")
        End Get
    End Property

#End Region

#Region " Validation methods"

    ''' <summary>
    ''' Indicates if this page is valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean

        ' The trimmed text is written back so the box shows exactly the path that is checked and
        ' stored.
        txtTargetIDPath.Text = txtTargetIDPath.Text.Trim()

        'Specified id path can't be an empty string.
        If txtTargetIDPath.Text = "" Then
            MsgBox(ResMan.GetString("StepTarget.ErrorEmptyPath"))
            Return False
        End If

        'Tree provider is needed for resolution of correct document ID path.
        Dim treeProvider As New TreeProvider()
        Dim rootNode As Kentico.CMS.TreeEngine.TreeNode

        If (txtTargetIDPath.Text <> "/") AndAlso (txtTargetIDPath.Text.EndsWith("/")) Then
        End If

        ' The path must resolve to an existing node by ID path. "/" passes only if the root node
        ' resolves.
        rootNode = treeProvider.SelectSingleNode(txtTargetIDPath.Text.Trim, TreePathTypeEnum.IDPath)

        If rootNode Is Nothing Then
            MsgBox(ResMan.GetString("StepTarget.ErrorInvalidPath"))
            Return False
        End If

        ' The importer receives the path only after it resolved, so a rejected entry leaves the
        ' previous value in place.
        Importer.TargetIDPath = txtTargetIDPath.Text
        Return True

    End Function

#End Region

#Region " Form events"
    
    Private Sub StepTarget_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblTargetIDPath.Text = ResMan.GetString("StepTarget.TargetIDPath")
    End Sub
#End Region

End Class
