/*
 * Code-behind for the left-hand My Desk menu. Page_Load fills the menu labels from resource
 * strings and then hides two panels when they do not apply. The checked-out panel is hidden when
 * CMSUseCheckinCheckout is false, and the waiting-for-approval panel is hidden when the workflow
 * roles query returns no rows for the user.
 */
using System;
using System.Data;
using System.Web.UI.WebControls;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class MyDeskLeft : System.Web.UI.Page
	{
		protected Label lblPanelHeader;
		protected Label lblMyDocuments;
		protected Label lblWaitingForApproval;
		protected Label lblCheckedOutByMe;
		protected Label lblMyRecycleBin;
		protected Panel pnlWaitingForApproval;
		protected Panel pnlCheckedOutByMe;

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
			lblPanelHeader.Text = ResMan.GetString("MyDeskLeft.PanelHeader");
			lblCheckedOutByMe.Text = ResMan.GetString("MyDeskLeft.CheckedOutByMe");
			lblMyDocuments.Text = ResMan.GetString("MyDeskLeft.MyDocuments");
			lblMyRecycleBin.Text = ResMan.GetString("MyDeskLeft.MyRecycleBin");
			lblWaitingForApproval.Text = ResMan.GetString("MyDeskLeft.WaitingForApproval");

			// Hide the checked out pane when check-in/check-out is disabled
			if (Functions.GetConfigValue("CMSUseCheckinCheckout") == "false")
			{
                // Only the exact lowercase string false hides the panel; False or an empty value
                // leaves it visible.
                pnlCheckedOutByMe.Visible = false;
			}

			DataSet dsUser = null;
			GeneralConnection cnn = new GeneralConnection(Functions.GetConnectionString());
			// A one-row parameter array: column 0 holds the parameter name, column 1 its value,
			// and column 2 is left null.
			object[,] sArr = new object[1, 3];
			sArr[0, 0] = "@UserID";
			sArr[0, 1] = Functions.GetUserID(); 

			dsUser = cnn.ExecuteQuery("cms.user.getworkflowroles", sArr);

			// An empty result from cms.user.getworkflowroles for this user hides the
			// waiting-for-approval panel.
			if (dsUser.Tables[0].Rows.Count == 0)
			{
                pnlWaitingForApproval.Visible = false;
			}
		}	
        #endregion		
    }
}
