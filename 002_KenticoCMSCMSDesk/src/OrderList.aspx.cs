/*
 * Lists orders in a grid with per-row complete and delete actions, optionally filtered to one
 * customer by the customerid query-string value. Page_Load checks the Read permission and
 * localizes hints, headers and the delete confirmation. ItemDataBound attaches tooltips and the
 * client confirmation to each row's buttons. Completing an order needs Modify and deleting needs
 * Delete; both write to the database and then redirect to the same URL so the grid reloads.
 * NotCompleted looks up the closed status once per page instance and compares each order's status
 * with it.
 */
using System;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS.CMSControls;
using Kentico.Commerce;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class OrderList : System.Web.UI.Page
    {
        protected System.Web.UI.WebControls.Label lblHeader;
        protected QueryDataGrid QueryDataGrid1;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;
        protected System.Web.UI.WebControls.Literal ltlScript;

        /// <summary>
        /// Cached ID of the closed order status, as text, filled lazily by NotCompleted. Empty
        /// means it has not been looked up yet or none was found.
        /// </summary>
        public string completeStatusID = "";

        protected string completeHint = "";
        protected string editHint = "";
        protected string deleteHint = "";

        override protected void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

  
        /// <summary>
        /// Initialize the components
        /// </summary>            
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(Page_Load);
            this.QueryDataGrid1.ItemDataBound += new DataGridItemEventHandler(QueryDataGrid1_ItemDataBound);
            this.QueryDataGrid1.ItemCommand += new DataGridCommandEventHandler(QueryDataGrid1_ItemCommand);
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        void Page_Load(object sender, EventArgs e)
        {
            
            if (!Functions.IsAuthorizedPerResource("E-Commerce", "Read"))
            {
                Functions.RedirectToAccessDenied("E-Commerce", "Read");
                return;
            }

            // The hints are kept in fields because ItemDataBound applies them to each row's
            // buttons.
            completeHint = ResMan.GetString("OrderList.CompleteHint");
            editHint = ResMan.GetString("OrderList.EditHint");
            deleteHint = ResMan.GetString("OrderList.DeleteHint");

            ltlScript.Text = "";
            lblHeader.Text = ResMan.GetString("OrderList.Header");
            QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("OrderList.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("OrderList.OrderID");
            QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("OrderList.Customer");
            QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("OrderList.OrderDate");
            QueryDataGrid1.Columns[4].HeaderText = ResMan.GetString("OrderList.TotalPrice");
            QueryDataGrid1.Columns[5].HeaderText = ResMan.GetString("OrderList.Status");
            // Puts the localized delete confirmation into a hidden input with id confirmationText.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("OrderList.ConfirmDelete") + "\">";

            // The customer filter is applied only on the first request. A value such as
            // customerid=15 becomes the condition O.CustomerID = 15; a non-numeric value makes
            // Int32.Parse throw.
            if (!IsPostBack && "" + Request.QueryString["customerid"] != "")
            {
                int customerID = Int32.Parse("" + Request.QueryString["customerid"]);
                QueryDataGrid1.WhereCondition = "O.CustomerID = " + customerID;
            }
        }
        
        void QueryDataGrid1_ItemDataBound(Object sender, DataGridItemEventArgs e)
        {
            ImageButton button = null;

            // only edit rows contain controls that need to be processed
            if ((e.Item.ItemType == ListItemType.Item) || (e.Item.ItemType == ListItemType.AlternatingItem))
            {
                // find the delete button
                button = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // Header, footer and pager rows lack these buttons, hence the item-type check.
                // Returning the result of ConfirmDelete() lets the browser cancel the delete
                // postback when it returns false.
                button.Attributes.Add("OnClick", "return ConfirmDelete();");
                button.Attributes.Add("title", deleteHint);

                button = (ImageButton)e.Item.Cells[0].FindControl("btnComplete");
                button.Attributes.Add("title", completeHint);
            }
        }

        /// <summary>
        /// Handles only the Complete command; other command names do nothing here.
        /// </summary>
        void QueryDataGrid1_ItemCommand(Object sender, DataGridCommandEventArgs e)
        {
            if (e.CommandName == "Complete")
            {
                if (!Functions.IsAuthorizedPerResource("E-Commerce", "Modify"))
                {
                    Functions.RedirectToAccessDenied("E-Commerce", "Modify");
                    return;
                }

                int orderID = Int32.Parse(Convert.ToString(e.CommandArgument));

                // Get closed order status 
                GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
                // Uses the first closed status returned. When none exists, the order is left
                // unchanged and no redirect happens.
                DataSet ds = cn.ExecuteQuery("com.orderstatus.selectclosedstatus", null);
                int orderStatusID = 0;
                if ((ds != null) && (ds.Tables[0].Rows.Count > 0))
                {
                    orderStatusID = Convert.ToInt32(ds.Tables[0].Rows[0]["StatusOrderID"]);

                    // Update order
                    Order orderObj = new Order(orderID, cn);
                    orderObj.SetValue("OrderStatusID", orderStatusID);
                    orderObj.Update();

                    // Redirecting to the current URL reloads the list with the new status and
                    // avoids re-posting the command on refresh.
                    Response.Redirect(Page.Request.Url.ToString());
                }
            }
        }

        /// <summary>
        /// Deletes the order whose ID is the command argument through the com.order.delete query,
        /// then reloads the page. The third column of the parameter row is left unset.
        /// </summary>
        public void DeleteItem(Object sender, DataGridCommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("E-Commerce", "Delete"))
            {
                Functions.RedirectToAccessDenied("E-Commerce", "Delete");
                return;
            }

            int orderId = Int32.Parse(Convert.ToString(e.CommandArgument));

            GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());

            object[,] parameters = new object[1, 3];
			parameters[0, 0] = "@ID";
			parameters[0, 1] = orderId;

			cn.ExecuteQuery("com.order.delete", parameters);
            Response.Redirect(Page.Request.Url.ToString());
        }



        /// <summary>
        /// Returns true only when a closed status exists and the order's status differs from it.
        /// For example, with closed status 4, an order with status 2 gives true and one with status
        /// 4 gives false. If no closed status is found, every order gives false and the lookup is
        /// retried on each call.
        /// </summary>
        protected bool NotCompleted(object orderStatusID)
        {
            // Concatenating with an empty string treats null like empty, so the query runs only
            // until a closed status ID has been cached in this page instance.
            if ("" + completeStatusID == "")
            {
                GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
                DataSet ds = cn.ExecuteQuery("com.orderstatus.selectclosedstatus", null);
                if ((ds != null) && (ds.Tables[0].Rows.Count > 0))
                {
                    completeStatusID = Convert.ToString(ds.Tables[0].Rows[0]["StatusOrderID"]);
                }
            }

            if ("" + completeStatusID != "")
            {
                if (Convert.ToString(orderStatusID) == completeStatusID)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }

            return false;
        }
    }
}
