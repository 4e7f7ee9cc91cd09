/*
 * Lists BizForms in a query-driven grid and deletes them. Page_Load checks the ReadForm
 * permission, localizes the grid headers, hints and buttons, and on the first request points the
 * grid at the CMS.BizForm.SelectList query. ItemDataBound adds a confirmation handler and tooltip
 * to each row's delete button. DeleteItem checks the DeleteForm permission, drops the form's data
 * table and metadata folder, then removes its record and reloads the page.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.ComponentModel;
	using System.Data;
	using System.Data.OleDb;
	using System.Security.Cryptography;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;

	using Kentico.CMS.EventLog;
	using Kentico.CMS.DataEngine;
	using Kentico.CMS.CMSControls;
	using Kentico.CMS.MetadataEngine;

	public class BizFormList : System.Web.UI.Page
	{
		/// <summary>
		/// Localized tooltip texts loaded on every request in Page_Load; deleteHint is applied to
		/// each delete button in QueryDataGrid1_ItemDataBound.
		/// </summary>
		protected string editHint;
		protected string deleteHint;
		protected string testHint;
		protected string viewHint;
		protected System.Web.UI.WebControls.Button btnAddForm;
		protected QueryDataGrid QueryDataGrid1;
		protected System.Web.UI.WebControls.Literal ltlConfirmScript;
		protected System.Web.UI.WebControls.Label lblHeader;
		private System.Object designerPlaceholderDeclaration;
		
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnAddForm.Click += new System.EventHandler(this.btnAddForm_Click);
			this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.QueryDataGrid1_ItemDataBound);

		}

		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "ReadForm"))
			{
				Functions.RedirectToAccessDenied("BizForms.BizForms", "ReadForm");
				return;
			}
	  
			// Exit if the CMS edition doesn't support Bizforms
			Functions.RedirectExpressEdition("CMSDesk.BizForms");
			
			editHint = ResMan.GetString("BizFormList.EditHint");
			deleteHint = ResMan.GetString("BizFormList.DeleteHint");
			testHint = ResMan.GetString("BizFormList.TestHint");
			viewHint = ResMan.GetString("BizFormList.ViewHint");
		  			
			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("BizFormList.Action"); 
			QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("BizFormList.FormName");
			QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("BizFormList.Record");

			// Puts the localized delete confirmation text on the client page in a hidden input
			// with id confirmationText.
			ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + 
				ResMan.GetString("BizFormList.ConfirmDelete") + "\">";

			lblHeader.Text = ResMan.GetString("BizFormList.Header");
			btnAddForm.Text = ResMan.GetString("BizFormList.AddForm");

			if (!(this.Page.IsPostBack))
			{
				GeneralConnection generalConnection = new GeneralConnection();
				generalConnection.ConnectionString = Functions.GetConnectionString();
				this.QueryDataGrid1.GeneralConnection = generalConnection;				
				this.QueryDataGrid1.QueryName = "CMS.BizForm.SelectList";				
			}
		}

		private void btnAddForm_Click(object sender, System.EventArgs e)
		{
			Response.Redirect("EditBizForm.aspx");
		}

		private void QueryDataGrid1_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
		{
			ImageButton deleteButton = null;
			
			// Only data rows carry a btnDelete control, so header, footer and pager rows are
			// skipped before FindControl and the cast.
			if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
			{		
				deleteButton = (ImageButton) e.Item.Cells[0].FindControl("btnDelete");				 

				// Returning the result of ConfirmDelete() from onclick lets the browser cancel the
				// postback when it returns false.
				deleteButton.Attributes.Add("OnClick", "return ConfirmDelete();");
				deleteButton.Attributes.Add("title", this.deleteHint);
			}
		}

		/// <summary>
		/// Deletes the form whose ID the grid passes in CommandArgument, e.g. "7" becomes 7;
		/// int.Parse throws on an empty or non-numeric argument. Any exception from dropping the
		/// table or removing the folder is discarded, so the record is still removed and the event
		/// logged when either is already gone. An ID with no record goes straight to the redirect,
		/// which reloads the same URL so the list is rebuilt.
		/// </summary>
		protected void DeleteItem(System.Object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
		{
			if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "DeleteForm"))
			{
				Functions.RedirectToAccessDenied("BizForms.BizForms", "DeleteForm");
				return;
			}

			int formID = int.Parse(Convert.ToString(e.CommandArgument));
			GeneralConnection generalConnection = new GeneralConnection(Functions.GetConnectionString());			
			DataClass form = new DataClass("CMS.BizForm", formID, generalConnection);

			if (!(form.IsEmpty()))
			{
				String formDisplayName = Convert.ToString(form.GetValue("FormDisplayName"));
				string formName = Convert.ToString(form.GetValue("FormName"));
				string formTableName = Convert.ToString(form.GetValue("FormTableName"));

				try
				{
					DeleteFormTable(formTableName);
				}
				catch
				{
				}

				try
				{
					DeleteFormFiles(formName);
				}
				catch
				{
				}

				form.Delete();

				Functions.LogEvent("I", "CMS-Administration", "DELETEBIZFORM", 0, "", formDisplayName);
			}

			Response.Redirect(Page.Request.Url.ToString());
		}

		/// <summary>
		/// Recursively deletes the form's metadata folder, e.g. form name Contact gives
		/// &lt;metadata path&gt;\BizForms\Contact; Directory.Delete throws when the folder does not
		/// exist, which DeleteItem ignores.
		/// </summary>
		private static void DeleteFormFiles(string formName)
		{
			// Remove all files
			System.IO.Directory.Delete(Functions.GetMetadataPath() + @"\BizForms\" + formName, true);
		}

		/// <summary>
		/// The table name is bracket-quoted with any ] doubled so it stays one identifier, e.g. a]b
		/// becomes [a]]b].
		/// </summary>
		private static void DeleteFormTable(string tableName)
		{
			GeneralConnection generalConnection = new GeneralConnection(Functions.GetConnectionString());			
			generalConnection.DataConnection.ExecuteQuery("DROP TABLE [" + tableName.Replace("]", "]]") + "]", null, MetadataQueryTypeEnum.SQLQuery);
		}
	}
}
