/*
 * Handles one tree-frame request by writing a single JavaScript block into a literal. The block is
 * run by the browser and drives the parent window's 'tree' and 'header' frames. Page_Load reads
 * the query string, resolves the target id path and switches on the lower-cased action:
 * expandnode, findnode, delete, copy or move. Each action checks permissions first. It then either
 * changes the content tree through a TreeProvider or renders child-node HTML, and appends script
 * fragments through the Add*Script helpers. The opening script tag and JS try must be written
 * before any helper runs, and the closing catch and tag after all of them. This is because every
 * helper only appends to the same ltlRender.Text. When multilingual support is on, a top-level
 * node of class cms.culture marks a culture subtree, and delete, copy and move repeat their work
 * for each culture row. Otherwise they act on the single node.
 */
namespace Kentico.CMS.CMSDesk
{
    #region "Imports"

    using System;
    using System.Data;
    using System.Configuration;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Web.UI.HtmlControls;

    using Kentico.CMS.CMSControls;
    using Kentico.CMS.DataEngine;
    using Kentico.CMS.TreeEngine;
    using Microsoft.VisualBasic;

    using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

    #endregion
    
    /// <summary>
    /// Code-behind page whose whole response body is the script held in ltlRender; it produces no
    /// other markup.
    /// </summary>
    public class TreeData : System.Web.UI.Page
    {
        // image paths
        private const string cImageBasePath = "../Design/Tree";
        /// <summary>
        /// Icon file names are built as this base plus the class name, so class "cms.folder" gives
        /// "../Design/Icons/cms.folder.gif" and "../Design/Icons/cms.folder_open.gif" for the open
        /// state; unlike cImageBasePath it ends with a slash for that reason.
        /// </summary>
        private const string cIconsBasePath = "../Design/Icons/";

        /// <summary>
        /// Set in Page_Load before the action switch and used there for class lookups and by
        /// GetChildNodes; the other helpers declare a local provider of the same name instead.
        /// </summary>
        private TreeProvider tree;
        /// <summary>
        /// Accumulates the entire response script; every helper appends with +=, so the order of
        /// calls is the order in which the commands run in the browser.
        /// </summary>
        protected Literal ltlRender;

        #region "Web Form Designer generated code"

        private object designerPlaceholderDeclaration;

        /// <summary>
        /// Attaches Page_Load to the Load event.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e)
        {
            // Wiring happens before base.OnInit so the Load handler is registered long before the
            // Load event fires.
            InitializeComponent();
            base.OnInit(e);
        }

        #endregion


