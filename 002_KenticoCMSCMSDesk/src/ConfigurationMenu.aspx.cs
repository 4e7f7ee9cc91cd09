/*
 * Builds the tab strip of a configuration menu. On Load, Page_Load fills a table with three
 * localized tabs and hands it to TabControl1. Each tab carries client script that loads a list
 * page into the parent window's 'details' frame. Handler wiring happens in OnInit through
 * InitializeComponent.
 */
using System;
using System.Data;
using System.Web;

using System.Web.UI;
using System.Web.UI.WebControls;

using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
	public class ConfigurationMenu : System.Web.UI.Page
    {
        protected BasicTabControl TabControl1;

        #region "Web form events"
        		
        private void Page_Load(object sender, System.EventArgs e)
		{
            // Each row is one tab: column 0 holds the caption and column 1 the click script, while
            // columns 2 and 3 stay null.
            string[,] tabs = new string[3, 4];
            tabs[0, 0] = ResMan.GetString("ConfigurationMenu.Settings");
            tabs[0, 1] = "parent.frames['details'].location.href='Settings.aspx';";

            tabs[1, 0] = ResMan.GetString("ConfigurationMenu.Countries");
            tabs[1, 1] = "parent.frames['details'].location.href='CountryList.aspx';";

            tabs[2, 0] = ResMan.GetString("ConfigurationMenu.OrderStatus");
            tabs[2, 1] = "parent.frames['details'].location.href='OrderStatusList.aspx';";
                        
            TabControl1.Tabs = tabs;
		}

        #endregion


        #region "Web Form Designer generated code"

		protected override void OnInit(EventArgs e)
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
        }

        #endregion

    }
}
