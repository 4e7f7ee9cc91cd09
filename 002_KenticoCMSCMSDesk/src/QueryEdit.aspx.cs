/*
 * Creates or edits one named query, stored as a query element in a per-class queries.config file
 * under the metadata path. On every request Page_Load works out the query id, class name, class ID
 * and file path from the query string. The mode ("modify" or "create") and the query's original id
 * are kept in ViewState across postbacks, and on the first request in modify mode the form is
 * filled from the XML element. btnOK_Click checks the matching permission, validates the input,
 * writes the id, text, type and transaction attributes, saves the file and clears the cached
 * metadata. After a create, the page switches to modify mode so that later saves update the same
 * element.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class QueryEdit : System.Web.UI.Page
	{
	#region "Variables"
		
		protected Label lblHeader;
		protected Label lblError;
		protected Label lblInfo;
		protected Button btnOK;
		protected Button btnCancel;
		protected Literal ltlScript;
		protected Label lblQueryName;
		protected Label lblQueryText;
		protected TextBox txtQueryText;
		protected Label lblQueryType;
		protected ListBox lstQueryType;
		protected Label lblRequiresTransaction;
		protected CheckBox chkRequiresTransaction;
		protected TextBox txtQueryID;

		// Placeholder declaration required by the Web Form Designer
		private object designerPlaceholderDeclaration;

		/// <summary>
		/// These four fields do not survive postbacks, so Page_Load computes them again on every
		/// request before any button handler reads them.
		/// </summary>
		private string queryID;
		private string className;
		private int classID;
		private string path;
		
	#endregion


	#region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new EventHandler(Page_Load);
			btnOK.Click += new EventHandler(btnOK_Click);
			btnCancel.Click += new EventHandler(btnCancel_Click);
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

			// A missing action counts as modify. In that case queryid must have three dotted
			// parts: queryid=cms.article.selectall gives queryID "selectall", className
			// "cms.article" and path <metadata>\cms\article\queries.config.
			if (Convert.ToString("") + Request.QueryString["action"] != "insert")
			{
				// Modify query
				queryID = "" + Request.QueryString["queryid"].Split('.')[2];
				path = Functions.GetMetadataPath() + "\\" + Request.QueryString["queryid"].Split('.')[0] + "\\" + Request.QueryString["queryid"].Split('.')[1] + "\\queries.config";
				// The mode is set to modify on every request of this kind.
				ViewState["mode"] = "modify";

				className = Request.QueryString["queryid"].Split('.')[0] + "." + Request.QueryString["queryid"].Split('.')[1];
				classID = Convert.ToInt32(ClassInformationProvider.GetClassRow(className, Functions.GetTreeProvider())["ClassID"]);
			}
			else if (Convert.ToString("") + Request.QueryString["classid"] + "" != "")
			{
				// Create query
				if (Convert.ToString(ViewState["mode"]) + "" == "")
				{
					// The mode is set only when ViewState has none yet. After a successful create,
					// btnOK_Click sets it to "modify", and that value is kept on later postbacks.
					ViewState["mode"] = "create";
				}

				queryID = "";
				classID = int.Parse(Convert.ToString("") + Request.QueryString["classid"] + "");
				className = Convert.ToString(ClassInformationProvider.GetClassRow(classID, Functions.GetTreeProvider())["ClassName"]);
				// The first two dotted parts of the class name become the folder levels of the
				// path.
				path = Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\queries.config";
			}

			if (!Page.IsPostBack)
			{
				// The original id is recorded once. btnOK_Click uses it to find the element to
				// update and to tell whether the user renamed the query.
				ViewState["originalQueryID"] = queryID;
			}

			lblError.Text = "";
			lblInfo.Text = "";
			lblHeader.Text = ResMan.GetString("QueryEdit.Header");
			lblQueryName.Text = ResMan.GetString("QueryEdit.QueryName");
			lblQueryText.Text = ResMan.GetString("QueryEdit.QueryText");
			lblQueryType.Text = ResMan.GetString("QueryEdit.QueryType");
			lblRequiresTransaction.Text = ResMan.GetString("QueryEdit.RequiresTransaction");
			btnOK.Text = ResMan.GetString("QueryEdit.OK");
			btnCancel.Text = ResMan.GetString("QueryEdit.Cancel");

			if (!Page.IsPostBack)
			{
				// The two list items are added only on the first request; after that the ListBox
				// view state keeps them.
				lstQueryType.Items.Add(new ListItem(ResMan.GetString("QueryEdit.QueryTypeText"), "querytext"));
				lstQueryType.Items.Add(new ListItem(ResMan.GetString("QueryEdit.QueryTypeSP"), "sp"));
			}

			if (!Page.IsPostBack & Convert.ToString(ViewState["mode"]) == "modify")
			{
				// Get the query info
				System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
				doc.Load(path);
				System.Xml.XmlNode query = doc.SelectSingleNode("/queries/query[@id='" + queryID + "']");

				// Display query data
				txtQueryID.Text = queryID;
				txtQueryText.Text = query.InnerText;
				// The checkbox is ticked only for a transaction attribute equal to "true", in any
				// letter case; if the attribute is missing, the box is cleared.
				if (query.Attributes["transaction"] != null && query.Attributes["transaction"].Value.ToLower() == "true")
				{
					chkRequiresTransaction.Checked = true;
				}
				else
				{
					chkRequiresTransaction.Checked = false;
				}

				// A type of "sp" in any letter case selects the stored-procedure entry; any other
				// value, or no type attribute, selects query text.
				if (query.Attributes["type"] != null && query.Attributes["type"].Value.ToLower() == "sp")
				{
					lstQueryType.SelectedValue = "sp";
				}
				else
				{
					lstQueryType.SelectedValue = "querytext";
				}

			}

		}

		/// <summary>
		/// OK button clicked
		/// </summary>
		private void btnOK_Click(object sender, EventArgs e)
		{
			// The permission checked depends on the mode kept in ViewState: create needs Create,
			// and any other mode needs Modify.
			if (Convert.ToString(ViewState["mode"]) == "create")
			{
				// Check "create" permission
				if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create"))
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
					return;
				}
			}
			else
			{
				// Check "modify" permission
				if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
					return;
				}
			}

			string errorMessage = "";

			// Prepare the doc
			System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
			doc.Load(path);

			System.Xml.XmlNode query = null;

			// Each failed check appends a message, so one click can report an empty id and an
			// empty query text together.
			if (txtQueryID.Text.Trim() + "" == "")
			{
				errorMessage += ResMan.GetString("QueryEdit.ErrorEmptyQueryID") + " ";
			}
			else if ((txtQueryID.Text.Trim().ToLower() != ("" + Convert.ToString(ViewState["originalQueryID"])).Trim().ToLower()) && doc.SelectSingleNode("/queries/query[@id='" + txtQueryID.Text.Trim().ToLower() + "']") != null)
			{
				// The duplicate lookup runs only when the trimmed, lowercased id differs from the
				// original. Changing "selectall" to "SelectAll" therefore skips it, while changing
				// it to an id that already exists is rejected.
				errorMessage += ResMan.GetString("QueryEdit.ErrorExistingQueryID");
			}

			if (txtQueryText.Text.Trim() + "" == "")
			{
				errorMessage += ResMan.GetString("QueryEdit.ErrorEmptyQuery") + " ";
			}

			// Errors are shown here, and the save block below runs only when no message was
			// collected.
			if ("" + errorMessage != "")
			{
				lblError.Text = errorMessage;
			}

			if ("" + errorMessage == "")
			{
				// Prepare the node
				txtQueryID.Text = txtQueryID.Text.ToLower().Trim();
				// At this point the id box has already been lowercased and trimmed. Create mode
				// builds a new element with an empty id attribute; modify mode finds the existing
				// element by its original id.
				if (Convert.ToString(ViewState["mode"]) == "create")
				{
					query = doc.CreateNode(XmlNodeType.Element, "", "query", "");
					query.Attributes.Append(doc.CreateAttribute("", "id", ""));
				}
				else
				{
					query = doc.SelectSingleNode("/queries/query[@id='" + Convert.ToString(ViewState["originalQueryID"]) + "']");
				}

				// Setting the id here is what renames an existing query.
				query.Attributes["id"].Value = txtQueryID.Text.ToLower().Trim();

				query.InnerText = txtQueryText.Text;

				// A missing type or transaction attribute is created first, so the assignments
				// that follow always have an attribute to write to.
				if (query.Attributes["type"] == null)
				{
					query.Attributes.Append(doc.CreateAttribute("", "type", ""));
				}
				query.Attributes["type"].Value = lstQueryType.SelectedValue;

				if (query.Attributes["transaction"] == null)
				{
					query.Attributes.Append(doc.CreateAttribute("", "transaction", ""));
				}
				if (chkRequiresTransaction.Checked)
				{
					query.Attributes["transaction"].Value = "true";
				}
				else
				{
					query.Attributes["transaction"].Value = "false";
				}

				// A new element is appended to the root before saving. Switching to modify mode
				// afterwards means the next OK updates this element instead of adding another one.
				if (Convert.ToString(ViewState["mode"]) == "create")
				{
					doc.SelectSingleNode("/queries").AppendChild(query);
					doc.Save(path);
					ViewState["mode"] = "modify";
				}
				else
				{
					doc.Save(path);
				}

				// Storing the saved id as the new original lets the next rename check compare
				// against what is now in the file.
				ViewState["originalQueryID"] = txtQueryID.Text;

				// Cached metadata is cleared only after a successful save.
				MetadataProvider.ClearMetadata();

				lblInfo.Text = ResMan.GetString("QueryEdit.ChangesSaved");
			}

		}

		/// <summary>
		/// Cancel button clicked
		/// </summary>
		private void btnCancel_Click(object sender, EventArgs e)
		{

			// classID comes from this request's Page_Load; for class 12 the script runs "
			// Cancel('12'); ".
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " Cancel('" + classID + "'); ";
			ltlScript.Text += "</script>";
		}
		
	#endregion
	}
}
