using System.Data;
using System.IO;
using System.Web;
using Kentico.CMS.Forums;
using Xunit;

namespace Kentico.Libraries.Tests
{
    public class ForumsNewsletterTests
    {
        [Fact]
        public void CodeNameLosesDiacriticsAndForbiddenCharacters()
        {
            Assert.Equal("Zlutoucky kun_zoo_txt", ForumFunctions.NormalizeCodeName("Žluťoučký kůň/zoo.txt"));
        }

        [Fact]
        public void MinimalUnusedNumberIsFirstGap()
        {
            DataTable table = new DataTable();
            table.Columns.Add("ID", typeof(int));
            table.Columns.Add("Number", typeof(int));
            table.Rows.Add(7, 0);
            table.Rows.Add(8, 1);
            table.Rows.Add(9, 3);
            Assert.Equal(2, ForumFunctions.GetMinimalUnusedNumber(table));
        }

        [Fact]
        public void NewsletterLinksBecomeAbsolute()
        {
            HttpContext.Current = new HttpContext(new HttpRequest("", "http://www.example.com/app/page.aspx?x=1", "x=1"), new HttpResponse(TextWriter.Null));
            Assert.Equal("<a href=\"http://www.example.com/news/a.aspx\"><img src='img.gif'>", Kentico.CMS.Newsletter.Functions.MakeLinksAbsolute("<a href=\"/news/a.aspx\"><img src='img.gif'>"));
        }
    }
}
