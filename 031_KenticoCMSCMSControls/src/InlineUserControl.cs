using System;
using System.Web.UI;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// User control that can be placed inside the content as %%control:Name?parameter%%. The text
	/// after the "?" reaches the control through Parameter.
	/// </summary>
	public class InlineUserControl : UserControl
	{
		/// <summary>
		/// Parameter given to the control in the content.
		/// </summary>
		public virtual string Parameter
		{
			get
			{
				return Convert.ToString(ViewState["Parameter"]) + "";
			}
			set
			{
				ViewState["Parameter"] = value;
			}
		}
	}
}
