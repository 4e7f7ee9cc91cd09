// Stand-in for the FCKeditor 2 HTML editor control for ASP.NET (assembly Kentico.FCKeditorV2),
// which no package registry here serves. Written from this project's callers (002
// PageTemplateEdit, UserControlEdit; 004 BasicForm; 031 CMSEditableRegion) with only the members
// they use: the editor renders a textarea of HTML source whose posted value comes back into
// Value; its settings and the Config entries are kept in view state and rendered with it. The
// page gets the editor's SetUrl(url), which the desk's file and document dialogs call on the page
// that opened them (002 FileViewHeader, ViewFile, SelectNodeView, SelectNodeDialog): it puts the
// address in at the caret of the editor's textarea (the focused one where the page has several).
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Kentico.FCKeditorV2
{
    /// <summary>The HTML editor: a textarea whose posted value is the Value.</summary>
    [ToolboxData("<{0}:FCKeditor runat=server></{0}:FCKeditor>")]
    public class FCKeditor : WebControl, IPostBackDataHandler
    {
        /// <summary>The edited HTML.</summary>
        public string Value
        {
            get { return (string)ViewState["Value"] ?? ""; }
            set { ViewState["Value"] = value; }
        }

        /// <summary>Folder of the editor's scripts.</summary>
        public string BasePath
        {
            get { return (string)ViewState["BasePath"] ?? ""; }
            set { ViewState["BasePath"] = value; }
        }

        public bool AutoDetectLanguage
        {
            get { return ViewState["AutoDetectLanguage"] == null || (bool)ViewState["AutoDetectLanguage"]; }
            set { ViewState["AutoDetectLanguage"] = value; }
        }

        /// <summary>Two-letter language of the editor's interface.</summary>
        public string DefaultLanguage
        {
            get { return (string)ViewState["DefaultLanguage"] ?? ""; }
            set { ViewState["DefaultLanguage"] = value; }
        }

        /// <summary>Style sheet applied to the edited content.</summary>
        public string EditorAreaCSS
        {
            get { return (string)ViewState["EditorAreaCSS"] ?? ""; }
            set { ViewState["EditorAreaCSS"] = value; }
        }

        /// <summary>Name of the toolbar set.</summary>
        public string ToolbarSet
        {
            get { return (string)ViewState["ToolbarSet"] ?? ""; }
            set { ViewState["ToolbarSet"] = value; }
        }

        /// <summary>Further editor settings by name (browser URLs, window sizes, "Enabled").</summary>
        public Hashtable Config
        {
            get
            {
                if (ViewState["Config"] == null)
                {
                    ViewState["Config"] = new Hashtable();
                }
                return (Hashtable)ViewState["Config"];
            }
        }

        /// <summary>Whether the text can be edited: Enabled and not switched off by Config["Enabled"].</summary>
        private bool IsEditable
        {
            get { return Enabled && Convert.ToString(Config["Enabled"]) != "false"; }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            Page.ClientScript.RegisterClientScriptBlock(typeof(FCKeditor), "SetUrl", "function SetUrl(url) { var t = document.activeElement; if (!t || !t.hasAttribute('data-toolbarset')) { t = document.querySelector('textarea[data-toolbarset]'); } var p = t.selectionStart; t.value = t.value.substring(0, p) + url + t.value.substring(p); }", true);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            StringBuilder config = new StringBuilder();
            config.Append("AutoDetectLanguage=" + AutoDetectLanguage.ToString().ToLower() + "&DefaultLanguage=" + HttpUtility.UrlEncode(DefaultLanguage) + "&EditorAreaCSS=" + HttpUtility.UrlEncode(EditorAreaCSS));
            foreach (DictionaryEntry entry in Config)
            {
                config.Append("&" + HttpUtility.UrlEncode(Convert.ToString(entry.Key)) + "=" + HttpUtility.UrlEncode(Convert.ToString(entry.Value)));
            }
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID);
            writer.AddAttribute(HtmlTextWriterAttribute.Style, "width:" + (Width.IsEmpty ? new Unit("100%") : Width) + ";height:" + (Height.IsEmpty ? new Unit("200px") : Height) + ";");
            writer.AddAttribute("data-basepath", BasePath);
            writer.AddAttribute("data-toolbarset", ToolbarSet);
            writer.AddAttribute("data-config", config.ToString());
            if (!IsEditable)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.ReadOnly, "readonly");
            }
            writer.RenderBeginTag(HtmlTextWriterTag.Textarea);
            HttpUtility.HtmlEncode(Value, writer);
            writer.RenderEndTag();
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            string posted = postCollection[postDataKey];
            if (posted == null || !IsEditable || posted == Value)
            {
                return false;
            }
            Value = posted;
            return true;
        }

        public void RaisePostDataChangedEvent()
        {
        }
    }
}
