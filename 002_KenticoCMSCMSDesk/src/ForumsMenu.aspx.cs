/*
 * Page that fills a tab control with two entries: forum groups and moderated posts. Each tab holds
 * a localized label and a client script that loads its list page into the frame named details.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
public class ForumsMenu : System.Web.UI.Page
{

	#region "Controls"

	protected Kentico.CMS.CMSControls.BasicTabControl TabControl1;

	#endregion

	#region "Page events"
	        
    [System.Diagnostics.DebuggerStepThrough]
    private void InitializeComponent()
    {
        this.Load += new System.EventHandler(this.Page_Load);
    }


    private void Page_Init(System.Object sender, System.EventArgs e)
         {
    
InitializeComponent();
    
}



        private void Page_Load(System.Object sender, System.EventArgs e)
        {
            // The array has four columns per tab, but only the label and the script column are
            // filled.
            string[,] tabs = new string[2, 4];
            tabs[0, 0] = ResMan.GetString("ForumsMenu.ForumGroups");
            tabs[0, 1] = "parent.frames['details'].location.href='ForumGroupList.aspx';";
            tabs[1, 0] = ResMan.GetString("ForumsMenu.ModeratedPosts");
            tabs[1, 1] = "parent.frames['details'].location.href='ForumModeratedPosts.aspx';";
            TabControl1.Tabs = tabs;
        }


	#endregion

	#region "Override methods"

    protected override void OnInit(System.EventArgs e)
    {

        InitializeComponent();

        base.OnInit(e);
    }

	#endregion
}
}
