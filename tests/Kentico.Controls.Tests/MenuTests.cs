/*
 * Builds Menu controls in code or from an XML file, with no page or server involved. The first two
 * tests render a menu through the local Render helper and check the markup for layout, nesting,
 * highlighting and encoded script. The third test only binds the data and inspects the item tree
 * it builds.
 */
using System.IO;
using System.Web.UI;
using Kentico.CMS.skmMenuControl;
using Xunit;

namespace Kentico.Controls.Tests
{
    public class MenuTests
    {
        static string Render(Control control)
        {
            StringWriter html = new StringWriter();
            control.RenderControl(new HtmlTextWriter(html));
            return html.ToString();
        }

        /// <summary>
        /// The content toolbar (002 Menu.aspx): horizontal script buttons with images, the mode
        /// of the page highlighted.
        /// </summary>
        [Fact]
        public void ToolbarRendersScriptButtonsInOneRowWithTheChosenOneHighlighted()
        {
            Menu menu = new Menu();
            menu.ID = "Menu2";
            foreach (string mode in new[] { "view", "edit" })
            {
                MenuItem item = new MenuItem();
                item.Image = "../Design/Buttons/" + mode + ".gif";
                item.MouseOverImage = item.Image;
                item.ToolTip = mode;
                item.JavascriptCommand = "ChooseMode('" + mode + "');";
                item.ImageAltText = item.ToolTip;
                // The "<br>" in Text is emitted as it stands after the image, as the last
                // assertion expects.
                item.Text = "<br>" + mode;
                item.MouseOverCssClass = "MenuItemOver";
                item.CssClass = "MenuItemTD";
                menu.Items.Add(item);
            }
            menu.Cursor = MouseCursor.Pointer;
            menu.Layout = MenuLayout.Horizontal;
            menu.CssClass = "ContentMenu";
            // Index 1 is the second item, "edit", which the output marks with the mouse-over class
            // and data-selected.
            menu.HighlightedItemIndexByDefault = 1;

            string html = Render(menu);

            Assert.StartsWith("<table id=\"Menu2\" class=\"ContentMenu\"", html);
            // Splitting on "<tr>" gives one more piece than there are rows, so exactly one row
            // means the horizontal layout put all the items side by side.
            Assert.Equal(1, html.Split(new[] { "<tr>" }, 0).Length - 1);
            Assert.Contains("class=\"MenuItemTD\"", html);
            Assert.Contains("class=\"MenuItemOver\" data-selected=\"1\"", html);
            // Apostrophes in the script command come out as &#39; inside the href.
            Assert.Contains("<a href=\"javascript:ChooseMode(&#39;edit&#39;);\" title=\"edit\"><img src=\"../Design/Buttons/edit.gif\" alt=\"edit\" border=\"0\" /><br>edit</a>", html);
        }

        /// <summary>
        /// 008 example1: items built in code, each with sub-items that are links.
        /// </summary>
        [Fact]
        public void SubItemsRenderAsNestedTableOfLinksInsideTheirItem()
        {
            Menu menu = new Menu();
            MenuItem item = new MenuItem("Dynamic Item 2", "");
            item.SubItems.Add(new MenuItem("Sub Item 1", "page3.html", "tooltip1", "class1"));
            menu.Items.Add(item);
            menu.Items.Add(new MenuItem("Other", "other.html"));
            menu.CssClass = "menuclass";
            menu.HighlightTopMenu = true;

            string html = Render(menu);

            // The positions prove the nesting order: the parent's text, then its sub-item cell,
            // then the next top-level item.
            int top = html.IndexOf("Dynamic Item 2</a>");
            int sub = html.IndexOf("<td class=\"class1\"");
            int other = html.IndexOf("<a href=\"other.html\">Other</a>");
            // Requiring top > 0 also rules out a missing match, for which IndexOf returns -1.
            Assert.True(top > 0 && sub > top && other > sub);
            Assert.Contains("<a href=\"page3.html\" title=\"tooltip1\">Sub Item 1</a>", html);
            // HighlightTopMenu adds a script that sets className to highlight, with its quotes
            // encoded.
            Assert.Contains("this.className=&#39;highlight&#39;", html);
        }

        /// <summary>
        /// 008 example2: the items are read from an XML file by DataBind.
        /// </summary>
        [Fact]
        public void DataBindReadsItemsAndSubItemsFromTheXmlFile()
        {
            // The temp file holds one item with one sub-item, and DataSource is given the file's
            // path.
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "<menu><menuItem><text>News</text><subMenu><menuItem><text>Latest</text><url>news.aspx</url></menuItem></subMenu></menuItem></menu>");
            Menu menu = new Menu();
            menu.DataSource = file;

            menu.DataBind();
            // The file is deleted right after DataBind; the assertions read only the items already
            // built.
            File.Delete(file);

            Assert.Equal("News", menu.Items[0].Text);
            Assert.Equal("news.aspx", menu.Items[0].SubItems[0].Url);
        }
    }
}
