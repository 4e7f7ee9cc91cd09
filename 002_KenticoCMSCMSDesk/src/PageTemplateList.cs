/*
 * Lists the page templates from the same pagetemplates.config file that PageTemplateEdit writes,
 * and lets the user delete them. On first load DisplayPageTemplates copies each template element's
 * name and filename attribute into a one-table DataSet and sets it as the grid's data source.
 * dtg_ItemDataBound adds a confirmation script and a hint to each row's delete button. DeleteItem
 * removes the element whose filename matches the command argument, saves the file and reloads the
 * page.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using System.Xml;
	using System.Text;

	public class PageTemplateList : System.Web.UI.Page
	{
		protected Kentico.CMS.CMSControls.BasicDataGrid BasicDataGrid1;
		protected System.Web.UI.WebControls.Literal ltlConfirmScript;
		protected System.Web.UI.WebControls.Label lblHeader;

		#region "Automatic Web designer code"

		private System.Object designerPlaceholderDeclaration;
		
		private void Page_Init(object sender, System.EventArgs e) 
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		protected override void OnInit(System.EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.BasicDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.dtg_ItemDataBound);
		}
		
		#endregion


		/// <summary>
		/// Localized hint texts, filled in Page_Load before any row is bound.
		/// </summary>
		protected string editHint, deleteHint;

		private void Page_Load(object sender, System.EventArgs e)
		{
			//Check that current user has read permissions for MetaDesigner
			if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read") ) 
			{
				// if not redirect to access denied page
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			}
			editHint = ResMan.GetString("PageTemplateList.EditHint");
			deleteHint = ResMan.GetString("PageTemplateList.DeleteHint");

			//Set headers and alt text
			this.BasicDataGrid1.Columns[0].HeaderText = ResMan.GetString("PageTemplate.Action");
			this.BasicDataGrid1.Columns[1].HeaderText = ResMan.GetString("PageTemplate.Name");
			this.BasicDataGrid1.Columns[2].HeaderText = ResMan.GetString("PageTemplate.FileName");
			// The localized confirmation question is placed in a hidden input with id
			// confirmationText.
			ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("PageTemplate.ConfirmDelete") + "\">";

			//Set header texts
			lblHeader.Text = ResMan.GetString("PageTemplate.Header");
			// Rows are built only on first load; after a delete the redirect makes a fresh
			// request, so the list is rebuilt from the saved file.
			if (!this.Page.IsPostBack) 
			{
				// Display data
				DisplayPageTemplates();
			}
		}

		public void DeleteItem(object sender, DataGridCommandEventArgs e)
		{
			//Check that current user has delete permissions for MetaDesigner
			if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete") ) 
			{
				// if not redirect to access denied page
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
				return;
			}

			string filename = Convert.ToString(e.CommandArgument);
			XmlDocument doc = GetXML();
			// The command argument carries the template's file name, quoted with
			// PageTemplateEdit.XPathLiteral so names containing quotes still match.
			XmlNode template = doc.SelectSingleNode("/templates/template[@filename=" + PageTemplateEdit.XPathLiteral(filename) + "]");
			doc.SelectSingleNode("/templates").RemoveChild(template);
			doc.Save(Functions.GetMetadataPath() + "\\_PageTemplates\\pagetemplates.config");
			// Redirecting to the same URL reloads the page as a new request, so a browser refresh
			// does not repeat the delete postback.
			Response.Redirect(this.Page.Request.Url.ToString());
		}

		/// <summary>
		/// Method used for display page templates list
		/// </summary>
		private void DisplayPageTemplates() 
		{
			XmlDocument doc = GetXML();
			DataSet ds = new DataSet();
			DataRow newRow = null;
			XmlNode xNode;

			ds.Tables.Add(new DataTable());
			ds.Tables[0].Columns.Add(new DataColumn("Name"));
			ds.Tables[0].Columns.Add(new DataColumn("FileName"));

			foreach (XmlNode loopVariable in doc.SelectNodes("/templates/template"))
			{
				xNode = loopVariable;
				newRow = ds.Tables[0].NewRow();
				newRow["Name"] = xNode.SelectSingleNode("name").InnerText;
				newRow["FileName"] = xNode.Attributes["filename"].Value;
				ds.Tables[0].Rows.Add(newRow);
			} 
			BasicDataGrid1.DataSource = ds;
		}

		private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
		{
			ImageButton dtgBtnDelete = null;

			// Header, footer and separator rows have no delete button and are skipped.
			if ( ((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem)))
			{
				dtgBtnDelete = (ImageButton)((System.Web.UI.WebControls.TableRow)(e.Item)).Cells[0].FindControl("btnDelete");
				// If ConfirmDelete returns false, returning that value from onclick cancels the
				// postback.
				dtgBtnDelete.Attributes.Add("OnClick", "return ConfirmDelete();");
				//Assign hints
				dtgBtnDelete.Attributes.Add("title", deleteHint );
			}		
		}

		/// <summary>
		/// Load and return xml page templates file
		/// </summary>
		private XmlDocument GetXML() 
		{
			XmlDocument doc = new XmlDocument();
			doc.Load(Functions.GetMetadataPath() + "\\_PageTemplates\\pagetemplates.config");
			return doc;
		}
	}
}
