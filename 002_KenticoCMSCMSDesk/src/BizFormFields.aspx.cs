/*
 * Lets a user choose which fields of a bizform appear in its report, and saves that choice as a
 * semicolon-separated list in the form's FormReportFields value. On every request, Page_Load reads
 * the form id from the query string and loads the form definition XML. It collects the visible
 * non-key columns in document order and adds one BizFormField control per column to the panel. The
 * OK handler runs after Page_Load, walks those controls in the same order and maps each ticked
 * control back to its column by position. Both buttons end by emitting the client script call that
 * closes the window.
 */
using System;
using System.Data;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Web.UI;
using System.Xml;

using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk
{
    #region "Public class - BizFormFields"

    /// <summary>
    /// Page for selecting visible form fields.
    /// </summary>
    public class BizFormFields : System.Web.UI.Page
    {
        #region "Controls"

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Panel pnlFields;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.Literal ltlScript;

        #endregion


        #region "Variables"

        /// <summary>
        /// Set from the id query string in Page_Load; it stays 0 when the parameter is absent, and
        /// then Page_Load builds no field controls.
        /// </summary>
        protected int FormID;
        /// <summary>
        /// Filled from the loaded form record; GetFormFilePath and btnOK_Click depend on it, so
        /// Page_Load must set it before either runs.
        /// </summary>
        protected string FormName;
        protected XmlDocument FormXml;

        #endregion


        #region "Methods"

        /// <summary>
        /// On page init.
        /// </summary>
        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }


        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }


        #region "Web Form Designer generated code"

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
        }

        #endregion


        /// <summary>
        /// Page load.
        /// </summary>
        private void Page_Load(object sender, EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "ReadData"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "ReadData");
            }
            else
            {
                // Appending an empty string turns a missing parameter into an empty string, so
                // only a present, non-empty id is parsed; a non-numeric value makes int.Parse
                // throw.
                if (Request.QueryString["id"] + "" != "")
                {
                    FormID = int.Parse(Request.QueryString["id"] + "");
                }

                lblHeader.Text = ResMan.GetString("BizFormFields.Header");
                btnOK.Text = ResMan.GetString("BizFormFields.OK");
                btnCancel.Text = ResMan.GetString("BizFormFields.Cancel");

                if (FormID > 0)
                {
                    GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
                    DataClass bizFormObject = new DataClass("CMS.BizForm", FormID, cn);
                    if (!bizFormObject.IsEmpty())
                    {
                        FormName = Convert.ToString(bizFormObject.GetValue("FormName"));
                        FormXml = GetFormXML();
                        ArrayList columnNames = LoadAttributes();
                        Hashtable repFields = null;
                        // A null FormReportFields means no choice was ever saved, so the first
                        // three columns are preselected; a saved empty string instead gives an
                        // empty set and nothing is ticked. For columns Name, Email, Phone and
                        // Note, the default set is Name, Email, Phone.
                        if (bizFormObject.GetValue("FormReportFields") == null)
                        {
                            // Set first three columns as report fields by default
                            repFields = GetReportFields(columnNames);
                        }
                        else
                        {

                            repFields = GetReportFields(Convert.ToString(bizFormObject.GetValue("FormReportFields")));
                        }
                        foreach (string column in columnNames)
                        {
                            // Controls are recreated on every request, postbacks included, so that
                            // pnlFields holds them again when btnOK_Click reads them.
                            BizFormField fld = (BizFormField)this.Page.LoadControl("BizFormField.ascx");
                            // The label shows the field's caption, while the column name is
                            // tracked only through the control's position.
                            string fldName = ((XmlDocument)FormXml).SelectSingleNode("/form/field[@column='" + column + "']").Attributes["fieldcaption"].Value;
                            fld.FieldName = fldName;
                            // Preselection happens only on the first request; on postback the
                            // boxes are left for the posted state.
                            if (!IsPostBack && repFields.Contains(column))
                            {
                                fld.Checked = true;
                            }
                            pnlFields.Controls.Add(fld);
                        }
                    }
                }
            }
        }


        /// <summary>
        /// OK button clicked.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Create string list with selected reports fields
            string repFields = null;
            // Recomputes the same column list that Page_Load used, so entry i of columnNames
            // belongs to the i-th BizFormField in the panel; an empty FormName yields an empty
            // list.
            ArrayList columnNames = (FormName + "" != "") ? LoadAttributes() : new ArrayList();
            int index = 0;
            foreach (Control ctrl in pnlFields.Controls)
            {
                // Only BizFormField instances advance the index, which keeps it aligned with
                // columnNames even if other controls sit in the panel.
                if (ctrl is BizFormField)
                {
                    BizFormField fld = (BizFormField)ctrl;
                    string columnName = null;
                    if (fld.Checked)
                    {
                        // The column is taken by the field's position, matching the order in which
                        // the field controls were added.
                        columnName = (string)columnNames[index];
                        // Adds a separator before every name but the first. With columns Name,
                        // Email, Phone and Note and the second and fourth ticked, the result is
                        // Email;Note. With none ticked, it stays null.
                        if (repFields + "" != "")
                        {
                            repFields += ";";
                        }
                        repFields += columnName;
                    }
                    index++;
                }
            }

            GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
            DataClass bizFormObject = new DataClass("CMS.BizForm", FormID, cn);
            if (!bizFormObject.IsEmpty())
            {
                bizFormObject.SetValue("FormReportFields", repFields);
                bizFormObject.Update();
            }

            CloseWindow();
        }



        /// <summary>
        /// Close button clicked.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            CloseWindow();
        }


        /// <summary>
        /// Close window and refresh parent page.
        /// </summary>
        private void CloseWindow()
        {
            // Close window and refresh parent page
            ltlScript.Text = "<script language=\"javascript\">";
            // The literal only emits a call to the client-side CloseAndRefresh function, which
            // runs when the browser renders the response.
            ltlScript.Text += "CloseAndRefresh();";
            ltlScript.Text += "</script>";
        }


        /// <summary>
        /// Returns the value of the specified boolean node attribute.
        /// </summary>
        /// <param name="node">Node containing the attribute.</param>
        /// <param name="attributeName">Name of the boolean attribute to be returned.</param>
        private static bool GetBooleanAttribute(XmlNode node, string attributeName)
        {
            // A missing attribute counts as false; a present value goes through bool.Parse, which
            // accepts true or false in any letter case and throws on anything else.
            if (node.Attributes[attributeName] == null)
            {
                return false;
            }
            return bool.Parse(node.Attributes[attributeName].Value);
        }


        /// <summary>
        /// Gets the corresponding form path for the current bizform.
        /// </summary>
        private string GetFormFilePath()
        {
            return Functions.GetMetadataPath() + @"\BizForms\" + FormName + @"\Forms\default.config";
        }


        /// <summary>
        /// Returns XML describing the structure of the form on disk or if none is found, loads the table description.
        /// </summary>
        private XmlDocument GetFormXML()
        {
            XmlDocument xmlDoc = null;
            if (System.IO.File.Exists(GetFormFilePath()))
            {
                xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                xmlDoc.Load(GetFormFilePath());
            }

            // A missing file, or one with no field elements, is replaced by XML built from the
            // form's schema, which is also written back so later loads find it.
            if ((xmlDoc == null) || (xmlDoc.SelectNodes("/form/field")).Count == 0)
            {
                xmlDoc = MetadataProvider.GetFormXMLFromSchema("BizForms." + FormName);

                // Save only if we have a path
                Functions.EnsureDiskPath(GetFormFilePath(), Functions.GetMetadataPath());
                xmlDoc.Save(GetFormFilePath());
            }

            return xmlDoc;
        }


        /// <summary>
        /// Returns hashtable with report fields.
        /// </summary>
        /// <param name="fields">Separated list of the report fields</param>
        private static Hashtable GetReportFields(string fields)
        {
            // Keys compare case-insensitively under the current culture, so a stored 'email'
            // matches the column 'Email'.
            Hashtable repFields = new Hashtable(StringComparer.Create(CultureInfo.CurrentCulture, true));

            // Create hashtable with existing report fields
            if (fields + "" != "")
            {
                foreach (string field in fields.Split(';'))
                {
                    // Each name is trimmed; a name listed twice makes Hashtable.Add throw, and an
                    // empty segment, as in 'a;;b', adds an empty key.
                    repFields.Add(field.Trim(), null);
                }
            }

            return repFields;
        }


        /// <summary>
        /// Returns hashtable with default report fields.
        /// </summary>
        /// <param name="fields">ArrayList containing column names.</param>
        private static Hashtable GetReportFields(ArrayList fields)
        {
            Hashtable repFields = new Hashtable(StringComparer.Create(CultureInfo.CurrentCulture, true));

            // Create hashtable with firts three visible fields
            int i = 0;
            if (fields != null)
            {
                foreach (string field in fields)
                {
                    repFields.Add(field.Trim(), null);
                    i++;
                    // Stops after three names; with fewer columns all of them are taken, and a
                    // null list gives an empty set.
                    if (i >= 3)
                    {
                        break;
                    }
                }
            }

            return repFields;
        }


        /// <summary>
        /// Loads list of node attributes.
        /// </summary>
        private ArrayList LoadAttributes()
        {
            XmlDocument xmlDoc = GetFormXML();
            XmlNodeList nodesList = xmlDoc.SelectNodes("/form/field");
            ArrayList nodesArray = new ArrayList();
            foreach (XmlNode node in nodesList)
            {
                bool isPK = GetBooleanAttribute(node, "isPK");
                bool isVisible = GetBooleanAttribute(node, "visible");
                // Primary-key fields and fields without visible set to true are skipped; the rest
                // keep their order in the XML, which is the order shown on the page.
                if (!isPK)
                {
                    if (isVisible)
                    {
                        nodesArray.Add(node.Attributes["column"].Value);
                    }
                }
            }
            return nodesArray;
        }
        #endregion
    }
    #endregion
}
