/*
 * Builds the toolbar page of the file manager on every request. Two horizontal image menus are
 * filled with buttons whose clicks run client-side script functions. Menu1 carries the edit
 * actions (new, delete, copy, cut, paste), and Menu2 passes a mode name to ChooseMode. The page
 * also emits a Delete script and copies the style and ftbName query values into text boxes. The
 * page has no server-side click handling, so every button acts only in the browser.
 */
using System; 
using System.Data; 
using System.Web; 
using System.Web.Security; 
using System.Web.UI; 
using System.Web.UI.WebControls; 
using System.Web.UI.WebControls.WebParts; 
using System.Web.UI.HtmlControls; 


namespace Kentico.CMS.CMSDesk {
	/// <summary>
	/// Holds no state of its own between requests; every value shown is rebuilt from localized
	/// resources and the query string in Page_Load.
	/// </summary>
	public class FileManagerMenu : System.Web.UI.Page {


		/// <summary>
		/// Edit-action toolbar; its five items are added in Page_Load in the order they appear.
		/// </summary>
		protected Kentico.CMS.skmMenuControl.Menu Menu1;
		/// <summary>
		/// View-mode toolbar; each item calls ChooseMode with one of listing, view, edit or
		/// properties.
		/// </summary>
		protected Kentico.CMS.skmMenuControl.Menu Menu2;
		protected System.Web.UI.WebControls.Label lblAddress;
		protected System.Web.UI.WebControls.Literal ltlButton;
		/// <summary>
		/// Receives the inline script that defines Delete(), the function called by Menu1's delete
		/// item.
		/// </summary>
		protected System.Web.UI.WebControls.Literal ltlDeleteScript;
		/// <summary>
		/// Echoes the style query-string value back into the page, or an empty string when it is
		/// absent.
		/// </summary>
		protected System.Web.UI.WebControls.TextBox txtStyle;
		/// <summary>
		/// Echoes the ftbName query-string value back into the page, or an empty string when it is
		/// absent.
		/// </summary>
		protected System.Web.UI.WebControls.TextBox txtFtbName;
		private object designerPlaceholderDeclaration;


		#region "Web Form Designer generated code"

		/// <summary>
		/// Wires Page_Load to the Load event; OnInit calls this before base.OnInit, so the handler
		/// is attached before Load is raised.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);
		}
	
		private void Page_Init(object sender, System.EventArgs e) {
			InitializeComponent();
		}
		#endregion


		/// <summary>
		/// Items are added without an IsPostBack check and without clearing the menus first.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e) {
			Kentico.CMS.skmMenuControl.MenuItem mi = null;

			// Every item follows the same pattern: the hover image is the normal image, the alt
			// text repeats the tooltip, and the leading line break puts the localized caption
			// under the icon.
			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/new.gif";
            mi.MouseOverImage = mi.Image;
			mi.ToolTip = ResMan.GetString("FileManagerMenu.New");
			mi.JavascriptCommand = "NewItem();";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconNew");
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu1.Items.Add(mi);

			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/delete.gif";
            mi.MouseOverImage = mi.Image;
            mi.ToolTip = ResMan.GetString("FileManagerMenu.Delete");
			mi.JavascriptCommand = "Delete();";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconDelete");
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu1.Items.Add(mi);

			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/copy.gif";
            mi.MouseOverImage = mi.Image;
            mi.ToolTip = ResMan.GetString("FileManagerMenu.Copy");
			mi.JavascriptCommand = "CopyToClipBoard();";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconCopy");
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu1.Items.Add(mi);

			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/cut.gif";
            mi.MouseOverImage = mi.Image;
            mi.ToolTip = ResMan.GetString("FileManagerMenu.Cut");
			mi.JavascriptCommand = "CutToClipBoard();";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconCut");
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu1.Items.Add(mi);

			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/paste.gif";
            mi.MouseOverImage = mi.Image;
            mi.ToolTip = ResMan.GetString("FileManagerMenu.Paste");
			mi.JavascriptCommand = "Paste();";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconPaste");
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu1.Items.Add(mi);

