/*
 * Renders the content tree page. On load it writes the root-node markup for the user's starting
 * path into a literal, then emits startup script that sets up the client tree, selects the root,
 * and either finds a requested node by ID path or expands the root. With multilingual support on,
 * a requested path outside the starting path is first mapped to the starting section's culture
 * version.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.CMSControls;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
	public class ContentTree : Page
	{
		protected Kentico.CMS.CMSControls.Tree Tree1;
		protected Literal ltlRootNode;
		protected Literal ltlInitialScript;

		#region "Inherited page methods"

		protected override void OnInit(EventArgs e)
		{
			// Attaches Page_Load to Load. OnInit runs before Load, so the handler is in place in
			// time.
			InitializeComponent();
			base.OnInit(e);
		}

		#endregion


		#region "Web Form Designer generated code"

		private object designerPlaceholderDeclaration;

		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			Load += new System.EventHandler(Page_Load);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		#endregion


		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{
			Tree1.TextWhenLoading = ResMan.GetString("Tree.Loading");

			// Selection of starting path
			string startingPath = Functions.GetUsersStartingPath();

			// Concatenating with empty strings turns a missing query value into "", so the later
			// StartsWith calls never see null.
			string expandIdPath = "" + Request.QueryString["ExpandIDPath"] + "";

			TreeProvider tree = Functions.GetTreeProvider();

			// get the root node itself
			TreeNode rootNode = tree.SelectSingleNode(startingPath, TreePathTypeEnum.Single);

			// encoded forms of the starting path for HTML attributes and script strings
			string htmlPath = HttpUtility.HtmlAttributeEncode(startingPath);
			// jsPath goes straight into script string literals.
			string jsPath = HttpUtility.JavaScriptStringEncode(startingPath);
			// The JS-encoded path is HTML-encoded again because it sits inside onclick attributes,
			// which the browser HTML-decodes before parsing the script.
			string attrJsPath = HttpUtility.HtmlAttributeEncode(jsPath);

			// create root node of the tree
			ltlRootNode.Text = " <span id=\"nodeID_" + htmlPath + "\"><span style=\"WHITE-SPACE : nowrap\"><img src=\"../Design/Tree/i.gif\" style=\"DISPLAY:none\" align=\"top\"><img align=\"top\" style=\"DISPLAY:none\" value=\"" + htmlPath + "\" sample=\"\" id=\"togImg_" + htmlPath + "\" src=\"../Design/Tree/Lminus.gif\"></img></span></span>";
			// create root icon node
			ltlRootNode.Text += @" <span style=""CURSOR:hand"" onclick=""SelectNode('" + attrJsPath + @"');parent.frames['header'].SelectNode('" + attrJsPath + @"');"">";
			ltlRootNode.Text += @" <img src=""../Design/icons/root.gif"" id=""nodeImg_" + htmlPath + @""" imgC=""../Design/icons/root.gif"" imgE=""../Design/icons/root.gif"" ";
			ltlRootNode.Text += @" width=""16"" height=""22"" align=""middle""></span><span id=""" + htmlPath + @""" parentID=""" + htmlPath + @"""></span> ";
			ltlRootNode.Text += @" &nbsp; <span id=""nodeTxt_" + htmlPath + @""" class=""TreeNodeText"" style=""CURSOR:hand"" onclick=""SelectNode('" + attrJsPath + @"');parent.frames['header'].SelectNode('" + attrJsPath + @"');"" ";
			ltlRootNode.Text += @" value=""" + htmlPath + @""" sample="""">";
			if (rootNode != null)
			{
				// Prefixing "" maps a null name to "", so both null and empty names fall back to
				// the Root.Text resource.
				if ("" + rootNode.GetValue("NodeName") == "")
				{
					ltlRootNode.Text += ResMan.GetString("Root.Text");
				}
				else
				{
					ltlRootNode.Text += HttpUtility.HtmlEncode(Convert.ToString(rootNode.GetValue("NodeName")));
				}
			}
			else
			{
				ltlRootNode.Text += ResMan.GetString("Root.Text");
			}
			ltlRootNode.Text += @"</span>";

			// The tree control receives the same starting path the root markup was built for.
			Tree1.StartingPath = startingPath;

			// JavaScript to be run when page is loaded
			ltlInitialScript.Text = "<script language=\"JavaScript\">\r\n";

			ltlInitialScript.Text += " TreeID = 1; \r\n";
			ltlInitialScript.Text += " LoadingText = document.getElementById(\"TreeLoadingText\").value; \r\n";
			ltlInitialScript.Text += " PageName = \"TreeData.aspx\"; \r\n";
			// The query value is JS-encoded and single-quoted, so the script always receives it as
			// a string.
			ltlInitialScript.Text += " MaxNodeCount = '" + HttpUtility.JavaScriptStringEncode(Request.QueryString["maxnodecount"]) + "'; \r\n";

			ltlInitialScript.Text += " SelectNode(\"" + jsPath + "\"); \r\n";

			// Finding runs only for a non-empty path that starts with startingPath, or for any
			// non-empty path under multilingual support. For example, start "/A" with expand
			// "/A/B" goes to FindNode, while an empty expand path expands the root.
			if ("" + expandIdPath != "" && (expandIdPath.StartsWith(startingPath) | Functions.UseMultilingualSupport()))
			{
				// Remapping applies only when the start is a real subtree, not "" or "/", and the
				// requested path lies outside it.
				if (Functions.UseMultilingualSupport() && ("" + startingPath != "" && startingPath != "/" && !expandIdPath.StartsWith(startingPath)))
				{
					TreeNode node = tree.SelectSingleNode(expandIdPath, TreePathTypeEnum.Single);

					string expandAliasPath = null;
					string startingAliasPath = null;

					TreeNode startingNode = null;


					if ((node != null) && (rootNode != null))
					{
						// Get alias paths of starting node and node to found
						expandAliasPath = Convert.ToString(node.GetValue("AliasPath"));
						startingAliasPath = Convert.ToString(rootNode.GetValue("AliasPath"));

						// Get starting node in the found node culture version
						startingNode = tree.SelectSingleNode("/" + startingAliasPath.Split('/')[1] + Functions.RemoveCultureFromAliasPath(expandAliasPath), TreePathTypeEnum.Culture);
						if (startingNode != null)
						{
							// If starting node exists get the expand id path
							expandIdPath = Convert.ToString(startingNode.GetValue("IDPath"));
						}
					}
				}

				ltlInitialScript.Text += " FindNode(\"" + HttpUtility.JavaScriptStringEncode(expandIdPath) + "\", \"" + jsPath + "\");";
			}
			else
			{
				// Expands the root, passing its path as both arguments.
				ltlInitialScript.Text += " ExpandNode(\"" + jsPath + "\", \"" + jsPath + "\"); \r\n";
			}
			ltlInitialScript.Text += "</script>";
		}

		#endregion
	}
}
