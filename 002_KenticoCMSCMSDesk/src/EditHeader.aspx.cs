/*
 * Sets the header text above the edit form, "create" or "edit" followed by the document type's
 * display name, and checks that the user may create or read the document. All of the work runs
 * only on the first request. For an existing document it first switches to the requested language
 * version and records the alias path in view state. If that version does not exist, it redirects
 * to NewCultureVersion.aspx.
 */
using System;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class EditHeader : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected string action = null;
		protected string classname = null;
		protected string nodeculture = null;
		protected string idpath = null;

		#region "Page events"
		private void Page_Init(object sender, EventArgs e)
		{
			// CODEGEN: This method call is required by the Web Form Designer
			// Do not modify it using the code editor.
			InitializeComponent();
		}
		

		#region "Web Form Designer generated code"
		private System.Object designerPlaceholderDeclaration;

		override protected void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
		 

		private void Page_Load(System.Object sender, System.EventArgs e)
		{
			action = "" + Request.QueryString["action"] + "";
			classname = "" + Request.QueryString["classname"] + "";
			// HttpRequest.QueryString lookups ignore case, so "idPath" here matches the idpath
			// parameter that the other pages send.
			idpath = "" + Request.QueryString["idPath"] + "";
			nodeculture = "" + Request.QueryString["culture"] + "";

			// Postbacks skip everything below; the label keeps its text through view state.
			if (!IsPostBack)
			{
				TreeProvider tree = Functions.GetTreeProvider();
				TreeNode node = null;
				string originalAliasPath = null;

				// In insert mode the class name comes from the query string and no node is loaded,
				// so node stays null.
				if (action.ToLower() == "insert")
				{
					lblHeader.Text = ResMan.GetString("ContentEdit.HeaderCreateDoc");					
				}
				else
				{
					lblHeader.Text = ResMan.GetString("ContentEdit.Header");

					// Get class name from document type
					node = tree.SelectSingleNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode);
					if (Functions.UseMultilingualSupport() & "" + nodeculture != "")
					{
						originalAliasPath = Convert.ToString(node.GetValue("AliasPath"));
						// Looks up the language version under the culture prefix, for example
						// "/de-de" followed by the alias path with its culture removed.
						node = tree.SelectSingleNode("/" + nodeculture + Functions.RemoveCultureFromAliasPath(originalAliasPath), TreeEngine.TreePathTypeEnum.MultipleNodes);
						if (node == null)
						{
							Response.Redirect("NewCultureVersion.aspx?idpath=" + idpath + "&aliaspath=" + originalAliasPath + "&culture=" + nodeculture);
							return;
						}
						// From here on idpath names the language version, so the permission checks
						// below test that version rather than the one in the query string.
						idpath = Convert.ToString(node.GetValue("idpath"));
					}
					// For existing documents the node's own class overrides the classname
					// parameter.
					classname = node.ClassName;
				    ViewState["oldAliasPath"] = node.GetValue("AliasPath");
				}
				// For example, when editing a class whose display name is "News", the label reads
				// the ContentEdit.Header text followed by " - News".
				lblHeader.Text = lblHeader.Text + " - " + Convert.ToString(ClassInformationProvider.GetClassRow(classname, tree)["ClassDisplayName"]);

                if ((node != null) && Convert.ToString(node.GetValue("ClassName")).Trim().ToLower() == "cms.menuitem")
                {
                    string webAppPath = Functions.GetWebApplicationVirtualPath();
                }

                // Check permissions
                if (action.ToLower() == "insert")
                {
                    if (!(Functions.IsAuthorizedPerClass(classname, "Create") || Functions.IsAuthorizedPerResource("CMS.Content", "Create") || Functions.IsAuthorizedPerNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Create)))
                    {
                        Functions.RedirectToAccessDenied(idpath, "Read document (edit.aspx)");
                        return;
                    }
                }
                else
                {
                    if (!(Functions.IsAuthorizedPerNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Read) || Functions.IsAuthorizedPerResource("CMS.Content", "Read")))
                    {
                        Functions.RedirectToAccessDenied(idpath, "Read document (edit.aspx)");
                    }
                }

			}

		}
		#endregion
	}
}
