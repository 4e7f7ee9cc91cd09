/*
 * Renders an FCKeditor that has been switched off through its Config, then posts a changed value
 * to it, checking that the markup is read-only and that Value keeps the value it had.
 */
using System.Collections.Specialized;
using System.IO;
using System.Web.UI;
using Kentico.FCKeditorV2;
using Xunit;

namespace Kentico.Controls.Tests
{
    public class EditorTests
    {
        /// <summary>
        /// Renders a control straight into a string through an HtmlTextWriter.
        /// </summary>
        static string Render(Control control)
        {
            StringWriter html = new StringWriter();
            control.RenderControl(new HtmlTextWriter(html));
            return html.ToString();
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

            // The render comes before the post, so the markup reflects the original value.
            string html = Render(editor);
            ((IPostBackDataHandler)editor).LoadPostData(editor.UniqueID, new NameValueCollection { { editor.UniqueID, "changed" } });

            Assert.Contains("readonly=\"readonly\"", html);
            Assert.Equal("kept", editor.Value);
        }
    }
}
