using System;
using System.Configuration;
using System.Data;
using System.IO;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.CMSControls;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;


namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// View viewer.
	/// </summary>
	public class View : System.Web.UI.Page
	{
		#region "Variables"

		protected string cssPath = null;
		protected Label lblRedirect;
		protected CMSViewer CMSViewer1;

		#endregion
		

		#region "Page events"

		/// <summary>
		/// Init event.
		/// </summary>
		/// <param name="sender">Sender</param>
		/// <param name="e">Event arguments</param>
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}


		/// <summary>
		/// Init event
		/// </summary>
		/// <param name="e">Event arguments</param>
		protected override void OnInit(EventArgs e)
		{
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
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}


		/// <summary>
		/// Page load
		/// </summary>
		/// <param name="sender">Sender</param>
		/// <param name="e">Event arguments</param>
		private void Page_Load(object sender, System.EventArgs e)
		{
			int versionHistoryId = 0;
			string idPath = Request.QueryString["idpath"] + "";
			string culture = Request.QueryString["culture"] + "";

            // Prepare the managers and provider
            TreeProvider tree = Functions.GetTreeProvider();
			TreeNode node = null;
			string aliasPath = null;
			VersionManager versionManager = null;

			if (Request.QueryString["versionhistoryid"] + "" != "")
			{
				// Version history ID is present -> get document from history
				versionHistoryId = int.Parse(Request.QueryString["versionhistoryid"] + "");
			}

			// Is live view
			if (versionHistoryId == 0)
			{
				// Get node according to path
				node = tree.SelectSingleNode(idPath, TreePathTypeEnum.Explicit);
				aliasPath = Convert.ToString(node.GetValue("AliasPath"));

				// If require get document according current culture
				if (Functions.UseMultilingualSupport() && (culture + "" != ""))
				{
					node = tree.SelectSingleNode("/" + culture + Functions.RemoveCultureFromAliasPath(aliasPath), TreePathTypeEnum.Implicit);

					if (node == null)
					{
						Response.Redirect("NewCultureVersion.aspx?idpath=" + idPath + "&aliaspath=" + aliasPath + "&culture=" + culture);
						return;
					}

					idPath = Convert.ToString(node.GetValue("idpath"));
				}

				// Check node permissions
				if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") || Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Read)))
				{
					Functions.RedirectToAccessDenied(idPath, "Read (view.aspx)");
					return;
				}

				if ((node.ClassName.ToLower() == "cms.root") || 
					(node.ClassName.ToLower() == "cms.menuitem" && Convert.ToString(node.GetValue("MenuItemPageTemplate")) + "" != ""))
				{
					// Redirect to NULL path, or redirect to live site
					string path = null;
					if (Functions.UseMultilingualSupport() && (culture + "" != ""))
					{
						path = Functions.RemoveCultureFromAliasPath(aliasPath);
						Session["CMSPreferredCulture"] = culture;
						Response.Cookies.Add(new HttpCookie("CMSPreferredCulture", culture));
					}
					else
					{
						path = aliasPath;
					}

					Response.Redirect(Functions.GetUrlForAliasPath(path));
					return;
				}

				if (idPath == "/")
				{
					// Redirect to live site
					Response.Redirect(Functions.GetWebApplicationVirtualPath());
				}

				CMSViewer1.SelectNodesPathType = TreePathTypeEnum.Explicit;
				CMSViewer1.SelectNodesPath = idPath;
			}
			// Is document from version history
			else 
			{
				CMSViewer1.VersionHistoryID = versionHistoryId;

				// Get node from version history
				versionManager = new VersionManager(tree);
				node = versionManager.GetVersion(versionHistoryId);

				TreeNode liveNode = tree.SelectSingleNode(Convert.ToInt32(node.GetValue("NodeID")));
				if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") || Functions.IsAuthorizedPerNode(Convert.ToString(liveNode.GetValue("IDPath")), TreePathTypeEnum.Explicit, NodePermissionsEnum.Read)))
				{
					Functions.RedirectToAccessDenied(Convert.ToString(node.GetValue("AliasPath")), "Read (View.aspx)");
					return;
				}
			}


			CMSViewer1.SelectNodesClassName = node.ClassName;
			CMSViewer1.TreeProvider = tree;

			if (File.Exists(ConfigurationSettings.AppSettings["CMSMetadataFolder"] + "/" + Strings.Replace(node.ClassName + "", ".", "/", 1, -1, CompareMethod.Binary) + "/transformations/default.css"))
			{
				// Use default transformation CSS
				cssPath = ConfigurationSettings.AppSettings["CMSMetadataFolder"] + "/" + Strings.Replace(node.ClassName + "", ".", "/", 1, -1, CompareMethod.Binary) + "/transformations/default.css";
			}
			else if (ConfigurationSettings.AppSettings["CMSCSSVirtualPath"] + "" == "")
			{
				cssPath = ResolveUrl("~/main.css");
			}
			else
			{
				cssPath = ConfigurationSettings.AppSettings["CMSCSSVirtualPath"];
			}
		}

		#endregion
	
	}

}
