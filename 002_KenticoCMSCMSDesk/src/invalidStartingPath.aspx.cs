/*
 * Shows a single label that is set on every load to the localized invalid starting path message
 * from the CMSDesk resource file.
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
	/// Invalid starting path information page.
	/// </summary>
	public class InvalidStartingPath : Page
	{
		protected Label lblErrorInvalidStartingPath;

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
			lblErrorInvalidStartingPath.Text = ResMan.GetString("InvalidStartingPath.InvalidPathInfo");
		}

		/// <summary>
		/// Attaches Page_Load to the Load event before base.OnInit runs; without this the label
		/// would keep its markup text instead of the resource string.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
