/*
 * Lists the query ids stored in one class's queries.config file and lets the user delete them.
 * Page_Load reads classid, looks up the class name and builds the file path on every request, sets
 * the localized texts, and fills the grid from the XML only on the first request. As each data row
 * binds, its delete button gets a confirmation prompt and a tooltip. DeleteItem removes the query
 * element whose id matches the command argument, saves the file, clears the cached metadata and
 * writes out a Reload() script.
 */
using System;
using System.Data;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class QueryList : System.Web.UI.Page
	{
	#region "Variables"
		
		/// <summary>
		/// These fields are set in Page_Load on every request, including the postback in which
		/// DeleteItem runs and reads path.
		/// </summary>
		private string path;
		private int classID;
		private string className;

		protected string editHint;
		protected string deleteHint;

		protected Label lblHeader;
		protected BasicDataGrid Grid1;
		protected Literal ltlConfirmScript;
		protected Literal ltlScript;

		// Placeholder declaration required by the Web Form Designer
		private object designerPlaceholderDeclaration;
		
	#endregion


	#region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new EventHandler(Page_Load);
			Grid1.ItemDataBound += new DataGridItemEventHandler(Grid1_ItemDataBound);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

	#endregion


	#region "Methods"
		
		/// <summary>
		/// Page Load
		/// </summary>
		private void Page_Load(object sender, EventArgs e)
		{
			// Check permissions
			if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
			{
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			} 

			// classid is required: an empty or missing value makes int.Parse throw. For classid=12
			// with class name "cms.article", the path is <metadata>\cms\article\queries.config.
			classID = int.Parse(Convert.ToString("") + Request.QueryString["classid"] + "");
			className = Convert.ToString(ClassInformationProvider.GetClassRow(classID, Functions.GetTreeProvider())["ClassName"]);
			path = Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\queries.config";

			editHint = ResMan.GetString("QueryList.EditHint");
			deleteHint = ResMan.GetString("QueryList.DeleteHint");

			Grid1.Columns[0].HeaderText = ResMan.GetString("QueryList.Action");
			Grid1.Columns[1].HeaderText = ResMan.GetString("QueryList.QueryID");

			// Renders the hidden confirmationText input that holds the localized prompt for the
			// ConfirmDelete() call on each delete button.
			ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("QueryList.ConfirmDelete") + "\">";

			lblHeader.Text = ResMan.GetString("QueryList.Header");

			// Display queries
			if (!Page.IsPostBack)
			{
				// The grid is filled only on the first request.
				DisplayQueries();
			}

		}

		/// <summary>
		/// Delete an item
		/// </summary>
		public void DeleteItem(Object sender, DataGridCommandEventArgs e)
		{
            // Check permissions
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
                return;
            }

			// Prepare the doc
			System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
			doc.Load(path);

			// The command argument is the query id, and the element is matched on its id
			// attribute.
			System.Xml.XmlNode query = doc.SelectSingleNode("/queries/query[@id='" + Convert.ToString(e.CommandArgument) + "']");

			doc.SelectSingleNode("/queries").RemoveChild(query);
			doc.Save(path);

			MetadataProvider.ClearMetadata();

			// The page reloads through client script after the file is saved.
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " Reload(); ";
			ltlScript.Text += "</script>";

		}

		/// <summary>
		/// Display the query names
		/// </summary>
		private void DisplayQueries()
		{

			System.Xml.XmlNode query = null;
			DataSet ds = new DataSet();
			DataRow dr = null;

			// Create an empty .config file if it doesn't exist
			System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
			// If the file is missing, it is created with an empty queries root, so the list shows
			// no rows and later loads of this path find the file.
			if (File.Exists(path))
			{
				doc.Load(path);
			}
			else
			{
				doc.LoadXml("<queries></queries>");
				doc.Save(path);
			}

			// Prepare the data table
			ds.Tables.Add(new DataTable());
			// FullQueryName is className plus "." plus the id, for example
			// "cms.article.selectall", which is the three-part form QueryEdit splits on dots.
			ds.Tables[0].Columns.Add(new DataColumn("QueryID"));
			ds.Tables[0].Columns.Add(new DataColumn("FullQueryName"));			

			// Prepare data
			foreach (System.Xml.XmlNode q in doc.SelectNodes("/queries/query"))
			{
				query = q;
				dr = ds.Tables[0].NewRow();
				dr["QueryID"] = query.Attributes["id"].Value;
				dr["FullQueryName"] = className + "." + query.Attributes["id"].Value;
				ds.Tables[0].Rows.Add(dr);
			}

			Grid1.DataSource = ds;
		}

		/// <summary>
		/// Grid data bounded - adds confirmation to the delete command
		/// </summary>
		private void Grid1_ItemDataBound(object sender, DataGridItemEventArgs e)
		{
			ImageButton delBtn = null;
			
			// Only Item and AlternatingItem rows get the delete prompt and tooltip.
			if ((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem))
			{
				delBtn = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                delBtn.Attributes.Add("OnClick", "return ConfirmDelete();");
                delBtn.Attributes.Add("title", deleteHint);
			}
		}

	#endregion
	}
}
