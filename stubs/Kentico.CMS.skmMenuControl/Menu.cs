// Stand-in for the skmMenu menu control (assembly Kentico.CMS.skmMenuControl), which no package
// registry here serves. Written from this project's callers (002 Menu, BrowseMenu, DesignerMenu,
// FileManagerMenu, ToolsMenu, ToolsMenu1, empty, administration_menu; 008 example1, example2;
// 020 CMSMenu) with only the members they use: the menu keeps its items and their sub-items
// (built in code, declared in markup, or read from an XML file), renders them as a table of links
// laid out horizontally or vertically, sub-items as nested tables shown while the pointer is over
// their item, with the items' classes, images and mouse-over classes/images, and keeps the chosen
// or last clicked item highlighted.
//
// XML data source (DataSource = path of the file, then DataBind()):
//   <menu>
//     <menuItem><text>...</text><url>...</url><toolTip>...</toolTip><cssClass>...</cssClass>
//       <subMenu><menuItem>...</menuItem></subMenu>
//     </menuItem>
//   </menu>
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;

namespace Kentico.CMS.skmMenuControl
{
    /// <summary>Direction in which the top-level items follow each other.</summary>
    public enum MenuLayout
    {
        Horizontal,
        Vertical
    }

    /// <summary>Mouse cursor over the menu.</summary>
    public enum MouseCursor
    {
        Default,
        Hand,
        Pointer
    }

    /// <summary>One entry of the menu: a link (Url) or a script (JavascriptCommand), with sub-items.</summary>
    public class MenuItem
    {
        private readonly MenuItemCollection mSubItems = new MenuItemCollection();

        public MenuItem()
        {
        }

        public MenuItem(string text, string url)
        {
            Text = text;
            Url = url;
        }

        public MenuItem(string text, string url, string toolTip, string cssClass) : this(text, url)
        {
            ToolTip = toolTip;
            CssClass = cssClass;
        }

        public string ID { get; set; }
        /// <summary>Caption; HTML is written as it is.</summary>
        public string Text { get; set; }
        public string Url { get; set; }
        public string JavascriptCommand { get; set; }
        public string ToolTip { get; set; }
        public string CssClass { get; set; }
        public string MouseOverCssClass { get; set; }
        public string Image { get; set; }
        public string MouseOverImage { get; set; }
        public string ImageAltText { get; set; }

        public MenuItemCollection SubItems
        {
            get { return mSubItems; }
        }
    }

    /// <summary>Items of a menu or sub-items of an item.</summary>
    public class MenuItemCollection : List<MenuItem>
    {
    }

    /// <summary>The menu control.</summary>
    [ParseChildren(true, "Items"), PersistChildren(false)]
    [ToolboxData("<{0}:Menu runat=server></{0}:Menu>")]
    public class Menu : WebControl
    {
        private readonly MenuItemCollection mItems = new MenuItemCollection();

        public Menu() : base(HtmlTextWriterTag.Table)
        {
        }

        [PersistenceMode(PersistenceMode.InnerDefaultProperty)]
        public MenuItemCollection Items
        {
            get { return mItems; }
        }

        public MenuLayout Layout
        {
            get { return ViewState["Layout"] == null ? MenuLayout.Vertical : (MenuLayout)ViewState["Layout"]; }
            set { ViewState["Layout"] = value; }
        }

        public MouseCursor Cursor
        {
            get { return ViewState["Cursor"] == null ? MouseCursor.Default : (MouseCursor)ViewState["Cursor"]; }
            set { ViewState["Cursor"] = value; }
        }

        /// <summary>Index of the top-level item shown highlighted (-1: none).</summary>
        public int HighlightedItemIndexByDefault
        {
            get { return ViewState["HighlightedItemIndexByDefault"] == null ? -1 : (int)ViewState["HighlightedItemIndexByDefault"]; }
            set { ViewState["HighlightedItemIndexByDefault"] = value; }
        }

        /// <summary>A clicked top-level item stays highlighted, in place of the one before.</summary>
        public bool HighlightLastSelectedItem
        {
            get { return ViewState["HighlightLastSelectedItem"] != null && (bool)ViewState["HighlightLastSelectedItem"]; }
            set { ViewState["HighlightLastSelectedItem"] = value; }
        }

        /// <summary>A top-level item is highlighted while its sub-items are shown (class "highlight" where it names no mouse-over class).</summary>
        public bool HighlightTopMenu
        {
            get { return ViewState["HighlightTopMenu"] != null && (bool)ViewState["HighlightTopMenu"]; }
            set { ViewState["HighlightTopMenu"] = value; }
        }

        /// <summary>Path of an XML file of items (or an XmlDocument), read by DataBind.</summary>
        public object DataSource { get; set; }

        public override void DataBind()
        {
            base.DataBind();
            XmlDocument xml = DataSource as XmlDocument;
            if (xml == null && DataSource is string)
            {
                xml = new XmlDocument();
                xml.Load((string)DataSource);
            }
            if (xml != null)
            {
                mItems.Clear();
                AddItems(mItems, xml.DocumentElement);
            }
        }

