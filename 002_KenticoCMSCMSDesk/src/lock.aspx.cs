/*
 * Shows and changes the check-out state of one versioned document, chosen by the idpath and
 * culture query values. Page_Load resolves the node and redirects to NewCultureVersion.aspx when
 * the culture version is missing. It checks Read and Modify rights and, on the first load, fills
 * the panel through DisplayCheckedInInfo or DisplayCheckedOutInfo. The check-out, check-in and
 * undo buttons call VersionManager on the node that Page_Load stored in the node field. They then
 * redisplay the state or redirect to the return target Page_Load saved in ViewState, so Page_Load
 * must run before any of them, as ASP.NET's postback order gives.
 */
#region "Variables"

using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Data;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.WorkflowEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

#endregion


namespace Kentico.CMS.CMSDesk
{
    public class Lock : System.Web.UI.Page
  {
    #region "Controls"

    /// <summary>
    /// Document for the current request; Page_Load sets it and all button handlers read it.
    /// </summary>
    protected TreeNode node = null;
    protected System.Web.UI.WebControls.Button btnCancel;
    protected System.Web.UI.WebControls.Literal ltlSetModeScript;
    /// <summary>
    /// Provider set in Page_Load; btnCheckOut_Click uses its connection to insert the first version
    /// history row.
    /// </summary>
    protected TreeProvider tree;
    protected System.Web.UI.WebControls.Label lblHeader;
    protected System.Web.UI.WebControls.Label lblInfo;
    protected System.Web.UI.WebControls.Button btnCheckOut;
    protected System.Web.UI.WebControls.Button btnCheckIn;
    protected System.Web.UI.WebControls.Button btnUndoCheckOut;
    protected System.Web.UI.WebControls.Panel pnlVersionInfo;
    protected System.Web.UI.WebControls.Label lblVersionNumber;
    protected System.Web.UI.WebControls.Label lblVersionComment;
    protected System.Web.UI.WebControls.TextBox txtVersionNumber;
    protected System.Web.UI.WebControls.TextBox txtVersionComment;
    private object designerPlaceholderDeclaration;

    #endregion


    #region "Page events"

    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
        this.Load += new System.EventHandler(this.Page_Load);
        this.btnCheckOut.Click += new System.EventHandler(this.btnCheckOut_Click);
        this.btnCheckIn.Click += new System.EventHandler(this.btnCheckIn_Click);
        this.btnUndoCheckOut.Click += new System.EventHandler(this.btnUndoCheckOut_Click);
        this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
    }


    private void Page_Init(object sender, System.EventArgs e)
    {
        InitializeComponent();
    }


