namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;

	public class MetaDesignerFrameset : System.Web.UI.Page
	{
		#region "Automatic Web designer code"

		private System.Object designerPlaceholderDeclaration;
		
		private void Page_Init(object sender, System.EventArgs e) 
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		protected override void OnInit(System.EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
		
		#endregion
		private void Page_Load(object sender, System.EventArgs e)
		{
		}
	}
}
