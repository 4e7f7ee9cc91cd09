/*
 * Page class whose only handler, Page_Load, does nothing; OnInit just attaches it, so this class
 * adds no server-side behaviour.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class CommerceFrameset : System.Web.UI.Page
	{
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
			
		}
		#endregion
	}
}
