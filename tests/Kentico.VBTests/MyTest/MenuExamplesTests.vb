Imports System.Text.RegularExpressions
Imports Kentico.TestHost

Namespace MyTest

    ''' <summary>
    ''' The menu examples (008), opened from their start page: example1 builds its menu in code,
    ''' example2 reads menu.xml; both lay the top items out one under the other and highlight them.
    ''' </summary>
    Public Class MenuExamplesTests
        Implements IClassFixture(Of MenuExamplesTests.Site)

        Public Class Site
            Public ReadOnly App As WebApplication = WebApplication.Start("008_mytest")
        End Class

        Private ReadOnly app As WebApplication

        Public Sub New(ByVal site As Site)
            app = site.App
        End Sub

        Private Function OpenFromStartPage(ByVal page As String) As String
            Dim start As String = app.Request("default.aspx", Nothing)
            Assert.StartsWith("200", start)
            Assert.Contains("href=""" & page & """", start)
            Dim html As String = app.Request(page, Nothing)
            Assert.StartsWith("200", html)
            Assert.Contains("<table id=""Menu1"" class=""menuclass""", html)
            Return html
        End Function

        ''' <summary>A top item, its sub-items in a table of their own, then the next top item in a row below.</summary>
        Private Shared Sub AssertItemThenItemBelow(ByVal html As String, ByVal item As String, ByVal subItems As String, ByVal nextItem As String)
            Assert.Matches(New Regex(Regex.Escape(item) & "</a><table[^>]*display:none[^>]*>\s*<tr>\s*<td[^>]*>" & Regex.Escape(subItems) & ".*?</table></td>\s*</tr><tr>\s*<td[^>]*highlight[^>]*>" & Regex.Escape(nextItem), RegexOptions.Singleline), html)
        End Sub

        <Fact>
        Public Sub Example1RendersTheMenuBuiltInCode()
            Dim html As String = OpenFromStartPage("example1.aspx")

            AssertItemThenItemBelow(html, "<a href=""#""><img src=""menublip.gif"" align=""absmiddle"">Dynamic Item 1", "<a href=""page1.html"">Sub Item 1</a>", "<a href=""#""><img src=""menublip.gif"" align=""absmiddle"">Dynamic Item 2</a>")
            Assert.Matches("<td class=""class2""[^>]*><a href=""page4.html"" title=""tooltip2"">Sub Item 2</a>", html)
        End Sub

        <Fact>
        Public Sub Example2RendersTheMenuOfMenuXml()
            Dim html As String = OpenFromStartPage("example2.aspx")

            Assert.Matches("<tr>\s*<td[^>]*><a href=""default.aspx"">Home</a></td>\s*</tr><tr>\s*<td[^>]*highlight[^>]*><a href=""default.aspx"">Examples</a><table", html)
            Assert.Matches("<td class=""class1""[^>]*><a href=""example1.aspx"" title=""Example 1"">Menu built in code</a></td>\s*</tr><tr>\s*<td class=""class2""[^>]*><a href=""example2.aspx"" title=""Example 2"">Menu read from menu.xml</a>", html)
        End Sub

    End Class

End Namespace
