using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSControls
{
    /// <summary>
    /// Public enumeration to specify a type of a viewer
    /// </summary>
	public enum CMSViewerViewModeEnum
	{
		/// <summary>
		/// Selects between showing one item or a list of items.
		/// </summary>
		SingleItem = 0,
		MultipleItems = 1,

		/// <summary>
		/// The mode of a viewer where none is set: one item, as SingleItem.
		/// </summary>
		Default = SingleItem,

		/// <summary>
		/// One item as the live site shows it: only a published document is selected.
		/// </summary>
		LiveSite = 2
	}
				
}
