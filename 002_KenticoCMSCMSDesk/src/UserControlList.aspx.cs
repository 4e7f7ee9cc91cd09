using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;

using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class UserControlList : Page
    {
        protected Kentico.CMS.CMSControls.BasicDataGrid BasicDataGrid1;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;
        protected System.Web.UI.WebControls.Label lblHeader;
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// Localized tooltips; deleteHint is set as the title of each delete button during binding.
        /// </summary>
        protected string editHint;
        protected string deleteHint;

        #region "Page events"
        private void Page_Init(object sender, EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            // check user permissions
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            editHint = ResMan.GetString("UserControlList.EditHint");
            deleteHint = ResMan.GetString("UserControlList.DeleteHint");

            // Indexes 0, 1 and 2 are the grid's action, name and file name columns, in that order.
            BasicDataGrid1.Columns[0].HeaderText = ResMan.GetString("UserControl.Action");
            BasicDataGrid1.Columns[1].HeaderText = ResMan.GetString("UserControl.Name");
            BasicDataGrid1.Columns[2].HeaderText = ResMan.GetString("UserControl.FileName");
            // Places the localized confirmation text in a hidden input with id confirmationText,
            // where client script on the page can read it.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("UserControl.ConfirmDelete") + "\">";

            lblHeader.Text = ResMan.GetString("UserControl.Header");
            
            if(!Page.IsPostBack)
            {
                DisplayPageTemplates();
            }
        }

        #endregion

        #region "Controls events"
        public void DeleteItem(Object sender, DataGridCommandEventArgs e)
        {
            // check user permissions
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
                return;
            }

            // The command argument carries the control's file name, which identifies the element
            // to remove.
            string filename=Convert.ToString(e.CommandArgument);
            XmlDocument xml=GetXML();
            XmlNode control=SelectControl(xml, filename);

            xml.SelectSingleNode("/controls").RemoveChild(control);
            xml.Save(Functions.GetMetadataPath() + "\\_UserControls\\usercontrols.config");

            // Redirecting to the same URL makes the next request a fresh GET, so the !IsPostBack
            // branch rebuilds the grid without the deleted entry.
            Response.Redirect(Page.Request.Url.ToString());
        }
        #endregion

        #region "Private methods"
        /// <summary>
        /// Builds one table with Name and FileName string columns, one row per control element in
        /// document order, and assigns it as the grid's data source.
        /// </summary>
        private void DisplayPageTemplates()
        {
            XmlDocument xml=GetXML();
            
            DataSet ds = new DataSet();
            DataRow dr=null;
            XmlNode control=null;

            ds.Tables.Add(new DataTable());
            ds.Tables[0].Columns.Add(new DataColumn("Name"));
            ds.Tables[0].Columns.Add(new DataColumn("FileName"));

            foreach( XmlNode controlx in xml.SelectNodes("/controls/control") )
            {                    
                control=controlx;

                dr=ds.Tables[0].NewRow();
                dr["Name"]=control.SelectSingleNode("name").InnerText;    
                dr["FileName"]=control.Attributes["filename"].Value;

                ds.Tables[0].Rows.Add(dr);
            }
                        
            this.BasicDataGrid1.DataSource=ds; 
        }       

        private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            ImageButton btn = null;

            // Only data rows hold a btnDelete button, so header and footer rows are skipped.
            if ((e.Item.ItemType == ListItemType.AlternatingItem) || (e.Item.ItemType == ListItemType.Item))
            {
                btn = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // Returning the result of ConfirmDelete from onclick cancels the postback when the
                // script returns false.
                btn.Attributes.Add("OnClick", "return ConfirmDelete();");
                btn.Attributes.Add("title", deleteHint);
            }
        }
        
        private XmlDocument GetXML()
        {
            XmlDocument xml=new XmlDocument();
            xml.Load(Functions.GetMetadataPath() + "\\_UserControls\\usercontrols.config");
            return(xml);
        }

        private XmlNode SelectControl(XmlDocument xml, string controlFileName)
        {
            foreach( XmlNode control in xml.SelectNodes("/controls/control") )
            {
                XmlAttribute attribute=control.Attributes["filename"];
                if( attribute!=null && attribute.Value==controlFileName )
                {
                    return(control);
                }
            }
            return(null);
        }
        #endregion

        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
        
        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {    
            this.Load += new System.EventHandler(this.Page_Load);
            this.BasicDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dtg_ItemDataBound);
        }
    }
}
