/*
 * Lists countries in a grid and lets the user create new ones or delete them. Page_Load checks
 * Read permission and fills localized captions. The grid's ItemDataBound adds a delete
 * confirmation to each row and shows the EU flag as Yes/No. DeleteItem checks Delete permission
 * and queries addresses and states for the country. It removes the country only when nothing
 * refers to it and then reloads the page; otherwise it shows an alert through ltlScript.
 */
using System;
using System.Web;

using System.Web.UI;
using System.Web.UI.WebControls;

using System.Data;

// Data management
using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class CountryList : System.Web.UI.Page
    {
        #region "Variables"

        protected System.Web.UI.WebControls.Button btnNew;
        protected System.Web.UI.WebControls.Label lblHeader;
        protected QueryDataGrid QueryDataGrid1;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;
        protected System.Web.UI.WebControls.Literal ltlScript;

        /// <summary>
        /// Localized tooltips filled in Page_Load; deleteHint becomes the title of each row's
        /// delete button.
        /// </summary>
        protected string editHint;
        protected string deleteHint;

        #endregion


        #region "Web form events"
		
        private void Page_Load(object sender, System.EventArgs e)
        {
            // Read permission is checked before any setup; after the access-denied redirect the
            // method returns at once.
            if (!Functions.IsAuthorizedPerResource("E-Commerce", "Read"))
            {
                Functions.RedirectToAccessDenied("E-Commerce", "Read");
                return;
            }

            btnNew.Text = ResMan.GetString("CountryList.New");
            editHint = ResMan.GetString("CountryList.EditHint");
            deleteHint = ResMan.GetString("CountryList.DeleteHint");

            // Cleared on every load; DeleteItem runs later as a postback event in the same request
            // and may refill it with an alert.
            ltlScript.Text = "";
            lblHeader.Text = ResMan.GetString("CountryList.Header");
            // Indices follow the column order in the markup: 0 actions, 1 name, 2 EU membership.
            QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("CountryList.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("CountryList.Name");
            QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("CountryList.IsEuMember");
            
            // The hidden field with id confirmationText carries the localized delete prompt for
            // client script.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("CountryList.ConfirmDelete") + "\">";
        }

        #endregion


        #region "Datagrid events"

        private void QueryDataGrid1_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            ImageButton btn = null;

            // Handle only item and alternating item rows
            if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
            {
                // Add attribute for deletion with confirmation
                btn = (ImageButton)(e.Item.Cells[0].FindControl("btnDelete"));
                // The click handler returns ConfirmDelete(), so a false result cancels the
                // postback in the browser.
                btn.Attributes.Add("OnClick", "return ConfirmDelete();");
                btn.Attributes.Add("title", deleteHint);

                // The bound row's CountryIsEuMember value is converted to bool, and cell 2's raw
                // text is replaced with a localized Yes or No.
                if (Convert.ToBoolean(((DataRowView)(e.Item.DataItem)).Row["CountryIsEuMember"]))
                {
                    e.Item.Cells[2].Text = ResMan.GetString("CountryList.Yes");
                }
                else
                {
                    e.Item.Cells[2].Text = ResMan.GetString("CountryList.No");
                }
            }
        }

        private void btnNew_Click(object sender, System.EventArgs e)
        {
            // A new country starts on the edit page with no query string.
            Response.Redirect("EditCountry.aspx");
        }

        /// <summary>
        /// Handles a grid command whose argument is the country ID. The country is deleted only
        /// when neither the address query nor the state query returns a row for it.
        /// </summary>
        public void DeleteItem(object sender, DataGridCommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("E-Commerce", "Delete"))
            {
                Functions.RedirectToAccessDenied("E-Commerce", "Delete");
                return;
            }

            // The command argument is the country ID as text, e.g. "12" becomes 12.
            int itemid = int.Parse(Convert.ToString(e.CommandArgument));

            // Check that country isn't referenced in other table
            GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());
            DataSet ds = null;
            bool results = false;

            // One parameter row: name in column 0, value in column 1, column 2 left null. The same
            // array feeds all three queries.
            object[,] prms = new object[1, 3];
            prms[0, 0] = "@ID";
            prms[0, 1] = itemid;

            ds = conn.ExecuteQuery("com.address.selectbycountry", prms);

            // A null DataSet or an empty first table counts as no reference.
            if ((ds != null) && (ds.Tables[0].Rows.Count > 0))
            {
                results = true;
            }
            ds = null;

            ds = conn.ExecuteQuery("com.state.selectbycountry", prms);

            if ((ds != null) && (ds.Tables[0].Rows.Count > 0))
            {
                results = true;
            }

            if (results)
            {
                // Apostrophes in the message are escaped so the text stays inside the
                // single-quoted JavaScript string, e.g. can't becomes can\'t.
                ltlScript.Text = "<script language=\"javascript\">";
                ltlScript.Text += " alert('" + ResMan.GetString("CountryList.CannotDeleteAssociatedRecord").Replace("'", "\\'") + "'); ";
                ltlScript.Text += "</script>";
            }
            else
            {
                // Delete country
                conn.ExecuteQuery("com.country.delete", prms);

                // Reload page
                Response.Redirect(this.Page.Request.Url.ToString());
            }
        }

        #endregion


        #region "Web Form Designer generated code"

        protected override void OnInit(System.EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.QueryDataGrid1_ItemDataBound);
            this.btnNew.Click += new System.EventHandler(this.btnNew_Click);
        }

        #endregion
    }
}
