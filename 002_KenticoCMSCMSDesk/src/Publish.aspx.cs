/*
 * Drives one document through its approval workflow: it shows the workflow's steps and history and
 * lets the user submit, approve or reject the current step. Page_Load resolves the document from
 * the idpath and culture query values, checks read and modify rights, and disables the form when
 * the document can't move. The click handlers run after Page_Load, re-check with CanMoveStep, move
 * the step and send notification mails. Page_Prerender runs last: it rebinds both grids and picks
 * the visible panel for the step the document is in by then.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using System.Configuration;
	using System.Text;
	using System.Web.UI.WebControls.WebParts;
	using Microsoft.VisualBasic;
	using Kentico.CMS.DataEngine;
	using Kentico.CMS.Staging;
	using Kentico.CMS.TreeEngine;
	using Kentico.CMS.WorkflowEngine;
	using Kentico.CMS.MetadataEngine;
	using Kentico.CMS.Mailer;
	using Kentico.CMS.Newsletter;
	using ResourceManager;

	public class Publish : System.Web.UI.Page
	{
		/// <summary>
		/// Loaded afresh in every Page_Load; the click handlers, the mail methods and
		/// Page_Prerender all read it, so they rely on Page_Load having run first in the same
		/// request.
		/// </summary>
		protected Kentico.CMS.TreeEngine.TreeNode node = null;
		protected Label lblWorkflowSteps;
		protected Label lblWorkflowHistory;
		protected System.Web.UI.WebControls.DataGrid DataGrid1;
		/// <summary>
		/// StepID of the row that DataGrid1_ItemDataBound highlights. The click handlers store the
		/// result of the move here, but SetStepDetails in Page_Prerender reassigns it to the
		/// current step before the grid binds.
		/// </summary>
		protected int stepID;
		protected System.Web.UI.WebControls.DataGrid DataGrid2;
		protected System.Web.UI.WebControls.TextBox txtComment;
		protected System.Web.UI.WebControls.Label lblComment;
		protected System.Web.UI.WebControls.Panel pnlMain;
		protected System.Web.UI.WebControls.Panel pnlForm;
		protected System.Web.UI.WebControls.Label lblSendMail;
		protected System.Web.UI.WebControls.CheckBox chkSendMail;
		/// <summary>
		/// Set by SetStepDetails and used as the filter of the workflow steps query, so it must be
		/// set before that query runs.
		/// </summary>
		protected int workflowID;
		protected Kentico.CMS.TreeEngine.TreeProvider tree;
		protected System.Web.UI.WebControls.Label lblError;
		protected System.Web.UI.WebControls.Button btnCancel;
		protected System.Web.UI.WebControls.Label lblApprove;
		protected System.Web.UI.WebControls.Literal ltlSetModeScript;
		/// <summary>
		/// Set by Page_Load; when false, Page_Prerender binds nothing and CanMoveStep refuses every
		/// move.
		/// </summary>
		protected bool usesVersioning = false;
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Panel pnlApprove;
		protected System.Web.UI.WebControls.Button btnApprove;
		protected System.Web.UI.WebControls.Button btnReject;
		protected System.Web.UI.WebControls.Button btnSubmitToApprove;
		protected System.Web.UI.WebControls.Panel pnlSubmitToApprove;
		private object designerPlaceholderDeclaration;
		
		#region "Page events"

		/// <summary>
		/// Wires every handler. ASP.NET raises them in the order Load, then button clicks, then
		/// PreRender, and the page's shared state depends on that order.
		/// </summary>
		private void InitializeComponent()
		{
			this.Load += new EventHandler(this.Page_Load);
			this.btnApprove.Click += new EventHandler(this.btnApprove_Click);
			this.btnReject.Click += new EventHandler(this.btnReject_Click);
			this.btnSubmitToApprove.Click += new EventHandler(this.btnSubmitToApprove_Click);
			this.DataGrid1.ItemDataBound += new DataGridItemEventHandler(this.DataGrid1_ItemDataBound);
			this.DataGrid2.ItemDataBound += new DataGridItemEventHandler(this.DataGrid2_ItemDataBound);
			this.PreRender += new EventHandler(this.Page_Prerender);
			this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
		}

		protected override void OnInit(System.EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		/// <summary>
		/// Pressing Cancel only works when a returnback URL was saved in ViewState on the first
		/// request.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			// get node aliaspath
			string nodeAliasPath = ("" + Request.QueryString["idpath"]);
			// Prepending "" turns a missing query value (null) into "", so the later comparisons
			// with "" cover both cases.
			string cultureCode = ("" + Request.QueryString["culture"]);

			// tree provider
			this.tree = Functions.GetTreeProvider();

			// set return back url
			if ((!Page.IsPostBack) && ("" + Request.QueryString["returnback"] != ""))
			{
				this.ViewState["returnback"] = Convert.ToString(Request.UrlReferrer);
			}

			#region "Set language for new culture"

			if ("" + cultureCode != "")
			{
				// A non-empty culture becomes the session's preferred culture before the document
				// is looked up.
				this.Page.Session["CMSPreferredCulture"] = cultureCode;
			}

			#endregion

			#region "Set last opened tab"

			if (!Page.IsPostBack)
			{
				// create client script to set last oppened tab for language panel
				ltlSetModeScript.Text = "<script language=\"JavaScript\">\r\n";
				ltlSetModeScript.Text += " try \r\n";
				ltlSetModeScript.Text += " { \r\n";
			
				// The value is compared exactly, so only the lowercase "false" selects the
				// publishNoLock mode; any other value, including a missing one, selects publish.
				if (ConfigurationSettings.AppSettings["CMSUseCheckinCheckout"] == "false")
				{
					ltlSetModeScript.Text += "  parent.frames['header'].SetMode('publishNoLock'); \r\n";
				}
				else
				{
					ltlSetModeScript.Text += "  parent.frames['header'].SetMode('publish'); \r\n";
				}
			
				ltlSetModeScript.Text += " } \r\n";
				ltlSetModeScript.Text += " catch (e)\r\n";
				ltlSetModeScript.Text += " { \r\n";
				ltlSetModeScript.Text += " } \r\n";
				ltlSetModeScript.Text += "</script>\r\n";
			}
			else
			{
				// On postbacks the script is cleared, so the header frame's mode is set only on
				// the first load.
				ltlSetModeScript.Text = "";
			}
			#endregion

			if ((!Page.IsPostBack) && ("" + Request.QueryString["returnback"] != ""))
			{
				// InStr returns a 1-based position or 0 when the text is absent, so "> 0" means
				// found. Lowercasing the referrer first makes the binary comparison ignore case.
				this.btnCancel.Visible = true;

				// after a new document was created, return back to its edit page without the insert action
				if (Microsoft.VisualBasic.Strings.InStr(Convert.ToString(Request.UrlReferrer).ToLower(), "edit.aspx", CompareMethod.Binary) > 0 && Microsoft.VisualBasic.Strings.InStr(Convert.ToString(Request.UrlReferrer).ToLower(), "action=insert", CompareMethod.Binary) > 0)
				{
					// For a referrer such as edit.aspx?action=insert&..., the return URL becomes
					// edit.aspx?idpath=<idpath>&culture=<culture>. Cancel then goes back to the
					// editor without repeating the insert.
					this.ViewState["returnback"] = "edit.aspx?idpath=" + nodeAliasPath + "&culture=" + cultureCode;
					
				}
				else
				{
					this.ViewState["returnback"] = Convert.ToString(Request.UrlReferrer);
				}
			}

			// controls initialization
			if (!Page.IsPostBack)
			{
				// Localized texts are set only on the first request; control ViewState keeps them
				// on postbacks.
				lblHeader.Text = ResMan.GetString("Publish.Header");
				btnSubmitToApprove.Text = ResMan.GetString("Publish.SubmitToApproval");
				btnApprove.Text = ResMan.GetString("Publish.Approve");
				btnReject.Text = ResMan.GetString("Publish.Reject");
				lblWorkflowSteps.Text = ResMan.GetString("Publish.WorkflowSteps");
				lblComment.Text = ResMan.GetString("Publish.Comment");
				lblSendMail.Text = ResMan.GetString("Publish.SendMail");
				btnCancel.Text = ResMan.GetString("Publish.Cancel");
				lblApprove.Text = ResMan.GetString("Publish.Approve");
			}
			// Evaluated on every request, unlike the texts above. Here the value is trimmed and
			// lowercased, so "False" also hides the option.
			if (("" + ConfigurationSettings.AppSettings["CMSSendWorkflowEmails"]).ToLower().Trim() == "false")
			{
				chkSendMail.Visible = false;
				lblSendMail.Visible = false;
			}
			else
			{
				chkSendMail.Visible = true;
				lblSendMail.Visible = true;
			}

			lblError.Text = "";

			// A null result means the document has no version in this culture, so the user is sent
			// to the page that creates one.
			node = Functions.GetNodeByIDPathAndCulture(nodeAliasPath, cultureCode);

			if (node == null)
			{
				node = this.tree.SelectSingleNode(nodeAliasPath, TreePathTypeEnum.Explicit);
				// The aliaspath is looked up through the culture-independent node; when that also
				// fails, the parameter is passed empty.
				Response.Redirect("NewCultureVersion.aspx?idpath=" + nodeAliasPath + "&aliaspath=" + (node != null ? Convert.ToString(node.GetValue("aliaspath")) : "") + "&culture=" + cultureCode);
				return;
			}

			// From here on, nodeAliasPath holds the resolved document's idpath, and the permission
			// checks below use it.
			nodeAliasPath = Convert.ToString(node.GetValue("idpath"));

			// The non-short-circuit | evaluates all three checks, and any one of them grants read
			// access; without it the user is sent to the access-denied page.
			if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") | Functions.IsAuthorizedPerResource("CMS.Content", "ManageWorkflow")  | Functions.IsAuthorizedPerNode(nodeAliasPath, TreePathTypeEnum.Default, NodePermissionsEnum.Read)))
			{
				Functions.RedirectToAccessDenied(nodeAliasPath, "Read (publish.aspx)");
				return;
			}

			// The page stays viewable without modify rights, but the form and all its buttons are
			// disabled.
			if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Modify") | Functions.IsAuthorizedPerResource("CMS.Content", "ManageWorkflow") | Functions.IsAuthorizedPerNode(nodeAliasPath, TreePathTypeEnum.Default, NodePermissionsEnum.Modify)))
			{
				DisablePnlForm();
			}

			// For a class that doesn't use versioning, only the info text is shown. The early
			// return leaves usesVersioning false, so Page_Prerender binds nothing and CanMoveStep
			// refuses every move.
			if (!Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(node.GetValue("ClassID")), "UseVersioning")))
			{
				this.pnlMain.Visible = false;
				lblInfo.Text = ResMan.GetString("Publish.InfoDocumentDoesNotSupportVersioningWorkflow");
				this.usesVersioning = false;
				return;
			}
			else
			{
				this.usesVersioning = true;
			}

			// A checked-out document can't move between steps. Its info text can be replaced by
			// the no-history text below.
			if (node.GetValue("CheckedOutByUserID") != null)
			{
				lblInfo.Text = ResMan.GetString("Publish.InfoDocumentIsCheckedOut");
				DisablePnlForm();
			}

			if (node.GetValue("CheckedOutVersionHistoryID") == null)
			{
				lblInfo.Text = ResMan.GetString("Publish.InfoDocumentHasNoHistory");
				DisablePnlForm();
			}

			WorkflowManager wm = new WorkflowManager(tree);

			// Both lookups use the NodeID and are done before any move in this request.
			DataClass dataClassNext = wm.GetNextStepInfo(Convert.ToInt32(node.GetValue("NodeID")));
			DataClass dataClassCurrent = wm.GetStepInfo(Convert.ToInt32(node.GetValue("NodeID")));

			if (dataClassNext != null)
			{
				if (!dataClassNext.IsEmpty())
				{
					// When the next step is "published" and the current step is "edit", a submit
					// publishes the document at once, so the send-mail option is hidden.
					if ((Convert.ToString(dataClassNext.GetValue("StepName")).ToLower().Trim() == "published") && (dataClassCurrent != null))
					{
						if (!dataClassCurrent.IsEmpty())
						{
							if (Convert.ToString(dataClassCurrent.GetValue("StepName")).ToLower().Trim() == "edit")
							{
								this.chkSendMail.Visible = false;
								this.lblSendMail.Visible = false;
							}
						}
					}
				}
			}

			
			#region "Set headers"

			// Headers are set by column index on every request; the index order must match the
			// grid's column definitions in the markup.
			DataGrid1.Columns[1].HeaderText = ResMan.GetString("Publish.StepOrder");
			DataGrid1.Columns[2].HeaderText = ResMan.GetString("Publish.StepName");

			lblWorkflowHistory.Text = ResMan.GetString("Publish.WorkflowHistory");
			DataGrid2.Columns[0].HeaderText = ResMan.GetString("Publish.ApprovedWhen");
			DataGrid2.Columns[1].HeaderText = ResMan.GetString("Publish.StepDisplayName");
			DataGrid2.Columns[2].HeaderText = ResMan.GetString("Publish.ApprovedByUserFullName");
			DataGrid2.Columns[3].HeaderText = ResMan.GetString("Publish.Comment");
			DataGrid2.Columns[4].HeaderText = ResMan.GetString("Publish.ApprovedRejected");

			#endregion
		}

		/// <summary>
		/// The form may already have been disabled by Page_Load; CanMoveStep repeats its checks
		/// before the move.
		/// </summary>
		private void btnApprove_Click(object sender, System.EventArgs e)
		{
			WorkflowManager wm = new WorkflowManager(Functions.GetTreeProvider());
			if (!CanMoveStep(wm))
			{
				return;
			}
			// The comment goes into the workflow history along with the move.
			this.stepID = wm.MoveToNextStep(Convert.ToInt32(node.GetValue("NodeID")), txtComment.Text);

			// The mail is sent before the comment box is cleared, because the mail methods read
			// txtComment.Text for their "comment" macro.
			SendWorkflowApprove();
			txtComment.Text = "";
			
			DataClass data = wm.GetStepInfo(Convert.ToInt32(node.GetValue("NodeID")));
			// If the move reached "published", the form is locked for the rest of this request.
			if (Convert.ToString(data.GetValue("StepName")).ToLower().Trim() == "published")
			{
				DisablePnlForm();
			}
		}

		/// <summary>
		/// Moves back one step and notifies the last approver; the comment is cleared only after
		/// SendWorkflowReject has read it.
		/// </summary>
		private void btnReject_Click(object sender, System.EventArgs e)
		{
			WorkflowManager wm = new WorkflowManager(Functions.GetTreeProvider());
			if (!CanMoveStep(wm))
			{
				return;
			}
			this.stepID = wm.MoveToPreviousStep(Convert.ToInt32(node.GetValue("NodeID")), txtComment.Text);

			SendWorkflowReject();
			txtComment.Text = "";
		}

		/// <summary>
		/// Same sequence as btnApprove_Click, but shown only while the document is in the "edit"
		/// step. Its mails therefore report "edit" as the original step, which skips the mail to
		/// the creator.
		/// </summary>
		private void btnSubmitToApprove_Click(object sender, System.EventArgs e)
		{
			WorkflowManager wm = new WorkflowManager(Functions.GetTreeProvider());
			if (!CanMoveStep(wm))
			{
				return;
			}
			this.stepID = wm.MoveToNextStep(Convert.ToInt32(node.GetValue("NodeID")), txtComment.Text);

			SendWorkflowApprove();
			txtComment.Text = "";

			DataClass data = wm.GetStepInfo(Convert.ToInt32(node.GetValue("NodeID")));
			if (Convert.ToString(data.GetValue("StepName")).ToLower().Trim() == "published")
			{
				DisablePnlForm();
			}
		}

		/// <summary>
		/// Marks the row whose StepID equals stepID with the selected style and a next-arrow image
		/// in the first cell; header, footer and pager items are skipped.
		/// </summary>
		private void DataGrid1_ItemDataBound(object sender, DataGridItemEventArgs e)
		{
			DataRowView dr = null;
			if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
			{
				dr = (DataRowView)e.Item.DataItem;
	
				// For example, with stepID 7, only the row whose StepID is 7 gets the selected
				// style and the arrow.
				if (Convert.ToInt32(dr["StepID"]) == stepID)
				{
					e.Item.CssClass = "TableSelectedRow";
					e.Item.Cells[0].Text = "<img src=\"../design/buttons/next.gif\">";
				}
			}
		}

		/// <summary>
		/// Replaces the raw WasRejected value in the fifth column with a localized Rejected or
		/// Approved text.
		/// </summary>
		private void DataGrid2_ItemDataBound(object sender, DataGridItemEventArgs e)
		{
			DataRowView dr = null;
			if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
			{
				dr = (DataRowView)e.Item.DataItem;

				if (Convert.ToBoolean(dr["WasRejected"]))
				{
					e.Item.Cells[4].Text = ResMan.GetString("Publish.WasRejected");
				}
				else
				{
					e.Item.Cells[4].Text = ResMan.GetString("Publish.WasApproved");
				}
			}
		}

		/// <summary>
		/// Runs after any click handler, so the grids and panels reflect the step reached by this
		/// request's move.
		/// </summary>
		private void Page_Prerender(object sender, System.EventArgs e)
		{
			if (!this.usesVersioning)
			{
				return;
			}
			
			
			// Must come first: it sets workflowID for the steps query and stepID for the row
			// highlight.
			this.SetStepDetails();

			DataSet ds = null;

			if (!Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(node.GetValue("ClassID")), "UseVersioning")))
			{
				return;
			}

			// set datagrid with workflow steps
			ds = this.tree.Connection.ExecuteQuery("cms.workflowstep.selectworkflowsteps", null, "WorkflowID = " + this.workflowID.ToString());
			DataGrid1.DataSource = ds.Tables[0];
			DataGrid1.DataBind();

			// set datagrid with workflow history
			ds = this.tree.Connection.ExecuteQuery("CMS.workflowhistory.selectwherenodeid", null, " nodeid = " +Convert.ToInt32(node.GetValue("NodeID")));
			DataGrid2.DataSource = ds.Tables[0];
			DataGrid2.DataBind();

			// set panel visibility depending on workflow step
			WorkflowManager wm = new WorkflowManager(this.tree);
			// In "edit", only the submit panel shows; in "published", neither panel shows; in any
			// other step, the approve/reject panel shows.
			DataClass data = wm.GetStepInfo(Convert.ToInt32(node.GetValue("NodeID")));

			if (Convert.ToString(data.GetValue("StepName")).ToLower().Trim() == "edit")
			{
				this.pnlSubmitToApprove.Visible = true;
				this.pnlApprove.Visible = false;
			}
			else if (Convert.ToString(data.GetValue("StepName")).ToLower().Trim() == "published")
			{
				this.pnlSubmitToApprove.Visible = false;
				this.pnlApprove.Visible = false;
			}
			else
			{
				this.pnlSubmitToApprove.Visible = false;
				this.pnlApprove.Visible = true;
			}
		}

		#endregion


		#region "Workflow sendmails"

		/// <summary>
		/// Sends up to two kinds of mail after a forward move: one to each user who can approve the
		/// new step and whose starting path covers the document, and one to the first submitter.
		/// </summary>
		public void SendWorkflowApprove()
		{
			// check if approve notification is enabled
			if (!this.chkSendMail.Checked | ("" + ConfigurationSettings.AppSettings["CMSSendWorkflowEmails"]).ToLower().Trim() == "false")
			{
				return;
			}

			TreeProvider tree = Functions.GetTreeProvider();
			DataClass user = null;
			string fullUserName = null;
			// Table with macro substitutions
			string[,] substitutions = new string[13, 2];

			WorkflowManager wm = new WorkflowManager(tree);

			// Called after the move, so prevStep is the step just left and step is the step just
			// entered.
			DataClass prevStep = wm.GetPreviousStepInfo(Convert.ToInt32(node.GetValue("nodeid")));
			DataClass step = wm.GetStepInfo(Convert.ToInt32(node.GetValue("nodeid")));

			// Recipients are the users allowed to approve the step the document now sits in.
			DataSet utc = wm.GetUsersWhoCanApprove(Convert.ToInt32(step.GetValue("StepID")));

			DataRow dr = null;
			string path = null;
			string startingAliasPath = null;		
			
			// first notification - to user in priority with StartingAliasPath
			foreach (DataRow tempLoopVar_dr in utc.Tables[0].Rows)
			{
			dr = tempLoopVar_dr;
				// Users without an email address are skipped.
				if (("" + Convert.ToString(dr["Email"])).Trim() != "")
				{
					// "/" at the from of startingaliaspath used for multilingual settings
					if (dr["StartingAliasPath"] == System.DBNull.Value)
					{
						startingAliasPath = "";
					}
					else
					{
						startingAliasPath = Convert.ToString(dr["StartingAliasPath"]).Trim();
					}
					path = Convert.ToString(node.GetValue("AliasPath"));

					// remove culture from aliaspath
					if (Functions.UseMultilingualSupport())
					{
						// With multilingual support on, an empty starting path becomes "/" and
						// both paths lose their culture part before they are compared.
						if (("" + startingAliasPath == "") || (startingAliasPath == "/"))
						{
							startingAliasPath = "/";
						}
						else
						{
							startingAliasPath = Functions.RemoveCultureFromAliasPath(startingAliasPath);
						}
						
						path = Functions.RemoveCultureFromAliasPath(path);
					}
					
					// This is a case-insensitive prefix match. For example, starting path "/news"
					// and document path "/News/Item" match, so the user gets the mail.
					if (("" + startingAliasPath == "") || (path.ToLower().Trim().StartsWith(startingAliasPath.ToLower().Trim())))
					{
						#region "get user who approves document"

						// The approver is the tree's current user. When UserID is 0, fullUserName
						// keeps its previous value.
						if (tree.UserID != 0)
						{
							user = new DataClass("cms.user", tree.UserID, tree.Connection);
							fullUserName = Convert.ToString(user.GetValue("FullName"));
							if (user.GetValue("Email") != null)
							{
								fullUserName = fullUserName + " (<a href=\"mailto:" + Convert.ToString(user.GetValue("Email")) + "\">" + Convert.ToString(user.GetValue("Email")) + "</a>)";
							}
						}
						#endregion

						// fill table with macrotable
						substitutions[0, 0] = "namepath";
						substitutions[0, 1] = Convert.ToString(node.GetValue("NamePath"));

						substitutions[1, 0] = "approvedby";
						substitutions[1, 1] = fullUserName;

						substitutions[2, 0] = "approvedwhen";
						substitutions[2, 1] = DateTime.Now.ToString();

						substitutions[3, 0] = "originalstep";
						substitutions[3, 1] = Convert.ToString(prevStep.GetValue("StepDisplayName"));

						substitutions[4, 0] = "currentstep";
						substitutions[4, 1] = Convert.ToString(step.GetValue("StepDisplayName"));

						substitutions[5, 0] = "comment";
						substitutions[5, 1] = txtComment.Text;

						substitutions[6, 0] = "idpath";
						substitutions[6, 1] = Convert.ToString(node.GetValue("IDPath"));

						substitutions[7, 0] = "applicationurl";
						// InStr gives the 1-based start of "/content/publish.aspx". If it starts
						// at position 20, Substring(0, 19) keeps the 19 characters before the
						// slash, which is the application's base URL.
						substitutions[7, 1] = HttpContext.Current.Request.Url.AbsoluteUri.Substring(0,Microsoft.VisualBasic.Strings.InStr(HttpContext.Current.Request.Url.AbsoluteUri, "/content/publish.aspx", CompareMethod.Binary) - 1);

						substitutions[8, 0] = "firstname";
						substitutions[8, 1] = GetDRValue(dr,"firstname");

						substitutions[9, 0] = "lastname";
						substitutions[9, 1] = GetDRValue(dr,"lastname");

						substitutions[10, 0] = "username";
						substitutions[10, 1] = GetDRValue(dr,"username");
					   
						substitutions[11, 0] = "email";
						substitutions[11, 1] = GetDRValue(dr,"email");

						substitutions[12, 0] = "fullname";
						substitutions[12, 1] = GetDRValue(dr,"fullname");

						// send the mail
						try
						{
							// A failed send writes its message to lblError, and the loop goes on
							// with the next user; a later failure overwrites the earlier message.
							MailTemplateSender.SendPage(Kentico.CMS.MetadataEngine.MetadataProvider.GetMetadataPath() + "\\_MailTemplates\\WorkflowApprove", ConfigurationSettings.AppSettings["CMSSendWorkflowEmailsFrom"], Convert.ToString(dr["email"]), "", ResMan.GetString("Publish.EmailSubjectApproved") + " " + Convert.ToString(node.GetValue("NodeName")), substitutions);
						}
						catch (Exception ex)
						{
							lblError.Text = ResMan.GetString("Publish.SendMailError") + " " + ex.Message;
						}
					}
				}
			}

			// Second notification - to document creator
			{
				{
					{
					// The mail to the creator is skipped when the step just left was "edit", that
					// is, on a submit.
					if (Convert.ToString(prevStep.GetValue("StepName")).ToLower().Trim() != "edit")
					{
							// Each parameter row holds a name and a value; the third column isn't
							// set here.
							object[,] parameters = new object[1, 3];
							parameters[0, 0] = "@NodeID";
							parameters[0, 1] = Convert.ToInt32(node.GetValue("NodeID"));

							DataSet dsUsers = tree.Connection.ExecuteQuery("cms.workflowhistory.getfirstsubmission", parameters);
							DataRow drUser = null;
							// Only the first row of the first-submission query is used.
							if (dsUsers.Tables[0].Rows.Count > 0)
							{
								drUser = dsUsers.Tables[0].Rows[0];
							}

							// Mail is sent only when that row exists and has a non-empty email.
							if ((drUser != null) && (drUser["Email"] != System.DBNull.Value) && (("" + Convert.ToString(drUser["Email"]).Trim() != "")))
							{
								#region "get user who approves document"

								if (tree.UserID != 0)
								{
									user = new DataClass("cms.user", tree.UserID, tree.Connection);
									fullUserName = Convert.ToString(user.GetValue("FullName"));

									if (user.GetValue("Email") != null)
									{
										fullUserName = fullUserName + " (<a href=\"mailto:" + Convert.ToString(user.GetValue("Email")) + "\">" + Convert.ToString(user.GetValue("Email")) + "</a>)";
									}
								}
								#endregion

								// fill table with macrotable
								substitutions[0, 0] = "namepath";
								substitutions[0, 1] = Convert.ToString(node.GetValue("NamePath"));

								substitutions[1, 0] = "approvedby";
								substitutions[1, 1] = fullUserName;

								substitutions[2, 0] = "approvedwhen";
								substitutions[2, 1] = DateTime.Now.ToString();

								substitutions[3, 0] = "originalstep";
								substitutions[3, 1] = Convert.ToString(prevStep.GetValue("StepDisplayName"));

								substitutions[4, 0] = "currentstep";
								substitutions[4, 1] = Convert.ToString(step.GetValue("StepDisplayName"));

								substitutions[5, 0] = "comment";
								substitutions[5, 1] = txtComment.Text;

								substitutions[6, 0] = "idpath";
								substitutions[6, 1] = Convert.ToString(node.GetValue("IDPath"));

								substitutions[7, 0] = "applicationurl";
								substitutions[7, 1] = HttpContext.Current.Request.Url.AbsoluteUri.Substring(0,Microsoft.VisualBasic.Strings.InStr(HttpContext.Current.Request.Url.AbsoluteUri, "/content/publish.aspx", CompareMethod.Binary) - 1);

								substitutions[8, 0] = "firstname";
								substitutions[8, 1] = GetDRValue(drUser,"firstname");

								substitutions[9, 0] = "lastname";
								substitutions[9, 1] = GetDRValue(drUser,"lastname");

								substitutions[10, 0] = "username";
								substitutions[10, 1] = GetDRValue(drUser,"username");
							   
								substitutions[11, 0] = "email";
								substitutions[11, 1] = GetDRValue(drUser,"email");

								substitutions[12, 0] = "fullname";
								substitutions[12, 1] = GetDRValue(drUser,"fullname");

								// send the mail
								try
								{
									// Uses the template for the creator and a subject prefix of
									// its own, and reports a failure the same way as above.
									MailTemplateSender.SendPage(Kentico.CMS.MetadataEngine.MetadataProvider.GetMetadataPath() + "\\_MailTemplates\\WorkflowApproveToCreator", ConfigurationSettings.AppSettings["CMSSendWorkflowEmailsFrom"], Convert.ToString(drUser["email"]), "", ResMan.GetString("Publish.EmailSubjectApprovedToCreator") + " " + Convert.ToString(node.GetValue("NodeName")), substitutions);
								}
								catch (Exception ex)
								{
									lblError.Text = ResMan.GetString("Publish.SendMailError") + " " + ex.Message;
								}

							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Mails the user who made the last approval of this node, after a move back. Its macros
		/// are rejectedby and rejectedwhen instead of approvedby, approvedwhen and originalstep.
		/// </summary>
		public void SendWorkflowReject()
		{
			// check if reject notification is enabled
			if (!this.chkSendMail.Checked | ("" + ConfigurationSettings.AppSettings["CMSSendWorkflowEmails"]).ToLower().Trim() == "false")
			{
				return;
			}

			TreeProvider tree = Functions.GetTreeProvider();
			DataClass user = null;
			string fullUserName = null;

			DataRow dr = null;
			DataSet ds = null;

			// table with macrosubstitutions
			string[,] substitutions = new string[13, 2];

			WorkflowManager wm = new WorkflowManager(tree);

			// get current step
			DataClass stepCurrent = wm.GetStepInfo(Convert.ToInt32(node.GetValue("nodeid")));


			object[,] parameters = new object[1, 3];
			parameters[0, 0] = "@NodeID";
			parameters[0, 1] = Convert.ToInt32(node.GetValue("NodeID"));

			// The first row of this query is the recipient; with no rows, no mail is sent.
			ds = tree.Connection.ExecuteQuery("cms.workflowhistory.getlastapprove", parameters);

			if (ds.Tables[0].Rows.Count > 0)
			{
				dr = ds.Tables[0].Rows[0];
				// A recipient without an email address gets no mail.
				if (("" + Convert.ToString(dr["Email"])).Trim() != "")
				{
					// get user who reject document
					if (tree.UserID != 0)
					{
						user = new DataClass("cms.user", tree.UserID, tree.Connection);
						fullUserName = Convert.ToString(user.GetValue("FullName"));

						if (user.GetValue("Email") != null)
						{
							fullUserName = fullUserName + " (<a href=\"mailto:" + Convert.ToString(user.GetValue("Email")) + "\">" + Convert.ToString(user.GetValue("Email")) + "</a>)";
						}
					}

					// fill table with macrotable
					substitutions[0, 0] = "namepath";
					substitutions[0, 1] = Convert.ToString(node.GetValue("NamePath"));

					substitutions[1, 0] = "rejectedby";
					substitutions[1, 1] = fullUserName;

					substitutions[2, 0] = "rejectedwhen";
					substitutions[2, 1] = DateTime.Now.ToString();

					substitutions[3, 0] = "currentstep";
					substitutions[3, 1] = Convert.ToString(stepCurrent.GetValue("StepDisplayName"));

					substitutions[4, 0] = "comment";
					substitutions[4, 1] = txtComment.Text;

					substitutions[5, 0] = "idpath";
					substitutions[5, 1] = Convert.ToString(node.GetValue("IDPath"));

					substitutions[6, 0] = "applicationurl";
					substitutions[6, 1] = HttpContext.Current.Request.Url.AbsoluteUri.Substring(0,Microsoft.VisualBasic.Strings.InStr(HttpContext.Current.Request.Url.AbsoluteUri, "/content/publish.aspx", CompareMethod.Binary) - 1);

					substitutions[7, 0] = "applicationurl";
					substitutions[7, 1] = HttpContext.Current.Request.Url.AbsoluteUri.Substring(0,Microsoft.VisualBasic.Strings.InStr(HttpContext.Current.Request.Url.AbsoluteUri, "/content/publish.aspx", CompareMethod.Binary) - 1);

					substitutions[8, 0] = "firstname";
					substitutions[8, 1] = GetDRValue(dr,"firstname");

					substitutions[9, 0] = "lastname";
					substitutions[9, 1] = GetDRValue(dr,"lastname");

					substitutions[10, 0] = "username";
					substitutions[10, 1] = GetDRValue(dr,"username");
				   
					substitutions[11, 0] = "email";
					substitutions[11, 1] = GetDRValue(dr,"email");

					substitutions[12, 0] = "fullname";
					substitutions[12, 1] = GetDRValue(dr,"fullname");

					// send the mail
					try
					{
						// A failure is reported in lblError and doesn't undo the step change.
						MailTemplateSender.SendPage(Kentico.CMS.MetadataEngine.MetadataProvider.GetMetadataPath() + "\\_MailTemplates\\WorkflowReject", ConfigurationSettings.AppSettings["CMSSendWorkflowEmailsFrom"], Convert.ToString(dr["Email"]), "", ResMan.GetString("Publish.EmailSubjectRejected") + " " + Convert.ToString(node.GetValue("NodeName")), substitutions);
					}
					catch (Exception ex)
					{
						lblError.Text = ResMan.GetString("Publish.SendMailError") + " " + ex.Message;
					}
				}
			}
		}

		#endregion


		#region "Support functions"

		/// <summary>
		/// Reads the current step into stepID and workflowID, then locks the form when the user may
		/// not act on that step.
		/// </summary>
		protected void SetStepDetails()
		{
			WorkflowManager wm = new WorkflowManager(tree);
			DataClass data = wm.GetStepInfo(Convert.ToInt32(node.GetValue("NodeID")));
			this.stepID = Convert.ToInt32(data.GetValue("StepID"));
			this.workflowID = Convert.ToInt32(data.GetValue("WorkflowID"));

			// disable pnlform if user can't approve current step
			if ((Convert.ToString(data.GetValue("StepName")).ToLower().Trim() != "edit") && (!(wm.CanUserApprove(Convert.ToInt32(node.GetValue("NodeID"))) | Functions.IsAuthorizedPerResource("cms.content", "ManageWorkflow"))))
			{
					DisablePnlForm();
			}

			// disable pnlform if step =  published
			if (Convert.ToString(data.GetValue("StepName")).ToLower().Trim() == "published")
			{
				DisablePnlForm();
			}
		}

		/// <summary>
		/// Called at the start of each click handler. It returns false when Page_Load found no
		/// versioned document or disabled the form, when the step is "published", or when the user
		/// can't act on a step other than "edit".
		/// </summary>
		private bool CanMoveStep(WorkflowManager wm)
		{
			if ((node == null) || !this.usesVersioning || !this.pnlForm.Enabled)
			{
				return false;
			}

			DataClass data = wm.GetStepInfo(Convert.ToInt32(node.GetValue("NodeID")));
			// Lowercased and trimmed, so step names compare regardless of case and surrounding
			// spaces.
			string stepName = Convert.ToString(data.GetValue("StepName")).ToLower().Trim();

			if (stepName == "published")
			{
				return false;
			}

			if ((stepName != "edit") && (!(wm.CanUserApprove(Convert.ToInt32(node.GetValue("NodeID"))) | Functions.IsAuthorizedPerResource("cms.content", "ManageWorkflow"))))
			{
				return false;
			}

			return true;
		}

		/// <summary>
		/// Returns "" for a DBNull column and the column's text otherwise, so every macro value is
		/// a string.
		/// </summary>
		private string GetDRValue(DataRow dr, string columnName)
		{
			return Convert.ToString(Microsoft.VisualBasic.Interaction.IIf((dr[columnName] == System.DBNull.Value), "", Convert.ToString(dr[columnName])));
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			// When no returnback URL was stored, the stored value converts to "" and the redirect
			// gets an empty URL.
			Response.Redirect(Convert.ToString(this.ViewState["returnback"]));
		}

		private void DisablePnlForm()
		{
			// CanMoveStep reads pnlForm.Enabled, so disabling the panel here also blocks moves in
			// the click handlers of this request.
			this.pnlForm.Enabled = false;

			this.btnApprove.Enabled = false;
			this.btnApprove.CssClass = "FormButtonDisabled";

			this.btnCancel.Enabled = false;
			this.btnCancel.CssClass = "FormButtonDisabled";

			this.btnReject.Enabled = false;
			this.btnReject.CssClass = "FormButtonDisabled";

			this.btnSubmitToApprove.Enabled = false;
			this.btnSubmitToApprove.CssClass = "FormButtonDisabled";
		}

		#endregion
}
}
