/*
 * Builds an editable tree from configuration.xml in the web application root and saves changed
 * values back. On each request Page_Load reads the file and GenerateTree walks it recursively. It
 * emits nested list markup with a text box for every key and records each key's file value in
 * mConfig. btnOK_Click runs after load and passes only the values that differ from the file to
 * ConfigManager.SetValue.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using System.Xml;
	using System.IO;
	using System.Collections;
	using System.Resources;

	using Kentico.Configuration;


	/// <summary>
	///		Summary description for Settings.
	/// </summary>
	public class Settings : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Button btnOK;
		protected Label lblError;
		protected Label lblHeader;
		protected Label lblInfo;
		protected System.Web.UI.WebControls.Panel pnlTree;
		private object designerPlaceholderDeclaration;

		#region "Variables"

		/// <summary>
		/// Configuration
		/// </summary>
		private Hashtable mConfig = new Hashtable(System.Collections.CaseInsensitiveHashCodeProvider.Default, System.Collections.CaseInsensitiveComparer.Default);

		#endregion


		#region "Init"

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
     
		#endregion


		/// <summary>
		/// Page Load
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!Functions.IsAuthorizedPerResource("E-Commerce", "Read"))
			{
				Functions.RedirectToAccessDenied("E-Commerce", "Read");
				return;
			}

			// Initialize labels   
			lblHeader.Text = ResMan.GetString("Settings.Header");
			lblError.Text = "";
			lblError.Visible = false;
			lblInfo.Text = "";
			lblInfo.Visible = false;

			btnOK.Text = ResMan.GetString("Settings.OK");

			// Load configuration xml file
			string file = Server.MapPath(Functions.AddWebApplicationPath("/configuration.xml"));
			// Without the file nothing is rendered and mConfig stays empty, so OK saves nothing.
			if (!File.Exists(file))
			{
				return;
			}

			XmlDocument doc = new XmlDocument();
			// External resources such as DTDs are not fetched while the file loads.
			doc.XmlResolver = null;
			XmlNodeList nodes = null;
			
			// Generate tree
			doc.Load(file);
			// Selects the element children of the root configuration element.
			nodes = doc.SelectNodes("/configuration/*");
			GenerateTree(nodes);
		}


		/// <summary>
		/// Ok Click
		/// </summary>
		private void btnOK_Click(object sender, System.EventArgs e)
		{
			if (!Functions.IsAuthorizedPerResource("E-Commerce", "Modify"))
			{
				Functions.RedirectToAccessDenied("E-Commerce", "Modify");
				return;
			}

			bool changesSaved = false;

			// Enumerate configuration hashtable and save changes
			foreach (DictionaryEntry de in mConfig)
			{
				string key = Convert.ToString(de.Key);
				string value = Convert.ToString(de.Value);

				// Each box was created with its key as its ID, so the key finds it; a key with no
				// matching box is skipped.
				TextBox txt =  (TextBox)this.FindControl(key);

				// Only edited values are written. For example, a file value of 10 with box text 10
				// leads to no save.
				if ((txt != null) && (txt.Text != value))
				{
					ConfigManager.SetValue(key, txt.Text);
					changesSaved = true;
				}
			}
			
			// Display message if some changes are saved
			if (changesSaved)
			{
				lblInfo.Text = ResMan.GetString("Settings.ChangesSaved");
				lblInfo.Visible = true;
			}
		}


		/// <summary>        
		/// Generate Tree
		/// </summary>
		private void GenerateTree(XmlNodeList nodes)
		{
			if (nodes != null)
			{
				foreach (XmlNode node in nodes)
				{
					// Names are compared in lower case, so "Key" and "GROUP" also match. Other
					// elements, including their children, are ignored.
					string name = node.Name.ToLower();
					
					// Process groups or keys in configuration
					if ((name == "group") || (name == "key"))
					{
						pnlTree.Controls.Add(new LiteralControl("<ul>"));
						// Every group and key needs a caption attribute, otherwise reading Value
						// fails with a null reference. Keys also need id and value.
						pnlTree.Controls.Add(new LiteralControl("<li>" + node.Attributes["caption"].Value));
						
						if (name == "key")
						{
							string key = node.Attributes["id"].Value;
							string value = node.Attributes["value"].Value;
							
							// Hashtable.Add throws on a repeated key id, including one that
							// differs only in case.
							mConfig.Add(key, value);
							
							TextBox txt = new TextBox();
							
							// On postback the text is left unset, so the box takes the posted
							// value that btnOK_Click compares with the file value.
							if (!this.IsPostBack)
							{
								txt.Text = value;
							}
							
							txt.ID = key;

							pnlTree.Controls.Add(new LiteralControl(" &nbsp; "));
							pnlTree.Controls.Add(txt);
						}

						pnlTree.Controls.Add(new LiteralControl("</li>"));

						if (node.HasChildNodes)
						{
							// Child nodes are rendered inside this item's list, giving one nested
							// ul per level.
							GenerateTree(node.ChildNodes);
						}
						
						pnlTree.Controls.Add(new LiteralControl("</ul>"));
					}
				}
			}
		}
	

		#region "Init"
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		#endregion
	}
}