        private static void AddItems(MenuItemCollection items, XmlNode parent)
        {
            foreach (XmlNode node in parent.SelectNodes("menuItem"))
            {
                MenuItem item = new MenuItem(ChildText(node, "text"), ChildText(node, "url"), ChildText(node, "toolTip"), ChildText(node, "cssClass"));
                XmlNode subMenu = node.SelectSingleNode("subMenu");
                if (subMenu != null)
                {
                    AddItems(item.SubItems, subMenu);
                }
                items.Add(item);
            }
        }

        private static string ChildText(XmlNode node, string name)
        {
            XmlNode child = node.SelectSingleNode(name);
            return child == null ? null : child.InnerText;
        }

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
            writer.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0");
            writer.AddStyleAttribute(HtmlTextWriterStyle.Cursor, Cursor == MouseCursor.Default ? "default" : "pointer");
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            RenderItems(writer, mItems, Layout, true);
        }

        private void RenderItems(HtmlTextWriter writer, MenuItemCollection items, MenuLayout layout, bool topLevel)
        {
            if (layout == MenuLayout.Horizontal)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Tr);
            }
            for (int i = 0; i < items.Count; i++)
            {
                MenuItem item = items[i];
                bool highlighted = topLevel && i == HighlightedItemIndexByDefault;
                string overClass = item.MouseOverCssClass;
                if (String.IsNullOrEmpty(overClass) && topLevel && HighlightTopMenu && item.SubItems.Count > 0)
                {
                    overClass = "highlight";
                }
                if (layout == MenuLayout.Vertical)
                {
                    writer.RenderBeginTag(HtmlTextWriterTag.Tr);
                }
                if (!String.IsNullOrEmpty(item.ID))
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Id, item.ID);
                }
                string cellClass = highlighted && !String.IsNullOrEmpty(overClass) ? overClass : item.CssClass;
                if (!String.IsNullOrEmpty(cellClass))
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, cellClass);
                }
                if (highlighted)
                {
                    writer.AddAttribute("data-selected", "1");
                }
                string over = "var s=this.getElementsByTagName('table')[0];if(s)s.style.display='';";
                string out_ = "var s=this.getElementsByTagName('table')[0];if(s)s.style.display='none';";
                if (!String.IsNullOrEmpty(overClass))
                {
                    over += "this.className='" + overClass + "';";
                    out_ += "if(this.getAttribute('data-selected')!='1')this.className='" + item.CssClass + "';";
                }
                if (!String.IsNullOrEmpty(item.Image) && !String.IsNullOrEmpty(item.MouseOverImage))
                {
                    over += "this.getElementsByTagName('img')[0].src='" + item.MouseOverImage + "';";
                    out_ += "this.getElementsByTagName('img')[0].src='" + item.Image + "';";
                }
                writer.AddAttribute("onmouseenter", over);
                writer.AddAttribute("onmouseleave", out_);
                if (topLevel && HighlightLastSelectedItem)
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "var c=document.getElementById('" + ClientID + "').getElementsByTagName('td');for(var i=0;i<c.length;i++)if(c[i].getAttribute('data-selected')=='1'){c[i].removeAttribute('data-selected');c[i].className=c[i].getAttribute('data-class');}this.setAttribute('data-selected','1');");
                    writer.AddAttribute("data-class", item.CssClass ?? "");
                }
                writer.RenderBeginTag(HtmlTextWriterTag.Td);

                writer.AddAttribute(HtmlTextWriterAttribute.Href, !String.IsNullOrEmpty(item.JavascriptCommand) ? "javascript:" + item.JavascriptCommand : (String.IsNullOrEmpty(item.Url) ? "#" : item.Url));
                if (!String.IsNullOrEmpty(item.ToolTip))
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Title, item.ToolTip);
                }
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                if (!String.IsNullOrEmpty(item.Image))
                {
                    writer.AddAttribute(HtmlTextWriterAttribute.Src, item.Image);
                    writer.AddAttribute(HtmlTextWriterAttribute.Alt, item.ImageAltText ?? "");
                    writer.AddAttribute(HtmlTextWriterAttribute.Border, "0");
                    writer.RenderBeginTag(HtmlTextWriterTag.Img);
                    writer.RenderEndTag();
                }
                writer.Write(item.Text);
                writer.RenderEndTag();

                if (item.SubItems.Count > 0)
                {
                    writer.AddStyleAttribute("display", "none");
                    writer.AddStyleAttribute("position", "absolute");
                    writer.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0");
                    writer.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0");
                    writer.RenderBeginTag(HtmlTextWriterTag.Table);
                    RenderItems(writer, item.SubItems, MenuLayout.Vertical, false);
                    writer.RenderEndTag();
                }
                writer.RenderEndTag();
                if (layout == MenuLayout.Vertical)
                {
                    writer.RenderEndTag();
                }
            }
            if (layout == MenuLayout.Horizontal)
            {
                writer.RenderEndTag();
            }
        }
    }
}
