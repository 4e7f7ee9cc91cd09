using System.Web.UI;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Drop-down menu: the top level items side by side, the lower levels in lists that open when
	/// the mouse is over their parent item (CSS classes CMSMenuUL, CMSMenuLI, CMSMenuLink and the
	/// Highlighted ones on the path to the highlighted document).
	/// </summary>
	[ToolboxData("<{0}:CMSMenu runat=server></{0}:CMSMenu>")]
	public class CMSMenu : CMSListMenu
	{
		private Kentico.CMS.skmMenuControl.Menu mMenuControl;


		/// <summary>
		/// The menu settings: its Layout places the top level items side by side (Horizontal, the
		/// default) or one under the other (Vertical).
		/// </summary>
		public Kentico.CMS.skmMenuControl.Menu MenuControl
		{
			get
			{
				if (mMenuControl == null)
				{
					mMenuControl = new Kentico.CMS.skmMenuControl.Menu();
					mMenuControl.Layout = Kentico.CMS.skmMenuControl.MenuLayout.Horizontal;
				}
				return mMenuControl;
			}
		}


		private bool Horizontal
		{
			get
			{
				return this.MenuControl.Layout == Kentico.CMS.skmMenuControl.MenuLayout.Horizontal;
			}
		}

		protected override string ClassNameBase
		{
			get
			{
				return "CMSMenu";
			}
		}


		/// <summary>
		/// The sublists are hidden and placed under (top level of a horizontal menu) or beside their item.
		/// </summary>
		protected override string GetListAttributes(int level)
		{
			if (level == 0)
			{
				return " style=\"list-style:none; margin:0px; padding:0px;\"";
			}
			return " style=\"list-style:none; margin:0px; padding:0px; display:none; position:absolute; " + ((level == 1) && this.Horizontal ? "left:0px; top:100%;" : "left:100%; top:0px;") + "\"";
		}


		/// <summary>
		/// The item shows its sublist while the mouse is over it.
		/// </summary>
		protected override string GetItemAttributes(int level)
		{
			return " style=\"position:relative;" + ((level == 0) && this.Horizontal ? " float:left;" : "") + "\" onmouseover=\"var l = this.getElementsByTagName('ul'); if (l.length > 0) { l[0].style.display = 'block'; }\" onmouseout=\"var l = this.getElementsByTagName('ul'); if (l.length > 0) { l[0].style.display = 'none'; }\"";
		}
	}
}
