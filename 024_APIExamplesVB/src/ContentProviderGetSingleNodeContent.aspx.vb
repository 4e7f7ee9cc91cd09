Imports System
Imports Kentico.CMS.TreeEngine
Imports Kentico.CMS.ContentEngine

''' <summary>
''' The page HTML-encodes the returned content, so it appears as literal text, not as rendered
''' markup.
''' </summary>
Public Class ContentProviderGetSingleNodeContent
    ''' <summary>
    ''' The sample of the GetSingleNodeContent method.
    ''' </summary>
    Public Shared Function Run() As String
        ' Initialize new ContentProvider object
        Dim cp As New ContentProvider()

        ' Return the content of the single node
        Return cp.GetSingleNodeContent("/home/featuredproduct", TreePathTypeEnum.AllCultures, "cms.article", "cms.article.default")
    End Function
End Class
