/*
 * Edits one entry of the page template list, or adds a new one; the list is kept in the XML file
 * _PageTemplates\pagetemplates.config under the metadata path. Page_Load works out which template
 * is being edited and stores that in filename. It also configures the FCKeditor used for the
 * description and, on first load, fills the form from the matching template element. OK reloads
 * the file, checks permissions and input, then creates or updates the element and saves the whole
 * document. The saved file name is written back to ViewState so later saves target the renamed
 * entry, and XPathLiteral quotes user values for every XPath query, including those on the list
 * page.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Configuration;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using System.Xml;
	
	public class PageTemplateEdit : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblError;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Label lblPageTemplateName;
		protected System.Web.UI.WebControls.Label lblPageTemplateFileName;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Button btnCancel;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Label lblPageTemplateDescription;
		protected System.Web.UI.WebControls.TextBox txtPageTemplateName;
		protected System.Web.UI.WebControls.TextBox txtPageTemplateFileName;
		protected Kentico.FCKeditorV2.FCKeditor txtPageTemplateDescription;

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
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
		}
		
		#endregion
		/// <summary>
		/// Filename attribute of the template being edited; empty means a new template is being
		/// created.
		/// </summary>
		protected string filename;

		private void Page_Load(object sender, System.EventArgs e)
		{
			//Check that current user has read permissions for MetaDesigner
			if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read") ) 
			{
				// if not redirect to access denied page
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			}
			if ( ""+Request.QueryString["filename"]+"" != "" ) 
			{
				// The query string is used only the first time; afterwards ViewState wins, because
				// btnOK_Click replaces it with the saved file name when a template is renamed.
				if ( ViewState["filename"] == null ) 
				{
					filename = ""+Request.QueryString["filename"]+"";
					ViewState["filename"] = filename;
				} 
				else 
				{
					filename = Convert.ToString(ViewState["filename"]);
				}
			} 
			else 
			{
				// Without a query string the ViewState value is used, which is empty on first load
				// and so starts a new template.
				filename = ""+ Convert.ToString(ViewState["filename"])+"";
			}
			lblError.Text = "";
			lblError.Visible = false;
			lblInfo.Text = "";
			lblInfo.Visible = false;
			lblHeader.Text = ResMan.GetString("PageTemplateEdit.Header");
			lblPageTemplateDescription.Text = ResMan.GetString("PageTemplateEdit.TemplateDescription");
			lblPageTemplateFileName.Text = ResMan.GetString("PageTemplateEdit.TemplateFileName");
			lblPageTemplateName.Text = ResMan.GetString("PageTemplateEdit.TemplateName");
			btnOK.Text = ResMan.GetString("PageTemplateEdit.OK");
			btnCancel.Text = ResMan.GetString("PageTemplateEdit.Cancel");

			// WYSIWYG editor
			string rootPath = ConfigurationSettings.AppSettings["CMSDeskVirtualPath"];
			
			// Retrieve cmsdesk virtual path from the web.config file
			rootPath = ConfigurationSettings.AppSettings["CMSDeskVirtualPath"];
			if (""+rootPath == "") 
			{
				//If custom path is not set use default
				rootPath = "~/cmsdesk";
			}
			// ResolveUrl turns the ~ path into an application-relative URL, and a trailing slash
			// is added so the editor paths below can be appended directly.
			string cmsdeskPath = this.ResolveUrl(rootPath);
			if (!cmsdeskPath.EndsWith("/")) 
			{
				cmsdeskPath += "/";
			}
			txtPageTemplateDescription.BasePath = cmsdeskPath + "aspnet_client/FCKEditor/";	
			// Only the exact string "true" selects the file manager as image browser; any other
			// value, or none, uses the content tree selector in a 1000-pixel-wide window.
			if ((ConfigurationSettings.AppSettings["CMSUseFileManagerForImages"] != null) && (ConfigurationSettings.AppSettings["CMSUseFileManagerForImages"] == "true")) 
			{
				txtPageTemplateDescription.Config["ImageBrowserURL"] = cmsdeskPath + "FileManager/FileManagerFrameset.aspx?style=selectimage";
			} 
			else 
			{
				txtPageTemplateDescription.Config["ImageBrowserURL"] = cmsdeskPath + "Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=file&style=selectimage";
				txtPageTemplateDescription.Config["ImageBrowserWindowWidth"] = "1000";
			}
			txtPageTemplateDescription.Config["LinkBrowserURL"] = cmsdeskPath + "Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=link";
			txtPageTemplateDescription.Config["FlashBrowserURL"] = cmsdeskPath + "/Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=file&style=selectimage";

			//Get template data from XML
			if ( ( Page.IsPostBack == false ) & ( ""+filename+"" != "" ) ) 
			{
				XmlDocument doc = GetXML();
				// If no template has this file name, the form stays empty.
				XmlNode template = doc.SelectSingleNode("/templates/template[@filename=" + XPathLiteral(filename) + "]");
				if ( template != null) 
				{
					txtPageTemplateName.Text = template.SelectSingleNode("name").InnerText;
					txtPageTemplateFileName.Text = template.Attributes["filename"].Value;
					txtPageTemplateDescription.Value = template.SelectSingleNode("description").InnerText;
				}
			}
		}

		private void btnOK_Click(object sender, System.EventArgs e)
		{
			 // Save data
			XmlDocument doc = null;

			doc = GetXML();
			XmlNode template = null;

			// Creating a template needs Create permission; changing an existing one needs Modify.
			if ( ( "" +  filename + "" ) == "" )
			{
				if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create") ) 
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
					return;
				}
			} 
			else 
			{
				if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify") ) 
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
					return;
				}
			}
			string errorMessage = "";
			string infoMessage = null;

			//Validate input values
			if ( (""+txtPageTemplateName.Text.Trim()) == "" ) 
			{
				errorMessage += ResMan.GetString("PageTemplateEdit.ErrorEmptyPageTemplateName") + " ";
			}
			if ( (""+txtPageTemplateFileName.Text.Trim()) == "" ) 
			{
				errorMessage += ResMan.GetString("PageTemplateEdit.ErrorEmptyPageTemplateFileName") + " ";
			}
			if( (""+errorMessage) == "" ) 
			{
				// The duplicate check runs for a new template or when the file name was changed;
				// keeping the same name skips it, since the only match would be the template
				// itself. The comparison is case sensitive, so renaming a.aspx to A.ASPX counts as
				// a change.
				if ( ((""+filename+"" == "") | (""+filename+"" != "" & !(filename.Equals( txtPageTemplateFileName.Text )))) && ( doc.SelectNodes("/templates/template[@filename=" + XPathLiteral(txtPageTemplateFileName.Text) + "]").Count > 0) )
				{
					errorMessage += ResMan.GetString("PageTemplateEdit.ErrorExistingPageTemplateFileName") + " ";
				}

				if ( (""+errorMessage) == "" ) 
				{
					//Add template node element only if current template is NEW
					if ( (""+filename) == "" ) 
					{
						// A new element gets an empty filename attribute plus empty name and
						// description children, so the shared assignments below fill it the same
						// way as an existing template.
						template = doc.CreateElement("template");
						doc.SelectSingleNode("/templates").AppendChild(template);				
						template.Attributes.Append(doc.CreateAttribute("filename"));
						template.AppendChild(doc.CreateElement("name"));
						template.AppendChild(doc.CreateElement("description"));
					} 
					else 
					{
						template = doc.SelectSingleNode("/templates/template[@filename=" + XPathLiteral(filename) + "]");               
					}

					//set values
					template.Attributes["filename"].Value = txtPageTemplateFileName.Text;
					template.SelectSingleNode("name").InnerText = txtPageTemplateName.Text;
					template.SelectSingleNode("description").InnerText = txtPageTemplateDescription.Value;
					// The whole document is written back to the same path that GetXML reads from.
					doc.Save(Functions.GetMetadataPath() + "\\_PageTemplates\\pagetemplates.config");
					// Storing the new file name makes the next save update this entry instead of
					// adding another.
					ViewState["filename"] = txtPageTemplateFileName.Text;
					infoMessage = ResMan.GetString("PageTemplateEdit.ChangesSaved");
				}
			}			

			//Show validation result
			if ( (""+errorMessage) != "" ) 
			{
				lblError.Text = errorMessage;
				lblError.Visible = true;
			}
			if ( (""+infoMessage) != "" ) 
			{
				lblInfo.Text = infoMessage;
				lblInfo.Visible = true;
			}
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			//Return to list
			ltlScript.Text = "<script language=\"javascript\">";
			// The script runs on the next render and calls a client-side Cancel function to return
			// to the list.
			ltlScript.Text += " Cancel(); ";
			ltlScript.Text += "</script>";
		}

		/// <summary>
		/// Load and return xml page templates file
		/// </summary>
		private XmlDocument GetXML() 
		{
			XmlDocument doc = new XmlDocument();
			// Load throws if the file is missing or is not well-formed XML, and the handlers in
			// this page do not catch that.
			doc.Load(Functions.GetMetadataPath() + "\\_PageTemplates\\pagetemplates.config");
			return doc;
		}

		/// <summary>
		/// Return the value as a quoted XPath string literal
		/// </summary>
		internal static string XPathLiteral(string value) 
		{
			// Examples: abc becomes 'abc'; it's contains a single quote and becomes "it's"; a'b"c
			// contains both kinds and becomes concat('a',"'",'b"c'), with each single quote
			// emitted as a separate double-quoted piece.
			if (value.IndexOf("'") < 0) 
			{
				return "'" + value + "'";
			}
			if (value.IndexOf("\"") < 0) 
			{
				return "\"" + value + "\"";
			}
			return "concat('" + value.Replace("'", "',\"'\",'") + "')";
		}
	}
}