        /// <summary>
        /// Creates JS commands for browser manipulation
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void Page_Load(object sender, System.EventArgs e)
        {        
            // The JS try opened here wraps every later fragment, so a client-side failure such as
            // a missing element id is swallowed by the empty catch appended at the end of
            // Page_Load.
            ltlRender.Text = "<script language=\"javascript\">\r\n";
            ltlRender.Text += " try { \r\n";
            // Any server-side exception from the branches below is turned into an alert by the
            // catch, and the script is still closed afterwards.
            try
            {
                string action = null;
                string idpath = null;
                string idpathFind = null;

                // The target path comes from idpath if present, else from a nodeid that is
                // non-blank after trimming, else it is empty. For example, "?nodeid=/12/34" with
                // no idpath gives idpath "/12/34".
                if (String.IsNullOrEmpty(Request.QueryString["idpath"]) == false)
                {
                    idpath = Request.QueryString["idpath"];
                }
                else if (String.IsNullOrEmpty(Request.QueryString["nodeid"]) == false && Request.QueryString["nodeid"].Trim() != "")
                {
                    idpath = Request.QueryString["nodeid"];
                }
                else
                {
                    idpath = "";
                }

                // Appending "" turns a missing parameter into an empty string, which reaches the
                // default case and yields an empty script try block; lower-casing lets
                // "ExpandNode" match too.
                action = (Request.QueryString["action"] + "").Trim().ToLower();
                // Full id path of the node being searched for; it is used only by findnode and is
                // empty when absent.
                idpathFind = Request.QueryString["findidpath"] + "";

                tree = Functions.GetTreeProvider();

                switch (action)
                {
                    case "expandnode":
                    case "findnode":
                        // Access is refused when neither the resource-level nor the node-level
                        // ExploreTree permission is granted. It is also refused when the
                        // CMSAllowUnfoldingOfAnyDocument setting reads "false" and the user lacks
                        // Read on the node. The non-short-circuit | and & evaluate every check.
                        // Example: a user with ExploreTree but no Read, with the setting "false",
                        // is refused.
                        if (!(Functions.IsAuthorizedPerResource("CMS.Content", "ExploreTree") 
                            | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Desk, NodePermissionsEnum.ExploreTree))
                            | ((ConfigurationSettings.AppSettings["CMSAllowUnfoldingOfAnyDocument"] + "").ToLower().Trim() == "false" &
                            !Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Desk, NodePermissionsEnum.Read)))
                        {
                            ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToUnfold"));
                            break;
                        }
                        // Find node
                        if ((action == "findnode") && (idpathFind.StartsWith(idpath)))
                        {
                            string idpathCurrent = idpath;
                            string idpathTarget = null;

                            // Find path where node is
                            if (idpathCurrent == "/")
                            {
                                // At the root the next step is the first segment of the target.
                                // Example: findidpath "/12/34/56" splits to "", "12", "34", "56",
                                // giving "/12".
                                idpathTarget = idpathCurrent + idpathFind.Split('/')[1];
                            }
                            else if (idpathFind == idpathCurrent)
                            {
                                // The current node is the sought node itself, so the search ends
                                // at this level.
                                idpathTarget = idpathCurrent;
                            }
                            else
                            {
                                // One level below the current path. Example: current "/12", find
                                // "/12/34/56" gives remainder "/34/56", split to "", "34", "56",
                                // so the target is "/12/34".
                                idpathTarget = idpathCurrent + "/" + idpathFind.Substring(idpathCurrent.Length).Split('/')[1];
                            }

                            // Renders the current node's children into the sub_ element named by
                            // the current path, so the next level exists in the tree frame before
                            // the search continues.
                            AddRenderScript(this.GetChildNodes(idpathCurrent, Request.QueryString["sample"] + "", Request.QueryString["value"] + ""), idpathCurrent);

                            // Still needs to find node and expand it - add command
                            if (idpathFind != idpathTarget)
                            {
                                // Hands the remaining search to the tree frame's FindNode with the
                                // full target and the next level, both escaped; the response ends
                                // here.
                                ltlRender.Text += " parent.frames['tree'].FindNode('" + EscapeScriptString(idpathFind) + "', '" + EscapeScriptString(idpathTarget) + "'); ";
                                break;
                            }
                            // Node path is found - expand node and select
                            else
                            {
                                // The target has been reached, so it is selected in the tree and
                                // its path written to the header's idpath field. The header then
                                // selects it with an empty mode string.
                                AddSelectNodeScript(idpathTarget, false, true);
                                ltlRender.Text += " parent.frames['header'].SelectNodeWithMode('" + EscapeScriptString(idpathTarget) + "', ''); ";
                            }
                            break;
                        }

                        // Ordinary expand: the children of idpath are placed into the sub_ element
                        // whose id is built from the raw nodeid parameter, not from idpath.
                        AddRenderScript(this.GetChildNodes(idpath, Request.QueryString["sample"] + "", Request.QueryString["value"] + ""), Request.QueryString["nodeid"] + "");
                        // An optional selectID selects a node once the children are rendered. It
                        // updates the tree and the header's idpath field, but not the header
                        // selection.
                        if (Request.QueryString["selectID"] + "" != "")
                        {
                            AddSelectNodeScript(Request.QueryString["selectID"] + "", false, true);
                        }
                        break;

                    case "delete":
                        // The class name is needed for the class-level delete permission. If no
                        // node is found at idpath the chained GetValue fails, and the outer catch
                        // reports it as an alert.
                        int classIdD = Convert.ToInt32(tree.SelectSingleNode(idpath, TreePathTypeEnum.Desk).GetValue("ClassID"));
                        string classNameD = Convert.ToString(ClassInformationProvider.GetClassRow(classIdD, Functions.GetTreeProvider())["ClassName"]);
                        // Deleting is allowed when any one of the resource, node or class
                        // permissions is granted.
                        if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Delete") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Desk, NodePermissionsEnum.Delete) | Functions.IsAuthorizedPerClass(classNameD, "delete")))
                        {
                            ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToDeleteDocument"));
                            break;
                        }
                        string parentPathD = null;
                        string aliasPathD = null;
                        string pathToSelect = null;
                        TreeNode node = null;
                        // The culture parameter is stored in session before any lookups.
                        // DeleteNode and DeleteAttachements read it again themselves.
                        string culture = Request.QueryString["culture"] + "";

                        bool destroy = false;
                        
                        // Set session culture
                        if ((culture + "") != "")
                        {
                            this.Page.Session["CMSPreferredCulture"] = culture;
                        }

                        // Whether only history should be deleted.
                        if ((Request.QueryString["destroy"] + "").ToLower().Trim() == "true")
                        {
                            destroy = true;
                        }

                        // Check whether multilingual support is enabled
                        if ((Functions.UseMultilingualSupport()) && ((culture + "") != ""))
                        {
                            aliasPathD = Functions.GetMultilingualAliasPath(idpath, culture);
                        }
                        else // Otherwise use standard
                        {
                            aliasPathD = GetAliasPath(idpath);
                        }

                        // Alias paths are resolved with the Wildcard path type and id paths with
                        // Desk, a pattern kept throughout this page.
                        node = tree.SelectSingleNode(aliasPathD, TreePathTypeEnum.Wildcard);
                        parentPathD = node.GetParentPath(TreePathTypeEnum.Wildcard);

                        // The node's class setting UseVersioning decides whether its URL and
                        // attachments survive a non-destroying delete.
                        bool hasVersions = Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(node.GetValue("ClassID")), "UseVersioning"));

                        // Delete attachments 
                        if ((destroy) && (hasVersions) || (!hasVersions))
                        {
                            Functions.DeleteFriendlyURL(aliasPathD);
                            DeleteAttachements(idpath);
                        }

