/*
 * Shows one label whose text is set on every load to the localized insufficient permissions
 * message looked up through ResMan.
 */
using System;
using System.Web;
using System.Data;
using System.Text;
using System.Web.UI;
using System.Web.Caching;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.SessionState;
using Kentico.CMS.DataEngine; 
using Kentico.CMS.CMSControls; 
using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.ResourceManager;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Insufficient permissions information page.
	/// </summary>
	public class NoPermissions : Page
	{
		protected Label Label1;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new EventHandler(Page_Load);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		private void Page_Load(object sender, EventArgs e)
		{
			Label1.Text = ResMan.GetString("Header.NoPermissions");
		}

		/// <summary>
		/// Wires Page_Load to the Load event ahead of base.OnInit; dropping this leaves the label
		/// without the resource message.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
