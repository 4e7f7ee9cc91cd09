/*
 * Code-behind for the workflow list page. Page_Load requires Read permission on CMS.MetaDesigner,
 * then localizes the headers and hints and writes a hidden confirmation text. The ItemDataBound
 * handler adds a client-side confirmation and a tooltip to each row's delete button. DeleteItem
 * requires Delete permission and refuses the workflow named default with a script alert. Otherwise
 * it runs CMS.Workflow.Delete and reloads the page.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	
	using Kentico.CMS.DataEngine;
	using Kentico.CMS.TreeEngine;
	using Kentico.CMS.CMSControls;
		
    public class WorkflowList: System.Web.UI.Page
    {
		protected string editHint;
        protected string deleteHint;
		protected Label lblHeader;
		protected QueryDataGrid QueryDataGrid1;
		protected Literal ltlConfirmScript;
		protected Literal ltlScript;

		private object designerPlaceholderDeclaration;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent() 
		{    
		 	this.Load += new System.EventHandler(Page_Load);
		 	((System.Web.UI.WebControls.DataGrid)(this.QueryDataGrid1)).ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dtg_ItemDataBound);	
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
			// Check for read permission
			if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
			{
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			}

			editHint = ResMan.GetString("WorkflowList.EditHint");
			deleteHint = ResMan.GetString("WorkflowList.DeleteHint");

			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("WorkflowList.Action");
			QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("WorkflowList.WorkflowDisplayName");
			QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("WorkflowList.WorkflowName");
			ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("WorkflowList.ConfirmDelete") + "\">";
			lblHeader.Text = ResMan.GetString("WorkflowList.Header");
		}


		public void DeleteItem(object sender, DataGridCommandEventArgs e) 
		{
			// Check delete permission
			if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
			{
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
				return;
			}

			// CommandArgument carries the workflow ID as text, for example "7" becomes 7;
			// int.Parse throws if the text is not numeric.
			int id = int.Parse(Convert.ToString(e.CommandArgument));

			GeneralConnection cnn = Functions.GetTreeProvider().Connection;
			DataClass wfdc = new DataClass("cms.workflow", id, cnn);

			//hard-coded protection
			if ((Convert.ToString(wfdc.GetValue("WorkflowName")) + "").Trim().ToLower() == "default")
			{
				// The default workflow is blocked regardless of case or surrounding spaces. The
				// message appears in an alert emitted into ltlScript, with single quotes escaped
				// for the JavaScript string.
				ltlScript.Text = "<script language=\"javascript\">";
				ltlScript.Text += " alert('" + ResMan.GetString("WorkflowList.CannotDeleteDefaultWorkflow").Replace("'", "\\'") + "'); ";
				ltlScript.Text += "</script>";
				return;
			}
	
			string[,] sArr = new string[1,3];
			sArr[0,0] = "@ID";
			sArr[0,1] = id.ToString();

			// The delete query runs with the ID as its single @ID parameter, after the connection
			// string has been set explicitly.
			cnn.ConnectionString = Functions.GetConnectionString();
			cnn.ExecuteQuery("CMS.Workflow.Delete", sArr);

			// Reload page
			Response.Redirect(Page.Request.Url.ToString());
		}


		/// <summary>
		/// Only Item and AlternatingItem rows are changed. Each must hold an ImageButton named
		/// btnDelete in its first cell, which gets the ConfirmDelete handler and the deleteHint
		/// tooltip.
		/// </summary>
		private void dtg_ItemDataBound(Object sender, DataGridItemEventArgs e) 
		{
			ImageButton btn = null;

			if ((e.Item.ItemType == ListItemType.Item) || (e.Item.ItemType == ListItemType.AlternatingItem)) 
			{
				// Find and delete button

				btn = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
				btn.Attributes.Add("OnClick", "return ConfirmDelete();");
				btn.Attributes.Add("title", deleteHint);
			}
		}
        #endregion
    }
}
