/*
 * Code-behind for the page listing the current user's documents. Page_Load sets the localized
 * header and column texts and hands the user's ID to the grid. GetTargetPath supplies the URL
 * prefix for document links; the prefix ends in expandidpath= so an ID path can be appended to it.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.CMSControls;
using System.Configuration;


namespace Kentico.CMS.CMSDesk
{
    public class ListMyDocuments : System.Web.UI.Page
    {
		protected Label lblHeader;
		protected QueryDataGrid CMSDataGrid1;
		protected QueryDataGrid QueryDataGrid1;

		private object designerPlaceholderDeclaration;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent() 
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}


		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}


        #region "Private methods"
        private void Page_Init(object sender, System.EventArgs e) 
		{
			InitializeComponent();
		}


		private void Page_Load(object sender, System.EventArgs e) 
		{
			lblHeader.Text = ResMan.GetString("ListMyDocuments.Header");

			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("ListMyDocuments.NodeName");
			QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("ListMyDocuments.Type");
			QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("ListMyDocuments.Modified");
			QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("ListMyDocuments.StepDisplayName");

			// The grid receives only the numeric user ID as a string, for example "5". It is set
			// on every load, so postbacks keep the same filter.
			QueryDataGrid1.WhereCondition = Functions.GetUserID().ToString();
            
		}		


		#region "Public methods"

		/// <summary>
		/// Picks the link prefix in two steps. The browse page is returned only when
		/// CMSMyDeskLinkTarget equals "site" in any letter case and the CMSUseSiteModule app
		/// setting is present and equals "true" in any case. Every other combination, including a
		/// missing CMSUseSiteModule, falls back to the content frameset in view mode.
		/// </summary>
		public string GetTargetPath() 
		{
			if (Functions.GetConfigValue("CMSMyDeskLinkTarget").ToLower() == "site")
			{
                if ((ConfigurationSettings.AppSettings["CMSUseSiteModule"] != null) && (ConfigurationSettings.AppSettings["CMSUseSiteModule"].ToLower() == "true"))
				{
					return "../browse/default.aspx?expandidpath=";
				}
				else
				{
					return "../content/contentframeset.aspx?expandmode=view&expandidpath=";
				}
			}
			else
			{
				return "../content/contentframeset.aspx?expandmode=view&expandidpath=";
			}
		}


		#endregion
        #endregion
    }
}
