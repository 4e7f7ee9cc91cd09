/*
 * A page with no server-side logic of its own: it only wires its load event, and the load handler
 * is empty.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	[System.CLSCompliant(false)]
	public class _default : System.Web.UI.Page
	{
        private object designerPlaceholderDeclaration;
      
		#region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			base.Load += new System.EventHandler(Page_Load);

		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		#endregion
	  
		private void Page_Load(object sender, System.EventArgs e)
		{
		}

		/// <summary>
		/// Wires the event handlers before the base page initialization runs.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
