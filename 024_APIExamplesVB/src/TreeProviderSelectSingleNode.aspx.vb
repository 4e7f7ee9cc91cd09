Imports System
Imports System.Data
Imports Kentico.CMS.TreeEngine

''' <summary>
''' Reads one cms.menuitem document at /products in any culture and reports its name and caption
''' on two lines.
''' </summary>
Public Class TreeProviderSelectSingleNode
    Public Shared Function Run() As String
        ' Get the initialized instance of the TreeProvider
        Dim tree As New Kentico.CMS.TreeEngine.TreeProvider()

        ' Get the document with node alias path = /products which is of type Menu item
        Dim openControls As TreeNode = tree.SelectSingleNode("/products", TreePathTypeEnum.AllCultures, "cms.menuitem")

        ' Prepare the result
        Dim result As String = "The name of the node is: " + _
                CStr(openControls.GetValue("NodeName")) + vbNewLine

        ' The caption is appended last, so the result has no trailing line break.
        result = result + "The menu item caption is: " + _
                CStr(openControls.GetValue("MenuItemCaption"))

        Return result
    End Function
End Class
