Imports System
Imports System.Data
Imports Kentico.CMS.TreeEngine


''' <summary>
''' Inserts an article under /home and then deletes it by looking it up again, so a completed
''' run leaves the tree as it was.
''' </summary>
Public Class TreeNodeDelete
    Public Shared Function Run() As String
        ' Create a new node in Articles section, so there is something to be deleted in the end
        Dim newNode As New TreeNode("cms.article")
        newNode.SetValue("NodeName", "Sample article")
        newNode.SetValue("NodeAlias", "sample article")
        newNode.SetValue("ArticleName", "Sample article name")
        newNode.SetValue("ArticleText", "Sample article text")
        ' AliasPath is read only after Insert has placed the node, because the later lookup
        ' depends on the path the insert produced.
        newNode.Insert("/home", TreePathTypeEnum.AllCultures)

        ' Keep the NodeAliasPath of the newly created node for future use
        Dim newNodeAliasPath As String = CStr(newNode.GetValue("AliasPath"))

        ' Prepare the result message - note the AliasPath of the page
        Dim result As String = "The node has been created. Its AliasPath is: " + newNodeAliasPath + vbNewLine

        ' Create the instance of the TreeProvider
        Dim tree As New TreeProvider()

        ' Get the article node by its node alias path
        Dim newNode2delete As TreeNode = tree.SelectSingleNode(newNodeAliasPath, TreePathTypeEnum.AllCultures, "cms.article")

        ' Delete the node
        newNode2delete.Delete()

        ' Append the result message
        result = result + "The new node has been deleted."

        ' Return the result messages
        Return result
    End Function
End Class
