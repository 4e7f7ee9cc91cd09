/*
 * Unit-tests the CMS controls and the output filter in-process, with no web host. Each test builds
 * its input in memory, mostly from the two-row table that Articles returns. It then calls one
 * static helper or renders one control, and checks fragments of the HTML that come back. The
 * viewer test is the only one that touches the file system. It makes the test binaries' folder the
 * working directory, writes a transformation under metadata there, and clears the metadata cache.
 * The assembly attribute below turns off parallel runs, so no other test runs while that
 * process-wide directory and those files are changed.
 */
using System;
using System.Data;
using System.IO;
using System.Text;
using Kentico.CMS.CMSControls;
using Kentico.CMS.CMSOutputFilter;
using Kentico.CMS.MetadataEngine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Kentico.CMSControls.Tests
{
    public class CMSControlsTests
    {
        /// <summary>
        /// The two rows sort differently ascending and descending by NodeName. The table name
        /// equals the stylesheet's match pattern and the class part of the transformation names
        /// used below.
        /// </summary>
        static DataTable Articles()
        {
            DataTable table = new DataTable("test.article");
            table.Columns.Add("NodeName");
            table.Columns.Add("IDPath");
            table.Columns.Add("ArticlePrice", typeof(int));
            table.Rows.Add("First", "/1/5", 10);
            // The DBNull price makes the multi-column table fall back to its empty-value text
            // instead of formatting a value.
            table.Rows.Add("Second", "/1/6", DBNull.Value);
            return table;
        }

        [Fact]
        public void ViewerRendersDocumentsThroughTheMetadataTransformation()
        {
            // Relative paths below then resolve against the test binaries' folder. The test relies
            // on the name test.article.default leading to
            // metadata/test/article/Transformations/default.config, the file written here.
            Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
            string folder = Path.Combine("metadata", "test", "article", "Transformations");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "default.config"), "<xsl:stylesheet xmlns:xsl=\"http://www.w3.org/1999/XSL/Transform\" version=\"1.0\"><xsl:output method=\"html\"/><xsl:template match=\"test.article\"><a href=\"~/view.aspx\"><xsl:value-of select=\"NodeName\"/></a></xsl:template></xsl:stylesheet>");
            // The cache is cleared after the file is written, so the transformation is read from
            // the new file rather than from metadata loaded earlier.
            MetadataProvider.ClearMetadata();
            DataSet ds = new DataSet();
            ds.Tables.Add(Articles());

            // With true only one row is rendered, so the result holds only the first link. The ~/
            // in href is replaced by the given root, so ~/view.aspx becomes /cms/view.aspx.
            string single = CMSViewer.Transform(ds, "test.article.default", true, "/cms");
            // With false every row is rendered, and with root / the link becomes /view.aspx.
            string all = CMSViewer.Transform(ds, "test.article.default", false, "/");
            // No transformation file: the one generated from the (missing) form shows the NodeName.
            string generated = CMSViewer.Transform(ds, "test.article.preview", false, "/");

            // Trim drops any whitespace the HTML output adds around the single link.
            Assert.Equal("<a href=\"/cms/view.aspx\">First</a>", single.Trim());
            Assert.Contains("<a href=\"/view.aspx\">Second</a>", all);
            // The generated transformation puts nothing between rows, so the two names run
            // together.
            Assert.Contains("FirstSecond", generated);
        }

        [Fact]
        public void DataGridSortsByTheClickedColumnAndTurnsTheDirection()
        {
            // Clicking the column sorted ascending turns it to DESC, and clicking it when DESC
            // turns it back. Clicking another column starts that column ascending with no suffix.
            Assert.Equal("NodeName DESC", BasicDataGrid.GetSortField("NodeName", "NodeName"));
            Assert.Equal("NodeName", BasicDataGrid.GetSortField("NodeName DESC", "NodeName"));
            Assert.Equal("IDPath", BasicDataGrid.GetSortField("NodeName", "IDPath"));

            BasicDataGrid grid = new BasicDataGrid();
            grid.DataSource = Articles();
            grid.SortField = "NodeName DESC";
            // Sorted descending by NodeName, Second comes before First, so it lands in the first
            // item's first cell.
            grid.DataBind();
            Assert.Equal("Second", grid.Items[0].Cells[0].Text);
        }

        [Fact]
        public void MultiColumnTableShowsFormattedValuesAndTheEmptyText()
        {
            BasicMultiColumnTable table = new BasicMultiColumnTable();
            table.DataSource = Articles();
            // Each TableParams row is a caption, a column, a format using the {%column%} macro,
            // and the text shown when the value is null. A null format shows the raw value.
            table.TableParams = new string[,] { { "Name:", "NodeName", null, null }, { "Price:", "ArticlePrice", "USD {%ArticlePrice%}", "N/A" } };

            string html = table.GetTableHtml();

            // There is one HTML row per parameter and one cell per data row. The price 10 fills
            // the macro to give USD 10, and the DBNull price shows N/A.
            Assert.Contains("<tr><td>Name:</td><td>First</td><td>Second</td></tr>", html);
            Assert.Contains("<tr><td>Price:</td><td>USD 10</td><td>N/A</td></tr>", html);
        }

        [Fact]
        public void TreeNodesDrawTheLinesAndTheExpandButton()
        {
            TreeNodes nodes = new TreeNodes();
            nodes.ImagePathBase = "../Design/Tree";
            // The last argument marks whether the node has children. The true node is expected to
            // get the Tplus toggle image, the togImg_ id built from its path, and the ExpandNode
            // click handler.
            nodes.NewNode("News", "/1", "n.gif", "n_open.gif", "News", "go('/1/5')", "/1/5", "", true);
            nodes.NewNode("A&B", "/1", "f.gif", "f_open.gif", "A&B", "go('/1/6')", "/1/6", "", false);

            string html = nodes.NodesHTML();

            Assert.Contains("src=\"../Design/Tree/Tplus.gif\" align=\"top\" id=\"togImg_/1/5\"", html);
            Assert.Contains("onclick=\"ExpandNode('/1/5', '/1/5');\"", html);
            Assert.Contains("<img src=\"../Design/Tree/L.gif\" align=\"top\" />", html);
            // Node text is HTML-encoded, so A&B shows as A&amp;B.
            Assert.Contains(">A&amp;B</span>", html);
            // Each node gets a hidden, indented sub_ container named by its path, empty here.
            Assert.Contains("<div id=\"sub_/1/6\" style=\"display:none; padding-left:16px;\"></div>", html);
        }

        [Fact]
        public void OutputFilterResolvesLinksToTheApplicationRoot()
        {
            MemoryStream output = new MemoryStream();
            OutputFilter filter = new OutputFilter(output);
            byte[] page = Encoding.UTF8.GetBytes("<img src=\"~/files/a.gif\"><a href='~/b.aspx'>~/c</a>");

            // Only ~/ at the start of src and href values, in either quote style, is replaced with
            // the application root. The ~/c in element text stays as written.
            filter.Write(page, 0, page.Length);
            // The stream is read only after Flush, so everything written through the filter has
            // reached it.
            filter.Flush();

            Assert.Equal("<img src=\"/files/a.gif\"><a href='/b.aspx'>~/c</a>", Encoding.UTF8.GetString(output.ToArray()));
        }

        [Fact]
        public void TabControlSkipsEmptyRowsAndMarksTheSelectedTab()
        {
            BasicTabControl tabs = new BasicTabControl();
            // Each row holds a caption, a script and a URL. The all-null row is skipped, yet
            // SelectedTab 2 still counts array indexes and selects Products.
            tabs.Tabs = new string[,] { { "Home", "alert('x');", "" }, { null, null, null }, { "Products", "", "Page2.htm" } };
            tabs.SelectedTab = 2;
            tabs.UrlTarget = "_blank";

            string html = tabs.GetTabsHtml();

            // The tab script is attribute-encoded (apostrophes become &#39;) and appended after
            // the selection call that uses the client id _tabs.
            Assert.Contains("<td class=\"TabControl\" onclick=\"BasicTabControl_SelectTab('_tabs', this); alert(&#39;x&#39;);\">Home</td>", html);
            // A tab with a URL wraps its caption in a link that carries UrlTarget.
            Assert.Contains("<td class=\"TabControlSelected\" onclick=\"BasicTabControl_SelectTab('_tabs', this); \"><a href=\"Page2.htm\" target=\"_blank\" class=\"TabControlLink\">Products</a></td>", html);
            // Splitting on <td gives one more piece than there are cells, so two cells show that
            // the empty row made none.
            Assert.Equal(2, html.Split(new string[] { "<td" }, StringSplitOptions.None).Length - 1);
        }

        [Fact]
        public void BreadCrumbsTakeEveryDocumentOnThePath()
        {
            // Every path prefix ending before a slash is returned in order, excluding the root
            // alone. So / gives an empty array.
            Assert.Equal(new string[] { "/products", "/products/phones" }, CMSBreadCrumbs.GetParentPaths("/products/phones"));
            Assert.Empty(CMSBreadCrumbs.GetParentPaths("/"));
        }

        [Fact]
        public void SearchResultsLinkToTheTargetPage()
        {
            CMSSearchResults results = new CMSSearchResults();
            // The row's IDPath is URL-encoded (/1/5 becomes %2f1%2f5) and appended to TargetURL,
            // and the whole href is then HTML-encoded, so & becomes &amp;.
            results.TargetURL = "contentframeset.aspx?ExpandMode=view&expandidpath=";
            results.TargetFrame = "desktop";
            DataSet ds = new DataSet();
            ds.Tables.Add(Articles());

            string html = results.GetResultsHtml(ds);

            Assert.Contains("<li class=\"CMSSearchResultsItem\"><a href=\"contentframeset.aspx?ExpandMode=view&amp;expandidpath=%2f1%2f5\" target=\"desktop\">First</a></li>", html);
        }
    }
}
