/*
 * Renders the tree frame of the desk. On load it writes the root entry's markup into one literal
 * and an inline script into another. The script selects the user's starting node and then either
 * locates a requested node or expands the root. The starting path comes from Functions and is
 * looked up through a TreeProvider to get the root's display name. The same path is given to the
 * tree control and used as element ID suffixes and script arguments. With multilingual support, an
 * ExpandIDPath from another culture is first remapped through alias paths.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Data;
    using System.Runtime.CompilerServices;
    using System.Text;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Web.UI.HtmlControls;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;

    using Kentico.CMS.TreeEngine;

    public class Tree : Page {
        private Kentico.CMS.CMSControls.Tree _Tree1;
        private Literal _ltlInitialScript;
        private Literal _ltlRootNode;
        private object designerPlaceholderDeclaration;

        public Tree() {
            // Both handlers are attached in the constructor, so each request runs Page_Init and
            // then Page_Load in page lifecycle order.
            Init += new EventHandler(Page_Init);
            Load += new EventHandler(Page_Load);
        }

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent() {
        }

        /// <summary>
        /// The control properties only store and return their backing fields; each setter is
        /// synchronized on the page instance.
        /// </summary>
        protected virtual Kentico.CMS.CMSControls.Tree Tree1 {
            get {
                return _Tree1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if ((_Tree1 != null)) {
                }

                _Tree1 = value;
                if ((_Tree1 != null)) {
                }
            }
        }

        private void Page_Init(object sender, EventArgs e) {
            this.InitializeComponent();
        }

        protected virtual Literal ltlRootNode {
            get {
                return _ltlRootNode;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if ((_ltlRootNode != null)) {
                }

                _ltlRootNode = value;
                if ((_ltlRootNode != null)) {
                }
            }
        }

        protected virtual Literal ltlInitialScript {
            get {
                return _ltlInitialScript;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if ((_ltlInitialScript != null)) {
                }

                _ltlInitialScript = value;
                if ((_ltlInitialScript != null)) {
                }
            }
        }

        private void Page_Load(object sender, EventArgs e) {
            string expandIDPath;
            string startingPath;

            // Localize strings
            Tree1.TextWhenLoading = ResMan.GetString("Tree.Loading");

            startingPath = Functions.GetUsersStartingPath();

            // Appending "" turns a missing query value (null) into an empty string, so the later
            // comparisons with "" and the StartsWith calls never receive null.
            expandIDPath = Request.QueryString["ExpandIDPath"] + "";

            Kentico.CMS.TreeEngine.TreeNode node;
            TreeProvider tree = Functions.GetTreeProvider();
            // The node may be null when nothing exists at the starting path; the name logic below
            // then falls back to the localized root text.
            node = tree.SelectSingleNode(startingPath, TreePathTypeEnum.SingleNode);

            // Set the title
            // ROOT
            ltlRootNode.Text = " <span id=\"nodeID_" + startingPath + "\"><span style=\"WHITE-SPACE : nowrap\"><img src=\"../Design/Tree/i.gif\" style=\"DISPLAY:none\" align=\"top\"><img align=\"top\" style=\"DISPLAY:none\" value=\"" + startingPath + "\" sample=\"\" id=\"togImg_" + startingPath + "\" src=\"../Design/Tree/Lminus.gif\"></img></span></span>";

            // The root markup uses startingPath as the suffix of the nodeID_, togImg_, nodeImg_
            // and nodeTxt_ IDs. Clicking the icon or the text calls SelectNode both in this frame
            // and in the frame named header.
            ltlRootNode.Text = ltlRootNode.Text + " <span style=\"CURSOR:hand\" onclick=\"SelectNode('" + startingPath + "');parent.frames['header'].SelectNode('" + startingPath + "');\">";
            ltlRootNode.Text = ltlRootNode.Text + " <img src=\"../Design/icons/root.gif\" id=\"nodeImg_" + startingPath + "\" imgC=\"../Design/icons/root.gif\" imgE=\"../Design/icons/root.gif\" ";
            ltlRootNode.Text = ltlRootNode.Text + " width=\"16\" height=\"22\" align=\"middle\"></span><span id=\"" + startingPath + "\" parentID=\"" + startingPath + "\"></span> ";
            ltlRootNode.Text = ltlRootNode.Text + " &nbsp; <span id=\"nodeTxt_" + startingPath + "\" class=\"TreeNodeText\" style=\"CURSOR:hand\" onclick=\"SelectNode('" + startingPath + "');parent.frames['header'].SelectNode('" + startingPath + "');\" ";
            ltlRootNode.Text = ltlRootNode.Text + " value=\"" + startingPath + "\" sample=\"\">";

            if (node != null) {
                // An empty NodeName is treated like a missing node and shows Root.Text; a real
                // name is HTML-encoded before it is inserted.
                if (StringType.StrCmp(StringType.FromObject(node.GetValue("NodeName")), "", false) == 0) {
                    ltlRootNode.Text = ltlRootNode.Text + ResMan.GetString("Root.Text");
                } else {
                    ltlRootNode.Text = ltlRootNode.Text + Server.HtmlEncode(StringType.FromObject(node.GetValue("NodeName")));
                }
            } else {
                ltlRootNode.Text = ltlRootNode.Text + ResMan.GetString("Root.Text");
            }
            ltlRootNode.Text = ltlRootNode.Text + "</span>";

            // The tree control receives the same starting path, so its nodes hang under the root
            // entry built above.
            Tree1.StartingPath = startingPath;

            // Initial scripts, it is necessary in separate literal because of correct function of the others scripts
            ltlInitialScript.Text = "<script language=\"JavaScript\">\r\n";
            ltlInitialScript.Text = ltlInitialScript.Text + " TreeID = 1; \r\n";
            // The loading text is read from the element with ID TreeLoadingText, so that element
            // must exist when this inline script runs.
            ltlInitialScript.Text = ltlInitialScript.Text + " LoadingText = document.getElementById(\"TreeLoadingText\").value; \r\n";
            ltlInitialScript.Text = ltlInitialScript.Text + " PageName = \"TreeData.aspx\"; \r\n";

            // Selects node or expands node
            ltlInitialScript.Text = ltlInitialScript.Text + " SelectNode(\"" + startingPath + "\"); \r\n";

            // Selecting or expanding node with ID expandIDPath
            // When (expandIDPath != startingPath) and (expandIDPath.StartsWith(startingPath) or RootPath = startingPath and site contains more cultures)
            if ((StringType.StrCmp(expandIDPath, "", false) != 0) && (expandIDPath.StartsWith(startingPath) | Functions.UseMultilingualSupport())) {
                // This block runs only when ExpandIDPath is non-empty and either starts with the
                // starting path or multilingual support is on. For example, startingPath "/A" with
                // ExpandIDPath "/A/12" qualifies.
                Kentico.CMS.TreeEngine.TreeNode selectNode;
                string selectNodeAliasPath;
                string rootAliasPath;
                string[] nodeAliases;

                // Find node by alias, if nodes are from different cultures, because of cross-culture possibility 
                if (Functions.UseMultilingualSupport() & (StringType.StrCmp(startingPath, "", false) != 0) & (StringType.StrCmp(startingPath, "/", false) != 0) & !expandIDPath.StartsWith(startingPath)) {
                    // Remapping happens only when the starting path is neither empty nor "/" and
                    // ExpandIDPath does not lie under it; the ExpandIDPath value itself is used as
                    // the lookup path.
                    selectNode = tree.SelectSingleNode(expandIDPath, TreePathTypeEnum.SingleNode);

                    // When a user changes culture, expanding the same node as was expanded in the previous listing is prepared. In relation to node-type happens an next transformation.
                    if ((selectNode != null) & (node != null)) {
                        selectNodeAliasPath = StringType.FromObject(selectNode.GetValue("AliasPath"));
                        rootAliasPath = StringType.FromObject(node.GetValue("AliasPath"));

                        // For example, rootAliasPath "/A/B" splits into "", "A", "B", so
                        // nodeAliases[1] is "A". The new path is "/A" followed by the selected
                        // alias path with its culture removed.
                        nodeAliases = rootAliasPath.Split('/');

                        selectNode = tree.SelectSingleNode("/" + nodeAliases[1] + Functions.RemoveCultureFromAliasPath(selectNodeAliasPath), TreePathTypeEnum.All);
                        // If the remapped lookup finds nothing, expandIDPath keeps its original
                        // value.
                        if (selectNode != null) {
                            expandIDPath = StringType.FromObject(selectNode.GetValue("IDPath"));
                        }
                    }
                }

                // The ID path is escaped for a double-quoted JavaScript string. Backslashes are
                // escaped first so that the later escapes are not doubled, then quotes, and '<'
                // becomes \x3C so the value cannot close the script element. For example, a"b
                // becomes a\"b.
                ltlInitialScript.Text = ltlInitialScript.Text + " FindNode(\"" + (expandIDPath + "").Replace("\\", "\\\\").Replace("\"", "\\\"").Replace("<", "\\x3C") + "\", \"" + startingPath + "\");";
            } else {
                // Without a usable ExpandIDPath, the root is expanded, with the starting path
                // passed as both arguments.
                ltlInitialScript.Text = ltlInitialScript.Text + " ExpandNode(\"" + startingPath + "\", \"" + startingPath + "\"); \r\n";
            }

            // Finish all scripts
            ltlInitialScript.Text = ltlInitialScript.Text + "</script>";
        }
    }
}