    private void Page_Load(object sender, System.EventArgs e)
    {
      string idpath = null;
      string culture = null;
      // Get tree provider
      tree = Functions.GetTreeProvider();

      // Get referred object IDPath from query string
      idpath = "" + Request.QueryString["idpath"] + "";

      //Get document culture
      culture = "" + Request.QueryString["culture"] + "";      

      // Change preferred culture to correspond to document culture
      if ("" + culture + "" != "")
      {
        this.Page.Session["CMSPreferredCulture"] = culture;
      }

      // The SetMode('lock') script is written only on the first load and cleared on postbacks.
      if (!Page.IsPostBack)
      {
        // Set header to current window (some browsers - Gecko - does not change header automatically, e.g. - when Move is used)
        this.ltlSetModeScript.Text = "<script language=\"JavaScript\">\r\n";
        this.ltlSetModeScript.Text += " try \r\n";
        this.ltlSetModeScript.Text += " { \r\n";
        this.ltlSetModeScript.Text += "  parent.frames['header'].SetMode('lock'); \r\n";
        this.ltlSetModeScript.Text += " } \r\n";
        this.ltlSetModeScript.Text += " catch (e)\r\n";
        this.ltlSetModeScript.Text += " { \r\n";
        this.ltlSetModeScript.Text += " } \r\n";
        this.ltlSetModeScript.Text += "</script>\r\n";
      }
      else
      {
        this.ltlSetModeScript.Text = "";
      }

      // Get patch for returning back
      if (!Page.IsPostBack && "" + Request.QueryString["returnback"] + "" != "")
      {
        // Show cancel button
        this.btnCancel.Visible = true;

        // The return target is chosen once, on a first load with returnback set, in this order. An
        // edit.aspx referrer with action=insert (matched in lower case) gives an edit.aspx URL.
        // Otherwise a returnurl that passes IsLocalUrl is used, and failing that the raw referrer.
        // When none applies, no returnback is stored and the buttons redisplay the state instead
        // of redirecting.
        if (Request.UrlReferrer != null && (Microsoft.VisualBasic.Strings.InStr(Request.UrlReferrer.ToString().ToLower(), "edit.aspx", Microsoft.VisualBasic.CompareMethod.Binary) > 0) & (Microsoft.VisualBasic.Strings.InStr(Request.UrlReferrer.ToString().ToLower(), "action=insert", Microsoft.VisualBasic.CompareMethod.Binary) > 0))
        {
          this.ViewState["returnback"] = "edit.aspx?idpath=" + idpath + "&culture=" + culture;
        }
        else if ("" + Request.QueryString["returnurl"] + "" != "" && IsLocalUrl("" + Request.QueryString["returnurl"]))
        {
            this.ViewState["returnback"] = "" + Request.QueryString["returnurl"];
        }
        else if (Request.UrlReferrer != null)
        {
          this.ViewState["returnback"] = Request.UrlReferrer.ToString();
        }
      }

      //Localize the headers and buttons
      lblHeader.Text = ResMan.GetString("Lock.Header");
      btnCheckOut.Text = ResMan.GetString("Lock.CheckOut");
      btnCheckIn.Text = ResMan.GetString("Lock.CheckIn");
      btnUndoCheckOut.Text = ResMan.GetString("Lock.UndoCheckOut");
      lblVersionNumber.Text = ResMan.GetString("Lock.VersionNumber");
      lblVersionComment.Text = ResMan.GetString("Lock.VersionComment");
      btnCancel.Text = ResMan.GetString("Lock.Cancel");

      if (Functions.UseMultilingualSupport())
      {
        // In multilingual mode the node is looked up for the requested culture. When it is
        // missing, the idpath-only node supplies the alias path for NewCultureVersion.aspx, and an
        // empty alias path is sent if that node is null too.
        this.node = Functions.GetNodeByIDPathAndCulture(idpath, culture);
        // Document doesn't exists for selected culture
        if (this.node == null)
        {
            this.node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);
          Response.Redirect("NewCultureVersion.aspx?idpath=" + idpath + "&aliaspath=" + (node != null ? node.GetValue("aliaspath") : "") + "&culture=" + culture);
          return;
        }
        // idpath now names the culture version's node, so the permission checks test that node.
        idpath = Convert.ToString(this.node.GetValue("idpath"));
      }
      else
      {
        this.node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);
      }

      // check security access permissions
      if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") | Functions.IsAuthorizedPerResource("CMS.Content", "CheckInAll") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Read)))
      {
        // Any one of resource Read, CheckInAll or node Read lets the page load. The Modify check
        // below only decides whether the version panel is editable.
        Functions.RedirectToAccessDenied(idpath, "Read (lock.aspx)");
        return;
      }

      // check security - modify permission
      if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Modify") | Functions.IsAuthorizedPerResource("CMS.Content", "CheckInAll") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Modify)))
      {
        this.pnlVersionInfo.Enabled = false;
      }

      // Used for non-postback operation
      if (Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(this.node.GetValue("ClassID")), "UseVersioning")) == false)
      {
        // Classes without UseVersioning get only an info message. Versioned documents show their
        // state on the first load, and on postbacks the button handlers update the display.
        this.pnlVersionInfo.Visible = false;
        lblInfo.Text = ResMan.GetString("Lock.InfoDocumentDoesNotSupportVersioning");
      }
      else if (!Page.IsPostBack)
      {
        // A null CheckedOutByUserID means the document is not checked out.
        if (this.node.GetValue("CheckedOutByUserID") == null)
        {
            this.DisplayCheckedInInfo(Convert.ToString(this.node.GetValue("IDPath")));
        }
        else
        {
            this.DisplayCheckedOutInfo(Convert.ToString(this.node.GetValue("IDPath")));
        }
      }
    }

    
    private void btnCheckOut_Click(object sender, System.EventArgs e)
    {
      VersionManager vm = new VersionManager(Functions.GetTreeProvider());

      // With no checked-out version history yet, a first cms.versionhistory row is built from the
      // node's current DataSet as XML, with an empty number and comment. Its ID is stored as both
      // the checked-out and the published version before VersionManager.CheckOut runs.
      if (this.node.GetValue("CheckedOutVersionHistoryID") == null)
      {
        // Create version history record
        Kentico.CMS.DataEngine.DataClass versionClass = null;
        int versionHistoryID = 0;
        versionClass = new Kentico.CMS.DataEngine.DataClass("cms.versionhistory", tree.Connection);
        versionClass.SetValue("NodeID", node.GetValue("NodeID"));
        versionClass.SetValue("NodeNamePath", node.GetValue("NamePath"));
        versionClass.SetValue("NodeXML", node.DataRow.Table.DataSet.GetXml());
        versionClass.SetValue("ModifiedByUserID", Functions.GetUserID());
        versionClass.SetValue("ModifiedWhen", System.DateTime.Now);
        versionClass.SetValue("VersionNumber", "");
        versionClass.SetValue("VersionComment", "");
        versionClass.SetValue("ToBePublished", 1);
        versionClass.Insert();

        // The new key is read back from the object after Insert.
        versionHistoryID = Convert.ToInt32(versionClass.GetValue("VersionHistoryID"));
        // Setting checked out version             
        this.node.SetValue("CheckedOutVersionHistoryID", versionHistoryID);
        this.node.SetValue("PublishedVersionHistoryID", versionHistoryID);
        this.node.Update();
      }

      // Check-out passes the text of txtVersionComment.
      vm.CheckOut(Convert.ToInt32(this.node.GetValue("NodeID")), this.txtVersionComment.Text);

      // Display information
      if (this.ViewState["returnback"] == null)
      {
        // Without a return target the page shows the checked-out state; otherwise Redirect ends
        // the request.
        this.DisplayCheckedOutInfo(Convert.ToString(this.node.GetValue("IDPath")));
      }
      else
      {
      // Redirect back if view is called from edit page
        Response.Redirect(Convert.ToString(this.ViewState["returnback"]));
      }
    }


    private void DisplayCheckedOutInfo(string idpath)
    {
      TreeProvider tree = Functions.GetTreeProvider();
      TreeNode node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);
      // The user is shown as full name followed by the user name in parentheses, filling the
      // {%username%} and {%when%} placeholders of the localized text.
      string userName = Convert.ToString(node.GetValue("CheckedOutByFullName")) + " (" + Convert.ToString(node.GetValue("CheckedOutByUserName")) + ")";
      DateTime when = Convert.ToDateTime(node.GetValue("CheckedOutWhen"));
      Kentico.CMS.DataEngine.DataClass versionObj = null;

      // Display check-out information
      this.lblInfo.Text = ResMan.GetString("Lock.InfoDocumentCheckedOut").Replace("{%username%}", userName).Replace("{%when%}", when.ToString());

      // The number and comment fields are prefilled from the checked-out version history row when
      // one is set.
      if (node.GetValue("CheckedOutVersionHistoryID") != null)
      {        
          versionObj = new Kentico.CMS.DataEngine.DataClass("cms.versionhistory", Convert.ToInt32(node.GetValue("CheckedOutVersionHistoryID")), tree.Connection);
        this.txtVersionNumber.Text = Convert.ToString(versionObj.GetValue("VersionNumber"));
        this.txtVersionComment.Text = Convert.ToString(versionObj.GetValue("VersionComment"));
      }

      // Show hide buttons accordingly
      this.btnCheckOut.Visible = false;
      this.btnCheckIn.Visible = true;
      
      // Enable editing of version number
      this.txtVersionNumber.Enabled = true;
      
      this.btnUndoCheckOut.Visible = false;

      // Undo check-out is shown only when the count query reports more than one version for the
      // node: a versioncount of 1 keeps it hidden, 2 shows it.
      object[,] parameter = new object[1, 3];
      DataSet ds = null;
      // Select count of version history elements
      parameter[0, 0] = "@NodeID";
      parameter[0, 1] = Convert.ToInt32(node.GetValue("NodeID"));
      ds = tree.Connection.ExecuteQuery("cms.versionhistory.selecthistoryversionscount", parameter);

      if (ds.Tables[0].Rows.Count > 0 && Convert.ToInt32(ds.Tables[0].Rows[0]["versioncount"]) > 1)
      {
        this.btnUndoCheckOut.Visible = true;
      }

      // If document is checked out by another user than current one don't allow checkin or undo check out
      if ((Convert.ToInt32(node.GetValue("CheckedOutByUserID")) == Functions.GetUserID()) | Functions.IsAuthorizedPerResource("CMS.Content", "CheckInAll"))
      {
        // Editing, check-in and undo are enabled only for the user who checked the document out or
        // a holder of CheckInAll; other users see disabled controls with the disabled CSS class.
        this.txtVersionComment.Enabled = true;
        this.txtVersionNumber.Enabled = true;
        this.btnCheckIn.Enabled = true;
        this.btnCheckIn.CssClass = "FormButton200";
        this.btnUndoCheckOut.Enabled = true;
        this.btnUndoCheckOut.CssClass = "FormButton200";
      }
      else
      {
        this.txtVersionComment.Enabled = false;
        this.txtVersionNumber.Enabled = false;
        this.btnCheckIn.Enabled = false;
        this.btnCheckIn.CssClass = "FormButtonDisabled200";
        this.btnUndoCheckOut.Enabled = false;
        this.btnUndoCheckOut.CssClass = "FormButtonDisabled200";
      }     
    }


    private void DisplayCheckedInInfo(string idpath)
    {
      TreeProvider tree = Functions.GetTreeProvider();
      TreeNode node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);
      // A null value converts to 0, which skips the version number lookup below.
      int versionHistoryID = Convert.ToInt32(node.GetValue("CheckedOutVersionHistoryID"));
      Kentico.CMS.DataEngine.DataClass versionObj = null;

      // Workflow variables
      WorkflowManager wm = new WorkflowManager(tree);
      Kentico.CMS.DataEngine.DataClass stepInfo = null;
      string stepName = null;

      this.lblInfo.Text = ResMan.GetString("Lock.InfoDocumentNotCheckedOut");

      // Get document version history values
      if (versionHistoryID != 0)
      {        
          versionObj = new Kentico.CMS.DataEngine.DataClass("cms.versionhistory", versionHistoryID, tree.Connection);      
        this.txtVersionNumber.Text = Convert.ToString(versionObj.GetValue("VersionNumber"));
      }

      // Prepare values for controls
      // Make version number read only
      this.txtVersionNumber.Enabled = false;
      // The version number is shown read-only, and the comment is cleared for the next check-out.
      this.txtVersionComment.Text = "";

      // Show and hide change and undo check out buttons
      this.btnUndoCheckOut.Visible = false;
      this.btnCheckOut.Visible = true;
      this.btnCheckIn.Visible = false;

      //  If Publishing process is active, edit access is deneid
      stepInfo = wm.GetStepInfo(Convert.ToInt32(node.GetValue("NodeID")));
      // A workflow step other than edit or published leaves the panel usable only for users who
      // can approve that document, and appends a note to the info text.
      stepName = Convert.ToString(stepInfo.GetValue("StepName")).ToLower();

      if (stepName != "edit" & stepName != "published")
      {
        if (!wm.CanUserApprove(Convert.ToInt32(node.GetValue("NodeID"))))
        {
          this.pnlVersionInfo.Enabled = false;

          this.lblInfo.Text += " " + ResMan.GetString("Lock.InfoCannotEditDueToWorkflowStatus");
        }
      }
    }


    private void btnCheckIn_Click(object sender, System.EventArgs e)
    {
      VersionManager vm = new VersionManager(Functions.GetTreeProvider());
      // Check in
      vm.CheckIn(Convert.ToInt32(this.node.GetValue("NodeID")), this.txtVersionNumber.Text, this.txtVersionComment.Text);
      // Display information
      if (this.ViewState["returnback"] == null)
      {
        this.DisplayCheckedInInfo(Convert.ToString(this.node.GetValue("IDPath")));
      }
      else
      {
        // Redirect back if view is called from edit page
        Response.Redirect(Convert.ToString(this.ViewState["returnback"]));
      }
    }


    private void btnUndoCheckOut_Click(object sender, System.EventArgs e)
    {
      VersionManager vm = new VersionManager(Functions.GetTreeProvider());
      // Undo redisplays the checked-in state without looking at the saved return target.
      vm.UndoCheckOut(Convert.ToInt32(this.node.GetValue("NodeID")));
      this.DisplayCheckedInInfo(Convert.ToString(this.node.GetValue("IDPath")));
    }


    private void btnCancel_Click(object sender, System.EventArgs e)
    {
      // The Cancel button is made visible only when the returnback query value was given, and it
      // returns to the target Page_Load saved.
      Response.Redirect(Convert.ToString(this.ViewState["returnback"]));
    }


    private static bool IsLocalUrl(string url)
    {
      Uri uri;
      string u = url.Trim();
      if (u.IndexOfAny(new char[] { '\t', '\r', '\n' }) >= 0 || u.StartsWith("//") || u.StartsWith("/\\") || u.StartsWith("\\"))
      {
        return false;
      }
      return Uri.TryCreate(u, UriKind.Relative, out uri);
    }

    #endregion


        /// <summary>
        /// Handlers are attached before base.OnInit, so Load and the button events are wired for
        /// this request.
        /// </summary>
        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
  }
}
