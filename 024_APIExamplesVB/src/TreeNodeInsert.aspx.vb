Imports System
Imports System.Data
Imports Kentico.CMS.TreeEngine


''' <summary>
''' Every call inserts another news document with the same fixed name under /news. Unlike the
''' delete example, this one never removes what it adds.
''' </summary>
Public Class TreeNodeInsert
    Public Shared Function Run() As String
        ' Create a new node object of the news type
        Dim myNews As New TreeNode("cms.news")

        ' Fill the necessary fields
        myNews.SetValue("NodeName", "New mobile phone from Nokia soon available!")
        myNews.SetValue("NodeAlias", "New mobile phone from Nokia soon available!")
        myNews.SetValue("NewsTitle", "New mobile phone from Nokia soon available!")
        myNews.SetValue("NewsSummary", "Some summary")
        myNews.SetValue("NewsText", "Some text")
        ' The release date is the web server's local time at the moment of the run.
        myNews.SetValue("NewsReleaseDate", DateTime.Now)

        ' Insert the node beneath /news
        myNews.Insert("/news", TreePathTypeEnum.AllCultures)

        ' Set a return value to be displayed
        Return "The node has been created. It's IDPath is: " + CStr(myNews.GetValue("IDPath"))
    End Function
End Class
