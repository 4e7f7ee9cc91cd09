/*
 * Answers tree-expansion requests from the administration tree frame by writing script into the
 * ltlRender literal. Page_Load opens a script block, dispatches on the lowercased "action" query
 * value, and closes the block afterwards. For "expandnode" it checks read permission on the
 * administration resource. It then builds child-node HTML with GetChildNodes and hands it to
 * AddRenderScript, which injects it into the tree frame. The Add* helpers and ShowErrorMessage
 * only append to ltlRender, so they must run between the opening and closing steps of Page_Load.
 */
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Microsoft.VisualBasic;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;


namespace Kentico.CMS.CMSDesk {
    /// <summary>
    /// Summary description for AdministrationTreeData.
    /// </summary>
    public partial class AdministrationTreeData : System.Web.UI.Page {

        #region " Constants "

        /// <summary>
        /// Handed to TreeNodes as ImagePathBase so the generated node HTML resolves its tree images
        /// from this folder.
        /// </summary>
        private const string cImageBasePath = "../Design/Tree";
        private const string cIconsBasePath = "../Design/Icons/";

        #endregion


        #region " Variables "

        private TreeProvider tree;

        #endregion


        #region " Base method "

        /// <summary>
        /// OnInit base function.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(EventArgs e) {

            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }


        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.Load += new System.EventHandler(this.Page_Load);
        }


        /// <summary>
        /// Init event handler
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Page_Init(object sender, System.EventArgs e) {

            // Initialize the control
            InitializeComponent();
        }


        /// <summary>
        /// Page load function.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Page_Load(object sender, System.EventArgs e) {

            string tmpAction = null;
            string tmpResult = null;

            // Concatenating with "" turns a missing parameter into an empty string, so Trim and
            // LCase never receive null; for example " ExpandNode " becomes "expandnode".
            tmpAction = Strings.LCase(Strings.Trim("" + Request.QueryString["action"] + ""));

            tree = Functions.GetTreeProvider();

            // Opened before the switch and closed after it, so any other action value still
            // produces an empty but well-formed script block.
            ltlRender.Text = "<script language=\"javascript\">\r\n";

            switch (tmpAction) {

                case "expandnode":
                    // A failed read check emits an alert in place of data, so the target node's
                    // sub-element is never filled.
                    if (!(Functions.IsAuthorizedPerResource("CMS.Administration", "Read"))) {
                        ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToRead"));
                    }
                    else {
                        // The same nodeid value names the parent to expand and forms the "sub_"
                        // element id that receives the HTML.
                        tmpResult = GetChildNodes("" + Request.QueryString["nodeid"], "" + Request.QueryString["sample"], "" + Request.QueryString["value"]);
                        AddRenderScript(tmpResult, "" + Request.QueryString["nodeid"]);
                    }
                    break;
            }
            ltlRender.Text = ltlRender.Text + "</script>";
        }

        #endregion


        #region " Functions - ADD "

        /// <summary>
        /// Clears the tree frame element "nodeID_" plus the escaped path; the script is only
        /// appended, so it runs when the page's script block is rendered.
        /// </summary>
        public void AddRemoveNodeScript(string nodeIDPath) {
            ltlRender.Text = ltlRender.Text + " parent.frames['tree'].document.getElementById('nodeID_" + EscapeScriptString(nodeIDPath) + "').innerHTML = '';";
        }


        /// <summary>
        /// Appends a call to the tree frame's ReloadSelectedNode function, with no error handling
        /// around it.
        /// </summary>
        public void AddReloadSelectedNodeScript() {
            ltlRender.Text = ltlRender.Text + " parent.frames['tree'].ReloadSelectedNode();\r\n";
        }


        /// <summary>
        /// The call is emitted before the function declaration, which works because JavaScript
        /// hoists function declarations; the try/catch ignores a tree frame that has no selectNode.
        /// </summary>
        public void AddSelectNodeScript(string selectIDPath) {
            ltlRender.Text = ltlRender.Text + " SelectNode('" + EscapeScriptString(selectIDPath) + "'); \r\n function SelectNode(selectID) {\r\n  try {\r\n  parent.frames['tree'].selectNode(selectID);\r\n  } catch(e) { } \r\n } \r\n";
        }


        /// <summary>
        /// Quotes are backslash-escaped and CRLF pairs become spaces so the HTML fits in one
        /// single-quoted literal; for example &lt;a href='x'&gt; becomes &lt;a href=\'x\'&gt;.
        /// </summary>
        public void AddRenderScript(string content, string targetNodeIDPath) {
            string tmp = null;

            targetNodeIDPath = EscapeScriptString(targetNodeIDPath);

            tmp = Strings.Replace(content + "", "'", "\\'");
            tmp = Strings.Replace(tmp, "\"", "\\\"");
            tmp = Strings.Replace(tmp, "\r\n", " ");

            ltlRender.Text = ltlRender.Text + " RenderData(); \r\n function RenderData() {\r\n  // try {\r\n  parent.frames['tree'].document.getElementById('" + "sub_" + targetNodeIDPath + "').innerHTML = '" + tmp + "'; \r\n";

            // Remove empty expandable nodes
            if ((tmp + "") == "") {
                // Empty content hides the sub-element, so an expandable node without children
                // shows no blank area.
                ltlRender.Text = ltlRender.Text + " parent.frames['tree'].document.getElementById('" + "sub_" + targetNodeIDPath + "').style.display = 'none'; \r\n";
            }

            ltlRender.Text = ltlRender.Text + "  // } catch(e) { } \r\n } \r\n";
        }


        /// <summary>
        /// Maps each character once, so backslashes added here are never escaped twice. Angle
        /// brackets and ampersand become hex escapes, so a value cannot close the surrounding
        /// script tag. U+2028 and U+2029 are escaped because they end string literals in older
        /// JavaScript. For example a'b&lt; becomes a\'b\x3C, and null becomes "" through the
        /// concatenation.
        /// </summary>
        private static string EscapeScriptString(string value) {
            StringBuilder sb = new StringBuilder();
            foreach (char c in "" + value) {
                switch (c) {
                    case '\\': sb.Append("\\\\"); break;
                    case '\'': sb.Append("\\'"); break;
                    case '"': sb.Append("\\\""); break;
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

        #endregion


        #region " Functions - GET / FIND "

        /// <summary>
        /// Main content child node events
        /// </summary>
        /// <param name="NodeID">Parent node ID</param>
        /// <param name="Sample">Node fo which expanded node is used as sample</param>
        /// <param name="Value">ID of specific sample node</param>
        /// <remarks></remarks>
        public string GetChildNodes(string NodeID, string Sample, string Value) {

            TreeNodes tnc = new TreeNodes();
            GeneralConnection conn = new GeneralConnection();
            conn.ConnectionString = Functions.GetConnectionString();

            tnc.ImagePathBase = cImageBasePath;

            // Exact, case-sensitive match: only the root "/" gets the five fixed section nodes.
            // Each node uses the same icon for both states, its localized caption as text and
            // tooltip, and a script that selects the matching path in the header frame. Any other
            // ID adds no nodes.
            if (NodeID == "/") {
                tnc.NewNode(ResMan.GetString("AdministrationTreeData.Users"), "/", "../Design/Icons/users.gif", "../Design/Icons/users.gif", ResMan.GetString("AdministrationTreeData.Users"), "parent.frames['header'].SelectNode('/users')", "/users", "", false);
                tnc.NewNode(ResMan.GetString("AdministrationTreeData.Roles"), "/", "../Design/Icons/roles.gif", "../Design/Icons/roles.gif", ResMan.GetString("AdministrationTreeData.Roles"), "parent.frames['header'].SelectNode('/roles')", "/roles", "", false);
                tnc.NewNode(ResMan.GetString("AdministrationTreeData.Permissions"), "/", "../Design/Icons/permissions.gif", "../Design/Icons/permissions.gif", ResMan.GetString("AdministrationTreeData.Permissions"), "parent.frames['header'].SelectNode('/permissions')", "/permissions", "", false);
                tnc.NewNode(ResMan.GetString("AdministrationTreeData.DeletedDocuments"), "/", "../Design/Icons/recyclebin.gif", "../Design/Icons/recyclebin.gif", ResMan.GetString("AdministrationTreeData.DeletedDocuments"), "parent.frames['header'].SelectNode('/recyclebin')", "/recyclebin", "", false);
                tnc.NewNode(ResMan.GetString("AdministrationTreeData.EventLog"), "/", "../Design/Icons/eventlog.gif", "../Design/Icons/eventlog.gif", ResMan.GetString("AdministrationTreeData.EventLog"), "parent.frames['header'].SelectNode('/eventlog')", "/eventlog", "", false);
            }

            return tnc.NodesHTML();
        }


        public void ShowErrorMessage(string message) {
            // Only single quotes are escaped, enough to keep a resource message inside the
            // single-quoted alert argument.
            ltlRender.Text = ltlRender.Text + " alert('" + Strings.Replace(message + "", "'", "\\'") + "');";
        }

        #endregion

    }
}
