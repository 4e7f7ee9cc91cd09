/*
 * Lists the stored entries of one form in a grid, with links to choose fields and export to Excel,
 * plus per-row delete. OnInit wires the events, then calls LoadData. On every request LoadData
 * reads the form ID, loads the form record and data and builds the bound columns before postback
 * events run. Page_Load checks ReadData permission, and Page_PreRender binds FormData to the grid.
 * The grid's ItemDataBound adds a delete confirmation and HTML-encodes cells. DeleteItem handles
 * grid commands, removes an entry and decrements the form's entry count. GetFormXML reads the form
 * definition file, rebuilding it from the schema when it is absent or has no fields.
 */
using System;
using System.IO;
using System.Web;

using System.Web.UI;
using System.Web.UI.WebControls;

using System.Xml;
using System.Data;

using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
	public class ViewBizFormData : System.Web.UI.Page
	{

	    #region "Variables"

        protected BasicDataGrid BasicDataGrid1;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.HyperLink lnkSelectFields;
        protected System.Web.UI.WebControls.HyperLink lnkExportXLS;

        /// <summary>
        /// Set from the id query string in LoadData; 0 when absent, which skips all data loading.
        /// </summary>
        protected int FormID;
        /// <summary>
        /// Filled by LoadData during Init and bound in Page_PreRender; stays null when the form is
        /// not found.
        /// </summary>
        protected DataSet FormData;
        protected string FormName;
        /// <summary>
        /// Form definition used to look up column captions; set by GetFormXML.
        /// </summary>
        protected XmlDocument FormXml = null;
        protected string editHint;
        protected string deleteHint;
        protected string viewHint;

        #endregion


        #region "Web form events"
		
		private void Page_Load(object sender, System.EventArgs e)
		{
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "ReadData"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "ReadData");
            }
		}

        /// <summary>
        /// Runs from OnInit on every request, postbacks included, so the dynamic columns exist
        /// before the grid's events fire.
        /// </summary>
        protected void LoadData()
        {
            // Load form id
            if ("" + Request.QueryString["id"] + "" != "")
            {
                FormID = int.Parse("" + Request.QueryString["id"]);
            }

            editHint = ResMan.GetString("ViewBizFormData.EditHint");
            deleteHint = ResMan.GetString("ViewBizFormData.DeleteHint");
            viewHint = ResMan.GetString("ViewBizFormData.ViewHint");
            
            // Column 0 is the action column from the markup. Bound columns are appended after it,
            // so data columns start at index 1.
            BasicDataGrid1.Columns[0].HeaderText = ResMan.GetString("ViewBizFormData.Action");

            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("ViewBizFormData.ConfirmDelete") + "\">";
            lblHeader.Text = ResMan.GetString("ViewBizFormData.Header");
            lnkSelectFields.Text = ResMan.GetString("ViewBizFormData.SelectFields");
            // E.g. FormID 5 gives javascript:SelectFields(5).
            lnkSelectFields.NavigateUrl = "javascript:SelectFields(" + FormID + ")";

            lnkExportXLS.Text = "<img src=\"../../Design/Images/excel.gif\" id=\"BizExcelImage\"/> " + ResMan.GetString("ViewBizFormData.ExportXLS");
            // Points to the export page for the same form, e.g. ExportData.aspx?id=5.
            lnkExportXLS.NavigateUrl = "ExportData.aspx?id=" + FormID;
            
            if (FormID > 0)
            {
                GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());
                DataClass dci = new DataClass("CMS.BizForm", FormID, conn);

                // Load form info
                if (!dci.IsEmpty())
                {
                    string fields = Convert.ToString(dci.GetValue("FormReportFields"));
                    FormData = conn.DataConnection.ExecuteQuery("SELECT * FROM [" + Convert.ToString(dci.GetValue("FormTableName")) + "]", null, MetadataQueryTypeEnum.SQLQuery);
                    FormName = Convert.ToString(dci.GetValue("FormName"));
                    // FormXml must be loaded before the caption lookups below.
                    FormXml = this.GetFormXML();

                    if (dci.GetValue("FormDisplayName") != null)
                    {
                        // The localized header is used as the format string, and {0} receives "- "
                        // plus the display name, e.g. "- Contact".
                        lblHeader.Text = String.Format(lblHeader.Text, "- " + Convert.ToString(dci.GetValue("FormDisplayName")));
                    }

                    // Bind certain columns
                    if ("" + fields != "")
                    {
                        // E.g. "Name;Email" yields columns Name and Email, sortable by their own
                        // names, each headed by its caption or by its name.
                        string[] fs = fields.Split(';');
                        foreach (string f in fs)
                        {
                            // A report field with no node in the form XML falls back to its
                            // column name as the caption.
                            XmlNode fieldNode = FormXml.SelectSingleNode("/form/field[@column='" + f + "']");
                            string caption = f;
                            if (fieldNode != null)
                            {
                                caption = fieldNode.Attributes["fieldcaption"].Value;
                            }
                            BoundColumn coldata = new BoundColumn();
                            coldata.DataField = f;
                            coldata.HeaderText = caption;
                            coldata.SortExpression = f;
                            BasicDataGrid1.Columns.Add(coldata);
                        }
                    }
                    // No certain columns defined
                    // Use first 3 columns (except for ItemID)
                    else if (FormData.Tables.Count > 0)
                    {
                        // Counts only columns actually added, so ItemID does not use up a slot.
                        // E.g. columns ItemID, Name, Email, Phone, Note give Name, Email and
                        // Phone.
                        int count = 0;
                        // Bind only first 3 columns
                        foreach (DataColumn c in FormData.Tables[0].Columns)
                        {
                            if (c.ColumnName.ToLower() != "itemid")
                            {
                                XmlNode columnNode = FormXml.SelectSingleNode("/form/field[@column='" + c.ColumnName + "']");
                                string caption = (columnNode != null) ? columnNode.Attributes["fieldcaption"].Value : c.ColumnName;

                                BoundColumn coldata = new BoundColumn();
                                coldata.DataField = c.ColumnName;
                                coldata.HeaderText = caption;
                                coldata.SortExpression = c.ColumnName;
                                BasicDataGrid1.Columns.Add(coldata);

                                count++;

                                if (count >= 3)
                                {
                                    break;
                                }
                            }
                        }
                    }


                    // Set sorting order on first data column
                    if (!IsPostBack && (this.BasicDataGrid1.Columns != null) && (this.BasicDataGrid1.Columns.Count > 1))
                    {
                        // On the first request, sorting starts on index 1, the first data column
                        // after the action column; postbacks leave SortField as the grid holds it.
                        BasicDataGrid1.SortField = BasicDataGrid1.Columns[1].SortExpression;
                    }
                }
            }
        }

        #endregion


        #region "Datagrid events"

        /// <summary>
        /// Binding here happens after the postback event handlers have run for this request.
        /// </summary>
        private void Page_PreRender(object sender, System.EventArgs e)
        {
            // Bind complete data set to data grid
            BasicDataGrid1.DataSource = FormData;
            BasicDataGrid1.DataBind();
        }

        /// <summary>
        /// Wires each row's delete button to the client confirmation and encodes bound cell text so
        /// submitted values show as plain text.
        /// </summary>
        private void BasicDataGrid1_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            ImageButton btn = null;

            // Handle only item and alternating item rows
            if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
            {
                // Add attribute for deletion with confirmation
                btn = (ImageButton)(e.Item.Cells[0].FindControl("btnDelete"));
                btn.Attributes.Add("OnClick", "return ConfirmDelete();");
                btn.Attributes.Add("title", deleteHint);

                // Display submitted values as plain text
                for (int i = 0; i < BasicDataGrid1.Columns.Count && i < e.Item.Cells.Count; i++)
                {
                    if ((BasicDataGrid1.Columns[i] is BoundColumn) && (e.Item.Cells[i].Text != "&nbsp;"))
                    {
                        // E.g. <b>x</b> is shown literally instead of as bold.
                        e.Item.Cells[i].Text = HttpUtility.HtmlEncode(e.Item.Cells[i].Text);
                    }
                }
            }
        }

        #endregion


        #region "Other private methods"

        /// <summary>
        /// Reads the form definition from disk. If the file is missing or has no /form/field nodes,
        /// it builds the definition from the schema of class "BizForms." plus FormName. It creates
        /// the folder and saves the file, so later requests read it from disk.
        /// </summary>
        private XmlDocument GetFormXML()
        {
            XmlDocument xmlDoc = null;

            if (File.Exists(this.GetFormFilePath()))
            {
                xmlDoc = new XmlDocument();
                xmlDoc.Load(this.GetFormFilePath());
            }

            if ((xmlDoc == null) || (xmlDoc.SelectNodes("/form/field").Count == 0))
            {
                xmlDoc = MetadataProvider.GetFormXMLFromSchema("BizForms." + FormName);

                Functions.EnsureDiskPath(this.GetFormFilePath(), Functions.GetMetadataPath());
                xmlDoc.Save(this.GetFormFilePath());
            }

            return xmlDoc;
        }

        private string GetFormFilePath()
        {
            // E.g. FormName Contact gives <metadata path>\BizForms\Contact\Forms\default.config.
            return Functions.GetMetadataPath() + "\\BizForms\\" + this.FormName + "\\Forms\\default.config";
        }

        #endregion


        #region "Other events"

        /// <summary>
        /// Wired to ItemCommand, so every grid command arrives here; only "delete", in any letter
        /// case, is handled.
        /// </summary>
        protected void DeleteItem(object sender, DataGridCommandEventArgs e)
        {

            // Delete bizform item
            switch (e.CommandName.ToLower())
            {
                case "delete":

                    if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "DeleteData"))
                    {
                        Functions.RedirectToAccessDenied("BizForms.BizForms", "DeleteData");
                        return;
                    }

                    // The argument is the entry's ID in the form's data class. FormName is already
                    // set, because LoadData ran in OnInit.
                    int itemid = int.Parse(Convert.ToString(e.CommandArgument));
                    
                    GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());
                    DataClass dci = new DataClass("BizForms." + this.FormName, itemid, conn);
                    
                    // Delete bizform item
                    if (!dci.IsEmpty())
                    {
                        // The ID is read before Delete so it can be written to the event log.
                        int itemID = Convert.ToInt32(dci.GetValue("ItemID"));
                        dci.Delete();
                        Functions.LogEvent("I", "CMS-Administration", "DELETEBIZFORMDATA", 0, "", "ItemID=" + itemID);

                        // Decrease data count in bizform info
                        object[,] parameters = new object[1, 3];
                        parameters[0, 0] = "@FormID";
                        parameters[0, 1] = FormID;
                        // Runs only when an entry was found and deleted, keeping the form's stored
                        // entry count in step with its rows.
                        dci.Connection.ExecuteQuery("cms.bizform.decreasedatacount", parameters);
                    }

                    // Reload page
                    Response.Redirect(this.Page.Request.Url.ToString());
                    
                    break;
            }
        }

        #endregion


        #region "Web Form Designer generated code"

        protected override void OnInit(System.EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
            // LoadData runs after base.OnInit, so the grid's columns and FormData are ready before
            // Load and postback events.
            LoadData();
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.PreRender += new System.EventHandler(this.Page_PreRender);
            this.BasicDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.BasicDataGrid1_ItemDataBound);
            this.BasicDataGrid1.ItemCommand += new System.Web.UI.WebControls.DataGridCommandEventHandler(this.DeleteItem);
        }

        #endregion
    }
}
