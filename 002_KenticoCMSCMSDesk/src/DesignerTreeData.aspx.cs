/*
 * Answers the designer tree's requests to expand a node by emitting a script block into a literal.
 * For the "expandnode" action, Page_Load checks read permission and builds the child nodes of the
 * given id path with GetChildNodes. It then writes a script that puts that HTML into the "sub_"
 * element of the tree frame in the parent frameset, and can also select a node there and in the
 * header frame. Child nodes come from database queries or are fixed entries. Each node carries a
 * click script whose id path the redirect page later parses.
 */
using System;
using System.Data;
using Microsoft.VisualBasic;
using Kentico.CMS.DataEngine;
using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class DesignerTreeData: System.Web.UI.Page
	{
		private const string cImageBasePath = "../Design/Tree";
		private const string cIconsBasePath = "../Design/Icons/";
		private TreeProvider tree;
		protected System.Web.UI.WebControls.Literal ltlRender;
		private object designerPlaceholderDeclaration;
		private void InitializeComponent()
		{
			Load += new System.EventHandler(Page_Load);
		}
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		private void Page_Load(object sender, System.EventArgs e)
		{
			string strAction = null;
			// The action is trimmed and lowercased, so "ExpandNode " also matches the case below.
			strAction = Strings.LCase(Strings.Trim(String.Concat("", (Request.QueryString["action"]), "")));
			// Vytvor instanci TreeProvider commponenty
			tree = Functions.GetTreeProvider();
			// Inicialize skripty
			ltlRender.Text = "<script language=\"javascript\">\r\n";
			switch (strAction) {
				// Any other action leaves an empty script element.
				case "expandnode":
					// Expand Node
					if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read")) {
						// Without read permission, the response holds only an alert with the
						// localized message.
						ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToRead"));
					} else {
						// The node id serves twice: as the parent whose children are built, and as
						// the suffix of the target "sub_" element id. Missing values become empty
						// strings.
						AddRenderScript(GetChildNodes(String.Concat("", (Request.QueryString["nodeid"])), String.Concat("", (Request.QueryString["sample"])), String.Concat("", (Request.QueryString["value"]))), String.Concat("", (Request.QueryString["nodeid"])));
						// Selection is written only when selectID is present. It sets the header's
						// idpath field and the tree's selection, but not the header's own
						// selection.
						if (String.Concat("", (Request.QueryString["selectID"]), "") != "") {
							AddSelectNodeScript(String.Concat("", (Request.QueryString["selectID"])), false, true);
						}
					}
					break;
			}
			ltlRender.Text += "</script>";
		}
		// --- NODE ACTIONS ---
		// * Remove node
		public void AddRemoveNodeScript(string nodeIDPath)
		{
			ltlRender.Text += " parent.frames['tree'].document.getElementById('nodeID_" + EncodeScriptString(nodeIDPath) + "').innerHTML = '';";
		}
		// *  Reload selected node
		public void AddReloadSelectedNodeScript()
		{
			ltlRender.Text += " parent.frames['tree'].ReloadSelectedNode();\r\n";
		}
		// *  Select node
		public void AddSelectNodeScript(string selectIDPath, bool selectDesktop, bool selectMenu)
		{
			// The call is written before the function body. JavaScript hoists function
			// declarations, so the call works inside the same script element.
			ltlRender.Text += " SelectNode('" + EncodeScriptString(selectIDPath) + "'); \r\n function SelectNode(selectID) {\r\n  //try {\r\n  parent.frames['tree'].SelectNode(selectID);\r\n";
			if (selectDesktop) {
				ltlRender.Text += "  parent.frames['header'].SelectNode(selectID);\r\n";
			}
			if (selectMenu) {
				ltlRender.Text += "  parent.frames['header'].document.getElementById('idpath').value = selectID;\r\n";
			}
			ltlRender.Text += "  //} catch(e) { } \r\n } \r\n";
		}
		// *  Redners specified content
		public void AddRenderScript(string content, string targetNodeIDPath)
		{
			string strText = null;
			strText = Strings.Replace(String.Concat(content, ""), "\r\n", " ", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
			ltlRender.Text += " RenderData(); \r\n function RenderData() {\r\n  // try {\r\n  parent.frames['tree'].document.getElementById('sub_" + EncodeScriptString(targetNodeIDPath) + "').innerHTML = '" + EncodeScriptString(strText) + "'; \r\n";
			// With no child markup the container is also hidden, so an expanded node without
			// children shows no empty block.
			if (String.Concat(strText, "") == "") {
				ltlRender.Text += " parent.frames['tree'].document.getElementById('sub_" + EncodeScriptString(targetNodeIDPath) + "').style.display = 'none'; \r\n";
			}
			ltlRender.Text += "  // } catch(e) { } \r\n } \r\n";
		}
		// *  Encodes text for use inside a quoted script string
		private static string EncodeScriptString(string value)
		{
			System.Text.StringBuilder sb = new System.Text.StringBuilder();
			// Concatenating with "" makes a null value encode as an empty string.
			foreach (char c in String.Concat(value, "")) {
				if (c == '\\' || c == '\'' || c == '"' || c == '<' || c == '>' || c == '&' || c < ' ' || c == '\u2028' || c == '\u2029') {
					sb.Append("\\u" + ((int)c).ToString("x4"));
				} else {
					sb.Append(c);
				}
			}
			return sb.ToString();
		}
		// --- RENDERING ---
		// *  Expand NODE
		public string GetChildNodes(string NodeID, string Sample, string Value)
		{
			// TreeNodes collects nodes through NewNode and renders them all with NodesHTML at the
			// end.
			TreeNodes treeObj = new TreeNodes();
			DataRow dr = null;
			GeneralConnection con = new GeneralConnection();
			con.ConnectionString = Functions.GetConnectionString();
			treeObj.ImagePathBase = cImageBasePath;
			// The blocks below are separate ifs, so a path gets children from every block whose
			// test it passes.
			if (NodeID == "/") {
				// Eploy roots
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.Applications"), "/", "../Design/Icons/applications.gif", "../Design/Icons/applications.gif", ResMan.GetString("DesignerTreeData.Applications"), "parent.frames['header'].SelectNode('/apps')", "/apps", "", true);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.PageTemplates"), "/", "../Design/Icons/pagetemplates.gif", "../Design/Icons/pagetemplates.gif", ResMan.GetString("DesignerTreeData.PageTemplates"), "parent.frames['header'].SelectNode('/pagetemplates')", "/pagetemplates", "", false);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.UserControls"), "/", "../Design/Icons/usercontrols.gif", "../Design/Icons/usercontrols.gif", ResMan.GetString("DesignerTreeData.UserControls"), "parent.frames['header'].SelectNode('/usercontrols')", "/usercontrols", "", false);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.Workflow"), "/", "../Design/Icons/workflows.gif", "../Design/Icons/workflows.gif", ResMan.GetString("DesignerTreeData.Workflow"), "parent.frames['header'].SelectNode('/workflow')", "/workflow", "", false);
				// The relationship names root is hidden only when the config value is "false"
				// after trimming and lowercasing. Any other value shows it.
				if (Functions.GetConfigValue("CMSEnableRelationships").ToLower().Trim() != "false") {
					treeObj.NewNode(ResMan.GetString("DesignerTreeData.Relationshipnames"), "/", "../Design/Icons/relationships.gif", "../Design/Icons/relationships.gif", ResMan.GetString("DesignerTreeData.Relationshipnames"), "parent.frames['header'].SelectNode('/relationshipnames')", "/relationshipnames", "", false);
				}
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.Resources"), "/", "../Design/Icons/resources.gif", "../Design/Icons/resources.gif", ResMan.GetString("DesignerTreeData.Resources"), "parent.frames['header'].SelectNode('/resources')", "/resources", "", true);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.CSSStyles"), "/", "../Design/Icons/cssstyles.gif", "../Design/Icons/cssstyles.gif", ResMan.GetString("DesignerTreeData.CSSStyles"), "parent.frames['header'].SelectNode('/cssstyles')", "/cssstyles", "", false);
			}
			if (NodeID == "/apps") {
				// Applications
				foreach (DataRow tempDataRow1 in con.ExecuteQuery("CMS.Application.SelectList", null, "", "ApplicationDisplayName").Tables[0].Rows) {
					dr = tempDataRow1;
					treeObj.NewNode(ResMan.GetString("DesignerTreeData.Application") + " " + Convert.ToString(dr["ApplicationDisplayName"]), NodeID, "../Design/Icons/application.gif", "../Design/Icons/application.gif", ResMan.GetString("DesignerTreeData.Application") + " " + Convert.ToString(dr["ApplicationDisplayName"]), "parent.frames['header'].SelectNode('/apps/app_" + Convert.ToString(dr["applicationid"]) + "')", "/apps/app_" + Convert.ToString(dr["ApplicationID"]), Sample, true);
				}
			}
			if (NodeID == "/resources") {
				// Roots
				foreach (DataRow tempDataRow2 in con.ExecuteQuery("CMS.Resource.SelectList", null, "", "ResourceDisplayName").Tables[0].Rows) {
					dr = tempDataRow2;
					treeObj.NewNode(Convert.ToString(dr["ResourceDisplayName"]), NodeID, "../Design/Icons/resource.gif", "../Design/Icons/resource.gif", Convert.ToString(dr["ResourceDisplayName"]), "parent.frames['header'].SelectNode('/resources/res_" + Convert.ToString(dr["resourceid"]) + "')", "/resources/res_" + Convert.ToString(dr["ResourceID"]), Sample, true);
				}
			}
			if (NodeID == "/systemtables") {
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.SystemTablesUser"), NodeID, "../Design/Icons/systemtables.gif", "../Design/Icons/systemtables.gif", ResMan.GetString("DesignerTreeData.SystemTablesUser"), "parent.frames['header'].SelectNode('/systemtables/user')", "/systemtables/user", Sample, false);
			}
			// Uses the same prefix and numeric test as the redirect page. Example: "/apps/app_12"
			// gives the filter " applicationid = '12'", with any single quote doubled, and class
			// nodes such as "/apps/app_12/class_7".
			if (Strings.Left(NodeID + "1234567890", 10) == "/apps/app_" && Information.IsNumeric(Strings.Replace(NodeID, "/apps/app_", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary))) {
				// Classes
				foreach (DataRow tempDataRow3 in con.ExecuteQuery("CMS.Class.SelectClassesOfApplication", null, " applicationid = '" + Strings.Replace(Strings.Replace(NodeID, "/apps/app_", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary), "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "'", "ClassDisplayName").Tables[0].Rows) {
					dr = tempDataRow3;
					treeObj.NewNode(Convert.ToString(dr["ClassDisplayName"]), NodeID, "../Design/Icons/class.gif", "../Design/Icons/class.gif", Convert.ToString(dr["ClassDisplayName"]), "parent.frames['header'].SelectNode('" + EncodeScriptString(NodeID) + "/class_" + Convert.ToInt32(dr["classid"]) + "')", NodeID + "/class_" + Convert.ToString(dr["ClassID"]), Sample, true);
				}
			}
			// Only a path of exactly four '/' segments, such as "/apps/app_12/class_7", gets the
			// six fixed child nodes. The redirect page matches their last segments with
			// case-sensitive searches.
			if ((Strings.InStr(NodeID, "/class_", Microsoft.VisualBasic.CompareMethod.Binary) > 0) && (NodeID.Split('/').GetUpperBound(0) == 3)) {
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.EditTemplateFields"), NodeID, "../Design/Icons/EditTemplateFields.gif", "../Design/Icons/EditTemplateFields.gif", ResMan.GetString("DesignerTreeData.EditTemplateFields"), "parent.frames['header'].SelectNode('" + EncodeScriptString(NodeID) + "/EditTemplateFields')", NodeID + "/EditTemplateFields", Sample, false);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.Transformations"), NodeID, "../Design/Icons/Transformations.gif", "../Design/Icons/Transformations.gif", ResMan.GetString("DesignerTreeData.Transformations"), "parent.frames['header'].SelectNode('" + EncodeScriptString(NodeID) + "/Transformations')", NodeID + "/Transformations", Sample, false);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.Queries"), NodeID, "../Design/Icons/Queries.gif", "../Design/Icons/Queries.gif", ResMan.GetString("DesignerTreeData.Queries"), "parent.frames['header'].SelectNode('" + EncodeScriptString(NodeID) + "/Queries')", NodeID + "/Queries", Sample, false);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.Settings"), NodeID, "../Design/Icons/Settings.gif", "../Design/Icons/Settings.gif", ResMan.GetString("DesignerTreeData.Settings"), "parent.frames['header'].SelectNode('" + EncodeScriptString(NodeID) + "/Settings')", NodeID + "/Settings", Sample, false);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.AllowedChildClasses"), NodeID, "../Design/Icons/allowedchildclasses.gif", "../Design/Icons/allowedchildclasses.gif", ResMan.GetString("DesignerTreeData.AllowedChildClasses"), "parent.frames['header'].SelectNode('" + EncodeScriptString(NodeID) + "/allowedchildclasses')", NodeID + "/allowedchildclasses", Sample, false);
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.PermissionNames"), NodeID, "../Design/Icons/permissionnames.gif", "../Design/Icons/permissionnames.gif", ResMan.GetString("DesignerTreeData.PermissionNames"), "parent.frames['header'].SelectNode('" + EncodeScriptString(NodeID) + "/permissionnames')", NodeID + "/permissionnames", Sample, false);
			}
			// Resource paths get one permission names child, for example
			// "/resources/res_5/permissionnames".
			if (Strings.InStr(NodeID, "/res_", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
				treeObj.NewNode(ResMan.GetString("DesignerTreeData.PermissionNames"), NodeID, "../Design/Icons/permissionnames.gif", "../Design/Icons/permissionnames.gif", ResMan.GetString("DesignerTreeData.PermissionNames"), "parent.frames['header'].SelectNode('" + EncodeScriptString(NodeID) + "/permissionnames')", NodeID + "/permissionnames", Sample, false);
			}
			return treeObj.NodesHTML();
		}
		// *  Show error message
		public void ShowErrorMessage(string message)
		{
			// Single quotes are escaped with a backslash so the message fits inside the alert's
			// quoted string. For example, "can't" becomes can\'t.
			ltlRender.Text += " alert('" + Strings.Replace(String.Concat(message, ""), "'", "\\'", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "');";
		}
		protected override void OnInit(System.EventArgs e)
		{
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
