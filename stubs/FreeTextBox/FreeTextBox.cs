// Stand-in for the FreeTextBox HTML editor control (assembly FreeTextBox, namespace
// FreeTextBoxControls), which no package registry here serves. Written from this project's
// callers (002 article_edit, news_edit, phone_edit; 004 BasicForm; 020 FreeTextBox page) with
// only the members they use: the editor renders a textarea of HTML source whose posted value
// comes back into Text; its settings are kept in view state; the toolbars that callers add are
// rendered as buttons that insert their HTML at the caret of the textarea, through the page's
// FTB_InsertText(editor, html), which the desk's file and document dialogs also call on the page
// that opened them (002 FileViewHeader, ViewFile, SelectNodeView).
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace FreeTextBoxControls
{
    /// <summary>How toolbar buttons are drawn.</summary>
    public enum ButtonRenderMode
    {
        Bitmap
    }

    /// <summary>The HTML editor: a textarea whose posted value is the Text.</summary>
    [ToolboxData("<{0}:FreeTextBox runat=server></{0}:FreeTextBox>")]
    public class FreeTextBox : WebControl, IPostBackDataHandler
    {
        private readonly List<Toolbar> mToolbars = new List<Toolbar>();

        public FreeTextBox() : base(HtmlTextWriterTag.Div)
        {
        }

        /// <summary>The edited HTML.</summary>
        public string Text
        {
            get { return (string)ViewState["Text"] ?? ""; }
            set { ViewState["Text"] = value; }
        }

        public bool ReadOnly
        {
            get { return ViewState["ReadOnly"] != null && (bool)ViewState["ReadOnly"]; }
            set { ViewState["ReadOnly"] = value; }
        }

        /// <summary>Folder of the editor's images and scripts.</summary>
        public string SupportFolder
        {
            get { return (string)ViewState["SupportFolder"] ?? ""; }
            set { ViewState["SupportFolder"] = value; }
        }

        /// <summary>Culture name of the editor's interface.</summary>
        public string Language
        {
            get { return (string)ViewState["Language"] ?? ""; }
            set { ViewState["Language"] = value; }
        }

        /// <summary>Style sheet applied to the edited content.</summary>
        public string DesignModeCss
        {
            get { return (string)ViewState["DesignModeCss"] ?? ""; }
            set { ViewState["DesignModeCss"] = value; }
        }

        public ButtonRenderMode ButtonRenderMode
        {
            get { return ViewState["ButtonRenderMode"] == null ? ButtonRenderMode.Bitmap : (ButtonRenderMode)ViewState["ButtonRenderMode"]; }
            set { ViewState["ButtonRenderMode"] = value; }
        }

        public List<Toolbar> Toolbars
        {
            get { return mToolbars; }
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            if (CssClass != "")
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
            }
            writer.AddAttribute("data-supportfolder", SupportFolder);
            writer.AddAttribute("data-language", Language);
            writer.AddAttribute("data-designmodecss", DesignModeCss);
            writer.AddAttribute("data-buttonrendermode", ButtonRenderMode.ToString());
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            Page.ClientScript.RegisterClientScriptBlock(typeof(FreeTextBox), "FTB_InsertText", "function FTB_InsertText(editor, html) { var t = document.getElementById(editor + '_Text'); var p = t.selectionStart; t.value = t.value.substring(0, p) + html + t.value.substring(p); }", true);
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            string textAreaId = ClientID + "_Text";
            if (!ReadOnly)
            {
                foreach (Toolbar toolbar in mToolbars)
                {
                    writer.RenderBeginTag(HtmlTextWriterTag.Div);
                    foreach (ToolbarItem item in toolbar.Items)
                    {
                        writer.AddAttribute(HtmlTextWriterAttribute.Type, "button");
                        writer.AddAttribute(HtmlTextWriterAttribute.Title, item.GetType().Name);
                        writer.AddAttribute(HtmlTextWriterAttribute.Value, item.GetType().Name);
                        writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "FTB_InsertText('" + ClientID + "', '" + item.Html + "');");
                        writer.RenderBeginTag(HtmlTextWriterTag.Input);
                        writer.RenderEndTag();
                    }
                    writer.RenderEndTag();
                }
            }
            writer.AddAttribute(HtmlTextWriterAttribute.Id, textAreaId);
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            if (!Width.IsEmpty || !Height.IsEmpty)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Style, (Width.IsEmpty ? "" : "width:" + Width + ";") + (Height.IsEmpty ? "" : "height:" + Height + ";"));
            }
            if (ReadOnly)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.ReadOnly, "readonly");
            }
            writer.RenderBeginTag(HtmlTextWriterTag.Textarea);
            HttpUtility.HtmlEncode(Text, writer);
            writer.RenderEndTag();
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string posted = postCollection[postDataKey];
            if (posted == null || ReadOnly || posted == Text)
            {
                return false;
            }
            Text = posted;
            return true;
        }

        public void RaisePostDataChangedEvent()
        {
        }
    }

    /// <summary>A row of toolbar buttons.</summary>
    public class Toolbar
    {
        private readonly List<ToolbarItem> mItems = new List<ToolbarItem>();

        public List<ToolbarItem> Items
        {
            get { return mItems; }
        }
    }

    /// <summary>A toolbar button that inserts its HTML at the caret.</summary>
    public abstract class ToolbarItem
    {
        internal abstract string Html { get; }
    }

    public class InsertTable : ToolbarItem
    {
        internal override string Html { get { return "<table><tr><td></td><td></td></tr><tr><td></td><td></td></tr></table>"; } }
    }

    public class InsertTableColumnAfter : ToolbarItem
    {
        internal override string Html { get { return "<td></td>"; } }
    }

    public class InsertTableColumnBefore : ToolbarItem
    {
        internal override string Html { get { return "<td></td>"; } }
    }

    public class InsertTableRowAfter : ToolbarItem
    {
        internal override string Html { get { return "<tr><td></td></tr>"; } }
    }

    public class InsertTableRowBefore : ToolbarItem
    {
        internal override string Html { get { return "<tr><td></td></tr>"; } }
    }
}
