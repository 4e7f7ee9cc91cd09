/*
 * Shows the delivery state of each email of one newsletter issue and lets the user resend a single
 * email. Page_Load checks Read permission, reads the issue id from the "issueid" query value, puts
 * the issue subject into the header and points the grid at the cms.newsletteremail.selectstatus
 * query for that issue. Grid_BindItem localizes each row's resend button. Grid_Command sends the
 * chosen email again through NewsletterManager and reloads the page.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Kentico.CMS.Newsletter;
using Kentico.CMS.DataEngine;
using System.Web.Mail;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
  public class IssueStatus : System.Web.UI.Page
  {

    private void Page_Init(object sender, EventArgs e)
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

    #region "Controls"

    protected System.Web.UI.WebControls.Label lblHeader;

    #endregion

    #region "Web Form Designer generated code"

    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
      this.Load += new System.EventHandler(this.Page_Load);
      this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.Grid_BindItem);
      this.QueryDataGrid1.ItemCommand += new System.Web.UI.WebControls.DataGridCommandEventHandler(this.Grid_Command);

    }
    object designerPlaceholderDeclaration;
    protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;

    #endregion

    private void Page_Load(object sender, System.EventArgs e)
    {
      // Check permissions
      if (!Functions.IsAuthorizedPerResource("CMS.Newsletter", "Read"))
      {
        Functions.RedirectToAccessDenied("CMS.Newsletter", "Read");
        return;
      }

      // int.Parse throws if "issueid" is missing or not numeric; an id of 0 or less leaves the
      // header and grid unconfigured.
      int issueId = int.Parse(Convert.ToString(Request.QueryString["issueid"]));
      if (issueId > 0)
      {
        DataClass issue = new DataClass("CMS.NewsletterIssue", issueId);

        lblHeader.Text = string.Format(ResMan.GetString("IssueStatus.Header"), issue.GetValue("NewsletterSubject"));

        // Set the captions of grid columns
        this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("IssueStatus.Email");
        this.QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("IssueStatus.ReleaseDate");
        this.QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("IssueStatus.LastAttempt");
        this.QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("IssueStatus.LastResult");

        DisplayStatus(issueId);
      }
    }

    /// <summary>
    /// The id is an int, so the filter holds only digits, e.g. issue 42 gives
    /// "NewsletterIssueID=42".
    /// </summary>
    private void DisplayStatus(int issueId)
    {
      this.QueryDataGrid1.QueryName = "cms.newsletteremail.selectstatus";
      this.QueryDataGrid1.WhereCondition = "NewsletterIssueID=" + issueId;
    }

    protected void Grid_BindItem(Object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
    {
      // Rows without a resend button, such as the header, return null here, hence the check.
      Button btnResend = (Button)e.Item.FindControl("btnResend");
      if (btnResend != null)
      {
        btnResend.Text = ResMan.GetString("IssueStatus.Resend");
      }
    }

    protected void Grid_Command(Object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
    {
      // Command names are matched case-insensitively; only "resend" is handled and any other
      // command is ignored.
      switch (e.CommandName.ToLower())
      {
        case "resend":
          int emailId = System.Convert.ToInt32(e.CommandArgument);
          if (emailId > 0)
          {
            NewsletterManager nm = new NewsletterManager();
            DataClass email = new DataClass("CMS.NewsletterEmail", emailId);
            if (email != null)
            {
              String domain = Strings.Left(HttpContext.Current.Request.Url.AbsoluteUri, Strings.Len(HttpContext.Current.Request.Url.AbsoluteUri) - Strings.Len(HttpContext.Current.Request.Url.PathAndQuery)) + HttpContext.Current.Request.ApplicationPath;
              nm.SendNewsletterEmail(email.DataRow, domain);
              // Redirecting to the same URL reloads the grid with fresh status and turns the
              // postback into a plain GET, so a browser refresh does not send the email again.
              Response.Redirect(Request.Url.AbsoluteUri);
            }
          }
          break;
      }
    }
}
}
