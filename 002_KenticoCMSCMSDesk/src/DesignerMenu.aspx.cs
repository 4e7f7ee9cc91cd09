/*
 * Builds the designer's vertical toolbar on every request with two image items, New and Reload
 * metadata, each of which runs a client-side script function when clicked.
 */
using System;

namespace Kentico.CMS.CMSDesk
{
    public partial class DesignerMenu : System.Web.UI.Page
    {
        protected skmMenuControl.Menu Menu1;
        protected System.Web.UI.WebControls.Literal ltlDeleteScript;

        #region "Page events"

        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }


        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }


        private void Page_Load(object sender, System.EventArgs e)
        {
            skmMenuControl.MenuItem NewAction = null;

            // Menu
            Menu1.Items.Clear();
            NewAction = new skmMenuControl.MenuItem();
            NewAction.Image = "../Design/Buttons/new.gif";
            // The hover image is the same file, so the icon does not change on mouse-over; the
            // tooltip also serves as alt text.
            NewAction.MouseOverImage = NewAction.Image;
            NewAction.ToolTip = ResMan.GetString("DesignerMenu.New");
            NewAction.ImageAltText = NewAction.ToolTip;
            // The leading <br> puts the caption under the icon.
            NewAction.Text = "<br>" + ResMan.GetString("DesignerMenu.IconNew");
            NewAction.MouseOverCssClass = "MenuItemOver";
            NewAction.CssClass = "MenuItemTD";
            // A click runs NewItem() in the browser; no server handler is attached.
            NewAction.JavascriptCommand = "NewItem();";
            Menu1.Items.Add(NewAction);

            NewAction = new skmMenuControl.MenuItem();
            NewAction.Image = "../Design/Buttons/ReloadMetadata.gif";
            NewAction.MouseOverImage = NewAction.Image;
            NewAction.ToolTip = ResMan.GetString("DesignerMenu.ReloadMetadata");
            NewAction.ImageAltText = NewAction.ToolTip;
            NewAction.Text = "<br>" + ResMan.GetString("DesignerMenu.IconReloadMetadata");
            NewAction.MouseOverCssClass = "MenuItemOver";
            NewAction.CssClass = "MenuItemTD";
            NewAction.JavascriptCommand = "ReloadMetadata();";
            Menu1.Items.Add(NewAction);

            // The items are stacked vertically in the ContentMenu style, with a hand cursor.
            Menu1.Cursor = skmMenuControl.MouseCursor.Hand;
            Menu1.Layout = skmMenuControl.MenuLayout.Vertical;
            Menu1.CssClass = "ContentMenu";
        }

        #endregion

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
