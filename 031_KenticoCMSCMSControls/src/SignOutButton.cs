using System;
using System.ComponentModel;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Button that signs the user out of the forms authentication. BeforeSignOut is raised first,
	/// so that the page can clear its own session data.
	/// </summary>
	[ToolboxData("<{0}:SignOutButton runat=server></{0}:SignOutButton>")]
	public class SignOutButton : Button
	{
		/// <summary>
		/// Handler of the BeforeSignOut event.
		/// </summary>
		public delegate void BeforeSignOutEventHandler();

		/// <summary>
		/// Raised before the user is signed out.
		/// </summary>
		public event BeforeSignOutEventHandler BeforeSignOut;


		public SignOutButton()
		{
			this.CausesValidation = false;
		}


		/// <summary>
		/// URL the user is redirected to after signing out; no redirection if empty.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("URL the user is redirected to after signing out.")]
		public string RedirectToUrl
		{
			get
			{
				return Convert.ToString(ViewState["RedirectToUrl"]) + "";
			}
			set
			{
				ViewState["RedirectToUrl"] = value;
			}
		}


		/// <summary>
		/// Localized text where none is set.
		/// </summary>
		protected override void OnPreRender(EventArgs e)
		{
			if (this.Text == "")
			{
				this.Text = ResMan.GetString("SignOutButton.SignOut");
			}
			base.OnPreRender(e);
		}


		/// <summary>
		/// Signs the user out.
		/// </summary>
		protected override void OnClick(EventArgs e)
		{
			base.OnClick(e);
			if (BeforeSignOut != null)
			{
				BeforeSignOut();
			}
			FormsAuthentication.SignOut();
			if (RedirectToUrl != "")
			{
				Page.Response.Redirect(ResolveUrl(RedirectToUrl));
			}
		}
	}
}