                        // DeleteNode returns the parent's Desk path, which becomes the node to
                        // select afterwards.
                        string newSelectIDPath = DeleteNode(idpath, destroy);
                        // For a delete started from an editing window, the header gets the URL of
                        // the parent alias path, with its culture removed, and the response stops.
                        if ((Request.QueryString["closewindow"] + "") == "true")
                        {
                            pathToSelect = Functions.RemoveCultureFromAliasPath(parentPathD);
                            pathToSelect = Functions.GetUrlForAliasPath(pathToSelect);
                            ltlRender.Text += " parent.frames['header'].UpdateContentAndClose('" + EscapeScriptString(pathToSelect) + "'); \r\n";
                            break;
                        }
                        // The parent is selected and reloaded when multilingual support is off. It
                        // is also done when it is on, the culture is the default and the alias
                        // path is deeper than a culture root. For example "/en-us/news" splits
                        // into three parts and passes, while "/en-us" gives two and does not.
                        if ((!Functions.UseMultilingualSupport())  | ((Functions.UseMultilingualSupport()) && (aliasPathD.Split('/').Length > 2) && (Strings.Trim(Strings.LCase(culture + "")) == Strings.Trim(Strings.LCase(ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "")))))
                        {
                            AddSelectNodeScript(newSelectIDPath, true, false);
                            AddReloadSelectedNodeScript();
                        }
                        // For a non-default culture only that culture's node was removed and the
                        // structure remains, so the same idpath is re-selected and reloaded.
                        if ((Functions.UseMultilingualSupport()) && (Strings.Trim(Strings.LCase(culture + "")) != Strings.Trim(Strings.LCase(ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + ""))))
                        {
                            AddSelectNodeScript(idpath, true, false);
                            AddReloadSelectedNodeScript();
                        }
                        break;
                    case "copy":
                        // The source node's class is needed for the class-level permission checks
                        // below.
                        int classIdC = Convert.ToInt32(tree.SelectSingleNode(Request.QueryString["sourceIDPath"] + "", TreePathTypeEnum.Desk).GetValue("ClassID"));
                        string classNameC = Convert.ToString(ClassInformationProvider.GetClassRow(classIdC, Functions.GetTreeProvider())["ClassName"]);
                        // Copying needs read rights on the source and create rights on the target,
                        // each from any one of resource, node or class permission. Both class
                        // checks use the source class name.
                        if (!(Functions.IsAuthorizedPerResource("CMS.Content", "read") | Functions.IsAuthorizedPerNode(Request.QueryString["sourceIDPath"] + "", TreePathTypeEnum.Desk, NodePermissionsEnum.Read) | Functions.IsAuthorizedPerClass(classNameC, "read")) | !(Functions.IsAuthorizedPerResource("CMS.Content", "create") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Desk, NodePermissionsEnum.Create) | Functions.IsAuthorizedPerClass(classNameC, "create")))
                        {
                            ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToCopyDocument"));
                            break;
                        }
                        // target cannot be source child
                        if ((Request.QueryString["idpath"] + "/").StartsWith((Request.QueryString["sourceIDPath"] + "/")))
                        {
                            ShowErrorMessage(ResMan.GetString("TreeData.CannotCopyNodeToItself"));
                            break;
                        }
                        // Holds the ClassID of the target parent, which is checked against the
                        // source class in the allowed-child table.
                        int targetParentClassNameC = Convert.ToInt32(tree.SelectSingleNode(Request.QueryString["idpath"] + "", TreePathTypeEnum.Desk).GetValue("ClassID"));
                        // Copying is refused unless a row in the allowed child classes query links
                        // the target's class to the source's class.
                        if (!CheckAllowedChildType(targetParentClassNameC, classIdC))
                        {
                            ShowErrorMessage(ResMan.GetString("TreeData.CannotCopyNodeHere"));
                            break;
                        }
                        // After the copy the target is selected and reloaded so the new child
                        // shows up under it.
                        CopyNode(Request.QueryString["sourceIDPath"] + "", Request.QueryString["idpath"] + "");
                        AddSelectNodeScript(Request.QueryString["idpath"] + "", true, false);
                        AddReloadSelectedNodeScript();
                        break;
                    case "move":
                        // Move mirrors copy but requires modify rights on the source in place of
                        // read rights.
                        int classIdM = Convert.ToInt32(tree.SelectSingleNode(Request.QueryString["sourceIDPath"] + "", TreePathTypeEnum.Desk).GetValue("ClassID"));
                        string classNameM = Convert.ToString(ClassInformationProvider.GetClassRow(classIdM, Functions.GetTreeProvider())["ClassName"]);
                        if (!(Functions.IsAuthorizedPerResource("CMS.Content", "modify") | Functions.IsAuthorizedPerNode(Request.QueryString["sourceIDPath"] + "", TreePathTypeEnum.Desk, NodePermissionsEnum.Modify) | Functions.IsAuthorizedPerClass(classNameM, "modify")) | !(Functions.IsAuthorizedPerResource("CMS.Content", "create") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Desk, NodePermissionsEnum.Create) | Functions.IsAuthorizedPerClass(classNameM, "create")))
                        {
                            ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToMoveDocument"));
                            break;
                        }
                        // target cannot be source child
                        if ((Request.QueryString["idpath"] + "/").StartsWith((Request.QueryString["sourceIDPath"] + "/")))
                        {
                            ShowErrorMessage(ResMan.GetString("TreeData.CannotMoveNodeToItself"));
                            break;
                        }
                        int targetParentClassNameM = Convert.ToInt32(tree.SelectSingleNode(Request.QueryString["idpath"] + "", TreePathTypeEnum.Desk).GetValue("ClassID"));
                        if (!CheckAllowedChildType(targetParentClassNameM, classIdM))
                        {
                            ShowErrorMessage(ResMan.GetString("TreeData.CannotMoveNodeHere"));
                            break;
                        }
                        // After the move the target is selected, the source's nodeID_ element is
                        // emptied in the tree frame and the selection reloaded.
                        MoveNode(Request.QueryString["sourceIDPath"] + "", Request.QueryString["idpath"] + "");
                        AddSelectNodeScript(Request.QueryString["idpath"] + "", true, false);
                        AddRemoveNodeScript(Request.QueryString["sourceIDPath"] + "");
                        AddReloadSelectedNodeScript();
                        break;

                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                // Line breaks in the exception text become spaces so the alert message stays on
                // one line; EscapeScriptString then encodes the rest.
                ShowErrorMessage("Error:" + ex.Message.Replace("\r\n", " "));
            }
            // The JS catch and the closing tag are appended on every path, including after a
            // server-side error, so the script block is always complete.
            ltlRender.Text += " } \r\n";
            ltlRender.Text += " catch (e) { \r\n";
            ltlRender.Text += " } \r\n";
            ltlRender.Text += "</script>";
        }

        /// <summary>
        /// Create JS to remove node <div>
        /// </summary>
        /// <param name="nodeIDPath">Node id path</param>
        public void AddRemoveNodeScript(string nodeIDPath)
        {
            // Only the inner HTML of the nodeID_ element is cleared; the element itself stays in
            // the tree frame.
            ltlRender.Text += " parent.frames['tree'].document.getElementById('nodeID_" + EscapeScriptString(nodeIDPath) + "').innerHTML = '';";
        }


        /// <summary>
        /// Create JS to reload content
        /// </summary>
        public void AddReloadSelectedNodeScript()
        {
            // Appended last by the delete, copy and move branches, so it runs after the selection
            // commands.
            ltlRender.Text += " parent.frames['tree'].ReloadSelectedNode();\r\n";
        }


        /// <summary>
        /// Create JS to select node
        /// </summary>      
        public void AddSelectNodeScript(string selectIDPath, bool selectDesktop, bool selectMenu)
        {
            // define function
            ltlRender.Text += " function SelectNode(selectID) {\r\n  //try {\r\n  parent.frames['tree'].SelectNode(selectID);\r\n";
            // Also syncs the selection in the header frame; delete, copy and move pass true.
            if (selectDesktop)
            {
                ltlRender.Text += "  parent.frames['header'].SelectNode(selectID);\r\n";
            }
            // Writes the path into the header's idpath field; the expand and find paths pass true.
            if (selectMenu)
            {
                ltlRender.Text += "  parent.frames['header'].document.getElementById('idpath').value = selectID;\r\n";
            }
            // The inner try and catch exist only as JavaScript comments, so an error here
            // propagates to the outer script try opened in Page_Load.
            ltlRender.Text += "  //} catch(e) { } \r\n } \r\n";
            // call function
            ltlRender.Text += " SelectNode('" + EscapeScriptString(selectIDPath) + "'); \r\n";
        }


        /// <summary>
        /// Create JS to apply content to nodeIDPath
        /// </summary>
        public void AddRenderScript(string content, string targetNodeIDPath)
        {
            string scriptContent = null;
            // The child HTML is escaped step by step rather than through EscapeScriptString,
            // because the markup must keep its < and > characters. Single and double quotes are
            // backslash-escaped and CRLF pairs become spaces. "</" becomes "<\/" so the content
            // cannot end the surrounding script element. Each Replace call starts at position 1
            // and replaces all occurrences (count -1) using binary comparison.
            scriptContent = Strings.Replace((content + ""), "'", "\\'", 1, -1, CompareMethod.Binary);
            scriptContent = Strings.Replace(scriptContent, "\"", "\\\"", 1, -1, CompareMethod.Binary);
            scriptContent = Strings.Replace(scriptContent, "\r\n", " ", 1, -1, CompareMethod.Binary);
            scriptContent = Strings.Replace(scriptContent, "</", "<\\/", 1, -1, CompareMethod.Binary);
            ltlRender.Text += " function RenderData() {\r\n  parent.frames['tree'].document.getElementById('sub_" + EscapeScriptString(targetNodeIDPath) + "').innerHTML = '" + scriptContent + "'; \r\n";
            // When there are no children the sub_ element is also hidden; a null content counts as
            // empty because of the appended "".
            if ((scriptContent + "") == "")
            {
                ltlRender.Text += " parent.frames['tree'].document.getElementById('sub_" + EscapeScriptString(targetNodeIDPath) + "').style.display = 'none'; \r\n";
            }
            ltlRender.Text += " } \r\n";
            ltlRender.Text += " RenderData(); \r\n";
        }


        /// <summary>
        /// Create JS to show message
        /// </summary>
        /// <param name="message">JS message</param>
        public void ShowErrorMessage(string message)
        {
            // Besides the alert, the sub_ element named by the NodeID parameter is emptied and
            // hidden, so a refused expand leaves the node collapsed. The query string lookup
            // ignores case, so it matches "nodeid".
            ltlRender.Text += " alert('" + EscapeScriptString(message + "") + "');\r\n";

            // collapse node
            ltlRender.Text += " parent.frames['tree'].document.getElementById('sub_" + EscapeScriptString(Request.QueryString["NodeID"]) + "').innerHTML = ''; \r\n";
            ltlRender.Text += " parent.frames['tree'].document.getElementById('sub_" + EscapeScriptString(Request.QueryString["NodeID"]) + "').style.display = 'none'; \r\n";
        }


        /// <summary>
        /// Gets HTML for child nodes
        /// </summary>
        /// <param name="NodeID">NodeID</param>
        public string GetChildNodes(string NodeID, string Sample, string Value)
        {
            TreeNodes tn = new TreeNodes();
            DataRow dr = null;
            DataRowCollection childNodes = null;

            // The limit defaults to 100, is overridden by the CMSMaxTreeNodes setting and then by
            // a maxnodecount parameter. A non-numeric value throws, and Page_Load shows it as an
            // alert. Because the counter is tested after incrementing, a limit of 0 still renders
            // one node before the listing entry.
            int maxNodeCount = 100;
            if (ConfigurationSettings.AppSettings["CMSMaxTreeNodes"] != null && (ConfigurationSettings.AppSettings["CMSMaxTreeNodes"] + "") != "")
            {
                maxNodeCount = int.Parse(ConfigurationSettings.AppSettings["CMSMaxTreeNodes"]);
            }
            if ((Request.QueryString["maxnodecount"] + "") != "")
            {
                maxNodeCount = Convert.ToInt32(Request.QueryString["maxnodecount"]);
            }            
            int counter = 0;

            tn.ImagePathBase = cImageBasePath;

            // For the root, the filter NodeLevel <> 0 leaves out the root row that the "/%"
            // pattern would otherwise include; other paths select under NodeID + "/%".
            if (NodeID == "/")
            {
                childNodes = tree.SelectNodes("/%", TreePathTypeEnum.Desk, "", " NodeLevel <> 0 ", "", 1).Tables[0].Rows;
            }
            else
            {
                childNodes = tree.SelectNodes(NodeID + "/%", TreePathTypeEnum.Desk, "", "", "", 1).Tables[0].Rows;
            }

            string shortNodeName;
            foreach (DataRow childNode in childNodes)
            {
                dr = childNode;
                // The display name is HTML-decoded and has its backslashes doubled, while the raw
                // NodeName is passed separately to NewNode as well.
                shortNodeName = HttpUtility.HtmlDecode((string)dr["NodeName"]).Replace("\\", "\\\\");

                // Each child gets class-based closed and open icons and a click script that
                // selects its IDPath in the header frame. Its IDPath identifies the node in the
                // rendered HTML.
                tn.NewNode(shortNodeName, Value, cIconsBasePath + Convert.ToString(dr["classname"]) + ".gif", cIconsBasePath + Convert.ToString(dr["classname"]) + "_open.gif", Convert.ToString(dr["NodeName"]), "parent.frames['header'].SelectNode('" + Convert.ToString(dr["IDPath"]) + "')", Convert.ToString(dr["IDPath"]), Sample, true);
                counter++;

                // Example: with a limit of 100 and 250 children, 100 nodes are rendered and then
                // one extra entry. Clicking that entry switches the header to listing mode and
                // selects the expanded node there. The loop then stops.
                if (counter >= maxNodeCount)
                {
                    tn.NewNode(ResMan.GetString("treedata.uselisting"), Value, "../Design/Icons/blank.gif", "../Design/Icons/blank.gif", ResMan.GetString("treedata.uselisting"), "parent.frames['header'].ChooseMode('listing'); parent.frames['header'].SetMode('listing'); parent.frames.header.SelectNode('" + EscapeScriptString(NodeID).Replace("\\", "\\\\") + "');", "...", Sample, false);
                    break;
                }
            }

            return tn.NodesHTML();
        }

        #region "TreeNode functions"

        /// <summary>
        /// Deletes node from tree tree
        /// </summary>
        /// <param name="IDPath">IDPath</param>
        public string DeleteNode(string IDPath, bool destroy)
        {
            // A fresh provider is used here rather than the page's tree field.
            TreeProvider tree = Functions.GetTreeProvider();

            TreeNode node = null;
            string parentPath = null;
            string aliasPath = null;
            string culture = Convert.ToString(Request.QueryString["culture"]);
            VersionManager vm = new VersionManager(tree);
            bool isCulture = false;
            TreeNode cultureNode = null;

            // Set session culture
            if ((culture + "") != "")
            {
                this.Page.Session["CMSPreferredCulture"] = culture;
            }

            // The parent path is taken before anything is deleted, because it is what the caller
            // selects next.
            node = tree.SelectSingleNode(IDPath, TreePathTypeEnum.Desk);
            parentPath = node.GetParentPath(TreePathTypeEnum.Desk);

            if (node != null)
            {
                // Check if node is culture
                if (IDPath.Split('/')[1] + "" != "")
                {
                    cultureNode = tree.SelectSingleNode("/" + IDPath.Split('/')[1], TreePathTypeEnum.Desk);
                    if (cultureNode.ClassName.ToLower() == "cms.culture")
                    {
                        isCulture = true;
                    }
                }

                // Check whether multilingual support is enabled and structure is culture
                if ((Functions.UseMultilingualSupport()) && ((culture + "") != "") && isCulture)
                {
                    // Default culture - delete the node in all cultures to keep multilingual structure same
                    if (Strings.Trim(Strings.LCase(culture + "")) == Strings.Trim(Strings.LCase(ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "")))
                    {
                        DataRow cultureDR = null;
                        string noCultureNodePath = Functions.RemoveCultureFromAliasPath(Convert.ToString(node.GetValue("AliasPath")));
                        foreach (DataRow cultureRow in this.GetCulturesDataSet(tree).Tables[0].Rows)
                        {

                            cultureDR = cultureRow;
                            try
                            {
                                // The path for each culture is "/" plus its CultureCode plus the
                                // culture-less alias path. For example "de-de" with "/news/item"
                                // gives "/de-de/news/item".
                                aliasPath = "/" + Convert.ToString(cultureDR["CultureCode"]) + noCultureNodePath;
                                node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.Wildcard);

                                if (node != null)
                                {
                                    // History is destroyed first because it needs the NodeID of a
                                    // node that still exists.
                                    if (destroy)
                                    {
                                        vm.DestroyNodeHistory(Convert.ToInt32(node.GetValue("NodeID")));                                       
                                    }
                                    node.Delete();
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                    // Delete only current culture node to make multilingual structure independent
                    else
                    {
                        // In a non-default culture only that culture's node is deleted, leaving
                        // the other culture subtrees in place.
                        aliasPath = Functions.GetMultilingualAliasPath(IDPath, culture);
                        node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.Wildcard);

                        if (destroy)
                        {
                            vm.DestroyNodeHistory(Convert.ToInt32(node.GetValue("NodeID")));
                        }

                        node.Delete();
                    }
                }
                else
                {
                    // Outside culture structure, or with multilingual support off, the node found
                    // by idpath is deleted directly.
                    if (destroy)
                    {
                        vm.DestroyNodeHistory(Convert.ToInt32(node.GetValue("NodeID")));   
                    }

                    node.Delete();
                }
            }
            return parentPath;
        }


        /// <summary>
        /// Deletes attachments
        /// </summary>
        /// <param name="IDPath">IDPath</param>
        public void DeleteAttachements(string IDPath)
        {
            TreeProvider tree = Functions.GetTreeProvider();

            TreeNode node = null;
            string parentPath = null;
            string aliasPath = null;

            // The branching below follows DeleteNode, so attachments are removed for exactly the
            // cultures whose nodes that method deletes.
            string culture = Convert.ToString(Request.QueryString["culture"]);

            VersionManager vm = new VersionManager(tree);
            bool isCulture = false;
            TreeNode cultureNode = null;

            // Set session culture
            if ((culture + "") != "")
            {
                this.Page.Session["CMSPreferredCulture"] = culture;
            }

            node = tree.SelectSingleNode(IDPath, TreePathTypeEnum.Desk);
            parentPath = node.GetParentPath(TreePathTypeEnum.Desk);

            if (node != null)
            {
                // Check if node is culture
                if (IDPath.Split('/')[1] + "" != "")
                {
                    cultureNode = tree.SelectSingleNode("/" + IDPath.Split('/')[1], TreePathTypeEnum.Desk);
                    if (cultureNode.ClassName.ToLower() == "cms.culture")
                    {
                        isCulture = true;
                    }
                }

                // Check whether multilingual support is enabled and structure is culture
                if ((Functions.UseMultilingualSupport()) && ((culture + "") != "") && isCulture)
                {
                    // Default culture - delete attachments in all cultures to keep multilingual structure same
                    if (Strings.Trim(Strings.LCase(culture + "")) == Strings.Trim(Strings.LCase(ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "")))
                    {
                        DataRow cultureDR = null;
                        string noCultureNodePath = Functions.RemoveCultureFromAliasPath(Convert.ToString(node.GetValue("AliasPath")));
                        foreach (DataRow cultureRow in this.GetCulturesDataSet(tree).Tables[0].Rows)
                        {

                            cultureDR = cultureRow;
                            try
                            {
                                // The same culture path construction as in DeleteNode; only
                                // cultures that have a node at that path get their attachment
                                // removed.
                                aliasPath = "/" + Convert.ToString(cultureDR["CultureCode"]) + noCultureNodePath;
                                node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.Wildcard);

                                if (node != null) 
                                {
                                    Functions.DeleteAttachment(aliasPath);
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                    // Delete only current culture attachment to make multilingual structure independent
                    else
                    {
                        // Non-default culture: only this culture's attachment is removed.
                        aliasPath = Functions.GetMultilingualAliasPath(IDPath, culture);                       
                        Functions.DeleteAttachment(aliasPath);
                    }
                }
                else
                {
                    // Without culture structure the attachment is found through the node's own
                    // alias path.
                    aliasPath = GetAliasPath(IDPath);
                    Functions.DeleteAttachment(aliasPath);
                }
            }
        }


        /// <summary>
        /// Copies the specified node under new target
        /// </summary>
        /// <param name="sourceIDPath">Source idpath</param>
        /// <param name="targetIDPath">Target idpath</param>
        public void CopyNode(string sourceIDPath, string targetIDPath)
        {
            // Copying a node onto its own path does nothing.
            if (sourceIDPath == targetIDPath)
            {
                return;
            }
            TreeProvider tree = null;

            TreeNode newNode = null;
            TreeNode node = null;

            bool sourceIsCulture = false;
            bool targetIsCulture = false;
            TreeNode cultureNode = null;

            tree = Functions.GetTreeProvider();

            // Copy culture
            if (Functions.UseMultilingualSupport())
            {
                // Check if source is culture
                if (sourceIDPath.Split('/')[1] + "" != "")
                {
                    cultureNode = tree.SelectSingleNode("/" + sourceIDPath.Split('/')[1], TreePathTypeEnum.Desk);
                    if (cultureNode.ClassName.ToLower() == "cms.culture")
                    {
                        sourceIsCulture = true;
                    }
                }
                if (targetIDPath.Split('/')[1] + "" != "")
                {
                    cultureNode = tree.SelectSingleNode("/" + targetIDPath.Split('/')[1], TreePathTypeEnum.Desk);
                    if (cultureNode.ClassName.ToLower() == "cms.culture")
                    {
                        targetIsCulture = true;
                    }
                }
                string sourcePath = null;
                if (sourceIsCulture)
                {
                    sourcePath = Functions.RemoveCultureFromAliasPath(GetAliasPath(sourceIDPath));
                }
                else
                {
                    sourcePath = GetAliasPath(sourceIDPath);
                }
                string targetPath = null;
                if (targetIsCulture)
                {
                    targetPath = Functions.RemoveCultureFromAliasPath(GetAliasPath(targetIDPath));
                }
                else
                {
                    targetPath = GetAliasPath(targetIDPath);
                }
                // Copy all cultures
                if (sourceIsCulture && targetIsCulture)
                {
                    DataRow cultureDR = null;
                    foreach (DataRow cultureRow in this.GetCulturesDataSet(tree).Tables[0].Rows)
                    {
                        cultureDR = cultureRow;
                        try
                        {
                            string actualSourcePath = "/" + Convert.ToString(cultureDR["CultureCode"]) + sourcePath;
                            string actualTargetPath = "/" + Convert.ToString(cultureDR["CultureCode"]) + targetPath;
                            node = null;
                            if (tree.SelectSingleNode(actualSourcePath, TreePathTypeEnum.Wildcard) != null)
                            {
                                Functions.CreateNodePath(actualTargetPath);
                                node = tree.CopyNode(actualSourcePath, actualTargetPath, TreePathTypeEnum.Wildcard);
                                
                                if (node != null)
                                {
                                    newNode = node;
                                    actualTargetPath = Convert.ToString(newNode.GetValue("AliasPath"));

                                    if (newNode.ClassName.ToLower() == "cms.file")
                                    {
                                        Functions.CopyAttachment(actualSourcePath, actualTargetPath);                                      
                                    }                                   
                                }                             
                            }
                        }
                        catch
                        {
                        }
                    }
                    // Using the last copied node, non-file documents get a friendly URL and
                    // folders get their disk directory copied. The directory is copied from the
                    // culture-less source path to the culture-less new alias path.
                    if (newNode != null)
                    {
                        string sourceDirectoryPath = HttpContext.Current.Server.MapPath(Functions.AddWebApplicationPath(sourcePath));
                        string targetDirectoryPath = HttpContext.Current.Server.MapPath(Functions.AddWebApplicationPath(Functions.RemoveCultureFromAliasPath(Convert.ToString(newNode.GetValue("AliasPath")))));
                        // Add file url 
                        if (newNode.ClassName.ToLower() != "cms.file")
                        {
                            Functions.CopyFriendlyURL(GetAliasPath(sourceIDPath), Convert.ToString(newNode.GetValue("AliasPath")));
                        }

                        if (newNode.ClassName.ToLower() == "cms.folder")
                        {
                            try
                            {
                                // The target directory is ensured under the web application root
                                // before copying; disk errors are ignored so the copied nodes
                                // remain.
                                Functions.EnsureDiskPath(targetDirectoryPath, HttpContext.Current.Server.MapPath(Functions.GetWebApplicationVirtualPath()));
                                Kentico.DirectoryUtilities.DirectoryHelper.CopyDirectory(sourceDirectoryPath, targetDirectoryPath);
                            }
                            catch (Exception)
                            {

                            }
                        }
                    }
                }
                // Copy default culture and breaks multilingual link
                if (!sourceIsCulture && targetIsCulture)
                {
                    node = tree.CopyNode(sourcePath, "/" + ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + targetPath, TreePathTypeEnum.Wildcard);
                }
                // Create culture but doesnt copy other cultures - breaks multilingual link => pokus o vytvoreni jazykove verze - DEFAULT
                if (sourceIsCulture && !targetIsCulture)
                {
                    node = tree.CopyNode("/" + ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + sourcePath, targetPath, TreePathTypeEnum.Wildcard);
                }
                // Copy node outside culture structure
                if (!sourceIsCulture && !targetIsCulture)
                {
                    node = tree.CopyNode(sourcePath, targetPath, TreePathTypeEnum.Wildcard);
                }

            }
            else
            {
                // Without multilingual support the node is copied by id path, and its old and new
                // alias paths then drive the disk, URL and attachment copies.
                newNode = tree.CopyNode(sourceIDPath, targetIDPath, TreePathTypeEnum.Desk);

                string oldPath = GetAliasPath(sourceIDPath);
                string newPath = Convert.ToString(newNode.GetValue("AliasPath"));

                string sourcePath = HttpContext.Current.Server.MapPath(Functions.AddWebApplicationPath(oldPath));
                string targetPath = HttpContext.Current.Server.MapPath(Functions.AddWebApplicationPath(newPath));

                // Folder nodes have their matching disk directory copied too, after the target
                // directory is ensured; disk errors are ignored.
                if (newNode.ClassName.ToLower() == "cms.folder")
                {
                    try
                    {
                        Functions.EnsureDiskPath(targetPath, HttpContext.Current.Server.MapPath(Functions.GetWebApplicationVirtualPath()));
                        Kentico.DirectoryUtilities.DirectoryHelper.CopyDirectory(sourcePath, targetPath);

                    }
                    catch (Exception)
                    {

                    }
                }

                // Non-file documents get their friendly URL copied, while file documents get their
                // attachment copied instead.
                if (newNode.ClassName.ToLower() != "cms.file")
                {
                    Functions.CopyFriendlyURL(oldPath, newPath);
                }

                // Add file url
                if (newNode.ClassName.ToLower() == "cms.file")
                {
                    Functions.CopyAttachment(oldPath, newPath);
                }
            }

        }


        /// <summary>
        /// Sets the specified node under new target
        /// </summary>
        /// <param name="sourceIDPath">Source idpath</param>
        /// <param name="targetIDPath">Target idpath</param>
        public void MoveNode(string sourceIDPath, string targetIDPath)
        {
            TreeProvider tree = null;
            string aliasPath = null;
            TreeNode treeNode = null;
            TreeNode newNode = null;
            TreeNode node = null;

            tree = Functions.GetTreeProvider();

            // The source must exist; otherwise nothing is moved and no error is reported.
            treeNode = tree.SelectSingleNode(sourceIDPath, TreePathTypeEnum.Desk);
            if (treeNode == null)
            {
                return;
            }
            // The alias path is captured before the move, because afterwards it is needed as the
            // old path for attachments and the friendly URL.
            aliasPath = Convert.ToString(treeNode.GetValue("AliasPath"));

            int nodeID = Convert.ToInt32(treeNode.GetValue("NodeID"));

            // Move culture
            if (Functions.UseMultilingualSupport())
            {
                bool sourceIsCulture = false;
                bool targetIsCulture = false;
                TreeNode cultureNode = null;

                // Check if source is culture
                if (sourceIDPath.Split('/')[1] + "" != "")
                {
                    cultureNode = tree.SelectSingleNode("/" + sourceIDPath.Split('/')[1], TreePathTypeEnum.Desk);
                    if (cultureNode.ClassName.ToLower() == "cms.culture")
                    {
                        sourceIsCulture = true;
                    }
                }
                if (targetIDPath.Split('/')[1] + "" != "")
                {
                    cultureNode = tree.SelectSingleNode("/" + targetIDPath.Split('/')[1], TreePathTypeEnum.Desk);
                    if (cultureNode.ClassName.ToLower() == "cms.culture")
                    {
                        targetIsCulture = true;
                    }
                }
                // Get alias path without culture
                string sourcePath = null;
                if (sourceIsCulture)
                {
                    sourcePath = Functions.RemoveCultureFromAliasPath(GetAliasPath(sourceIDPath));
                }
                else
                {
                    sourcePath = GetAliasPath(sourceIDPath);
                }

                // Get alias path without culture
                string targetPath = null;
                if (targetIsCulture)
                {
                    targetPath = Functions.RemoveCultureFromAliasPath(GetAliasPath(targetIDPath));
                }
                else
                {
                    targetPath = GetAliasPath(targetIDPath);
                }
                // Move all cultures
                if (sourceIsCulture && targetIsCulture)
                {
                    DataRow cultureDR = null;
                    foreach (DataRow cultureRow in this.GetCulturesDataSet(tree).Tables[0].Rows)
                    {
                        cultureDR = cultureRow;
                        try
                        {
                            string actualSourcePath = "/" + Convert.ToString(cultureDR["CultureCode"]) + sourcePath;
                            string actualTargetPath = "/" + Convert.ToString(cultureDR["CultureCode"]) + targetPath;
                            node = null;
                            if (tree.SelectSingleNode(actualSourcePath, TreePathTypeEnum.Wildcard) != null)
                            {
                                Functions.CreateNodePath(actualTargetPath);
                                node = tree.MoveNode(actualSourcePath, actualTargetPath, TreePathTypeEnum.Wildcard);

                                if (node != null)
                                {
                                    newNode = node;
                                    actualTargetPath = Convert.ToString(newNode.GetValue("AliasPath"));

                                    if (newNode.ClassName.ToLower() == "cms.file")
                                    {
                                        Functions.MoveAttachment(actualSourcePath, actualTargetPath);                                      
                                    }                                   
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                // Move default culture and breaks multilingual link
                if (!sourceIsCulture && targetIsCulture)
                {
                    newNode = tree.MoveNode(sourcePath, "/" + ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + targetPath, TreePathTypeEnum.Wildcard);
                }
                // Create culture but doesnt move other cultures - breaks multilingual link => pokus o vytvoreni jazykove verze - DEFAULT
                if (sourceIsCulture && !targetIsCulture)
                {
                    newNode = tree.MoveNode("/" + ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + sourcePath, targetPath, TreePathTypeEnum.Wildcard);
                }
                // Move node outside culture structure
                if (!sourceIsCulture && !targetIsCulture)
                {
                    newNode = tree.MoveNode(sourcePath, targetPath, TreePathTypeEnum.Wildcard);
                }

            }
            else
            {
                // Without multilingual support the node moves by id path, and its attachment
                // follows when it is a file; attachment errors are ignored.
                newNode = tree.MoveNode(sourceIDPath, targetIDPath, TreePathTypeEnum.Desk);

                // Assign attachment to new path
                try
                {
                    if (newNode.ClassName.ToLower() == "cms.file")
                    {
                        Functions.MoveAttachment(aliasPath, Convert.ToString(newNode.GetValue("AliasPath")));
                    }
                }
                catch
                {
                }
            }

            // Update file url (span cultures)
            if (newNode.ClassName.ToLower() != "cms.file")
            {
                Functions.EnsureFriendlyURL(Convert.ToString(newNode.GetValue("AliasPath")), aliasPath);
            }
        }

        #endregion

        #region "Other functions"

        /// <summary>
        /// Encodes text for use inside a single or double quoted JavaScript string literal
        /// </summary>
        private static string EscapeScriptString(string value)
        {
            // Null becomes an empty string, so callers can pass query string values directly.
            if (value == null)
            {
                return "";
            }
            System.Text.StringBuilder sb = new System.Text.StringBuilder(value.Length);
            foreach (char c in value)
            {
                // Backslashes are doubled so they stay literal inside the JavaScript string.
                if (c == '\\')
                {
                    sb.Append("\\\\");
                }
                else if (c == '\'' || c == '"' || c == '<' || c == '>' || c == '&' || c < ' ' || c == '\u2028' || c == '\u2029')
                {
                    sb.Append("\\u").Append(((int)c).ToString("x4"));
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }


        /// <summary>
        /// Gets AliasPath by IDPath
        /// </summary>
        private string GetAliasPath(string idpath)
        {
            TreeProvider tree = Functions.GetTreeProvider();
            TreeNode node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Desk);

            // An unknown id path yields an empty alias path rather than null.
            if (node == null)
            {
                return "";
            }
            return Convert.ToString(node.GetValue("AliasPath"));
        }


        /// <summary>
        /// Gets DataSet of all site cultures
        /// </summary>
        private DataSet GetCulturesDataSet(TreeProvider tree)
        {
            // The where text " 1=1 " applies no filter, so every row the named query returns is
            // used as a culture; callers read its CultureCode column.
            return tree.Connection.ExecuteQuery("cms.culture.selectbypath", null, " 1=1 ", " 1 ");
        }

        /// <summary>
        /// Check if allowed child type for parent is the same type as child type is
        /// </summary>
        private bool CheckAllowedChildType(int parentClassID, int childClassID)
        {
            GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());
            DataSet ds = null;
                   
            // The class IDs are ints, so only digits enter the where text. For example parent 5
            // and child 12 give " parentClassID = '5' AND childClassID = '12' ".
            ds = conn.ExecuteQuery("cms.allowedchildclasses.selectallowed", null, " parentClassID = '" + parentClassID + "' AND childClassID = '" + childClassID + "' ");
            // Any matching row permits the child class under the parent class; no rows means the
            // copy or move is refused.
            if (ds.Tables[0].Rows.Count > 0)
            {
                return true;
            }
            return false;
        }

        #endregion
    }
}
