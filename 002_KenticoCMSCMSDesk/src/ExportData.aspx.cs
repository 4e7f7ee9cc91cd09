/*
 * Sends one form's stored submissions to the browser as a spreadsheet download. Page_Load checks
 * ReadData permission and reads the form ID from the query string. It loads the form record,
 * queries every row of the form's data table and builds bound grid columns, taking captions from
 * the form's XML definition. It then renders the grid as HTML into the response with an attachment
 * header and ends the response. gridData_ItemDataBound HTML-encodes each bound cell as rows are
 * bound.
 */
using System;
using System.IO;
using System.Web;

using System.Web.UI;
using System.Web.UI.WebControls;

using System.Xml;
using System.Data;

using Kentico.CMS.MetadataEngine;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class ExportData : System.Web.UI.Page
	{
        /// <summary>
        /// Stays 0 when no id is given, and then nothing is written.
        /// </summary>
        protected int FormID = 0;
        protected DataSet FormData;
        protected string FormName;
        protected System.Web.UI.WebControls.DataGrid gridData;

		private void Page_Load(object sender, System.EventArgs e)
		{
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "ReadData"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "ReadData");
                return;
            }

            // Load form ID
            if ("" + Request.QueryString["id"] + "" != "")
            {
                // Concatenating with "" turns a missing query value into "", so an absent or empty
                // id leaves FormID at 0.
                FormID = int.Parse("" + Request.QueryString["id"]);
            }
            if (FormID > 0)
            {
                GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());
                DataClass dci = new DataClass("CMS.BizForm", FormID, conn);

                // Load form info
                if (!dci.IsEmpty())
                {
                    // Semicolon-separated list of columns chosen for the report; an empty value
                    // means every column except ItemID.
                    string fields = Convert.ToString(dci.GetValue("FormReportFields"));
                    FormData = conn.DataConnection.ExecuteQuery("SELECT * FROM [" + Convert.ToString(dci.GetValue("FormTableName")) + "]", null, MetadataQueryTypeEnum.SQLQuery);
                    FormName = Convert.ToString(dci.GetValue("FormName"));

                    // Get form XML
                    XmlDocument xml = new XmlDocument();
                    // The form definition is read from <metadata
                    // path>\BizForms\<FormName>\Forms\default.config. Each /form/field element's
                    // column attribute names a data column, and its fieldcaption gives the header.
                    string path = Functions.GetMetadataPath() + "\\BizForms\\" + FormName;
                    xml.Load(path + "\\Forms\\default.config");
                    
                    // Bind certain columns
                    if ("" + fields != "")
                    {
                        // E.g. "Name;Email" yields two columns, with DataField Name and Email,
                        // each headed by its caption or by its own name when no field matches.
                        string[] fs = fields.Split(';');
                        foreach (string f in fs)
                        {
                            BoundColumn coldata = new BoundColumn();
                            coldata.DataField = f;
                            XmlNode nd = xml.SelectSingleNode("/form/field[@column='" + f + "']");
                            if (nd != null)
                            {
                                coldata.HeaderText = nd.Attributes["fieldcaption"].Value;
                            }
                            else
                            {
                                coldata.HeaderText = f;
                            }
                            coldata.SortExpression = f;
                            gridData.Columns.Add(coldata);
                        }
                    }
                    // No certain columns defined
                    // Use all columns (except for ItemID)
                    else if (FormData.Tables.Count > 0)
                    {
                        foreach (DataColumn c in FormData.Tables[0].Columns)
                        {
                            // ItemID is left out; the lowercase compare also drops ITEMID or
                            // ItemId.
                            if (c.ColumnName.ToLower() != "itemid")
                            {
                                BoundColumn coldata = new BoundColumn();
                                coldata.DataField = c.ColumnName;
                                XmlNode nd = xml.SelectSingleNode("/form/field[@column='" + c.ColumnName + "']");
                                if (nd != null)
                                {
                                    coldata.HeaderText = nd.Attributes["fieldcaption"].Value;
                                }
                                else
                                {
                                    coldata.HeaderText = c.ColumnName;
                                }
                                gridData.Columns.Add(coldata);
                            }
                        }
                    }
                    
                    // Bind data grid
                    gridData.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.gridData_ItemDataBound);
                    // The handler is attached before DataBind so it sees every row.
                    gridData.DataSource = FormData;
                    gridData.DataBind();

                    // send header with file
                    Response.Clear();
                    // Clear drops anything already buffered, so the body holds only the export.
                    // The header makes the browser save it as <FormName>_data.xls.
                    Response.AddHeader("content-disposition", "attachment;filename=" + FormName + "_data.xls");

                    Response.ContentEncoding = System.Text.Encoding.UTF8;
                    // The UTF-8 preamble goes out first so the spreadsheet reads the body as
                    // UTF-8.
                    Response.BinaryWrite(System.Text.Encoding.UTF8.GetPreamble());
                    Response.ContentType = "application/vnd.xls";

                    StringWriter sw = new StringWriter();
                    HtmlTextWriter hw = new HtmlTextWriter(sw);

                    // Excel reads mso-number-format:\@ as text format for elements with class
                    // text.
                    string style = @"<style>.text { mso-number-format:\@; } </style>";

                    // The grid renders into a string buffer as an HTML table, which Excel opens as
                    // a sheet.
                    gridData.RenderControl(hw);
                    Response.Write(sw.ToString());
                    Response.Write(style);
                    // Ending the response stops page processing, so the page's own markup is not
                    // appended to the file.
                    Response.End();
                }
            }
		}

        /// <summary>
        /// Encodes each bound cell's text, e.g. a&lt;b becomes a&amp;lt;b, so stored values appear
        /// as written. The loop stops at the smaller of the column and cell counts.
        /// </summary>
        private void gridData_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            // Handle only item and alternating item rows
            if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
            {
                for (int i = 0; i < gridData.Columns.Count && i < e.Item.Cells.Count; i++)
                {
                    // Empty cells render as "&nbsp;", and they are skipped so the entity is not
                    // encoded into visible text.
                    if ((gridData.Columns[i] is BoundColumn) && (e.Item.Cells[i].Text != "&nbsp;"))
                    {
                        e.Item.Cells[i].Text = HttpUtility.HtmlEncode(e.Item.Cells[i].Text);
                    }
                }
            }
        }

        /// <summary>
        /// Load is wired before base.OnInit, so Page_Load runs in this request's Load phase.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }
	}
}
