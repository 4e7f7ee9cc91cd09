/*
 * Lists the key/value settings stored in one document type's settings.config XML file and lets a
 * user delete a setting. Page_Load checks Read permission and resolves the class from the classid
 * query string. It then builds the file path, sets localized texts and, on the first request only,
 * loads the file into the grid. DeleteItem relies on the path that Page_Load set earlier in the
 * same request. It removes the matching add element, saves the file, clears the metadata cache and
 * makes the browser reload. Grid1_ItemDataBound adds a client-side delete confirmation to each
 * row.
 */
using System;
using System.Data;
using System.Xml;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
    public class SettingsList : System.Web.UI.Page
    {
        /// <summary>
        /// Full path of the settings file, rebuilt on every request in Page_Load; DisplayQueries
        /// and DeleteItem read and write this file.
        /// </summary>
        private string path;
        /// <summary>
        /// Localized tooltip texts, loaded in Page_Load before any grid row is bound.
        /// </summary>
        protected string editHint;
        protected string deleteHint;
        private int classID;
        /// <summary>
        /// Dotted class name whose first two segments become folder names under the metadata path.
        /// </summary>
        private string className;

        protected System.Web.UI.WebControls.Label lblHeader;
        protected Kentico.CMS.CMSControls.BasicDataGrid Grid1;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;
        protected System.Web.UI.WebControls.Literal ltlScript;

        private void Page_Init(object sender, EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
        }

        #region "Page events"

        private void Page_Load(object sender, System.EventArgs e)
        {
            // The permission check runs before the query string or file is touched; on failure the
            // method returns right after the redirect.
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            // Obtain path of document type settings
            classID = Int32.Parse("" + Request.QueryString["classid"]);
            DataRow classRow = ClassInformationProvider.GetClassRow(classID, Functions.GetTreeProvider());
            className = Convert.ToString(classRow["ClassName"]);
            // Example: class "cms.news" under metadata path M gives M\cms\news\settings.config;
            // any segments after the second are ignored.
            path = Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\settings.config";

            editHint = ResMan.GetString("SettingsList.EditHint");
            deleteHint = ResMan.GetString("SettingsList.DeleteHint");

            Grid1.Columns[0].HeaderText = ResMan.GetString("SettingsList.Action");
            Grid1.Columns[1].HeaderText = ResMan.GetString("SettingsList.Key");
            Grid1.Columns[2].HeaderText = ResMan.GetString("SettingsList.Value");
            // Puts the localized confirmation text in a hidden field with id confirmationText,
            // where client script can read it.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("SettingsList.ConfirmDelete") + "\">";
            lblHeader.Text = ResMan.GetString("SettingsList.Header");

            // The grid is filled only on the first request, so postbacks such as delete clicks
            // skip this step.
            if (!this.Page.IsPostBack)
            {
                DisplayQueries();
            }
        }
        #endregion


        #region "Grid events"

        /// <summary>
        /// CommandArgument carries the key of the row's setting, and a separate Delete permission
        /// is required.
        /// </summary>
        public void DeleteItem(Object sender, DataGridCommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
                return;
            }

            XmlDocument doc = new XmlDocument();
            doc.Load(path);

            string key = Convert.ToString(e.CommandArgument);
            XmlNode curNode = null;
            // Scans the add elements in document order and keeps the first one whose key attribute
            // matches exactly, case included; elements with no key attribute are skipped.
            foreach (XmlNode candidate in doc.SelectNodes("/settings/add"))
            {
                XmlAttribute keyAttribute = candidate.Attributes["key"];
                if ((keyAttribute != null) && (keyAttribute.Value == key))
                {
                    curNode = candidate;
                    break;
                }
            }
            // The add elements are direct children of the settings root, so they are removed from
            // that root.
            XmlNode rem = doc.SelectSingleNode("/settings");
            rem.RemoveChild(curNode);

            doc.Save(path);

            // remove cached metadata for this data class
            MetadataProvider.ClearMetadata();

            //reload page
            ltlScript.Text = "<script language=\"javascript\">";
            // Emits a script that calls the client Reload() function, so the page reloads and
            // shows the updated list.
            ltlScript.Text += " Reload(); ";
            ltlScript.Text += "</script>";
        }

        #endregion


        #region "Display methods"

        /// <summary>
        /// Display settings in datagrid
        /// </summary>
        private void DisplayQueries()
        {
            XmlNode itemNode = null;
            DataSet ds = new DataSet();
            DataRow dr = null;

            XmlDocument doc = new XmlDocument();

            // if file does not exist create new file
            if (System.IO.File.Exists(path))
            {
                doc.Load(path);
            }
            else
            {
                doc.LoadXml("<settings></settings>");
                doc.Save(path);
            }

            // DataRow lookup by column name ignores case here, so the "Key", "Value" and "Fullkey"
            // indexers below match these columns.
            ds.Tables.Add(new DataTable());
            ds.Tables[0].Columns.Add(new DataColumn("key", typeof(string)));
            ds.Tables[0].Columns.Add(new DataColumn("value", typeof(string)));
            ds.Tables[0].Columns.Add(new DataColumn("fullkey", typeof(string)));

            // select all settings
            foreach (System.Xml.XmlNode item in doc.SelectNodes("/settings/add"))
            {
                itemNode = item;
                dr = ds.Tables[0].NewRow();
                
                // Every add element must carry both a key and a value attribute.
                dr["Key"] = itemNode.Attributes["key"].Value;
                dr["Value"] = itemNode.Attributes["value"].Value;
                // Example: class "cms.news" and key "PageSize" give "cms.news.PageSize".
                dr["Fullkey"] = className + "." + itemNode.Attributes["key"].Value;

                ds.Tables[0].Rows.Add(dr);
            }
            Grid1.DataSource = ds;

        }

        #endregion


        private void Grid1_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            // Only data rows contain btnDelete; header and footer rows are skipped.
            if ((e.Item.ItemType == ListItemType.AlternatingItem) | (e.Item.ItemType == ListItemType.Item))
            {
                ImageButton btnDelete = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // The click posts back only when ConfirmDelete() does not return false.
                btnDelete.Attributes.Add("OnClick", "return ConfirmDelete();");
                btnDelete.Attributes.Add("title", deleteHint);
            }
        }
        #region "Web Form Designer generated code"
        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            // InitializeComponent attaches the Load and ItemDataBound handlers before the base
            // initialization runs.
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
            this.Grid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.Grid1_ItemDataBound);
        }
        #endregion
    }
}
