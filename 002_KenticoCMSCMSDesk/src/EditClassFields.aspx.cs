namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Edits the form fields of the class named in the "class" query value, for example "cms.user"
	/// from the system tables node.
	/// </summary>
	public class EditClassFields: System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblError;
		private object designerPlaceholderDeclaration;
		protected TemplateDesigner TemplateDesigner1;
		private void InitializeComponent()
		{
			Load += new System.EventHandler(Page_Load);
		}
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		private void Page_Load(object sender, System.EventArgs e)
		{
			// Kontrola prav pro zobrazeni tohoto okna
			if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read")) {
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				// The return stops the designer from being set up after the redirect.
				return;
			}
			if (!Page.IsPostBack) {
				// Vytvori spravny classname
				string strClass = System.String.Concat("", (Request.QueryString["class"]));
				// Set specific
				lblHeader.Text = ResMan.GetString("EditClassFields.Header");
				// A missing class parameter gives the form name ".default".
				TemplateDesigner1.FormName = strClass + ".default";
			}
		}
		protected override void OnInit(System.EventArgs e)
		{
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
