/*
 * Shows a form that creates or edits one newsletter subscriber. Page_Load picks create or edit
 * mode from the "id" query value and checks the matching CMS.Newsletter permission. It then
 * localizes the captions and, on the first request for an existing subscriber, fills the text
 * boxes from its CMS.Subscriber record. btnOK_Click checks that the email is present and held by
 * no other subscriber, then inserts or updates the record; SubscriberID, set by Page_Load on every
 * request, decides which. Cancel, and a successful update, emit a script that calls a client-side
 * GoBack function.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Kentico.CMS.DataEngine;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
  public class EditSubscriber : System.Web.UI.Page
  {
    /// <summary>
    /// Subscriber being edited, with 0 meaning a new one. Page_Load sets it on every request from
    /// the "id" query value and it is not kept in view state, so btnOK_Click depends on Page_Load
    /// having run first in the same request.
    /// </summary>
    protected int SubscriberID = 0;

    #region "Controls"

    protected System.Web.UI.WebControls.Label lblHeader;
    protected System.Web.UI.WebControls.Label lblInfo;
    protected System.Web.UI.WebControls.Label lblError;
    protected System.Web.UI.WebControls.Label lblSubscriberID;
    protected System.Web.UI.WebControls.Label lblSubscriberIDValue;
    protected System.Web.UI.WebControls.Label lblEmail;
    protected System.Web.UI.WebControls.Label lblFirstName;
    protected System.Web.UI.WebControls.Label lblLastName;
    protected System.Web.UI.WebControls.Label lblFullName;
    protected System.Web.UI.WebControls.TextBox txtEmail;
    protected System.Web.UI.WebControls.TextBox txtFirstName;
    protected System.Web.UI.WebControls.TextBox txtLastName;
    protected System.Web.UI.WebControls.TextBox txtFullName;
    protected System.Web.UI.WebControls.Button btnOK;
    protected System.Web.UI.WebControls.Button btnCancel;
    protected System.Web.UI.WebControls.Literal ltlScript;

    #endregion
    
    #region "Web form designer generated code "
    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
      this.Load += new System.EventHandler(this.Page_Load);
      this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
      this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
    }
    object designerPlaceholderDeclaration;
    private void Page_Init(object sender, System.EventArgs e)
    {
      InitializeComponent();
    }

    /// <summary>
    /// Attaches the load and button handlers before the base class raises Init, so Page_Load runs
    /// on each request and button clicks reach their handlers on postback.
    /// </summary>
    protected override void OnInit(System.EventArgs e)
    {
      InitializeComponent();
      base.OnInit(e);
    }
    #endregion
    
    #region "Own event handlers"
    private void Page_Load(object sender, System.EventArgs e)
    {
      // Prefixing "" turns a missing "id" into an empty string, so an absent value means create
      // mode and any present value means edit mode.
      if ("" + Request.QueryString["id"] != "")
      {
        // Check permissions
        if (!Functions.IsAuthorizedPerResource("CMS.Newsletter", "Modify"))
        {
          Functions.RedirectToAccessDenied("CMS.Newsletter", "Modify");
          return;
        }

        // int.Parse throws on a non-numeric id.
        this.SubscriberID = int.Parse(Convert.ToString(Request.QueryString["id"]));
      }
      else
      {
        // Check permissions
        if (!Functions.IsAuthorizedPerResource("CMS.Newsletter", "Create"))
        {
          Functions.RedirectToAccessDenied("CMS.Newsletter", "Create");
          return;
        }
        
        this.SubscriberID = 0;
      }

      // Messages are hidden at the start of every request so an earlier error or info text does
      // not linger; btnOK_Click runs after Page_Load and may show them again.
      lblError.Text = "";
      lblError.Visible = false;
      lblInfo.Text = "";
      lblInfo.Visible = false;

      // initializes labels and buttons      
      this.lblHeader.Text = ResMan.GetString("EditSubscriber.Header");
      this.lblSubscriberID.Text = ResMan.GetString("EditSubscriber.SubscriberID");
      this.lblEmail.Text = ResMan.GetString("EditSubscriber.Email");
      this.lblFirstName.Text = ResMan.GetString("EditSubscriber.FirstName");
      this.lblLastName.Text = ResMan.GetString("EditSubscriber.LastName");
      this.lblFullName.Text = ResMan.GetString("EditSubscriber.FullName");
      this.btnOK.Text = ResMan.GetString("EditSubscriber.OK");
      this.btnCancel.Text = ResMan.GetString("EditSubscriber.Cancel");

      GeneralConnection conn = null;
      DataClass subscriberObj = null;
      
      // fills default values from database if it is not postback
      if (!(Page.IsPostBack) & (this.SubscriberID != 0))
      {
        conn = new GeneralConnection(Functions.GetConnectionString());
        subscriberObj = new DataClass("CMS.Subscriber", this.SubscriberID, conn);
        txtEmail.Text = Convert.ToString(subscriberObj.GetValue("SubscriberEmail"));
        txtFirstName.Text = Convert.ToString(subscriberObj.GetValue("SubscriberFirstName"));
        txtLastName.Text = Convert.ToString(subscriberObj.GetValue("SubscriberLastName"));
        txtFullName.Text = Convert.ToString(subscriberObj.GetValue("SubscriberFullName"));
        lblSubscriberIDValue.Text = Convert.ToString(subscriberObj.GetValue("SubscriberID"));          
      }
      else if (this.SubscriberID == 0)
      {
        lblSubscriberIDValue.Text = ResMan.GetString("EditSubscriber.NoSubscriberIDValue");
      }
    }
    
    /// <summary>
    /// Gathers error texts into one space-separated string and saves only while that string stays
    /// empty; the connection is opened only after the required-email check passes.
    /// </summary>
    private void btnOK_Click(object sender, System.EventArgs e)
    {
      String error = "";
      String info = "";

      GeneralConnection conn = null;
      string[, ] parameters = new string[1, 3];
      DataSet ds = null;
      DataClass subscriberObj = null;
      // checks error

      if (Convert.ToString(txtEmail.Text.Trim(), null) == "")
      {
        error = error + ResMan.GetString("EditSubscriber.ErrorEmptyEmail") + " ";
      }

      if (Convert.ToString(error, null) == "")
      {
        parameters[0, 0] = "@SubscriberEmail";
        parameters[0, 1] = txtEmail.Text.Trim();

        // connects to database
        conn = new GeneralConnection(Functions.GetConnectionString());
        conn.DataConnection.Open();

        // Finds every subscriber already holding the trimmed address, to keep each email on one
        // subscriber.
        ds = conn.ExecuteQuery("cms.subscriber.selectbyemail", parameters);

        // inserts/updates into database
        if (this.SubscriberID == 0)
        {
          // New subscriber: any match at all is a duplicate.
          if (ds.Tables[0].Rows.Count > 0)
          {
            error = error + ResMan.GetString("EditSubscriber.ErrorExistingEmail") + " ";
          }
        }
        else
        {
          // Existing subscriber: its own row is allowed and each other row appends the message,
          // e.g. two other subscribers with the address add it twice.
          foreach (DataRow dr in ds.Tables[0].Rows)
          {
            if (Convert.ToInt32(dr["SubscriberID"]) != this.SubscriberID)
            {
              error = error + ResMan.GetString("EditSubscriber.ErrorExistingEmail") + " ";
            }
          }
        }
        
        if (Convert.ToString(error, null) == "")
        {
          if (this.SubscriberID == 0)
          {
            subscriberObj = new DataClass("CMS.Subscriber", conn);
            subscriberObj.SetValue("SubscriberEmail", txtEmail.Text);
            subscriberObj.SetValue("SubscriberFirstName", txtFirstName.Text);
            subscriberObj.SetValue("SubscriberLastName", txtLastName.Text);
            subscriberObj.SetValue("SubscriberFullName", txtFullName.Text);
            subscriberObj.Insert();
            // Clearing the boxes after an insert leaves the form empty and still in create mode,
            // ready for the next subscriber.
            txtEmail.Text = "";
            txtFirstName.Text = "";
            txtLastName.Text = "";
            txtFullName.Text = "";
            info = ResMan.GetString("EditSubscriber.ChangesInserted");
          }
          else
          {
            subscriberObj = new DataClass("CMS.Subscriber", this.SubscriberID, conn);
            subscriberObj.SetValue("SubscriberEmail", txtEmail.Text);
            subscriberObj.SetValue("SubscriberFirstName", txtFirstName.Text);
            subscriberObj.SetValue("SubscriberLastName", txtLastName.Text);
            subscriberObj.SetValue("SubscriberFullName", txtFullName.Text);
            subscriberObj.Update();

            info = ResMan.GetString("EditSubscriber.ChangesSaved");

            // After an update the info text is still rendered, but the emitted script then sends
            // the browser back.
            GoBack();
          }
        }
        
        // Closes the connection opened above; this path runs only when the email was not empty.
        conn.DataConnection.Close();        
      }

      // displays error
      if (Convert.ToString(error, null) != "")
      {
        lblError.Text = error;
        lblError.Visible = true;
      }

      // displays info
      if (Convert.ToString(info, null) != "")
      {
        lblInfo.Text = info;
        lblInfo.Visible = true;
      }
    }

    private void btnCancel_Click(object sender, System.EventArgs e)
    {
      GoBack();
    }

    /// <summary>
    /// Writes a script block into ltlScript that calls GoBack in the browser when the response
    /// loads; nothing is navigated on the server.
    /// </summary>
    private void GoBack()
    {
      ltlScript.Text = "<script language=\"javascript\">";
      ltlScript.Text += " GoBack(); ";
      ltlScript.Text += "</script>";
    }
    #endregion            
  }
}
