/*
 * Shows the designer tree frame after checking that the user may read CMS.MetaDesigner. It fills
 * the root node label and the tree's loading text from localized resources.
 */
namespace Kentico.CMS.CMSDesk
{
	public class DesignerTree: System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Literal ltlRootNode;
		protected Kentico.CMS.CMSControls.Tree Tree1;
		private object designerPlaceholderDeclaration;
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
				return;
			}
			ltlRootNode.Text = ResMan.GetString("DesignerTree.Root");
			Tree1.TextWhenLoading = ResMan.GetString("DesignerTree.Loading");
		}
		protected override void OnInit(System.EventArgs e)
		{
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
