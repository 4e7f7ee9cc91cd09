Imports System
Imports System.Data
Imports Kentico.CMS.TreeEngine

''' <summary>
''' Sets the /news menu item caption to the fixed text News, so repeated runs write the same
''' value.
''' </summary>
Public Class TreeNodeUpdate
    Public Shared Function Run() As String
        ' Get the TreeProvider object
        Dim tree As New TreeProvider()

        ' Get the existing Menu item node for '/news'
        Dim updateNode As TreeNode = tree.SelectSingleNode("/news", TreePathTypeEnum.AllCultures, "cms.menuitem")

        ' Update the MenuItemCaption property
        updateNode.SetValue("MenuItemCaption", "News")

        ' Update the node in the database
        updateNode.Update()

        Return "The node has been updated. The new caption value is: " + CStr(updateNode.GetValue("MenuItemCaption"))
    End Function
End Class
