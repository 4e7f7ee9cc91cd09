/*
 * Renders, for an authenticated user whose session browse mode is "edit", a row of image buttons
 * (new, edit, delete, properties) that open the selected tree node for editing. Settings live in
 * ViewState-backed properties whose getters store a default on first read, and SelectedNodePath
 * can also come from the aliaspath query string. CreateChildControls works out two paths: the
 * edit, delete and properties buttons target the selected path, while the new button targets its
 * parent, or the selected path itself when New is the only button shown. Both paths may get a
 * culture prefix and, unless the CMSUseSiteModule app setting is "true", are converted to ID
 * paths. The buttons, with JavaScript-escaped arguments and an inline CMSShowDocument function,
 * are added as one LiteralControl that Render writes inside the element chosen by TagKey.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Security.Principal;

using Microsoft.VisualBasic;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using ResourceManager = Kentico.ResourceManager;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSControls
{
    /// <summary>
    /// CMSEditModeButtons control.
    /// </summary>
    [DefaultProperty("Text")]
    [ToolboxData("<{0}:CMSEditModeButtons runat=server></{0}:CMSEditModeButtons>")]
    public class CMSEditModeButtons : System.Web.UI.WebControls.WebControl, System.Web.UI.INamingContainer
    {
        #region "Public properties"

        /// <summary>
        /// Code of the preferred culture (en-us, fr-fr, etc.). If it's not specified, it is read from the CMSPreferredCulture session variable and then from the CMSDefaultCultureCode configuration key.
        /// </summary>
        [Category("Behavior")]
        [Description("Code of the preferred culture (en-us, fr-fr, etc.). If it's not specified, it is read from the CMSPreferredCulture session variable and then from the CMSDefaultCultureCode configuration key.")]
        [DefaultValue("")]
        public string PreferredCultureCode
        {
            // With a request context, resolution is handed to
            // CommonControlFunctions.GetPreferredCultureCode together with this control's
            // ViewState. Without one, only the stored value is returned, and that is "" when unset
            // because Convert.ToString of a null object gives an empty string.
            get
            {
                if (this.Context != null)
                {
                    return CommonControlFunctions.GetPreferredCultureCode(ViewState);
                }
                else
                {
                    return Convert.ToString(ViewState["PreferredCultureCode"]);
                }
            }
            set
            {
                ViewState["PreferredCultureCode"] = value;
            }
        }


        /// <summary>
        /// Name of the document class in format application.class
        /// </summary>
        [Category("Behavior")]
        [Description("Name of the document class in format application.class.")]
        [DefaultValue("")]
        public string SelectedNodeClassName
        {
            get
            {
                // Stores "" on first read, so later reads and the non-empty check in
                // CreateChildControls get a string rather than null.
                if (ViewState["SelectedNodeClassName"] == null)
                {
                    ViewState["SelectedNodeClassName"] = "";
                }
                return Convert.ToString(ViewState["SelectedNodeClassName"]);
            }
            set
            {
                ViewState["SelectedNodeClassName"] = value;
            }
        }


        /// <summary>
        /// Alias path of the document
        /// </summary>
        [Category("Behavior")]
        [Description("Alias path of the document.")]
        [DefaultValue("")]
        public string SelectedNodePath
        {
            get
            {
                // Resolved once and then kept in ViewState. The default path is used first, and a
                // non-empty aliaspath query value replaces it. The query value also forces the
                // path type to Alias, so reading this property can change SelectedNodePathType.
                if (ViewState["SelectedNodePath"] == null)
                {
                    ViewState["SelectedNodePath"] = DefaultSelectedNodePath;
                    // Appending "" turns a missing query key (null) into an empty string, so only
                    // a present, non-empty value wins.
                    if ((Context != null) && ((Page.Request.QueryString["aliaspath"] + "") != ""))
                    {
                        ViewState["SelectedNodePath"] = Page.Request.QueryString["aliaspath"];
                        SelectedNodePathType = TreePathTypeEnum.Alias;
                    }
                }
                // ViewState keeps the unprocessed value and AddBaseAliasPath is applied on every
                // read. A value that came from DefaultSelectedNodePath has already been through
                // AddBaseAliasPath once in that getter.
                return CommonControlFunctions.AddBaseAliasPath(Convert.ToString(ViewState["SelectedNodePath"]) + "");
            }
            set
            {
                ViewState["SelectedNodePath"] = value;
            }
        }


        /// <summary>
        /// Default path that is used if no SelectedNodePath is specified and no AliasPath is provided through a friendly URL.
        /// </summary>
        [Category("Behavior")]
        [Description("Default path that is used if no SelectedNodePath is specified and no AliasPath is provided through a friendly URL.")]
        [DefaultValue("")]
        public string DefaultSelectedNodePath
        {
            get
            {
                if (ViewState["DefaultSelectedNodePath"] == null)
                {
                    ViewState["DefaultSelectedNodePath"] = "";
                }
                // As with SelectedNodePath, the stored value is raw and AddBaseAliasPath is
                // applied on each read.
                return CommonControlFunctions.AddBaseAliasPath(Convert.ToString(ViewState["DefaultSelectedNodePath"]));
            }
            set
            {
                ViewState["DefaultSelectedNodePath"] = value;
            }
        }


        /// <summary>
        /// Type of the provided path.
        /// </summary>
        [Category("Behavior")]
        [Description("Type of the provided path.")]
        [DefaultValue(TreePathTypeEnum.Alias)]
        public TreePathTypeEnum SelectedNodePathType {
            get {
                // Defaults to Alias. The value only changes the pathtype sent in site-module mode
                // and whether culture prefixes are added; node lookups in this control always use
                // alias paths.
                if (ViewState["SelectedNodePathType"] == null) {
                    ViewState["SelectedNodePathType"] = TreePathTypeEnum.Alias;
                }
                return (TreePathTypeEnum)ViewState["SelectedNodePathType"];
            }
            set {
                ViewState["SelectedNodePathType"] = value;
            }
        }


        /// <summary>
        /// Indicates if the Edit button should be displayed.
        /// </summary>
        [Category("Appearance")]
        [Description("Indicates if the Edit button should be displayed.")]
        [DefaultValue(true)]
        public bool DisplayEditButton {
            get {
                // All four Display flags default to true. With no settings every button is shown,
                // so the New button targets the parent of the selected path.
                if (ViewState["DisplayEditButton"] == null) {
                    ViewState["DisplayEditButton"] = true;
                }
                return Convert.ToBoolean(ViewState["DisplayEditButton"]);
            }
            set {
                ViewState["DisplayEditButton"] = value;
            }
        }


        /// <summary>
        /// Indicates if the New button should be displayed.
        /// </summary>
        [Category("Appearance")]
        [Description("Indicates if the New button should be displayed.")]
        [DefaultValue(true)]
        public bool DisplayNewButton {
            get {
                if (ViewState["DisplayNewButton"] == null) {
                    ViewState["DisplayNewButton"] = true;
                }
                return Convert.ToBoolean(ViewState["DisplayNewButton"]);
            }
            set {
                ViewState["DisplayNewButton"] = value;
            }
        }


        /// <summary>
        /// Indicates if the Properties button should be displayed.
        /// </summary>
        [Category("Appearance")]
        [Description("Indicates if the Properties button should be displayed.")]
        [DefaultValue(true)]
        public bool DisplayPropertiesButton {
            get {
                if (ViewState["DisplayPropertiesButton"] == null) {
                    ViewState["DisplayPropertiesButton"] = true;
                }
                return Convert.ToBoolean(ViewState["DisplayPropertiesButton"]);
            }
            set {
                ViewState["DisplayPropertiesButton"] = value;
            }
        }


        /// <summary>
        /// Indicates if the Delete button should be displayed.
        /// </summary>
        [Category("Appearance")]
        [Description("Indicates if the Delete button should be displayed.")]
        [DefaultValue(true)]
        public bool DisplayDeleteButton {
            get {
                if (ViewState["DisplayDeleteButton"] == null) {
                    ViewState["DisplayDeleteButton"] = true;
                }
                return Convert.ToBoolean(ViewState["DisplayDeleteButton"]);
            }
            set {
                ViewState["DisplayDeleteButton"] = value;
            }
        }


        /// <summary>
        /// Width of the new window.
        /// </summary>
        [Category("Appearance")]
        [Description("Width of the new window.")]
        [DefaultValue(800)]
        public Int32 NewWindowWidth {
            get {
                // The width and height are passed to CMSShowDocument as strings. Only the
                // site-module branch of that script uses them, to size the popup window.
                if (ViewState["NewWindowWidth"] == null) {
                    ViewState["NewWindowWidth"] = 800;
                }
                return Convert.ToInt32(ViewState["NewWindowWidth"]);
            }
            set {
                ViewState["NewWindowWidth"] = value;
            }
        }


        /// <summary>
        /// Height of the new window.
        /// </summary>
        [Category("Appearance")]
        [Description("Height of the new window.")]
        [DefaultValue(600)]
        public Int32 NewWindowHeight {
            get {
                // Defaults to 600, paired with the 800 default width.
                if (ViewState["NewWindowHeight"] == null) {
                    ViewState["NewWindowHeight"] = 600;
                }
                return Convert.ToInt32(ViewState["NewWindowHeight"]);
            }
            set {
                ViewState["NewWindowHeight"] = value;
            }
        }


        /// <summary>
        /// CSS style attribute - you can use it to set absolute position of the control on the screen.
        /// </summary>
        [Category("Appearance")]
        [Description("CSS style attribute - you can use it to set absolute position of the control on the screen.")]
        [DefaultValue("")]
        public string CssStyle {
            get {
                // Stored under the ViewState key "Style", not "CssStyle". Its text becomes the
                // style attribute of the generated span.
                if (ViewState["Style"] == null) {
                    ViewState["Style"] = "";
                }
                return Convert.ToString(ViewState["Style"]);
            }
            set {
                ViewState["Style"] = value;
            }
        }


        /// <summary>
        /// Description that will be displayed next to the buttons.
        /// </summary>
        [Category("Appearance")]
        [Description("Description that will be displayed next to the buttons.")]
        [DefaultValue("")]
        public string Description {
            get {
                // Written between two non-breaking spaces, before the first button.
                if (ViewState["Description"] == null) {
                    ViewState["Description"] = "";
                }
                return Convert.ToString(ViewState["Description"]);
            }
            set {
                ViewState["Description"] = value;
            }
        }


        /// <summary>
        /// Virtual path of the CMSDesk folder.
        /// </summary>
        [Category("Behavior")]
        [Description("Virtual path of the CMSDesk folder.")]
        [DefaultValue("")]
        public string CMSDeskPath {
            get {
                if (ViewState["CMSDeskPath"] == null) {
                    // Without a context the default is empty. At run time it is "~/cmsdesk", which
                    // ResolveUrl turns into an application-relative URL for the button images and
                    // the frameset page.
                    if (this.Context == null) {
                        ViewState["CMSDeskPath"] = "";
                    } else {
                        ViewState["CMSDeskPath"] = "~/cmsdesk";
                    }
                }
                return Convert.ToString(ViewState["CMSDeskPath"]);
            }
            set {
                ViewState["CMSDeskPath"] = value;
            }
        }

        #endregion


        #region "Private methods"

        /// <summary>
        /// Checks whether the child class is allowed under the parent class.
        /// </summary>
        private bool CheckAllowedChildType(int parentClassID, int childClassID) {
            // Runs the named query with a where condition on both class IDs, and any returned row
            // counts as permission. For example, parent 5 and child 12 give the condition
            // parentClassID = '5' AND childClassID = '12'.
            GeneralConnection conn = new GeneralConnection(System.Configuration.ConfigurationManager.AppSettings["CMSConnectionString"]);
            DataSet ds = null;

            ds = conn.ExecuteQuery("cms.allowedchildclasses.selectallowed", null, " parentClassID = '" + parentClassID.ToString() + "' AND childClassID = '" + childClassID.ToString() + "' ");
            if (ds.Tables[0].Rows.Count > 0) {
                return true;
            } else {
                return false;
            }
        }

        /// <summary>
        /// Creates the child controls.
        /// </summary>
        protected override void CreateChildControls() {
            // The non-short-circuit & evaluates both sides. Unless the user is authenticated and
            // the CMSBrowseMode session value is exactly "edit" (a case-sensitive comparison), the
            // control hides itself and builds nothing.
            if (!(HttpContext.Current.User.Identity.IsAuthenticated & (Convert.ToString(HttpContext.Current.Session["CMSBrowseMode"]) + "") == "edit")) {
                this.Visible = false;
                return;
            }


            string NewPath = null;
            string SelectPath = null;

            // When New is the only button, the new document is created under the selected node
            // itself. The document class is therefore checked against that node's allowed child
            // classes, and the whole control is hidden when it is not allowed. If the class name,
            // the path, the class row or the node is missing, the check is skipped and the button
            // stays.
            if ((DisplayNewButton & !(DisplayEditButton || DisplayDeleteButton || DisplayPropertiesButton))) {
                if (((SelectedNodeClassName + "") != "") && ((SelectedNodePath + "") != "")) {
                    TreeProvider tree = new TreeProvider();
                    DataRow child = ClassInformationProvider.GetClassRow(SelectedNodeClassName, tree);
                    if (child != null) {
                        int childClassID = Convert.ToInt32(child["ClassID"]);
                        // The node is looked up by alias whatever SelectedNodePathType says.
                        TreeNode dcuParent = tree.SelectSingleNode(SelectedNodePath, TreePathTypeEnum.Alias);
                        if (dcuParent != null) {
                            int parentClassID = Convert.ToInt32(dcuParent.GetValue("ClassID"));
                            if (!CheckAllowedChildType(parentClassID, childClassID)) {
                                this.Visible = false;
                                return;
                            }
                        }
                    }
                }
                NewPath = SelectedNodePath;
            } else {
                // Otherwise New targets the parent of the selected node; for example "/news/item1"
                // gives "/news".
                NewPath = GetParentPath(SelectedNodePath);
            }

            //PathType is used only for Edit, Delete and Properties commands. This commands allows to browse only documents under the left tree not
            //all according to the base alias path. This mean that allways alias path is sended !
            SelectPath = SelectedNodePath;

            //if Multilingual support is allowed then control create path with culture name.
            if (CommonControlFunctions.UseMultilingualSupport() && SelectedNodePathType == TreePathTypeEnum.Alias) {
                // The root becomes just the culture segment, "/en-us" rather than "/en-us/". Any
                // other path gets the prefix in front, so "/news" becomes "/en-us/news".
                if (NewPath == "/") {
                    NewPath = "/" + PreferredCultureCode;
                } else {
                    NewPath = "/" + PreferredCultureCode + NewPath;
                }
                if (SelectPath == "/") {
                    SelectPath = "/" + PreferredCultureCode;
                } else {
                    SelectPath = "/" + PreferredCultureCode + SelectPath;
                }
            }

            //transcription of testing paths. If not used site module then transcript path to ID path !
            if (System.Configuration.ConfigurationManager.AppSettings["CMSUseSiteModule"] == null || System.Configuration.ConfigurationManager.AppSettings["CMSUseSiteModule"].ToLower() != "true") {
                // Without the site module, both paths are replaced by the IDPath of the node found
                // by alias, culture prefix included. A path with no matching node becomes "".
                SelectPath = GetIDPath(SelectPath);
                NewPath = GetIDPath(NewPath);
            }

            // Escaping comes after every path transformation, so the strings embedded in the
            // onclick attributes are the final values.
            string scriptNewPath = EncodeScriptArgument(NewPath);
            string scriptSelectPath = EncodeScriptArgument(SelectPath);
            string scriptClassName = EncodeScriptArgument(SelectedNodeClassName);

            string strResult = "<span style=\"" + CssStyle + "\" class=\"CMSEditModeButtons\">&nbsp;" + Description + "&nbsp;";
            // Add new buton
            if (DisplayNewButton) {
                // Each button is an image under CMSDeskPath whose onclick calls CMSShowDocument
                // with path, mode, class name and window size. New passes NewPath, while the other
                // three pass SelectPath. Tooltips come from ResMan.GetString with a per-button
                // key.
                strResult += "<img align=\"absmiddle\" src=\"" + ResolveUrl(CMSDeskPath) + "/design/buttons/newbutton.gif\" title=\"" + ResMan.GetString("CMSEditModeButtons.New") + "\" onclick=\"javascript:CMSShowDocument('" + scriptNewPath + "', 'new', '" + scriptClassName + "', '" + System.Convert.ToString(NewWindowWidth) + "', '" + System.Convert.ToString(NewWindowHeight) + "')\">&nbsp;";
            }
            // Add edit buton
            if (DisplayEditButton) {
                strResult += "<img align=\"absmiddle\" src=\"" + ResolveUrl(CMSDeskPath) + "/design/buttons/editbutton.gif\" title=\"" + ResMan.GetString("CMSEditModeButtons.Edit") + "\" onclick=\"javascript:CMSShowDocument('" + scriptSelectPath + "', 'edit', '" + scriptClassName + "', '" + System.Convert.ToString(NewWindowWidth) + "', '" + System.Convert.ToString(NewWindowHeight) + "')\">&nbsp;";
            }
            // Add delete buton
            if (DisplayDeleteButton) {
                strResult += "<img align=\"absmiddle\" src=\"" + ResolveUrl(CMSDeskPath) + "/design/buttons/deletebutton.gif\" title=\"" + ResMan.GetString("CMSEditModeButtons.Delete") + "\" onclick=\"javascript:CMSShowDocument('" + scriptSelectPath + "', 'delete', '" + scriptClassName + "', '" + System.Convert.ToString(NewWindowWidth) + "', '" + System.Convert.ToString(NewWindowHeight) + "')\">&nbsp;";
            }
            // Add properties buton
            if (DisplayPropertiesButton) {
                // The last button has no trailing non-breaking space.
                strResult += "<img align=\"absmiddle\" src=\"" + ResolveUrl(CMSDeskPath) + "/design/buttons/propertiesbutton.gif\" title=\"" + ResMan.GetString("CMSEditModeButtons.Properties") + "\" onclick=\"javascript:CMSShowDocument('" + scriptSelectPath + "', 'properties', '" + scriptClassName + "', '" + System.Convert.ToString(NewWindowWidth) + "', '" + System.Convert.ToString(NewWindowHeight) + "')\">";
            }

            strResult += "</span>";

            // The script is emitted once per control instance. With several instances on a page,
            // each defines CMSShowDocument again, and the definition parsed last is the one every
            // onclick calls.
            strResult += "<script type=\"text/javascript\">\r\n";
            strResult += "  function CMSShowDocument(path, mode, classname, width, height) {";
            // With the site module, a popup opens the frameset page. Otherwise the node is
            // selected through SelectNodeWithModeExtra in the header frame, preferring the one
            // inside a desktop frame when that exists.
            if ((System.Configuration.ConfigurationManager.AppSettings["CMSUseSiteModule"] != null) && (System.Configuration.ConfigurationManager.AppSettings["CMSUseSiteModule"].ToLower() == "true")) {
                strResult += "  var openWindow = window.open('" + ResolveUrl(CMSDeskPath) + "/content/BrowseAndEditFrameset.aspx?pathtype=";

                // ID maps to idpath and Name to namepath; Alias or any other value falls to
                // aliaspath.
                switch (SelectedNodePathType) {
                    case TreePathTypeEnum.ID:
                        strResult += "idpath";
                        break;
                    case TreePathTypeEnum.Alias:
                    default:
                        strResult += "aliaspath";
                        break;
                    case TreePathTypeEnum.Name:
                        strResult += "namepath";
                        break;
                }
                
                // The rest of the URL is joined in the browser from the function arguments. The
                // window is sized from width and height and placed at left 10, top 10.
                strResult += "&path=' + path + '&mode=' + mode + '&classname=' + classname,null, 'height='+ height +',width='+ width +',status=yes,toolbar=no,menubar=no,location=no,resizable=yes,left=10,top=10'); \r\n";
                strResult += "   openWindow.focus(); \r\n";
            } else {
                // The current URL of the parent document is passed as the extra argument.
                strResult += "if (top.frames['desktop']) {\r\n  top.frames['desktop'].frames['header'].SelectNodeWithModeExtra(path,mode,classname,parent.document.location.href);\r\n} else {\r\n  top.frames['header'].SelectNodeWithModeExtra(path,mode,classname,parent.document.location.href);\r\n}\r\n";
            }
            strResult += " } \r\n";
            strResult += "</script>";

            // A single LiteralControl carries all the markup, so it renders inside the element
            // that TagKey chooses.
            this.Controls.Add(new LiteralControl(strResult));
        }


        /// <summary>
        /// Renders the control; outside a request only its ID is written.
        /// </summary>
        /// <param name="output"></param>
        protected override void Render(HtmlTextWriter output)
        {
            this.EnableViewState = false;
            // If outside .NET
            if (this.Context == null)
            {
                // Without a request context, only the control ID is written, in place of the
                // buttons.
                output.Write(this.ID);
            }
            else
            {
                base.Render(output);
            }
        }

        /// <summary>
        /// Escapes a value for a single-quoted JavaScript string inside an HTML attribute.
        /// </summary>
        private static string EncodeScriptArgument(string value)
        {
            // Null becomes "", so an unset class name yields an empty script argument.
            if (value == null)
            {
                return "";
            }
            // Backslash and single quote are escaped so the value stays inside a single-quoted
            // JavaScript string. Double quote, angle brackets and ampersand become \x hex escapes
            // because the HTML parser decodes and ends attribute values before the script sees
            // them. Carriage return, line feed, U+2028 and U+2029 would end a JavaScript string
            // literal, so they are escaped too. For example O'Neil&Co becomes O\'Neil\x26Co.
            StringBuilder sb = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                switch (c)
                {
                    case '\\': sb.Append("\\\\"); break;
                    case '\'': sb.Append("\\'"); break;
                    case '"': sb.Append("\\x22"); break;
                    case '<': sb.Append("\\x3C"); break;
                    case '>': sb.Append("\\x3E"); break;
                    case '&': sb.Append("\\x26"); break;
                    case '\r': sb.Append("\\r"); break;
                    case '\n': sb.Append("\\n"); break;
                    case '\u2028': sb.Append("\\u2028"); break;
                    case '\u2029': sb.Append("\\u2029"); break;
                    default: sb.Append(c); break;
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Returns the parent path of the given path.
        /// </summary>
        /// <param name="basePath"></param>
        /// <returns></returns>
        private string GetParentPath(string basePath)
        {
            // Null, empty or whitespace-only input gives the root.
            if ((Strings.Trim(basePath + "") + "") == "")
            {
                return "/";
            }

            if (basePath == "/")
            {
                return "/";
            }

            // A single-segment path such as "/news" has its only slash at index 0, so its parent
            // is the root.
            if (basePath.LastIndexOf("/") == 0)
            {
                return "/";
            }
            else
            {
                // The path is cut at its last slash, so "/news/item1" gives "/news". A trailing
                // slash removes only that slash, so "/news/" also gives "/news".
                return basePath.Substring(0,basePath.LastIndexOf("/"));
            }
        }


        /// <summary>
        /// Transformation of path to IDPath.
        /// </summary>
        private string GetIDPath(string aliaspath)
        {
            // A new TreeProvider is created for each call, and CreateChildControls calls this once
            // per path.
            TreeProvider tree = new TreeProvider();

            // A trailing "/%" or "/" is cut at the last slash, so "/news/%" gives "/news". The
            // root "/" becomes "", which the next step turns back into "/".
            if (aliaspath.EndsWith("/%") || aliaspath.EndsWith("/"))
            { 
                aliaspath = aliaspath.Substring(0, aliaspath.LastIndexOf("/"));
            }

            if ((aliaspath + "") == "")
            {
                aliaspath = "/";
            }

            // The lookup is always by alias, and a missing node gives "" rather than null.
            TreeNode tnode = tree.SelectSingleNode(aliaspath, TreePathTypeEnum.Alias);
            if (tnode == null)
            {
                return "";
            }
            else
            {
                // Convert.ToString turns a null IDPath value into "".
                return Convert.ToString(tnode.GetValue("IDPath"));
            }
        }


        /// <summary>
        /// Overriden property TagKey which returns tag representing the parent tag for the WebControl.
        /// </summary>
        protected override HtmlTextWriterTag TagKey
        {
            get
            {
                // The outer element is a div only when the CMSControlElement app setting equals
                // "div" after trimming and ignoring case. Anything else, including a missing
                // setting, gives a span.
                if ((System.Configuration.ConfigurationManager.AppSettings["CMSControlElement"] != null) && (System.Configuration.ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div"))
                {
                    return HtmlTextWriterTag.Div;
                }
                else
                {
                    return HtmlTextWriterTag.Span;
                }
            }
        }


        #endregion
    }
}
