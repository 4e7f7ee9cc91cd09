/*
 * Drives the API example site through WebApplication. One shared instance, started with the second
 * argument true, serves every theory case. Each case checks that the start menu links the
 * example's runSample page, and that the page names the example and shows its output. A second
 * instance started without that argument must answer with a 500 and the licence error.
 */
using System;
using Kentico.TestHost;
using Xunit;

namespace Kentico.WebTests
{
    /// <summary>
    /// The C# API examples (015), each opened from the start page's menu through runSample.
    /// </summary>
    public class APIExamplesTests : IClassFixture<APIExamplesTests.Site>
    {
        /// <summary>
        /// xUnit creates this fixture once for the class and passes it to each test's constructor,
        /// so the application is started only once.
        /// </summary>
        public class Site
        {
            public readonly WebApplication App = WebApplication.Start("015_APIExamplesCS", true);
        }

        readonly WebApplication app;

        public APIExamplesTests(Site site)
        {
            app = site.App;
        }

        /// <summary>
        /// Expected results are matched as they appear in the response, HTML-encoded wherever the
        /// page encodes its output.
        /// </summary>
        [Theory]
        [InlineData("TreeProviderSelectSingleNode", "The name of the node is: Products")]
        [InlineData("TreeProviderSelectNodes", "Phone: Nokia 6230i Price: 249")]
        [InlineData("TreeNodeInsert", "The node has been created. It&#39;s IDPath is: /")]
        [InlineData("TreeNodeUpdate", "The node has been updated. The new caption value is: News")]
        [InlineData("TreeNodeDelete", "The new node has been deleted.")]
        [InlineData("ContentProviderGetSingleNodeContent", "&lt;h1&gt;Featured product: Nokia 6230i&lt;/h1&gt;")]
        [InlineData("TreeSecurityProviderIsAuthorizedPerClass", "User with UserID = 1 is allowed to read articles.")]
        public void ExampleFromTheMenuShowsItsResult(string example, string result)
        {
            string link = "runSample.aspx?example=" + example;
            // The menu link must exist before the example is requested, so a missing menu entry
            // fails the case even if the page itself works.
            Assert.Contains("href=\"" + link + "\"", app.Request("menu.htm", null));

            string page = app.Request(link, null);

            // The response text begins with the status code, so StartsWith checks the HTTP status.
            Assert.StartsWith("200", page);
            Assert.Contains("Example: " + example, page);
            Assert.Contains(result, page);
        }

        [Fact]
        public void StartedPlainlyAnExampleShowsTheLicenceError()
        {
            string page = WebApplication.Start("015_APIExamplesCS").Request("runSample.aspx?example=TreeProviderSelectSingleNode", null);

            Assert.StartsWith("500", page);
            Assert.Contains("The license key is invalid.", page);
        }
    }
}
