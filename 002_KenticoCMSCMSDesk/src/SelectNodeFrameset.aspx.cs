/*
 * Builds the frame markup for the node selector window. File selection gets a two-column frameset
 * with the tree and a SelectNodeView details frame; any other selection type gets a single tree
 * frame.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk
{
	public class SelectNodeFrameset : System.Web.UI.Page
	{
		protected string detailsUrl = "";
		protected string mtitle = "";
		protected string listingIDPath = "";
        /// <summary>
        /// Frame markup built up in Page_Load.
        /// </summary>
        protected string frame = "";
		private object designerPlaceholderDeclaration;

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{


			mtitle = ResMan.GetString("SelectNodeMenu.Header");

			// The details frame starts at the user's starting path.
			listingIDPath = Functions.GetUsersStartingPath();
         

            if (Request.QueryString["selectiontype"] != null)
            {
				// A selectiontype of "file", trimmed of spaces and compared in lower case, gives a
				// 218-pixel tree column and a details2 frame; a missing or different value gives
				// only the tree frame.
				if (("" + Request.QueryString["selectiontype"]).Trim(' ').ToLower() == "file")
                {
                    frame += "<frameset cols=\"218,*\" framespacing=\"0\" border=\"0\" frameborder=\"0\">\r\n";
                    frame += "<frame name=\"tree\" src=\"blank.htm\" scrolling=\"auto\" frameborder=\"0\" > \r\n";
                    // ftbname and style are URL-encoded; the starting path is inserted as it is.
                    frame += "<frame name=\"details2\" src=\"SelectNodeView.aspx?ftbname=" + HttpUtility.UrlEncode("" + Request.QueryString["ftbname"]) + "&style=" + HttpUtility.UrlEncode("" + Request.QueryString["style"]) + "&idpath=" + listingIDPath + "\" scrolling=\"yes\" class=\"framesetDetails\" frameborder=\"0\">\r\n";
                    frame += "</frameset>\r\n";
                }
                else
                {
                    frame += "<frame name=\"tree\" src=\"blank.htm\" scrolling=\"auto\" frameborder=\"0\" > \r\n";
                }
            }
            else
            {
                frame += "<frame name=\"tree\" src=\"blank.htm\" scrolling=\"auto\" frameborder=\"0\" > \r\n";
            }
		}

		#endregion

		#region Web Form Designer generated code

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}

		#endregion
	}
}
