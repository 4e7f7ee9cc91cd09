Imports Kentico.TestHost

Namespace APIExamples

    ''' <summary>
    ''' The Visual Basic API examples (024), each opened from the start page's menu through runSample.
    ''' </summary>
    Public Class APIExamplesTests
        Implements IClassFixture(Of APIExamplesTests.Site)

        ''' <summary>
        ''' One application shared by every test in this class through xUnit's class fixture, so it
        ''' is started once rather than once per example.
        ''' </summary>
        Public Class Site
            ''' <summary>
            ''' Started with True; StartedPlainlyAnExampleShowsTheLicenceError starts the same
            ''' application without that argument and expects a 500 naming the license key.
            ''' </summary>
            Public ReadOnly App As WebApplication = WebApplication.Start("024_APIExamplesVB", True)
        End Class

        Private ReadOnly app As WebApplication

        Public Sub New(ByVal site As Site)
            app = site.App
        End Sub

        <Theory>
        <InlineData("TreeProviderSelectSingleNode", "The name of the node is: Products")>
        <InlineData("TreeProviderSelectNodes", "Phone: Nokia 6230i Price: 249")>
        <InlineData("TreeNodeInsert", "The node has been created.")>
        <InlineData("TreeNodeUpdate", "The new caption value is: News")>
        <InlineData("TreeNodeDelete", "The new node has been deleted.")>
        <InlineData("ContentProviderGetSingleNodeContent", "&lt;h1&gt;Featured product: Nokia 6230i&lt;/h1&gt;")>
        <InlineData("TreeSecurityProviderIsAuthorizedPerClass", "is allowed to read articles.")>
        Public Sub ExampleFromTheMenuShowsItsResult(ByVal example As String, ByVal result As String)
            ' The menu must carry this exact link, so an example that runs but cannot be reached
            ' from menu.htm still fails.
            Dim link As String = "runSample.aspx?example=" & example
            Assert.Contains("href=""" & link & """", app.Request("menu.htm", Nothing))

            Dim page As String = app.Request(link, Nothing)

            ' The response text begins with the status code, so "200" here means success and "500"
            ' below means a server error.
            Assert.StartsWith("200", page)
            Assert.Contains("Example: " & example, page)
            ' The ContentProvider case expects the heading HTML-encoded (&lt;h1&gt;), so the page
            ' must show that markup as text instead of rendering it.
            Assert.Contains(result, page)
        End Sub

        <Fact>
        Public Sub StartedPlainlyAnExampleShowsTheLicenceError()
            ' A new application, not the fixture's, so this plain start is checked apart from the
            ' shared one.
            Dim page As String = WebApplication.Start("024_APIExamplesVB").Request("runSample.aspx?example=TreeNodeInsert", Nothing)

            Assert.StartsWith("500", page)
            Assert.Contains("license key", page)
        End Sub

    End Class

End Namespace
