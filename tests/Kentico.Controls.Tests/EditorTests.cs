using System.Collections.Specialized;
using System.IO;
using System.Web.UI;
using FreeTextBoxControls;
using Kentico.FCKeditorV2;
using Xunit;

namespace Kentico.Controls.Tests
{
    public class EditorTests
    {
        static string Render(Control control)
        {
            StringWriter html = new StringWriter();
            control.RenderControl(new HtmlTextWriter(html));
            return html.ToString();
        }

        /// <summary>
        /// The description editor of 002 PageTemplateEdit: its value is shown encoded in the
        /// textarea with its settings, and the posted text becomes the new value.
        /// </summary>
        [Fact]
        public void FCKeditorShowsItsValueAndTakesThePostedOne()
        {
            FCKeditor editor = new FCKeditor();
            editor.ID = "txtPageTemplateDescription";
            editor.BasePath = "/cmsdesk/aspnet_client/FCKEditor/";
            editor.Config["LinkBrowserURL"] = "/cmsdesk/Content/SelectNodeFrameset.aspx?selectiontype=link";
            editor.Value = "<p>Old</p>";

            string html = Render(editor);
            bool changed = ((IPostBackDataHandler)editor).LoadPostData(editor.UniqueID, new NameValueCollection { { editor.UniqueID, "<p>New</p>" } });

            Assert.Contains("name=\"txtPageTemplateDescription\"", html);
            Assert.Contains("&lt;p&gt;Old&lt;/p&gt;</textarea>", html);
            Assert.Contains("LinkBrowserURL=%2fcmsdesk%2fContent%2fSelectNodeFrameset.aspx%3fselectiontype%3dlink", html);
            Assert.True(changed);
            Assert.Equal("<p>New</p>", editor.Value);
        }

        /// <summary>
        /// 031 CMSEditableRegion switches the editor off with Config["Enabled"] = "false": the
        /// textarea is read-only and a posted value is not taken.
        /// </summary>
        [Fact]
        public void DisabledFCKeditorKeepsItsValue()
        {
            FCKeditor editor = new FCKeditor();
            editor.ID = "FCKEditor_region";
            editor.Value = "kept";
            editor.Config["Enabled"] = "false";

            string html = Render(editor);
            ((IPostBackDataHandler)editor).LoadPostData(editor.UniqueID, new NameValueCollection { { editor.UniqueID, "changed" } });

            Assert.Contains("readonly=\"readonly\"", html);
            Assert.Equal("kept", editor.Value);
        }

        /// <summary>
        /// The article text editor of 002 article_edit, with the table toolbar that 004 BasicForm
        /// adds: the stored text is shown, the toolbar button inserts a table, the posted text
        /// becomes the Text.
        /// </summary>
        [Fact]
        public void FreeTextBoxShowsItsTextAndTakesThePostedOne()
        {
            FreeTextBox editor = new FreeTextBox();
            editor.ID = "txtArticleText";
            editor.Text = "<p>Old</p>";
            Toolbar toolbar = new Toolbar();
            editor.Toolbars.Add(toolbar);
            toolbar.Items.Add(new InsertTable());

            string html = Render(editor);
            ((IPostBackDataHandler)editor).LoadPostData(editor.UniqueID, new NameValueCollection { { editor.UniqueID, "<p>New</p>" } });

            Assert.Contains("value=\"InsertTable\" onclick=", html);
            Assert.Contains("<textarea id=\"txtArticleText_Text\" name=\"txtArticleText\">&lt;p&gt;Old&lt;/p&gt;</textarea>", html);
            Assert.Equal("<p>New</p>", editor.Text);
        }
    }
}
