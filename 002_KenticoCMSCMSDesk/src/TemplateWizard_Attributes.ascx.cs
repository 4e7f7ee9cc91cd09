/*
 * Wizard step that shows a form designer for the new class. It has no checks of its own and always
 * lets the wizard move on. The page sets ClassName when leaving the table step, and that setter is
 * what connects the designer to the class's default form.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class TemplateWizard_Attributes : System.Web.UI.UserControl, ITemplateWizardStep
	{
		#region "Controls"

		protected TemplateDesigner TemplateDesigner1;

		#endregion


		#region "Properties"

		public string ClassName
		{
			get
			{
				return Convert.ToString(ViewState["ClassName"]);
			}
			set
			{
				ViewState["ClassName"] = value;
				// For example, CMS.Article gives FormName CMS.Article.default. The designer is
				// pointed at a form only when the page assigns this property.
				TemplateDesigner1.FormName = value + ".default";
			}
		}
        
		#endregion


		#region "Page events"

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}


		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}


		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
                
		private void Page_Load(object sender, EventArgs e)
		{
		}
		
		#endregion

		#region "Wizard methods"

		/// <summary>
		/// Always true, so nothing entered in the designer can stop the wizard at this step.
		/// </summary>
		public bool IsValid()
		{
			return true;
		}

		bool ITemplateWizardStep.IsValid()
		{
			return this.IsValid();
		}


		public string GetStepHeader()
		{
			return ResMan.GetString("TemplateWizard_Attributes.StepHeader");
		}

		string ITemplateWizardStep.GetStepHeader()
		{
			return this.GetStepHeader();
		}


		public string GetStepDescription()
		{
			return ResMan.GetString("TemplateWizard_Attributes.StepDescription");
		}

		string ITemplateWizardStep.GetStepDescription()
		{
			return this.GetStepDescription();
		}

		#endregion
	}
}
