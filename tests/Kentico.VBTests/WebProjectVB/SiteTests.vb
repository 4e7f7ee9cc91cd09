Imports Kentico.TestHost

Namespace WebProjectVB

    ''' <summary>
    ''' The Visual Basic sample site (013): its home page with the tags of the home document.
    ''' </summary>
    Public Class SiteTests

        <Fact>
        Public Sub HomePageShowsFeaturedProductNewsAndProductsWithTheDocumentsTags()
            Dim page As String = WebApplication.Start("013_WebProjectVB", True).Request("default.aspx", Nothing)

            Assert.StartsWith("200", page)
            Assert.Contains("<title>Mobile Store - Home</title>" & vbCrLf & "<meta name=""keywords"" content=""mobile phones, accessories, Nokia""/>" & vbCrLf & "<meta name=""description"" content=""Welcome to the Mobile Store.""/>", page)
            Assert.Contains("<h1>Featured product: Nokia 6230i</h1>", page)
            Assert.Contains("<b>Nokia 6680 now in stock</b>", page)
            Assert.Contains("<b>Car charger</b>", page)
        End Sub

        <Fact>
        Public Sub StartedPlainlyTheHomePageShowsTheLicenceError()
            Dim page As String = WebApplication.Start("013_WebProjectVB").Request("default.aspx", Nothing)

            Assert.StartsWith("500", page)
            Assert.Contains("license key", page)
        End Sub

    End Class

End Namespace
