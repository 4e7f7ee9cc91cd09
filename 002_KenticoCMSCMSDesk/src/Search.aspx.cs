/*
 * Runs a content search from a search dialog and shows results that link into the content
 * frameset. Page_Load configures the results control, including the user ID its permission checks
 * use. OnSearch is fired by the dialog's DoSearch event; it picks the search root, switches it to
 * the culture variant when needed, and passes the expression and mode to the results.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.CMSControls;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
	public class Search : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected CMSSearchResults CMSSearchResults1;
		protected CMSSearchDialog CMSSearchDialog1;
		private object designerPlaceholderDeclaration;

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{
			string culture = "" + Request.QueryString["culture"];
			lblHeader.Text = ResMan.GetString("Search.Header");
            this.CMSSearchResults1.TargetURL = "contentframeset.aspx?ExpandMode=view&expandidpath=";
            this.CMSSearchResults1.TargetFrame = "desktop";
            this.CMSSearchResults1.TreeProvider = Functions.GetTreeProvider();
            // Permissions on the results are checked for the current user's ID.
            this.CMSSearchResults1.CheckPermissionsForUserID = Functions.GetUserID();
			
		}

		#endregion

		protected void OnSearch()
		{
            TreeProvider tree = null;
            TreeNode node = null;
			string idpath = "" + Request.QueryString["idpath"];
			string culture = "" + Request.QueryString["culture"];
			tree = Functions.GetTreeProvider();


            // Scope 0 searches everything below the user's starting path; any other scope searches
            // below the document given by the idpath query value.
            if (Convert.ToDouble(this.CMSSearchDialog1.SearchScope) == 0 )
            {
                // searching in all documents
                idpath = Functions.GetUsersStartingPath();
  
            }


            node = tree.SelectSingleNode(idpath, TreePathTypeEnum.ItemID);

            if (Functions.UseMultilingualSupport() && ("" + culture) != "")
            {				
				
				// if CMS support more languages, we must read correct document based on culture
                string aliasPath = Convert.ToString(node.GetValue("AliasPath"));
                // The culture part is stripped from the alias path and the requested culture is
                // prefixed; if that variant does not exist, the user is sent to create it.
                node = tree.SelectSingleNode(("/" + culture + Functions.RemoveCultureFromAliasPath(aliasPath)), TreePathTypeEnum.AliasPath);
						
				if (node == null)
				{
                    Response.Redirect("NewCultureVersion.aspx?idpath=" + idpath + "&aliaspath=" + aliasPath + "&culture=" + culture);
					return;
				}
                idpath = Convert.ToString(node.GetValue("idpath"));
			}	
            
            // The results are rooted at the resolved item-ID path.
            this.CMSSearchResults1.Path = idpath;
            this.CMSSearchResults1.PathType = TreePathTypeEnum.ItemID;
            this.CMSSearchResults1.SearchExpression = CMSSearchDialog1.SearchExpression;
            this.CMSSearchResults1.SearchMode = CMSSearchDialog1.SearchMode;
            this.CMSSearchResults1.TreeProvider = Functions.GetTreeProvider();
	
		}

		#region Web Form Designer generated code

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.CMSSearchDialog1.DoSearch += new CMSSearchDialog.DoSearchEventHandler(this.OnSearch);
		}

		#endregion
	}
}
