/*
 * Binds a calendar control on every load to documents of class cms.news from TreeProvider, using
 * NewsReleaseDate as the date column; MyEval reads one column of a bound row.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.TreeEngine;

namespace ControlsExamplesVB
{
	/// <summary>
	/// Summary description for CMSCalendar.
	/// </summary>
	public class CMSCalendar : System.Web.UI.Page
	{
		protected Kentico.CMS.CMSControls.CMSCalendar CMSCalendar1;

		private void Page_Load(object sender, EventArgs e)
		{
			TreeProvider tp = new TreeProvider();
			CMSCalendar1.DataSource = tp.SelectNodes("/%", TreePathTypeEnum.AliasPath, "cms.news");
			CMSCalendar1.DayField = "NewsReleaseDate";
			// DataBind reads DataSource and DayField, so both are assigned first.
			CMSCalendar1.DataBind();
		}

		public object MyEval(object container, string expression)
		{
			// Throws InvalidCastException unless container is a DataRow; the indexer throws for an
			// unknown column name.
			return ((DataRow)(container))[expression];
		}

		#region Web Form Designer generated code
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
