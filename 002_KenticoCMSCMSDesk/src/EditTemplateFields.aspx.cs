/*
 * Opens the field designer for the class given by "classid", after checking read permission on
 * CMS.MetaDesigner. On first load it reads the class row. Only a coupled class gets the designer
 * bound to the form "<ClassName>.default"; otherwise an error is shown and the designer is hidden.
 */
using System;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class EditTemplateFields: System.Web.UI.Page
	{
		protected TemplateDesigner TemplateDesigner1;
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblError;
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
			// Setup runs only on the first request; postbacks skip it.
			if (!Page.IsPostBack) {
				lblHeader.Text = ResMan.GetString("EditTemplateFields.Header");
				// Vytvori spravny classname
                int classID = int.Parse(String.Concat("", (Request.QueryString["classid"])));
				string strClass = null;
				bool blnIsCoupledClass = false;
				System.Data.DataRow dr = null;
				// Zjisti jestli dana trida je vazana trida
				dr = Kentico.CMS.TreeEngine.ClassInformationProvider.GetClassRow(classID, Functions.GetTreeProvider());
				blnIsCoupledClass = Convert.ToBoolean(dr["IsCoupledClass"]);
				strClass = Convert.ToString(dr["ClassName"]);

				if (!blnIsCoupledClass) {
					lblError.Text = ResMan.GetString("EditTemplateFields.ErrorIsNotCoupled");
					TemplateDesigner1.Visible = false;
					return;
				}
				// Example: the class name "my.article" gives the form name "my.article.default".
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
