/*
 * Holds one DataRow, given to the constructor or set through DataItem, in a control that is a
 * naming container, so the IDs of child controls placed in it get their own prefix.
 */
using System.Data;
using System.Web;
using System.Security.Principal;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSControls
{
public class DataCalendarItem : System.Web.UI.Control, System.Web.UI.INamingContainer
{
    public DataCalendarItem(DataRow dr)
	{
        mDataItem = dr;
	}

	private System.Data.DataRow mDataItem;
	public System.Data.DataRow DataItem
	{
		get
		{
			return mDataItem;
		}
		set
		{
			mDataItem = value;
		}
	}

}
}
