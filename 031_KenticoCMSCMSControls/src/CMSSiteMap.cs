using System.Web.UI;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Site map: nested lists of links to all the selected menu items (CSS classes CMSSiteMapUL,
	/// CMSSiteMapLI, CMSSiteMapLink, and the Highlighted ones on the path to the highlighted document).
	/// </summary>
	[ToolboxData("<{0}:CMSSiteMap runat=server></{0}:CMSSiteMap>")]
	public class CMSSiteMap : CMSListMenu
	{
		protected override string ClassNameBase
		{
			get
			{
				return "CMSSiteMap";
			}
		}
	}
}
