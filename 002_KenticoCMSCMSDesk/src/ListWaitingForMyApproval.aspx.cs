/*
 * Code-behind for the page listing documents waiting for the current user's approval. Page_Load
 * sets openNewWindow from the CMSMyDeskLinkTarget setting, localizes the headers and runs
 * cms.root.selectwaitingformyapproval, sorted by ModifiedWhen with the newest first. Only rows
 * whose alias path starts with the user's starting alias path are copied into a cloned DataSet,
 * which then becomes the grid's data source. The two boolean properties and GetTargetPath expose
 * the link behaviour to the page.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class ListWaitingForMyApproval : System.Web.UI.Page
    {
        #region "Variables"

        protected Label lblHeader;
        protected QueryDataGrid QueryDataGrid1;

        private object designerPlaceholderDeclaration;

        protected bool openNewWindow = false;

        #endregion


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


        /// <summary>
        /// Returns openNewWindow as a bool, true when the link target setting is site;
        /// dontopenNewWindowString returns the opposite value.
        /// </summary>
        public bool openNewWindowString
        {
            get
            {
                return openNewWindow;
            }
        }


        public bool dontopenNewWindowString
        {
            get
            {
                return !openNewWindow;
            }
        }


        #region "Private methods"

		private void Page_Init(object sender, System.EventArgs e) 
		{
			InitializeComponent();
		}
        

		private void Page_Load(object sender, System.EventArgs e) 
		{
			// The comparison ignores case, so Site or SITE also sets openNewWindow to true; any
			// other value leaves it false.
			if (Functions.GetConfigValue("CMSMyDeskLinkTarget").ToLower() == "site")
			{
				openNewWindow = true;
			}
			else
			{
				openNewWindow = false;
			}

			lblHeader.Text = ResMan.GetString("ListWaitingForMyApproval.Header");

			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("ListMyDocuments.NodeName");
			QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("ListMyDocuments.Type");
			QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("ListMyDocuments.Modified");
			QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("ListMyDocuments.StepDisplayName");
			

			DataSet dsWorkflowNodes = null;
			DataRow drNode = null;

            // Get the starting path for the user
            string startPath = Functions.GetUsersStartingAliasPath();

            // Remove culture code from starting path if it is enabled as variables are not included in aliaspath
            if (Functions.UseMultilingualSupport())
            {
                startPath = Functions.RemoveCultureFromAliasPath(startPath);
            }

			string AliasPath = null;

			TreeProvider tree = Functions.GetTreeProvider();

			dsWorkflowNodes = tree.Connection.ExecuteQuery("cms.root.selectwaitingformyapproval", null, Functions.GetUserID().ToString(), " ModifiedWhen DESC ");
			
			// Clone copies the table structure but no rows, so dsFilteredNodes starts empty and is
			// filled only by ImportRow below.
			DataSet dsFilteredNodes = dsWorkflowNodes.Clone();

			foreach(DataRow currentRow in dsWorkflowNodes.Tables[0].Rows)
			{
				drNode = currentRow;
				//Check if present documents can be viewed by user
				AliasPath = Convert.ToString(drNode["AliasPath"]);

                // Remove culture code from aliaspath if it is enabled as variables are not included in aliaspath
                if (Functions.UseMultilingualSupport())
                {
                    AliasPath = Functions.RemoveCultureFromAliasPath(AliasPath);
                }

				// A case-insensitive prefix test on trimmed strings. With the start path /News,
				// both /News/Item1 and /Newsletter pass, while /Products does not.
				if (AliasPath.Trim().ToLower().StartsWith( startPath.Trim().ToLower()))
				{
					dsFilteredNodes.Tables[0].ImportRow(drNode);
				}
			}			

			QueryDataGrid1.DataSource = dsFilteredNodes;
		}


		/// <summary>
		/// Returns the browse URL prefix when CMSMyDeskLinkTarget is site, and otherwise the
		/// content frameset in publish mode. Unlike ListMyDocuments, this version does not check
		/// CMSUseSiteModule.
		/// </summary>
		public string GetTargetPath() 
		{
			if (Functions.GetConfigValue("CMSMyDeskLinkTarget").ToLower() == "site")
			{
				return "../browse/default.aspx?expandidpath=";
			}
			else
			{
				return "../content/contentframeset.aspx?expandmode=publish&expandidpath=";
			}
		}
        #endregion
    }
}
