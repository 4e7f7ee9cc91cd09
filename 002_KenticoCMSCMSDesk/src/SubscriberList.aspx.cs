/*
 * Lists all newsletter subscribers, with delete and add actions. Page_Load checks Read permission,
 * lets RedirectExpressEdition act for the express edition, loads localized hints and captions and
 * points the grid at the cms.subscriber.selectlist query. dtg_ItemDataBound gives each row's
 * delete button a confirmation and tooltip. DeleteItem removes one subscriber after a Delete
 * permission check and reloads; btnNew opens EditSubscriber.aspx in create mode.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Text;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
  public class SubscriberList : System.Web.UI.Page
  {
		#region "Controls"

    /// <summary>
    /// deleteHint is read by dtg_ItemDataBound, so it holds the localized text only for rows bound
    /// after Page_Load has set it.
    /// </summary>
    protected String deleteHint = "";
    protected String editHint = "";
    protected System.Web.UI.WebControls.Button btnNew;
    protected String newslettersHint = "";
    protected System.Web.UI.WebControls.Label lblHeader;
    protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
    protected System.Web.UI.WebControls.Literal ltlConfirmScript;
    
    #endregion


		#region "Web form designer generated code "
        
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
    {
      this.Load += new System.EventHandler(this.Page_Load);
      this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dtg_ItemDataBound);
      this.btnNew.Click += new System.EventHandler(this.btnNew_Click);
    }
    object designerPlaceholderDeclaration;
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

    protected override void OnInit(System.EventArgs e)
    {
      InitializeComponent();
      base.OnInit(e);
    }

    #endregion

		#region "Own event handlers"

      private void Page_Load(object sender, System.EventArgs e)
      {
        // Check permissions
        if (!Functions.IsAuthorizedPerResource("CMS.Newsletter", "Read"))
        {
          Functions.RedirectToAccessDenied("CMS.Newsletter", "Read");
          return;
        }

        // Redirect in the express edition
        Functions.RedirectExpressEdition("CMSDesk.Newsletter");

        // Get the hint messages
        deleteHint = ResMan.GetString("SubscriberList.DeleteHint");
        editHint = ResMan.GetString("SubscriberList.EditHint");
        newslettersHint = ResMan.GetString("SubscriberList.NewslettersHint");
        

        // Set the captions of buttons
		this.btnNew.Text = ResMan.GetString("SubscriberList.New");
		// Places the localized delete confirmation in a hidden input with id confirmationText in
		// the rendered page.
		this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("SubscriberList.ConfirmDelete") + "\">";

        // Set the header caption
        this.lblHeader.Text = ResMan.GetString("SubscriberList.Header");

        // Set the captions of grid columns
        this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("SubscriberList.Action");
        this.QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("SubscriberList.FullName");
        this.QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("SubscriberList.Email");
        this.QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("SubscriberList.FirstName");
        this.QueryDataGrid1.Columns[4].HeaderText = ResMan.GetString("SubscriberList.LastName");
        

        // Display list of subscribers
        DisplaySubscribers();
      }

        
      /// <summary>
      /// Deletes the subscriber whose id is the command argument through the cms.subscriber.delete
      /// query, then redirects to the current URL so the grid reloads without it; int.Parse throws
      /// on a non-numeric argument.
      /// </summary>
      public void DeleteItem(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
      {
        if (!Functions.IsAuthorizedPerResource("CMS.Newsletter", "Delete"))
        {
          Functions.RedirectToAccessDenied("CMS.Newsletter", "Delete");
          return;
        }

        int id = int.Parse(Convert.ToString(e.CommandArgument));

        GeneralConnection conn = new GeneralConnection();
        string[, ] param = new string[1, 3];
        param[0, 0] = "@ID";
        param[0, 1] = id.ToString();
        conn.ConnectionString = Functions.GetConnectionString();
        conn.ExecuteQuery("cms.subscriber.delete", param);
        Response.Redirect(this.Page.Request.Url.ToString());
      }

			    
      /// <summary>
      /// The grid gets the connection and query name and runs the query itself; no DataSource is
      /// set here.
      /// </summary>
      private void DisplaySubscribers()
      {
        // DataGrid settings
        GeneralConnection conn = new GeneralConnection();
        conn.ConnectionString = Functions.GetConnectionString();
        
        this.QueryDataGrid1.GeneralConnection = conn;
        this.QueryDataGrid1.QueryName = "cms.subscriber.selectlist";
      }

      
      private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
      {
        ImageButton btnDelete = null;

        // Set title and onclick attributes for buttons
        if ((e.Item.ItemType == ListItemType.AlternatingItem) || (e.Item.ItemType == ListItemType.Item))
        {
          btnDelete = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
          // Returning the result of ConfirmDelete lets a false answer cancel the click before any
          // postback.
          btnDelete.Attributes.Add("OnClick", "return ConfirmDelete();");
          btnDelete.Attributes.Add("title", deleteHint);
        }
      }

      
      /// <summary>
      /// No id is passed, so EditSubscriber starts in create mode.
      /// </summary>
      private void btnNew_Click(object sender, System.EventArgs e)
      {
        // Redirect to the edit page
        Response.Redirect("EditSubscriber.aspx");
      }
		#endregion
	}
}
