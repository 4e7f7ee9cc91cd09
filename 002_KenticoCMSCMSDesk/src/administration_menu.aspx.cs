/*
 * Builds the administration toolbar on each request. The Load handler clears Menu1 and adds one
 * New item that runs the client function NewItem() when clicked. It also sets a horizontal layout,
 * a hand cursor and the menu's CSS class. The caption and tooltip come from ResMan, and the
 * tooltip also serves as the image's alt text.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.WebControls;
	using Kentico.CMS.DataEngine;
	using Kentico.CMS.CMSControls;
	using Kentico.CMS.skmMenuControl;
    
    
    public class AdministrationMenu : System.Web.UI.Page {
        
        protected Kentico.CMS.skmMenuControl.Menu Menu1;
        protected System.Web.UI.WebControls.Literal ltlDeleteScript;
        private void InitializeComponent() {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }
        
        private void Page_Load(object sender, System.EventArgs e) {
			Kentico.CMS.skmMenuControl.MenuItem item = null;

			// Cleared first so the menu holds exactly the one item added below.
			this.Menu1.Items.Clear();

			// New item
			item = new Kentico.CMS.skmMenuControl.MenuItem();
			item.Image = "../Design/Buttons/new.gif";
			// The hover image is the same as the normal one, so the icon does not change on
			// mouse-over.
			item.MouseOverImage = item.Image;
			item.ToolTip = ResMan.GetString("AdministrationMenu.New");
			item.JavascriptCommand = "NewItem();";
			item.ImageAltText = item.ToolTip;
			// The leading line-break tag places the caption on its own line under the icon.
			item.Text = "<br>" + ResMan.GetString("AdministrationMenu.IconNew");
			item.MouseOverCssClass = "MenuItemOver";
			item.CssClass = "MenuItemTD";
			this.Menu1.Items.Add(item);				
			
			// ASPX menu properties
			Menu1.Cursor = MouseCursor.Hand;
			Menu1.Layout = MenuLayout.Horizontal;
			Menu1.CssClass = "ContentMenu";
        }
        
        protected override void OnInit(EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
