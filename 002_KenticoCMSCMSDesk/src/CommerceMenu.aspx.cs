/*
 * Builds the commerce section's header and a three-tab menu. The tabs load the order list, the
 * customer list or the configuration frameset into the parent window's details frame.
 */
using System;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
	public class CommerceMenu : System.Web.UI.Page
	{
        protected System.Web.UI.WebControls.Label lblHeader;
        protected BasicTabControl TabControl1;

        #region "Page event handlers"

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
        }


        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }


        void Page_Load(object sender, EventArgs e)
        {
            // Each row is one tab. Column 0 holds the localized caption and column 1 the client
            // script run on click; columns 2 and 3 stay null.
            string[,] tabs = new string[3, 4];
            lblHeader.Text = ResMan.GetString("CommerceMenu.Header");
            
            tabs[0, 0] = ResMan.GetString("CommerceMenu.Orders");
            // The script navigates the sibling frame named details, so this page only works inside
            // a frameset that defines that frame.
            tabs[0, 1] = "parent.frames['details'].location.href='Orders/OrderList.aspx';";
            tabs[1, 0] = ResMan.GetString("CommerceMenu.Customers");
            tabs[1, 1] = "parent.frames['details'].location.href='Customers/CustomerList.aspx';";
            tabs[2, 0] = ResMan.GetString("CommerceMenu.Configuration");
            tabs[2, 1] = "parent.frames['details'].location.href='Configuration/ConfigurationFrameset.aspx';";

            TabControl1.Tabs = tabs;
        }
        #endregion
	}
}
