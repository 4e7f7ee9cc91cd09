/*
 * Decides which document a viewer frameset should load and exposes the query strings for it as
 * protected fields. Page_Load reads idpath and culture and records the culture in session. It then
 * switches to the culture version of the node when that culture is not the default, and builds
 * urlParams and headerParams that point either at the checked-out version or at the live document.
 * Read permission is checked last.
 */
using System;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.Diagnostics;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;

using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;


namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// ViewFrameset page.
	/// </summary>
	public class ViewFrameset : System.Web.UI.Page
	{
		#region "Variables"
        
		/// <summary>
		/// Query string for the content frame; its value depends on whether a checked-out version
		/// is shown.
		/// </summary>
		protected string urlParams = null;
		protected string idPath = null;
		/// <summary>
		/// Query string for the header frame; it always carries style and ftbname.
		/// </summary>
		protected string headerParams = null;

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
		/// OnInit event
		/// </summary>
		/// <param name="e">Event arguments</param>
		protected override void OnInit(EventArgs e)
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


		/// <summary>
		/// Page Load event
		/// </summary>
		/// <param name="sender">Sender</param>
		/// <param name="e">Event arguments</param>
		private void Page_Load(object sender, System.EventArgs e)
		{
			string culture = Request.QueryString["culture"] + "";
			string aliasPath = "";

            // Prepare the tree provider and node
            TreeProvider tree = null;
			TreeNode node = null;
			idPath = Request.QueryString["idpath"] + "";

			// Preferred culture is set use this culture
			if ((culture + "") != "")
			{
				// Any non-empty culture becomes the session's preferred culture, whether or not a
				// matching document is found.
				this.Page.Session["CMSPreferredCulture"] = culture;
			}

            tree = Functions.GetTreeProvider();
            node = tree.SelectSingleNode(idPath, TreePathTypeEnum.Explicit);

			// A culture switch happens only when multilingual support is on and the culture is
			// non-empty and differs from CMSDefaultCultureCode, compared trimmed and
			// case-insensitively; for example, "en-us" against a default of "EN-US " does not
			// switch.
			if ((node != null) && Functions.UseMultilingualSupport() && (Strings.LCase(Strings.Trim(culture)) != Strings.LCase(Strings.Trim(ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + ""))) && (culture + "" != ""))
			{
				aliasPath = "/" + culture + Functions.RemoveCultureFromAliasPath(Convert.ToString(node.GetValue("AliasPath")));
                node = tree.SelectSingleNode(("/" + culture + Functions.RemoveCultureFromAliasPath(aliasPath)), TreePathTypeEnum.Implicit);

                // No document exists in that culture, so the user is sent to create the culture
                // version.
                if (node == null)
                {
                    Response.Redirect("NewCultureVersion.aspx?idpath=" + idPath + "&aliaspath=" + aliasPath + "&culture=" + culture);
                    return;
                }
			}
			// The checked-out version is shown only when the node has a checked-out history ID and
			// its class has UseVersioning enabled.
			if (node != null && node.GetValue("CheckedOutVersionHistoryID") != null && Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(node.GetValue("ClassID")), "UseVersioning")))
			{
				// The content frame gets only the version ID and culture; the header also receives
				// idpath, style and ftbname.
				urlParams = "versionhistoryid=" + Convert.ToInt32(node.GetValue("CheckedOutVersionHistoryID")).ToString() + "&culture=" + HttpUtility.UrlEncode(culture);
				headerParams = urlParams + "&idpath=" + idPath + "&style=" + HttpUtility.UrlEncode(Request.QueryString["style"] + "") + "&ftbname=" + HttpUtility.UrlEncode(Request.QueryString["ftbName"] + "");
			}
			else
			{
				// In the live case both frames get the same parameters.
				urlParams = "idpath=" + idPath + "&culture=" + HttpUtility.UrlEncode(culture) + "&style=" + HttpUtility.UrlEncode(Request.QueryString["style"] + "") + "&ftbname=" + HttpUtility.UrlEncode(Request.QueryString["ftbName"] + "");
				headerParams = urlParams;
			}

			// Check permissions
			if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") || Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Read)))
			{
				// Access is allowed with the resource-wide Read right or with Read on the
				// requested node.
				Functions.RedirectToAccessDenied(idPath, "Read (view.aspx)");
			}
		}
		#endregion
    }
}
