using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Data list that binds its data source by itself.
	/// </summary>
	[ToolboxData("<{0}:BasicDataList runat=server></{0}:BasicDataList>")]
	public class BasicDataList : DataList
	{
		/// <summary>
		/// Set when the list was bound, so that OnLoad does not bind a list that a derived control or the page has bound already.
		/// </summary>
		private bool mDataBound = false;


		/// <summary>
		/// Indicates whether data binding should be performed by default.
		/// </summary>
		[Category("Behavior"), Description("Indicates whether data binding should be performed by default."), DefaultValue(true)]
		public virtual bool DataBindByDefault
		{
			get
			{
				if (Convert.ToString(this.ViewState["DataBindByDefault"]) + "" == "") return true;
				return Convert.ToBoolean(this.ViewState["DataBindByDefault"]);
			}
			set
			{
				this.ViewState["DataBindByDefault"] = value;
			}
		}


		protected override void OnDataBinding(EventArgs e)
		{
			mDataBound = true;
			base.OnDataBinding(e);
		}


		/// <summary>
		/// Binds the data source set by the page when the list is not bound yet.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			if (this.DataBindByDefault && !mDataBound && (this.DataSource != null))
			{
				this.DataBind();
			}
		}
	}
}
