/*
 * Edits one order, chosen by the id query-string value: its invoice and shipping addresses, the
 * units of its items and its status. Page_Load checks the Modify permission, fills the status list
 * and labels, and loads the order into the address and cart controls only on the first request.
 * btnOK_Click validates both address controls. It then, in one database transaction, saves changed
 * addresses, applies cart changes to the stored items, recalculates totals and updates the order.
 * btnStatus_Click changes only the status and its completion fields. OrderID is re-read from the
 * query string on every request, so postbacks depend on the URL keeping it.
 */
using System;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.CMSControls;
using Kentico.Commerce;


namespace Kentico.CMS.CMSDesk
{
	public class EditOrder : System.Web.UI.Page
	{
        #region "Controls"

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblStatus;
        protected System.Web.UI.WebControls.DropDownList drpStatus;
        protected System.Web.UI.WebControls.Button btnStatus;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblInvoiceAddress;
        protected System.Web.UI.WebControls.Label lblShippingAddress;
        protected System.Web.UI.WebControls.Label lblOrderItems;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected CMSDeskCommerceAddress ucInvoiceAddress;
        protected CMSDeskCommerceAddress ucShippingAddress;
        protected CMSDeskCommerceCart CommerceCart1;

        #endregion


        #region "Private variables"

        /// <summary>
        /// Zero until Page_Load parses the id query-string value.
        /// </summary>
        protected int OrderID = 0;

        #endregion


		#region "Page event handlers"

