/*
 * Code-behind for the My Desk frameset page. It only registers an empty Page_Load in OnInit, so it
 * adds no server-side logic to the base Page.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
    public class MyDeskFrameset : System.Web.UI.Page
    {
		private object designerPlaceholderDeclaration;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent() 
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}


		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}


        #region "Private methods"
        private void Page_Init(object sender, System.EventArgs e) 
		{
			InitializeComponent();
		}


		private void Page_Load(object sender, System.EventArgs e) 
		{
		}
        #endregion
    }
}
