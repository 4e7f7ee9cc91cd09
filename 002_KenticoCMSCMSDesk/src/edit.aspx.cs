/*
 * Hosts the CMSForm that creates or updates a document. On the first request Page_Load resolves
 * the document and its language version and checks rights. For inserts it also checks whether the
 * new class is allowed under the parent. It then configures CMSForm1 or redirects to a custom edit
 * page set for the class; postbacks only clear resized images of file documents. The form calls
 * back CheckPermissions, which repeats the checks with Modify rights, and AfterSave, which
 * refreshes the content tree through client script. Both read the action and nodeculture fields
 * that Page_Load sets earlier in every request.
 */
using System;
using System.Data;
using System.Configuration;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.VisualBasic;

using Kentico.CMS.DataEngine;
using Kentico.CMS.Form;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
	public class Edit : System.Web.UI.Page
	{
		protected string action = null;
		protected string idpath = null;
		protected string classname = null;
		protected string nodeculture = null;
		protected string defaultCultureIDPath = null;

		protected Literal ltlSetModeScript;
		/// <summary>
		/// txtNativeIDPath and txtMode keep the document's idpath and "insert" or "edit" across
		/// postbacks, because TextBox text travels back with the posted form.
		/// </summary>
		protected TextBox txtNativeIDPath;
		protected TextBox txtMode;
		protected Label lblHeader;
		protected Label lblInfo;
		protected CMSForm CMSForm1;
		protected Literal ltlScript;

		#region "Page events"

		private void Page_Init(object sender, EventArgs e)
		{
			// CODEGEN: This method call is required by the Web Form Designer
			// Do not modify it using the code editor.
			InitializeComponent();
		}
		 

		#region "Web Form Designer generated code"
		private System.Object designerPlaceholderDeclaration;

		override protected void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion


		private void Page_Load(System.Object sender, System.EventArgs e)
		{
			// Register form event handlers
			CMSForm1.OnCheckPermissions += CheckPermissions;
			// The handlers are attached on every request, postbacks included, because event
			// subscriptions are not kept between requests.
			CMSForm1.OnAfterSave += AfterSave;
			
			TreeProvider tree = null;
			TreeNode node = null;
			string editControl = null;
			string originalAliasPath = null;
			int parentNodeClassID = 0;
			DataRow classRow = null;
			int childClassID = 0;

			ltlScript.Text = "";
			idpath = "" + Request.QueryString["IDPath"];
			action = "" + Request.QueryString["action"] + "";
			classname = "" + Request.QueryString["classname"];
			nodeculture = "" + Request.QueryString["culture"];
			defaultCultureIDPath = "" + Request.QueryString["defaultcultureidpath"] + "";
		   
			// A non-empty culture parameter is remembered in the session as CMSPreferredCulture.
			if ("" + nodeculture != "")
			{
				Session["CMSPreferredCulture"] = nodeculture;
			}

			if (!IsPostBack)
			{
				// On first load the script asks the header frame two levels up to switch to edit
				// mode. The empty catch keeps the page working when it is not inside that
				// frameset.
				ltlSetModeScript.Text = "<script language=\"JavaScript\">\r\n";
				ltlSetModeScript.Text += " try \r\n";
				ltlSetModeScript.Text += " { \r\n";
				ltlSetModeScript.Text += "  parent.parent.frames['header'].SetMode('edit'); \r\n";
				ltlSetModeScript.Text += " } \r\n";
				ltlSetModeScript.Text += " catch (e)\r\n";
				ltlSetModeScript.Text += " { \r\n";
				ltlSetModeScript.Text += " } \r\n";
				ltlSetModeScript.Text += "</script>\r\n";
			}
			else
			{
				ltlSetModeScript.Text = "";
			}

			tree = Functions.GetTreeProvider();
			CMSForm1.TreeProvider = tree;

			// Get current language
			string language = Functions.GetPreferredUICulture().Name;

			if (!IsPostBack)
			{
				tree = Functions.GetTreeProvider();

				node = null;
				editControl = null;
				if (action.ToLower() == "insert")
				{
					lblHeader.Text = ResMan.GetString("ContentEdit.HeaderCreateDoc");					
				}
				else
				{
					lblHeader.Text = ResMan.GetString("ContentEdit.Header");

					node = tree.SelectSingleNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode);
					// A missing document hides the form and stops here, before any permission
					// check.
					if (node == null)
					{
						CMSForm1.Visible = false;
						return;
					}
					if (Functions.UseMultilingualSupport() & "" + nodeculture != "")
					{
						originalAliasPath = Convert.ToString(node.GetValue("AliasPath"));
						node = tree.SelectSingleNode("/" + nodeculture + Functions.RemoveCultureFromAliasPath(originalAliasPath), TreeEngine.TreePathTypeEnum.MultipleNodes);
						if (node == null)
						{
							Response.Redirect("NewCultureVersion.aspx?idpath=" + idpath + "&aliaspath=" + originalAliasPath + "&culture=" + nodeculture);
							return;
						}
						// From here on idpath names the language version, which is what the form
						// selects and the checks test.
						idpath = Convert.ToString(node.GetValue("idpath"));
					}
					classname = node.ClassName;
                    // Store the original AliasPath for checking if there is difference
					ViewState["oldAliasPath"] = node.GetValue("AliasPath");
				}
				lblHeader.Text = lblHeader.Text + " - " + Convert.ToString(ClassInformationProvider.GetClassRow(classname, tree)["ClassDisplayName"]);

				// A non-empty CMSEditPage setting on the class means the document is edited on
				// that page instead of in CMSForm1.
				editControl = Strings.Trim("" + MetadataProvider.GetSettingsValue(classname, "CMSEditPage"));
				txtNativeIDPath.Text = idpath;
				txtMode.Text = action.ToLower();

				// Check security				
				if (action.ToLower() == "insert")
				{
					if (!(Functions.IsAuthorizedPerClass(classname, "Create") || Functions.IsAuthorizedPerResource("CMS.Content", "Create") || Functions.IsAuthorizedPerNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Create)))
					{
						Functions.RedirectToAccessDenied(idpath, "Read document (edit.aspx)");
						return;
					}

                    // Check allowed child type					
					node = tree.SelectSingleNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode);
					if (node != null)
					{
						parentNodeClassID = Convert.ToInt32(node.GetValue("ClassID"));
						classRow = ClassInformationProvider.GetClassRow(classname, tree);
						if (classRow != null)
						{
							childClassID = Convert.ToInt32(classRow["ClassID"]);

							if (!CheckAllowedChildType(parentNodeClassID, childClassID))
							{
								Response.Redirect("new.aspx?idpath=" + idpath + "&action=insert&classname=" + classname);
							}
						}
					}


				}
				else
				{
					if (!(Functions.IsAuthorizedPerNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Read) || Functions.IsAuthorizedPerResource("CMS.Content", "Read")))
					{
						Functions.RedirectToAccessDenied(idpath, "Read document (edit.aspx)");
						return;
					}
				}

				if ("" + editControl == "")
				{
					if (action.ToLower() == "insert")
					{
						CMSForm1.FormMode = FormModeEnum.Insert;
						// New documents use the form named after the class plus ".default", for
						// example "cms.news.default".
						CMSForm1.FormName = classname + ".default";
					}
					else
					{
						CMSForm1.FormMode = FormModeEnum.Update;
					}
                    // SelectPath is the parent when inserting and the document itself when
                    // updating.
                    CMSForm1.SelectPath = idpath;
					CMSForm1.SelectPathType = TreeEngine.TreePathTypeEnum.SingleNode;

					// The editor support folder depends on the CMSWysiwygEditor setting, compared
					// trimmed and in lower case; a missing or different value selects the second
					// folder.
					if (ConfigurationSettings.AppSettings["CMSWysiwygEditor"] != null && ConfigurationSettings.AppSettings["CMSWysiwygEditor"].ToLower().Trim() == "fckeditor")
					{
						CMSForm1.FreeTextBoxSupportFolder = "../aspnet_client/FCKEditor/";
					}
					else
					{
						CMSForm1.FreeTextBoxSupportFolder = "../aspnet_client/FreeTextBox/";
					}

					CMSForm1.Visible = true;
				}
				else
				{
					lblInfo.Text = ResMan.GetString("ContentEdit.Redirect");
					if (action == "insert")
					{
						// The custom page receives the idpath and the mode; only inserts also
						// forward copydefaultculture.
						Response.Redirect(editControl + "?idpath="+idpath+"&action=insert&defaultcultureidpath="+Request.QueryString["defaultcultureidpath"]+"&copydefaultculture="+Request.QueryString["copydefaultculture"]);
					}
					else
					{
						Response.Redirect(editControl + "?idpath="+idpath+"&action=edit&defaultcultureidpath="+Request.QueryString["defaultcultureidpath"]);
					}
				}

                // With copydefaultculture=1 the form takes its default values from the
                // default-culture document named by defaultcultureidpath.
                if (Functions.UseMultilingualSupport() && Request.QueryString["copydefaultculture"] != null && Request.QueryString["copydefaultculture"].Trim() == "1")
				{
					CMSForm1.DefaultValuesIdPath = defaultCultureIDPath;
				}
			}
			else
			{
				// Delete all fixed resized Images when you edit the parameters of an image
				tree = Functions.GetTreeProvider();
				TreeNode originalNode = null;
				// On postback idpath is the raw query value, so this looks up the document that
				// the idpath parameter names.
				originalNode = tree.SelectSingleNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode);
				if (originalNode != null)
				{
					// Only documents of class cms.file, compared case-insensitively, have their
					// resized images removed, using the stored alias path and file name.
					if (originalNode.ClassName.ToLower() == "cms.file")
					{
						Functions.deleteAllResizedImages(Convert.ToString(originalNode.GetValue("AliasPath")), Convert.ToString(originalNode.GetValue("FileName")));
					}
				}
			}
		}


		/// <summary>
		/// CMSForm1 calls this through OnCheckPermissions. It reads idpath and classname from the
		/// query string again into locals and repeats the language-version lookup. When the user
		/// lacks rights, it sets StopProcessing before redirecting.
		/// </summary>
		private void CheckPermissions()
		{
            string className = null;

			// Check the item to be saved
			string idpath = "" + Request.QueryString["idpath"];
			className = "" + Request.QueryString["classname"];

			TreeNode node = null;
			TreeProvider tree = Functions.GetTreeProvider();

            // Multilingual support
			string originalAliasPath = null;
			node = tree.SelectSingleNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode);
			// nodeculture is the field that Page_Load set earlier in this request.
			if (Functions.UseMultilingualSupport() & "" + nodeculture != "")
			{
				originalAliasPath = Convert.ToString(node.GetValue("AliasPath"));
				node = tree.SelectSingleNode("/" + nodeculture + Functions.RemoveCultureFromAliasPath(originalAliasPath), TreeEngine.TreePathTypeEnum.MultipleNodes);
				if (node == null)
				{
					Response.Redirect("NewCultureVersion.aspx?idpath=" + idpath + "&aliaspath=" + originalAliasPath + "&culture=" + nodeculture);
					return;
				}
				idpath = Convert.ToString(node.GetValue("idpath"));
			}

			if (action.ToLower() == "insert")
			{
				if (!(Functions.IsAuthorizedPerClass(className, "create") || Functions.IsAuthorizedPerResource("CMS.Content", "Create") || Functions.IsAuthorizedPerNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Create)))
				{
					CMSForm1.StopProcessing = true;
					Functions.RedirectToAccessDenied(idpath, "Create document (edit.aspx)");
					return;
				}
			}
			else
			{
				// Saving changes needs Modify, which is stricter than the Read check Page_Load
				// applies to viewing.
				if (!(Functions.IsAuthorizedPerNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Modify) || Functions.IsAuthorizedPerResource("CMS.Content", "Modify")))
				{
					CMSForm1.StopProcessing = true;
					Functions.RedirectToAccessDenied(idpath, "Edit document (edit.aspx)");
					return;
				}
			}

            // Multilingual support
            // Update node alias according to the default culture version node alias
            if (Functions.UseMultilingualSupport() & "" + defaultCultureIDPath != "")
            {
                TreeNode defaultCultureNode = null;
                string defaultCultureAlias = null;
                tree = Functions.GetTreeProvider();
                // A language version takes the NodeAlias of the default-culture document, so the
                // versions share one alias.
                defaultCultureNode = tree.SelectSingleNode(defaultCultureIDPath, TreeEngine.TreePathTypeEnum.SingleNode);
                defaultCultureAlias = Convert.ToString(defaultCultureNode.GetValue("NodeAlias"));
                CMSForm1.BasicForm.DataRow["NodeAlias"] = defaultCultureAlias;
            }
		}


		/// <summary>
		/// CMSForm1 calls this through OnAfterSave.
		/// </summary>
		private void AfterSave()
		{
            string defaultCultureIDPath = "";

            // This local shadows the field of the same name and reads the same query value.
            defaultCultureIDPath = "" + Request.QueryString["defaultcultureidpath"] + "";

            // Make sure that the AliasPath doesn't collide with the existing virtual URL
            Functions.EnsureFriendlyURL(Convert.ToString(CMSForm1.BasicForm.DataRow["AliasPath"]), Convert.ToString(ViewState["oldAliasPath"]));

			// Refresh the content tree in the header frame
			ltlScript.Text = "<script language=\"javascript\">";
			// closeandupdate=1 takes precedence over the action and only reloads the selected tree
			// node.
			if ("" + Request.QueryString["closeandupdate"] == "1")
			{
				ltlScript.Text += " parent.parent.frames['header'].ReloadSelectedNode(); ";
			}
			else if (action == "insert")
			{
				// When a language version is saved with a default-culture document given, no
				// refresh call is written and the script block stays empty.
				if (!(Functions.UseMultilingualSupport() & "" + defaultCultureIDPath != ""))
				{
					ltlScript.Text += " if (top.frames['desktop']) {\r\n";
					// The desktop check lets the call work both inside a desktop frameset and when
					// the header frame sits directly under top. The new document's idpath and the
					// parent idpath are escaped by ScriptStringEncode before they go into the
					// JavaScript string literals.
					ltlScript.Text += "     top.frames['desktop'].frames['header'].RefreshAfterInsert('" + ScriptStringEncode(Convert.ToString(CMSForm1.BasicForm.DataRow["idpath"])) + "', '" + ScriptStringEncode(idpath) + "'); ";
					ltlScript.Text += " }\r\n";
					ltlScript.Text += " else {\r\n";
					ltlScript.Text += "     top.frames['header'].RefreshAfterInsert('" + ScriptStringEncode(Convert.ToString(CMSForm1.BasicForm.DataRow["idpath"])) + "', '" + ScriptStringEncode(idpath) + "'); ";
					ltlScript.Text += " }\r\n";
				}
			}
			else
			{
				if (!(Functions.UseMultilingualSupport() & "" + defaultCultureIDPath != ""))
				{
					ltlScript.Text += " if (top.frames['desktop']) {\r\n";
					ltlScript.Text += "     top.frames['desktop'].frames['header'].ReloadSelectedNode(); ";
					ltlScript.Text += " }\r\n";
					ltlScript.Text += " else {\r\n";
					ltlScript.Text += "     top.frames['header'].ReloadSelectedNode(); ";
					ltlScript.Text += " }\r\n";
				}
			}
			ltlScript.Text += "</script>";

			// After the first insert the fields switch to the saved document and to edit mode, so
			// this branch runs only once.
			if (txtMode.Text == "insert")
			{
				txtNativeIDPath.Text = Convert.ToString(CMSForm1.BasicForm.DataRow["idpath"]);
				txtMode.Text = "edit";
			}
		}

		#region "Private methods"

		private static string ScriptStringEncode(string value)
		{
			if (value == null)
			{
				return "";
			}
			StringBuilder sb = new StringBuilder(value.Length);
			foreach (char c in value)
			{
				if ((c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z') || (c >= '0' && c <= '9'))
				{
					sb.Append(c);
				}
				else
				{
					sb.Append("\\u").Append(((int)c).ToString("x4"));
				}
			}
			return sb.ToString();
		}

		/// <summary>
		/// Runs the cms.allowedchildclasses.selectallowed query filtered by both class IDs; any
		/// returned row means the child class is allowed, and an empty result means it is not.
		/// </summary>
		private bool CheckAllowedChildType(int parentClassID, int childClassID)
		{
			// Create connection to database
			GeneralConnection connection = new GeneralConnection(Functions.GetConnectionString());
			DataSet ds = null;

			ds = connection.ExecuteQuery("cms.allowedchildclasses.selectallowed", null, " parentClassID = '" + parentClassID + "' AND childClassID = '" + childClassID + "' ");

			// The query must return at least one table, or Tables[0] throws.
			if (ds.Tables[0].Rows.Count > 0)
			{
				return true;
			}
			else
			{
				return false;
			}
		}

		#endregion
		#endregion
	}
}
