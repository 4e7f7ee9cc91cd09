/*
 * Lists event log entries in a paged grid, filtered by event type, node name path, user name and
 * event code, and lets users with Delete permission empty the log. Page_Load checks Read
 * permission, sets localized labels and column headers, and fills the event type list. The filter
 * and clear handlers run before PreRender; they only reset the grid page (and clear also empties
 * the log). The query is built and bound in Page_PreRender, so each render shows the current
 * filter and any clearing done in the same request. ItemDataBound then swaps the one-letter type
 * codes for localized names.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.EventLog;

namespace Kentico.CMS.CMSDesk
{
    public class EventLogList : System.Web.UI.Page
    {
        protected string viewHint = null;
        protected Label lblHeader;
        protected BasicDataGrid BasicDataGrid1;
        protected Label lblEventType;
        protected Label lblUserName;
        protected Label lblNodeName;
        protected TextBox txtUserName;
        protected TextBox txtNodeName;
        protected DropDownList lstEventType;
        protected Button btnClear;
        protected Literal ltlConfirmScript;
        protected Button btnFilter;
        protected Label lblEventCode;
        protected TextBox txtEventCode;

        #region "Private methods"

        /// <summary>
        /// OnInit event.
        /// </summary>
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.BasicDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.BasicDataGrid1_ItemDataBound);
            this.PreRender += new EventHandler(this.Page_PreRender);
            this.btnClear.Click += new EventHandler(this.btnClear_Click);
            this.btnFilter.Click += new EventHandler(this.btnFilter_Click);
        }


        /// <summary>
        /// Page init event handler.
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }


        /// <summary>
        /// Pages loaded event handler.
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void Page_Load(object sender, System.EventArgs e)
        {
            // check UIProfile
            if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Read"))
            {
                // If the redirect call comes back, this return keeps the page from setting up its
                // controls for a user without Read permission.
                Functions.RedirectToAccessDenied("CMS.Administration", "Read");
                return;
            }

            // init controls
            viewHint = ResMan.GetString("EventLogList.ViewHint");

            lblEventType.Text = ResMan.GetString("EventLogList.FilterEventType");
            lblUserName.Text = ResMan.GetString("EventLogList.FilterUserName");
            lblNodeName.Text = ResMan.GetString("EventLogList.FilterNodeName");
            lblEventCode.Text = ResMan.GetString("EventLogList.FilterEventCode");
            btnClear.Text = ResMan.GetString("EventLogList.Clear");
            // Returning false from a client click handler cancels the postback, so btnClear_Click
            // runs only when the confirmation script returns true.
            btnClear.Attributes.Add("onclick", "return ConfirmDelete();");
            btnFilter.Text = ResMan.GetString("EventLogList.FilterButton");

            // set method of confirming
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("EventLogList.ConfirmDelete") + "\">";

            // The indexes are positional and must match the column order declared in the markup;
            // index 1 is also the type column rewritten in ItemDataBound.
            BasicDataGrid1.Columns[0].HeaderText = ResMan.GetString("EventLogList.Action");
            BasicDataGrid1.Columns[1].HeaderText = ResMan.GetString("EventLogList.EventType");
            BasicDataGrid1.Columns[2].HeaderText = ResMan.GetString("EventLogList.EventTime");
            BasicDataGrid1.Columns[3].HeaderText = ResMan.GetString("EventLogList.Source");
            BasicDataGrid1.Columns[4].HeaderText = ResMan.GetString("EventLogList.EventCode");
            BasicDataGrid1.Columns[5].HeaderText = ResMan.GetString("EventLogList.UserName");
            BasicDataGrid1.Columns[6].HeaderText = ResMan.GetString("EventLogList.IPAddress");
            lblHeader.Text = ResMan.GetString("EventLogList.Header");
            // Text boxes still take their Text from the posted form values, so the filters carry
            // over between postbacks without view state.
            txtNodeName.EnableViewState = false;
            txtUserName.EnableViewState = false;

            // On postback the items come back from view state, so adding them again would
            // duplicate every entry.
            if (this.Page.IsPostBack == false)
            {
                // The empty value stands for all types; it fails the length check in PreRender, so
                // no type condition is added.
                this.lstEventType.Items.Add(new ListItem(ResMan.GetString("EventLogList.EventTypeAll"), ""));
                this.lstEventType.Items.Add(new ListItem(ResMan.GetString("EventLogList.EventTypeInformation"), "I"));
                this.lstEventType.Items.Add(new ListItem(ResMan.GetString("EventLogList.EventTypeError"), "E"));
                this.lstEventType.Items.Add(new ListItem(ResMan.GetString("EventLogList.EventTypeWarning"), "W"));
            }
        }


        /// <summary>
        /// PreRender event.
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void Page_PreRender(object sender, System.EventArgs e)
        {
            // The filter values are read here rather than in the button handler, so the grid is
            // filtered on every postback, including paging and clearing.
            string eventType = this.lstEventType.SelectedValue;
            string nodeName = this.txtNodeName.Text;
            string userName = this.txtUserName.Text;
            string eventCode = this.txtEventCode.Text;

            string where = "";

            // Only a single character from I, E or W adds a type condition. Selecting Error gives
            // "EventType = 'E'".
            if ((eventType.Length == 1) && ("IEW".IndexOf(eventType) >= 0))
            {
                where = @"EventType = '" + eventType + "'";
            }
            // Each text filter doubles any single quote so the typed text stays inside one N'...'
            // literal. For example, node "O'Brien" gives "NodeNamePath LIKE N'%O''Brien%' ".
            if ((nodeName != null) && (nodeName.Length > 0))
            {
                // " AND" is added only after an earlier condition, so the clause never begins with
                // AND. With type E and user "adm" the result is "EventType = 'E' AND UserName LIKE
                // N'%adm%' ".
                if (where.Length > 0) where = @where + " AND";
                where = @where + " NodeNamePath LIKE N'%" + nodeName.Replace(@"'", @"''") + "%' ";
            }
            if ((userName != null) && (userName.Length > 0))
            {
                if (where.Length > 0) where = @where + " AND";
                where = where + " UserName LIKE N'%" + userName.Replace(@"'", @"''") + "%' ";
            }
            if ((eventCode != null) && (eventCode.Length > 0))
            {
                if (where.Length > 0) where = @where + " AND";
                where = where + " EventCode LIKE N'%" + eventCode.Replace(@"'", @"''") + "%' ";
            }

            // With no filters set, an empty string is passed on as the where clause.
            DisplayEventLog(@where);
        }


        /// <summary>
        /// Display event log using data grid.
        /// </summary>
        /// <param name="where">Where clause for SQL query</param>
        private void DisplayEventLog(string where)
        {
            // A new provider is created on each render, on the tree provider's connection.
            EventLogProvider eventLog = new EventLogProvider(Functions.GetTreeProvider().Connection);

            BasicDataGrid1.DataSource = eventLog.GetAllEvents(where, "");
            // The page index set by either button applies to this bind.
            BasicDataGrid1.DataBind();
        }


        #endregion


        #region "Datagrid events"

        // set event type name
        private void BasicDataGrid1_ItemDataBound(System.Object sender, DataGridItemEventArgs e)
        {
            // Only data rows are touched; header, footer and pager rows are skipped.
            if ((e.Item.ItemType == ListItemType.Item) || (e.Item.ItemType == ListItemType.AlternatingItem))
            {
                string type = e.Item.Cells[1].Text;
                if (type == null) return;
                // Codes are compared in upper case, so "e" maps the same as "E". Any other text is
                // left as it is.
                switch(type.ToUpper())
                {
                    case "I":
                        e.Item.Cells[1].Text = ResMan.GetString("EventLogList.EventTypeInformation");
                        break;
                    case "E":
                        e.Item.Cells[1].Text = ResMan.GetString("EventLogList.EventTypeError");
                        break;
                    case "W":
                        e.Item.Cells[1].Text = ResMan.GetString("EventLogList.EventTypeWarning");
                        break;
                }
            }
        }

        #endregion

        #region "Button events"

        // empty log
        private void btnClear_Click(System.Object sender, System.EventArgs e)
        {
            // check UIProfile
            if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.Administration", "Delete");
                return;
            }

            // clear the event log
            BasicDataGrid1.CurrentPageIndex = 0;
            // The clearing is recorded with the current user ID, identity name and client address.
            // The grid is rebound in PreRender after this handler, so the emptied log shows at
            // once.
            EventLogProvider eventLog = new EventLogProvider(Functions.GetTreeProvider().Connection);
            eventLog.ClearEventLog(Functions.GetUserID(), HttpContext.Current.User.Identity.Name, Request.UserHostAddress);
            
        }

        // filter button click handler
        private void btnFilter_Click(System.Object sender, System.EventArgs e)
        {
            // Returning to the first page keeps a smaller filtered result from being asked for a
            // page past its end. The filter itself is applied in PreRender.
            BasicDataGrid1.CurrentPageIndex = 0;
        }

        #endregion

        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            // InitializeComponent runs before base.OnInit raises Init, so the Load, PreRender and
            // click handlers are attached for the rest of the page cycle.
            base.OnInit(e);
        }        
    }
}
