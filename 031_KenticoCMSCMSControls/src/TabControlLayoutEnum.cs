using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Layout enumeration for CMS rolling tabs
	/// </summary>
	public enum TabControlLayoutEnum
	{
		/// <summary>
		/// Sets the direction in which the tabs are laid out.
		/// </summary>
		Horizontal = 0,
		Vertical = 1
	} 
}
