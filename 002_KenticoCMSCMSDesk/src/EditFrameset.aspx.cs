/*
 * Entry page for editing or creating a document. It reads the idpath, action, class name and
 * culture from the query string, switches to the document's language version when a non-default
 * culture is requested, checks rights, and builds two query strings for the page markup. url
 * points to edit.aspx, and headerParams carries the same values plus the culture-free alias path.
 * When the requested language version does not exist, the user is sent to NewCultureVersion.aspx
 * instead.
 */
using System;
using System.Configuration;
using Microsoft.VisualBasic;

using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class EditFrameset : System.Web.UI.Page
	{
		#region "Public properties"
		/// <summary>
		/// Filled at the end of Page_Load; it stays null when a redirect happens first.
		/// </summary>
		protected string url = null;
		protected string urlParams = null;
		protected string idPath = null;
		protected string headerParams = null;
		protected string action = null;
		protected string classname = null;
	    protected string nodeculture = null;
		#endregion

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
			// Get parameters from query string
			string path = "";
			TreeProvider tree = null;
			TreeNode node = null;

			idPath = "" + Request.QueryString["idpath"] + "";
			idPath = "" + Request.QueryString["IDPath"];
			action = "" + Request.QueryString["action"] + "";
			classname = "" + Request.QueryString["classname"];
		    nodeculture = "" + Request.QueryString["culture"];
			tree = Functions.GetTreeProvider();
			node = null;
			// This is null when idPath names no existing document. In that case the culture switch
			// is skipped and an empty alias path is passed to RemoveCultureFromAliasPath.
			node = tree.SelectSingleNode(idPath, TreeEngine.TreePathTypeEnum.SingleNode);
			// A localized node is looked up only for an existing document and a non-empty culture that differs from
			// CMSDefaultCultureCode, both compared trimmed and case-insensitively.
			if (node != null && Functions.UseMultilingualSupport() && ((Strings.LCase(Strings.Trim(nodeculture))) != (Strings.LCase(Strings.Trim("" + ConfigurationSettings.AppSettings["CMSDefaultCultureCode"])))) && "" + nodeculture != "")
			{
                // Builds the alias path of the wanted language version. For example, if
                // RemoveCultureFromAliasPath returns "/News" and the culture is "de-de", path
                // becomes "/de-de/News".
                path = "/" + nodeculture + Functions.RemoveCultureFromAliasPath(Convert.ToString(node.GetValue("AliasPath")));
				node = tree.SelectSingleNode("/" + nodeculture + Functions.RemoveCultureFromAliasPath(path), TreeEngine.TreePathTypeEnum.MultipleNodes);
				if (node == null)
				{
					// The redirect passes the original idPath and the computed culture path so
					// that the missing language version can be created from them.
					Response.Redirect("NewCultureVersion.aspx?idpath=" + idPath + "&aliaspath=" + path + "&culture=" + nodeculture);
					return;
				}
			}
			// Whichever node was found, the header receives its alias path with the culture part
			// removed.
			path = (node != null) ? Convert.ToString(node.GetValue("AliasPath")) : "";
			path = Functions.RemoveCultureFromAliasPath(path);

			// The action is compared case-insensitively; every action other than insert, including
			// none, is checked for read rights.
			if (action.ToLower() == "insert")
			{
				// Creating needs Create on the class, Create on the CMS.Content resource, or
				// Create permission on the idPath node; any one of them is enough.
				if (!(Functions.IsAuthorizedPerClass(classname, "Create") || Functions.IsAuthorizedPerResource("CMS.Content", "Create") || Functions.IsAuthorizedPerNode(idPath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Create)))
				{
					Functions.RedirectToAccessDenied(idPath, "Read document (edit.aspx)");
					return;
				}
			}
			else
			{
				if (!(Functions.IsAuthorizedPerNode(idPath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Read) || Functions.IsAuthorizedPerResource("CMS.Content", "Read")))
				{
					Functions.RedirectToAccessDenied(idPath, "Read document (edit.aspx)");
					return;
				}
			}

			// Each value goes through Server.UrlEncode so that characters such as & or spaces
			// cannot break the query string. closeandupdate, defaultcultureidpath and
			// copydefaultculture are passed on from the incoming request.
			url = "edit.aspx?culture=" + Server.UrlEncode(nodeculture) + "&idpath=" + Server.UrlEncode(idPath) + "&classname=" + Server.UrlEncode(classname) + "&action=" + Server.UrlEncode(action) + "&closeandupdate=" + Server.UrlEncode(Request.QueryString["closeandupdate"]) + "&defaultcultureidpath=" + Server.UrlEncode(Request.QueryString["defaultcultureidpath"]) + "&copydefaultculture=" + Server.UrlEncode(Request.QueryString["copydefaultculture"]);
			// Unlike url, this has no page name in front and starts with the culture-free alias
			// path.
			headerParams = "aliaspath=" + Server.UrlEncode(path) + "&culture=" + Server.UrlEncode(nodeculture) + "&idpath=" + Server.UrlEncode(idPath) + "&classname=" + Server.UrlEncode(classname) + "&action=" + Server.UrlEncode(action) + "&closeandupdate=" + Server.UrlEncode(Request.QueryString["closeandupdate"]) + "&defaultcultureidpath=" + Server.UrlEncode(Request.QueryString["defaultcultureidpath"]) + "&copydefaultculture=" + Server.UrlEncode(Request.QueryString["copydefaultculture"]);
		}
		#endregion
	}
}
