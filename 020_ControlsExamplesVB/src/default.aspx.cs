/*
 * Default page with no behaviour of its own: the constructor registers Page_Load and Page_Init,
 * and Page_Init only calls the empty InitializeComponent.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ControlsExamplesVB
{
	public class _default : System.Web.UI.Page
	{
		public _default()
		{
			Load += new System.EventHandler(Page_Load);
			this.Init += new System.EventHandler(Page_Init);
		}
		
		private void InitializeComponent()
		{    
			
		}
		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			
		}
		
		/// <summary>
		/// Empty, so loading this page runs no code of its own.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
		}
		
		
	}
}
