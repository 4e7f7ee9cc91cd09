/*
 * Lets a user view, generate and save the XML schema stored for one data class, which the classid
 * query string identifies. On first load it reads the class's schema file from the metadata folder
 * into the text box. The Generate button replaces that text with a schema built from the columns
 * of a named database table. OK passes the text to MetadataProvider.SetXMLSchema. The class name
 * is looked up once from the class ID and cached in ViewState, and the load, Generate and OK paths
 * all read it through GetClassName.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using System.Text.RegularExpressions;
	using Kentico.CMS.DataEngine;
	using Kentico.CMS.MetadataEngine;
	
	using System.Data.SqlClient;
	
	public class EditXMLSchema : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblError;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Label lblSchema;
		protected System.Web.UI.WebControls.Label lblGenerate;
		protected System.Web.UI.WebControls.Button btnGenerate;
		protected System.Web.UI.WebControls.TextBox txtTableName;
		protected System.Web.UI.WebControls.TextBox txtSchema;
		protected System.Web.UI.WebControls.Literal ltlScript;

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
			this.btnGenerate.Click += new System.EventHandler(this.btnGenerate_Click);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
		}
		
		#endregion
		private void Page_Load(object sender, System.EventArgs e)
		{
			//Check that current user has read permissions for MetaDesigner
			if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read") ) 
			{
				// if not redirect to access denied page
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			}

			// A missing or non-numeric classid makes int.Parse throw, so the page cannot load
			// without a numeric ID.
			int classID = int.Parse(""+Request.QueryString["classid"]);
			string className = GetClassName();
			string file = null;
			System.IO.StreamReader fs = null; 

			lblInfo.Text = "";
			lblError.Text = "";

			if (!this.Page.IsPostBack) 
			{
				// Dots in the class name become folders, so class cms.article maps to <metadata
				// path>\cms\article\schema.config; if no file exists the text box stays empty.
				file = MetadataProvider.GetMetadataPath() + "\\" + (""+className).Replace(".", "\\") + "\\schema.config";

				//Display xml schema file if present
				if (System.IO.File.Exists(file)) 
				{
					//Read schema file
					fs = System.IO.File.OpenText(file);
					txtSchema.Text = fs.ReadToEnd() ;
					fs.Close();
				}
				//Set label and buttons text
				lblHeader.Text = ResMan.GetString("EditXMLSchema.Header");
				lblGenerate.Text = ResMan.GetString("EditXMLSchema.LabelGenerate");
				btnGenerate.Text = ResMan.GetString("EditXMLSchema.ButtonGenerate");
				lblSchema.Text = ResMan.GetString("EditXMLSchema.XMLSchema");
				btnOK.Text = ResMan.GetString("EditXMLSchema.OK");
			}
		}


		/// <summary>
		/// Returns class name for current class ID using local cache
		/// </summary>
		private string GetClassName()
		{
			// Both null and an empty stored name count as not cached, so a class ID with no
			// matching row stores an empty string and is queried again on every call.
			if ( Convert.ToString(ViewState["classname"])+"" == "" ) 
			{
				GeneralConnection generalConn = new GeneralConnection(Functions.GetConnectionString());
				object[,] parameters = new object[1,3];
				DataSet ds = null;
				int classID = int.Parse(""+Request.QueryString["classid"]);

				parameters[0,0] = "@ID";
				parameters[0,1] = classID;
				ds = generalConn.ExecuteQuery("CMS.Class.Select", parameters);
				if (ds.Tables[0].Rows.Count > 0) 
				{
					ViewState["classname"] = ds.Tables[0].Rows[0]["classname"];
				} 
				else 
				{
					ViewState["classname"] = "";
				}
			}
			return Convert.ToString(ViewState["classname"]);
		}

		private void btnGenerate_Click(object sender, System.EventArgs e)
		{
			//Generate xml schema from current table

			//Accept only a plain table name
			if ( !Regex.IsMatch(""+txtTableName.Text, @"^[\w\.\[\]]+$") ) 
			{
				lblError.Text = ResMan.GetString("EditXMLSchema.Error.CannotGetSchema");
				return;
			}

			// The regex above allows only word characters, dots and square brackets, such as
			// dbo.[Article], because the name is joined straight into the query text.
			SqlConnection conn = new SqlConnection(Functions.GetConnectionString());
			// Only the schema is read: TOP 1 keeps the result small, and ORDER BY 1 sorts on the
			// first column.
			SqlDataAdapter da = new SqlDataAdapter("select top 1 * from "+txtTableName.Text+" order by 1 ", conn);
			DataSet ds = new DataSet();

			try 
			{
				conn.Open();

				// SchemaType.Mapped with the class name as the source table makes the generated
				// schema name its table after the class rather than after the database table.
				da.FillSchema(ds, SchemaType.Mapped, GetClassName());
				// A schema produced as a .NET string declares utf-16 encoding, so it is rewritten
				// to utf-8 before display.
				txtSchema.Text = (""+ds.GetXmlSchema()).Replace("utf-16", "utf-8");

				conn.Close();
			} 
			catch 
			{
				// Any failure, such as an unknown table, shows the same generic error and leaves
				// the schema text unchanged.
				lblError.Text = ResMan.GetString("EditXMLSchema.Error.CannotGetSchema");
			}
		}

		private void btnOK_Click(object sender, System.EventArgs e)
		{
			// Saving needs Modify permission on top of the Read check in Page_Load.
			if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify") ) 
			{
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
				return;
			}

			if ( (""+txtSchema.Text.Trim()) == "" ) 
			{
				lblError.Text = ResMan.GetString("EditXMLSchema.Error.NoSchema");
			} 
			else 
			{
				try 
				{
					MetadataProvider.SetXMLSchema(GetClassName(), txtSchema.Text);
					lblInfo.Text = ResMan.GetString("EditXMLSchema.ChangesSaved");
				} 
				
				catch( Exception ex )
				{
					// The exception message is appended so the user sees why SetXMLSchema failed.
					lblError.Text = ResMan.GetString("EditXMLSchema.Error.CannotSaveSchema") + " " + ex.Message.ToString();
				}
			}
		}		
	}
}