			// Cursor, layout and CSS class are set identically for both menus after their items
			// are added.
			Menu1.Cursor = Kentico.CMS.skmMenuControl.MouseCursor.Default;
			Menu1.Layout = Kentico.CMS.skmMenuControl.MenuLayout.Horizontal;
			Menu1.CssClass = "ContentMenu";


			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/listing.gif";
			mi.MouseOverImage = mi.Image;
            mi.ToolTip = ResMan.GetString("FileManagerMenu.Listing");
			// The mode names are plain string literals, so they have to match the names the
			// client-side ChooseMode handles.
			mi.JavascriptCommand = "ChooseMode('listing');";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconListing");            
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu2.Items.Add(mi);

			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/view.gif";
            mi.MouseOverImage = mi.Image;
            mi.ToolTip = ResMan.GetString("FileManagerMenu.View");
			mi.JavascriptCommand = "ChooseMode('view');";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconView");            
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu2.Items.Add(mi);

			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/edit.gif";
            mi.MouseOverImage = mi.Image;
            mi.ToolTip = ResMan.GetString("FileManagerMenu.Edit");
			mi.JavascriptCommand = "ChooseMode('edit');";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconEdit");
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu2.Items.Add(mi);

			mi = new Kentico.CMS.skmMenuControl.MenuItem();
			mi.Image = @"../Design/Buttons/properties.gif";
            mi.MouseOverImage = mi.Image;
            mi.ToolTip = ResMan.GetString("FileManagerMenu.Properties");
			mi.JavascriptCommand = "ChooseMode('properties');";
            mi.ImageAltText = mi.ToolTip;
            mi.Text = "<br>" + ResMan.GetString("FileManagerMenu.IconProperties");
            mi.MouseOverCssClass = "MenuItemOver";
            mi.CssClass = "MenuItemTD";
            Menu2.Items.Add(mi);

			Menu2.Cursor = Kentico.CMS.skmMenuControl.MouseCursor.Default;
			Menu2.Layout = Kentico.CMS.skmMenuControl.MenuLayout.Horizontal;
			Menu2.CssClass = "ContentMenu";

			// Delete() asks for confirmation and then navigates the parent window's treedata frame
			// to FileManagerTreeData.aspx with action=delete and the value of the element whose id
			// is idpath. The deletion itself therefore happens in that frame's request, not in
			// this page.
			ltlDeleteScript.Text = "<script language=\"javascript\">"; 
			ltlDeleteScript.Text += "  function Delete() "; 
			ltlDeleteScript.Text += "  {" ;
			// The confirmation text sits inside a single-quoted JavaScript string, so its single
			// quotes are escaped; for example, Don't delete becomes Don\'t delete. Appending an
			// empty string first turns a null resource into an empty string.
			ltlDeleteScript.Text += "\t\t\t\t    if (confirm('" + Microsoft.VisualBasic.Strings.Replace(ResMan.GetString("FileManagerMenu.ConfirmDelete") + "", @"'", @"\'") + @"')) parent.frames['treedata'].location.href='FileManagerTreeData.aspx?action=delete&idpath=' + document.getElementById('idpath').value; "; 
			ltlDeleteScript.Text += "  } ";
			ltlDeleteScript.Text += @"</script>";

			// The Go button is plain HTML with no server-side handler; only its caption is
			// localized.
			ltlButton.Text = @"<button class=""AddressBarButton""><img src=""../design/buttons/go.gif"" align=""bottom""> " + ResMan.GetString("FileManagerMenu.AddressBarGo") + @"</button>";

			// Localized text                                              
			lblAddress.Text = ResMan.GetString("FileManagerMenu.Address");

			// Concatenating with an empty string turns a missing query parameter, which is null,
			// into an empty string.
			txtStyle.Text = Request.QueryString["style"] + "";
			txtFtbName.Text = Request.QueryString["ftbName"] + "";			
		}


		/// <summary>
		/// InitializeComponent runs before base.OnInit, so Page_Load is subscribed before the Init
		/// event is raised.
		/// </summary>
		override protected void OnInit(EventArgs e) {
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
