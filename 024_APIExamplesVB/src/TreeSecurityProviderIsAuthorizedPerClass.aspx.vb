' Reports whether the user the provider is built for may read articles, allowing access when
' either the module-wide or the article-class read permission holds.
Imports System
Imports Kentico.CMS.TreeEngine

Public Class TreeSecurityProviderIsAuthorizedPerClass
    Public Shared Function Run() As String
        Dim tree As New TreeProvider(1)
        Dim treeSecurityProvider As New TreeSecurityProvider(tree)

        ' OrElse skips the per-class check when the resource-level read permission already grants
        ' access.
        If (treeSecurityProvider.IsAuthorizedPerResource("CMS.Content", "read") OrElse treeSecurityProvider.IsAuthorizedPerClass("cms.article", "read")) Then
            Return "User with UserID = 1 is allowed to read articles."
        Else
            Return "User with UserID = 1 is not allowed to read articles."
        End If
    End Function
End Class