        /// <summary>
        /// Hooks Load and the button handlers. ASP.NET raises Load before Click events, so OrderID
        /// is parsed before any handler uses it.
        /// </summary>
        override protected void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

  
        /// <summary>
        /// Initialize components
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(Page_Load);            
            this.btnCancel.Click += new EventHandler(btnCancel_Click);
            this.btnOK.Click += new EventHandler(btnOK_Click);
            this.btnStatus.Click += new EventHandler(btnStatus_Click);
        }


        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }


        void Page_Load(object sender, EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("E-Commerce", "Modify"))
            {
                Functions.RedirectToAccessDenied("E-Commerce", "Modify");
                return;
            }

            // Fill the Status dropdown list with order statuses
            if (drpStatus.Items.Count == 0)
            {
                // The status list is queried only while the dropdown is empty. On postbacks, view
                // state restores its items and the user's selection.
                GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());

                DataSet ds = cn.ExecuteQuery("com.orderstatus.selectlist", null, "", "");
                drpStatus.DataSource = ds.Tables[0];
                drpStatus.DataTextField = "StatusOrderDisplayName";
                drpStatus.DataValueField = "StatusOrderID";
                drpStatus.DataBind();
            }

            lblHeader.Text = ResMan.GetString("EditOrder.Header");
            lblStatus.Text = ResMan.GetString("EditOrder.OrderStatus");
            lblInvoiceAddress.Text = ResMan.GetString("EditOrder.InvoiceAddress");
            lblShippingAddress.Text = ResMan.GetString("EditOrder.ShippingAddress");
            lblOrderItems.Text = ResMan.GetString("EditOrder.OrderItems");

            lblInfo.Text = "";
            lblInfo.Visible = false;
            lblError.Text = "";
            lblError.Visible = false;
            btnStatus.Text = ResMan.GetString("EditOrder.UpdateStatus");
            btnOK.Text = ResMan.GetString("EditOrder.OK");
            btnCancel.Text = ResMan.GetString("EditOrder.Cancel");

            // Concatenating with an empty string turns a missing id into "", so no order is loaded
            // and OrderID stays 0. A non-numeric id makes Int32.Parse throw.
            if ("" + Request.QueryString["id"] != "")
            {
                OrderID = Int32.Parse("" + Request.QueryString["id"]);
                // Details load only on the first request, so posted edits in the address and cart
                // controls are not overwritten before the Click handlers read them.
                if (!Page.IsPostBack)
                {
                    LoadOrderDetails(OrderID);
                }
            }
        }

        void btnCancel_Click(object sender, EventArgs e)
        {
            // Relative redirect back to the order list; nothing is saved.
            Response.Redirect("orderlist.aspx");
        }

        void btnOK_Click(object sender, System.EventArgs e)
        {
            // Nothing is saved when either address control fails validation; the messages appear
            // in lblError.
            if (IsValid())
            {
                GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
                // Loads the stored order. If it is empty, no changes are written and no
                // confirmation is shown.
                Order orderObj = new Order(OrderID, cn);

                if ((orderObj != null) && !orderObj.IsEmpty())
                {
                    
                    // Edited addresses come from the controls and are stamped with the order's
                    // customer. The IDs start from the addresses the order currently references.
                    Address invoiceAddress = ucInvoiceAddress.Address;
                    int invoiceAddressID = 0;
                    invoiceAddress.SetValue("CustomerID", orderObj.GetValue("CustomerID"));
                    Address customerAddress = orderObj.CustomerAddress;
                    invoiceAddressID = Convert.ToInt32(customerAddress.GetValue("AddressID"));

                    Address shippingAddress = ucShippingAddress.Address;
                    int shippingAddressID = 0;
                    shippingAddress.SetValue("CustomerID", orderObj.GetValue("CustomerID"));
                    Address orderShippingAddress = orderObj.ShippingAddress;
                    shippingAddressID = Convert.ToInt32(orderShippingAddress.GetValue("AddressID"));

                    // Are both adddress identical
                    bool identicalAddresses = invoiceAddress.IsIdentical(shippingAddress);

                    // All address, item and order writes below share this connection and its
                    // transaction, so a failure anywhere rolls all of them back.
                    cn.DataConnection.Open();
                    cn.DataConnection.BeginTransaction();

                    try
                    {
                        // An unchanged invoice address is not written at all and keeps its current
                        // ID.
                        if (!customerAddress.IsIdentical(invoiceAddress))
                        {
                            // Select addresses used by more than one order
                            invoiceAddress.Connection = cn;
                            DataSet ds = null;
                            object[,] parameters = new object[1, 3];
                            parameters[0, 0] = "@ID";
                            parameters[0, 1] = invoiceAddressID;
                            ds = cn.ExecuteQuery("com.order.selectbyaddress", parameters);
                            // If more than one order references the current invoice address, a new
                            // row is inserted so that the other orders keep the old address.
                            if ((ds != null) && (ds.Tables[0].Rows.Count > 1))
                            {
                                // Insert new address
                                invoiceAddress.Insert();
                                invoiceAddressID = Convert.ToInt32(invoiceAddress.GetValue("AddressID"));
                            }
                            else
                            {
                                // When only this order uses the address, the row is updated in
                                // place. The exception is when the same row also serves as the
                                // shipping address; then a new row is inserted so the shipping
                                // side is unaffected.
                                if (invoiceAddressID != shippingAddressID)
                                {
                                    // Update address
                                    invoiceAddress.SetValue("AddressID", invoiceAddressID);
                                    invoiceAddress.Update();
                                }
                                else
                                {
                                    // Insert new address
                                    invoiceAddress.Insert();
                                    invoiceAddressID = Convert.ToInt32(invoiceAddress.GetValue("AddressID"));
                                }
                            }
                        }
                        
                        // Runs after the invoice step, so invoiceAddressID may already be a new
                        // ID. For example, both roles share row 7, used only by this order, and
                        // both are edited differently. The invoice gets a new ID such as 12, and
                        // since 12 differs from 7 the shipping edit then updates row 7 in place.
                        if (!orderShippingAddress.IsIdentical(shippingAddress))
                        {
                            if (identicalAddresses)
                            {
                                // Matching addresses share the invoice row, whose ID was settled
                                // above.
                                shippingAddressID = invoiceAddressID;
                            }
                            else
                            {
                                // Select addresses used by more than one order
                                shippingAddress.Connection = cn;
                                DataSet ds = null;
                                object[,] parameters = new object[1, 3];
                                parameters[0, 0] = "@ID";
                                parameters[0, 1] = shippingAddressID;
                                ds = cn.ExecuteQuery("com.order.selectbyaddress", parameters);
                                if ((ds != null) && (ds.Tables[0].Rows.Count > 1))
                                {
                                    // Insert new address
                                    shippingAddress.Insert();
                                    shippingAddressID = Convert.ToInt32(shippingAddress.GetValue("AddressID"));
                                }
                                else
                                {
                                    if (invoiceAddressID != shippingAddressID)
                                    {
                                        // Update address
                                        shippingAddress.SetValue("AddressID", shippingAddressID);
                                        shippingAddress.Update();
                                    }
                                    else
                                    {
                                        // Insert new address
                                        shippingAddress.Insert();
                                        shippingAddressID = Convert.ToInt32(shippingAddress.GetValue("AddressID"));
                                    }
                                }
                            }
                        }

                        // Tracks whether any stored item was updated or deleted, which decides
                        // whether the order totals are recalculated.
                        bool changedValues = false;

                        // Remove or update order items
                        DataSet oldOrderItems = this.CommerceCart1.OrderItems;
                        DataSet newOrderItems = orderObj.OrderItems;
                        if ((newOrderItems != null) && (newOrderItems.Tables[0].Rows.Count > 0))
                        {
                            foreach (DataRow drOrderItem in newOrderItems.Tables[0].Rows)
                            {
                                OrderItem orderItemObj = new OrderItem(drOrderItem, cn);
                                DataRow removedOrderItem = oldOrderItems.Tables[0].Rows.Find(orderItemObj.GetValue("OrderItemID"));
                                if (removedOrderItem != null)
                                {
                                    OrderItem removedOrderItemObj = new OrderItem(removedOrderItem);

                                    // Update order item
                                    if (Convert.ToDouble(removedOrderItemObj.GetValue("Units")) != Convert.ToDouble(orderItemObj.GetValue("Units")))
                                    {
                                        orderItemObj.SetValue("Units", removedOrderItemObj.GetValue("Units"));
                                        orderItemObj.Update();
                                        changedValues = true;
                                    }
                                }
                                else
                                {
                                    // Delete order item
                                    orderItemObj.Delete();
                                    changedValues = true;
                                }
                            }
                        }

                        // Totals are taken from the cart's computed values; shipping is stored as
                        // its cost plus its VAT.
                        if (changedValues)
                        {
                            // Update order's costs
                            orderObj.SetValue("TotalShipping", CommerceCart1.ShippingCost + CommerceCart1.ShippingVat);
                            orderObj.SetValue("TotalPrice", CommerceCart1.OrderItemsCost);
                            orderObj.SetValue("TotalVat", CommerceCart1.OrderItemsVat);
                            orderObj.SetValue("RoundDifference", CommerceCart1.RoundDifference);
                            orderObj.SetValue("TotalAmount", CommerceCart1.RoundedTotalCost);
                        }

                        // Update order's addresses
                        orderObj.Connection = cn;
                        // These are the address IDs settled above: a newly inserted ID, an
                        // unchanged ID, or the shared invoice ID.
                        orderObj.SetValue("OrderCustomerAddressID", invoiceAddressID);
                        orderObj.SetValue("OrderShippingAddressID", shippingAddressID);
                        orderObj.Update();

                        // Commit transaction
                        cn.DataConnection.CommitTransaction();
                    }
                    catch
                    {
                        // Undo the transaction 
                        cn.DataConnection.RollbackTransaction();
                        // The exception is rethrown after rollback, so the confirmation below is
                        // shown only after a successful commit.
                        throw;
                    }
                    finally
                    {
                        // Close the connection
                        cn.DataConnection.Close();
                    }

                    
                    lblInfo.Text = ResMan.GetString("EditOrder.ChangesSaved");
                    lblInfo.Visible = true;
                }
            }
        }

        /// <summary>
        /// Changes only the order status. Nothing is written when the selected status equals the
        /// current one or when the status row cannot be loaded.
        /// </summary>
        void btnStatus_Click(object sender, System.EventArgs e)
        {
            GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
            Order orderObj = new Order(OrderID, cn);

            if ((orderObj != null) && !orderObj.IsEmpty())
            {
                if (Convert.ToInt32(orderObj.GetValue("OrderStatusID")) != Int32.Parse(drpStatus.SelectedValue))
                {
                    DataClass orderStatusObj = new DataClass("COM.OrderStatus", drpStatus.SelectedValue, cn);

                    if ((orderStatusObj != null) && !orderStatusObj.IsEmpty())
                    {
                        // Moving to a closed status records the current user and time as the
                        // completion. Moving to any other status clears both fields, so reopening
                        // an order drops its completion data.
                        if (Convert.ToBoolean(orderStatusObj.GetValue("StatusOrderIsClosed")))
                        {
                            orderObj.SetValue("CompletedByUserID", Functions.GetUserID());
                            orderObj.SetValue("CompletionDate", DateTime.Now);
                        }
                        else
                        {
                            orderObj.SetValue("CompletedByUserID", null);
                            orderObj.SetValue("CompletionDate", null);
                        }
                        orderObj.SetValue("OrderStatusID", orderStatusObj.GetValue("StatusOrderID"));
                        orderObj.Update();

                        lblInfo.Text = ResMan.GetString("EditOrder.ChangesSaved");
                        lblInfo.Visible = true;
                    }
                }
            }
        }

        /// <summary>
        /// Validates all the user controls
        /// </summary>
        private bool IsValid()
        {
            // Both controls are validated even after the first fails, so messages for both can
            // reach lblError.
            bool IsOk = true;
            if (!ucInvoiceAddress.IsValid(this.lblError))
            {
                lblError.Visible = true;
                IsOk = false;
            }

            if (!ucShippingAddress.IsValid(this.lblError))
            {
                lblError.Visible = true;
                IsOk = false;
            }

            return IsOk;
        }

        /// <summary>
        /// Fills the form from the stored order. A null address leaves its control as it was.
        /// </summary>
        private void LoadOrderDetails(int orderID)
        {
            GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
            Order orderObj = new Order(orderID, cn);

            if ((orderObj != null) && !orderObj.IsEmpty())
            {
                Address invoiceAddress = orderObj.CustomerAddress;
                Address shippingAddress = orderObj.ShippingAddress;

                // Fill the address user controls
                if (invoiceAddress != null)
                {
                    this.ucInvoiceAddress.Address = invoiceAddress;
                }

                if (shippingAddress != null)
                {
                    this.ucShippingAddress.Address = shippingAddress;
                }

                // Fill the order item user controls
                DataSet orderItems = orderObj.OrderItems;

                // The cart is cleared before items are added, so reloading does not duplicate
                // rows.
                CommerceCart1.ClearOrderItems();

                if ((orderItems != null) && (orderItems.Tables[0].Rows.Count > 0))
                {
                    foreach (DataRow drOrderItem in orderItems.Tables[0].Rows)
                    {
                        CommerceCart1.AddOrderItem(new OrderItem(drOrderItem));
                    }
                }

                // Selects the order's current status in the list filled in Page_Load.
                drpStatus.SelectedValue = Convert.ToString(orderObj.GetValue("OrderStatusID"));
            }
        }

		#endregion
	}
}
