using System;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using System.Web.UI.WebControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk
{
    #region "Public class - BizFormDesigner"

    /// <summary>
    /// Lists a form's visible, non-key fields in a grid and lets editors reorder or delete them;
    /// every change is written back to the form definition file.
    /// </summary>
    public class BizFormDesigner : System.Web.UI.UserControl
    {
        #region "Controls"

        protected BasicDataGrid BasicDataGrid1;

        #endregion


        #region "Variables"

        protected string editHint;
        private Label mErrorLabel;

        #endregion


        #region "Properties"

        /// <summary>
        /// Get this property to show custom error message on form delete error.
        /// </summary>
        public Label ErrorLabel
        {
            get
            {
                return mErrorLabel;
            }
            set
            {
                mErrorLabel = value;
            }
        }


        /// <summary>
        /// Gets or sets the ID of the form.
        /// </summary>
        public int FormID
        {
            get
            {
                // Returns 0 when the value was never set, since Convert.ToInt32 turns null into 0.
                return Convert.ToInt32(ViewState["FormID"]);
            }
            set
            {
                ViewState["FormID"] = value;
            }
        }


        /// <summary>
        /// Gets or sets name of the BizForm.
        /// </summary>
        public string FormName
        {
            get
            {
                return Convert.ToString(ViewState["FormName"]);
            }
            set
            {
                ViewState["FormName"] = value;
                // Setting the name rebinds the grid at once, so TableName and FormID must already
                // be set if a delete follows in the same request.
                LoadAttributes();
            }
        }


        /// <summary>
        /// Gets or sets name of the table belonging to the BizForm.
        /// </summary>
        public string TableName
        {
            get
            {
                return Convert.ToString(ViewState["TableName"]);
            }
            set
            {
                ViewState["TableName"] = value;
            }
        }

        #endregion


        #region "Methods"

        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN : This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }


        #region "Web Form Designer generated code"

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Control_Load);
            this.BasicDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.BasicDataGrid1_ItemDataBound);
            this.BasicDataGrid1.PreRender += new System.EventHandler(this.BasicDataGrid1_PreRender);
        }


        #endregion


        private void Page_Init(System.Object sender, EventArgs e)
        {
            InitializeComponent();
        }


        private void Control_Load(object sender, EventArgs e)
        {
            // Check the system permissions
            string errorMessage = Functions.CheckSystemPermissions();
            // Appending "" makes a null message compare equal to an empty one.
            if (errorMessage + "" != "")
            {
                // If the check fails, display error message and stop loading
                Response.Write(errorMessage);
                // Response.End stops the request, so the return only matters if End does not
                // throw.
                Response.End();
                return;
            }

            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "EditForm"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "EditForm");
                return;
            }

            // Bind the header of the BizFormDesigner grid
            BasicDataGrid1.Columns[0].HeaderText = ResMan.GetString("BizFormDesigner.Move");
            // Header indexes assume the grid markup declares the move, action and name columns in
            // that order.
            BasicDataGrid1.Columns[1].HeaderText = ResMan.GetString("BizFormDesigner.Action");
            BasicDataGrid1.Columns[2].HeaderText = ResMan.GetString("BizFormDesigner.FieldName");
            editHint = ResMan.GetString("BizFormDesigner.EditHint");
        }
        #region "Actions"

        /// <summary>
        /// Deletes the field from the form.
        /// </summary>
        /// <param name="sender">Button that fired the event.</param>
        /// <param name="e">Event data.</param>
        protected void btnDelete_Command(Object sender, CommandEventArgs e)
        {
            // Each command repeats the permission check, because a postback can reach the handler
            // without the load-time redirect applying.
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "EditForm"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "EditForm");
                return;
            }

            // Get the current column name and find the corresponding XmlNode
            string columnName = Convert.ToString(e.CommandArgument);

            XmlDocument xml = GetFormXML();
            // The column name comes from the button's command argument and is placed inside single
            // quotes, so a name containing a quote breaks the XPath.
            XmlNode node = xml.SelectSingleNode("/form/field[@column='" + columnName + "']");

            try
            {
                // Do not allow the user to delete the ID column
                if (node.Attributes["isPK"] != null && node.Attributes["isPK"].Value.ToLower() == "true")
                {
                    throw new InvalidOperationException("The selected field is the primary key and cannot be deleted.");
                }
                // Order matters: the column is dropped first, then the schema and queries are
                // regenerated from the altered table, and only then is the report list trimmed. A
                // failure part-way leaves the earlier steps in place.
                AlterTableDropColumn(columnName, TableName);
                DeleteColumnFromFormFiles(FormName, TableName, columnName);
                RemoveReportField(columnName);
            }
            catch (Exception ex)
            {
                // Without an ErrorLabel the exception is rethrown to the page instead of being
                // shown.
                if (ErrorLabel != null)
                {
                    ErrorLabel.Text = ResMan.GetString("BizFormDesigner.ErrorDeletion") + " " + ex.Message;
                    ErrorLabel.Visible = true;
                }
                else
                {
                    throw;
                }
            }

            // Rebinds even after a failure so the grid matches what is on disk.
            LoadAttributes();
        }


        /// <summary>
        /// Moves field in the form down (one position lower).
        /// </summary>
        /// <param name="sender">Button that fired the event.</param>
        /// <param name="e">Event data.</param>        
        protected void btnMoveDown_Command(Object sender, CommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "EditForm"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "EditForm");
                return;
            }

            // Get the current column name and find the corresponding XmlNode
            string columnName = Convert.ToString(e.CommandArgument);

            XmlDocument xml = GetFormXML();
            XmlNode node = xml.SelectSingleNode("/form/field[@column='" + columnName + "']");

            // Move the node down one position
            XmlNode nextNode = GetNextNode(node);
            if (nextNode != null)
            {
                node.ParentNode.InsertAfter(node, nextNode);
            }
            // The change is persisted immediately; there is no separate save step.
            xml.Save(GetFormFilePath());

            LoadAttributes();
        }


        /// <summary>
        /// Moves field in the form up (one position higher).
        /// </summary>
        /// <param name="sender">Button that fired the event.</param>
        /// <param name="e">Event data.</param>
        protected void btnMoveUp_Command(Object sender, CommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "EditForm"))
            {
                Functions.RedirectToAccessDenied("BizForms.BizForms", "EditForm");
                return;
            }

            // Get the current column name and find the corresponding XmlNode
            string columnName = Convert.ToString(e.CommandArgument);

            XmlDocument xml = GetFormXML();
            XmlNode node = xml.SelectSingleNode("/form/field[@column='" + columnName + "']");

            // Move the node up one position
            XmlNode previousNode = GetPreviousNode(node);
            if (previousNode != null)
            {
                node.ParentNode.InsertBefore(node, previousNode);
            }
            xml.Save(GetFormFilePath());

            LoadAttributes();
        }


        /// <summary>
        /// Sets the structure of an item in the grid.
        /// </summary>
        /// <param name="sender">Button that fired the event.</param>
        /// <param name="e">Event data.</param>        
        private void BasicDataGrid1_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            // Set correct command arguments for various button types and set the button's appearance
            if ((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem))
            {
                ImageButton deleteButton = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                ImageButton moveDownButton = (ImageButton)e.Item.Cells[0].FindControl("btnMoveDown");
                ImageButton moveUpButton = (ImageButton)e.Item.Cells[0].FindControl("btnMoveUp");

                deleteButton.Attributes.Add("title", ResMan.GetString("BizFormDesigner.DeleteHint"));
                // The client-side confirm can cancel the postback before the delete command fires.
                deleteButton.Attributes.Add("OnClick", "return ConfirmDelete();");

                moveDownButton.Attributes.Add("title", ResMan.GetString("BizFormDesigner.MoveDown"));
                moveUpButton.Attributes.Add("title", ResMan.GetString("BizFormDesigner.MoveUp"));
            }
        }


        /// <summary>
        /// Binds structure of the grid containing the list of fields to the grid. Called on 'PreRender'.
        /// </summary>
        /// <param name="sender">Parameter is not used.</param>
        /// <param name="e">Parameter is not used.</param>        
        private void BasicDataGrid1_PreRender(object sender, EventArgs e)
        {
            // DataSource is only set by LoadAttributes in this request and is not kept across
            // postbacks, so an unloaded grid is not rebound empty.
            if (BasicDataGrid1.DataSource != null)
            {
                BasicDataGrid1.DataBind();
            }
        }

        #endregion


        #region "Helper methods"

        /// <summary>
        /// Executes an SQL query deleting the column from the table.
        /// </summary>
        /// <param name="columnName">Name of the column to be deleted.</param>
        /// <param name="tableName">Name of the table to be deleted.</param>
        private static void AlterTableDropColumn(string columnName, string tableName)
        {
            GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());

            // Escape the closing brackets in the identifiers
            string safeTableName = (tableName + "").Replace("]", "]]");
            string safeColumnName = (columnName + "").Replace("]", "]]");

            // Try to delete the constraint preceding the 'ALTER COLUMN'
            try
            {
                conn.DataConnection.ExecuteQuery("ALTER TABLE [" + safeTableName + "] DROP constraint [DEFAULT_" + safeTableName + "_" + safeColumnName + "] ", null, MetadataQueryTypeEnum.SQLQuery);
            }
            catch
            {
            }

            // Construct the alter query
            string sql = "ALTER TABLE [" + safeTableName + "] DROP COLUMN [" + safeColumnName + "]";

            // Delete the column
            conn.DataConnection.ExecuteQuery(sql, null, MetadataQueryTypeEnum.SQLQuery);
        }


        /// <summary>
        /// Constructs the data table of the BizFormDesigner grid.
        /// </summary>
        private static DataTable CreateDataTable()
        {
            DataTable dtbl = new DataTable();
            dtbl.Columns.Add("FieldColumn", typeof(string));
            dtbl.Columns.Add("FieldName", typeof(string));
            dtbl.Columns.Add("FieldRank", typeof(int));
            dtbl.Columns.Add("FieldType", typeof(string));
            dtbl.Columns.Add("AllowEmpty", typeof(bool));
            dtbl.Columns.Add("DefaultValue", typeof(string));

            return dtbl;
        }


        /// <summary>
        /// Creates an initial form file 'Forms/default.config' reflecting columns of the bizform's table.
        /// </summary>
        /// <param name="formName">Name of the bizform.</param>
        /// <param name="tableName">Table name of the bizform.</param>
        private static void CreateFormFiles(string formName, string tableName)
        {
            string schemaXmlPath = Functions.GetMetadataPath() + @"\BizForms\" + formName;
            string className = "BizForms." + formName;
            Functions.EnsureDiskPath(schemaXmlPath + @"\Forms\default.config", Functions.GetMetadataPath());

            // Genenerate the schema XML based on the data base
            SqlConnection connection = new SqlConnection(Functions.GetConnectionString());
            // The table name is concatenated without brackets; FillSchema reads only column
            // metadata.
            SqlDataAdapter adapter = new SqlDataAdapter("SELECT TOP 1 * FROM " + tableName, connection);
            DataSet dataSet = new DataSet();
            adapter.FillSchema(dataSet, SchemaType.Source, tableName);

            // Change the encoding setting in the XML
            string xml = dataSet.GetXmlSchema() + "";
            // GetXmlSchema declares utf-16, but Save writes UTF-8, so the declaration is changed
            // to match the file.
            xml = xml.Replace("utf-16", "utf-8");

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xml);
            xmlDoc.Save(schemaXmlPath + @"\schema.config");

            // Generate basic queries
            MetadataQuery query = null;

            // Get the SELECT query
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.SelectQuery);
            MetadataProvider.SetQuery(className + ".select", query);

            // Get the INSER query
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.InsertQuery);
            MetadataProvider.SetQuery(className + ".insert", query);

            // Get the UPDATE query
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.UpdateQuery);
            MetadataProvider.SetQuery(className + ".update", query);

            // Get the DELETE query
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.DeleteQuery);
            MetadataProvider.SetQuery(className + ".delete", query);

            // Reload the form to include new attributes
            XmlDocument xmlDocForm = MetadataProvider.GetFormXMLFromSchema(className);

            // Try to load back old configuration
            XmlDocument origDoc = new XmlDocument();
            try
            {
                origDoc = new XmlDocument();
                origDoc.XmlResolver = null;
                origDoc.Load(schemaXmlPath + @"\Forms\default.config");

                // Only columns present in both the regenerated form and the old file get their
                // defaultvalue and fieldcaption copied across.
                foreach (DataColumn column in dataSet.Tables[0].Columns)
                {
                    XmlNode origNode = origDoc.SelectSingleNode("/form/field[@column='" + column.ColumnName + "']");
                    XmlNode node = xmlDocForm.SelectSingleNode("/form/field[@column='" + column.ColumnName + "']");
                    if ((node != null) && (origNode != null))
                    {
                        if (origNode.Attributes["defaultvalue"] != null)
                        {
                            XmlAttribute attr = xmlDocForm.CreateAttribute("defaultvalue");
                            attr.Value = origNode.Attributes["defaultvalue"].Value;
                            node.Attributes.Append(attr);
                        }
                        if (origNode.Attributes["fieldcaption"] != null)
                        {
                            if (node.Attributes["fieldcaption"] == null)
                            {
                                XmlAttribute attr = xmlDocForm.CreateAttribute("fieldcaption");
                                attr.Value = origNode.Attributes["fieldcaption"].Value;
                                node.Attributes.Append(attr);
                            }
                            else
                            {
                                node.Attributes["fieldcaption"].Value = origNode.Attributes["fieldcaption"].Value;
                            }
                        }
                    }
                }
            }
            catch // if reconstruction is not possible, silently use autogenerated config
            {
            }

            // Do not include ID field
            XmlNode xnIDNode = xmlDocForm.SelectSingleNode("/form/field[@column='ItemID']");
            xnIDNode.Attributes["visible"].Value = "false";

            xmlDocForm.Save(schemaXmlPath + @"\Forms\default.config");
        }


        /// <summary>
        /// Deletes the column definition from the form schema.
        /// </summary>
        /// <param name="formName">Name of the bizform.</param>
        /// <param name="tableName">Table name of the bizform.</param>
        /// <param name="column">Column to be deleted.</param>
        private static void DeleteColumnFromFormFiles(string formName, string tableName, string column)
        {
            string schemaXmlPath = Functions.GetMetadataPath() + @"\BizForms\" + formName;
            string className = "BizForms." + formName;
            Functions.EnsureDiskPath(schemaXmlPath + @"\Forms\default.config", Functions.GetMetadataPath());

            // Genenerate the schema XML based on the data base
            SqlConnection connection = new SqlConnection(Functions.GetConnectionString());
            SqlDataAdapter adapter = new SqlDataAdapter("SELECT TOP 1 * FROM " + tableName, connection);
            DataSet dataSet = new DataSet();
            adapter.FillSchema(dataSet, SchemaType.Source, tableName);

            // Change the encoding setting in the XML
            string xml = dataSet.GetXmlSchema() + "";
            xml = xml.Replace("utf-16", "utf-8");

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xml);
            xmlDoc.Save(schemaXmlPath + @"\schema.config");

            // Generate basic queries
            MetadataQuery query = null;

            // Get the SELECT query
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.SelectQuery);
            MetadataProvider.SetQuery(className + ".select", query);

            // Get the INSER query
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.InsertQuery);
            MetadataProvider.SetQuery(className + ".insert", query);

            // Get the UPDATE query
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.UpdateQuery);
            MetadataProvider.SetQuery(className + ".update", query);

            // Get the DELETE query
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.DeleteQuery);
            MetadataProvider.SetQuery(className + ".delete", query);

            // Load the default schema
            XmlDocument defaultDoc = new XmlDocument();
            try
            {
                // Get the default schema and remove the unnecessary nodes
                defaultDoc = new XmlDocument();
                defaultDoc.XmlResolver = null;
                defaultDoc.Load(schemaXmlPath + @"\Forms\default.config");
                XmlNode node = defaultDoc.SelectSingleNode("/form/field[@column='" + column + "']");
                node.ParentNode.RemoveChild(node);
            }
            catch (Exception ex)
            {
                string result = ex.Message;
            }

            // Do not include ID field
            XmlNode xnIDNode = defaultDoc.SelectSingleNode("/form/field[@column='ItemID']");
            xnIDNode.Attributes["visible"].Value = "false";

            defaultDoc.Save(schemaXmlPath + @"\Forms\default.config");

        }

        /// <summary>
        /// Returns the value of the specified node attribute.
        /// </summary>
        /// <param name="node">Node containing the attribute.</param>
        /// <param name="attributeName">Name of the attribute to be returned.</param>
        private static string GetAttributeValue(XmlNode node, string attributeName)
        {
            if (node.Attributes[attributeName] == null)
            {
                return null;
            }
            return node.Attributes[attributeName].Value;
        }


        /// <summary>
        /// Returns the value of the specified boolean node attribute.
        /// </summary>
        /// <param name="node">Node containing the attribute.</param>
        /// <param name="attributeName">Name of the boolean attribute to be returned.</param>
        private static bool GetBooleanAttribute(XmlNode node, string attributeName)
        {
            if (node.Attributes[attributeName] == null)
            {
                return false;
            }
            // Any value other than "true" or "false" in either case makes bool.Parse throw.
            return bool.Parse(node.Attributes[attributeName].Value);
        }


        /// <summary>
        /// Returns the field name corresponding to the current field.
        /// </summary>
        /// <param name="node">Node of the currently selected field.</param>
        private static string GetFieldName(XmlNode node)
        {
            // Concat with "" lets a missing attribute reach ToLower as an empty string.
            String fieldType = String.Concat(GetAttributeValue(node, "fieldtype"), "");
            switch (fieldType.ToLower())
            {
                case "textarea":
                    return ResMan.GetString("EditBizFormField.FieldTypeTextArea");
                case "textbox":
                    // Textboxes are labelled by their column type, so integer and double columns
                    // show as number fields.
                    switch (String.Concat(GetAttributeValue(node, "columntype"), "").ToLower())
                    {
                        case "integer":
                            return ResMan.GetString("EditBizFormField.FieldTypeIntegerNumber");
                        case "double":
                            return ResMan.GetString("EditBizFormField.FieldTypeDecimalNumber");
                        default:
                            return ResMan.GetString("EditBizFormField.FieldTypeTextBox");
                    }
                case "htmlarea":
                    return ResMan.GetString("EditBizFormField.FieldTypeHtmlEditor");
                case "checkbox":
                    return ResMan.GetString("EditBizFormField.FieldTypeCheckBox");
                case "calendar":
                    return ResMan.GetString("EditBizFormField.FieldTypeCalendar");
                case "dropdownlist":
                    return ResMan.GetString("EditBizFormField.FieldTypeDropDownList");
            }

            // Unknown field types show an empty type name.
            return "";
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

            // A missing file or one with no fields is regenerated from the class schema and saved,
            // so every later read finds a populated file.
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
        /// Returns the node that follows provided parameter node.
        /// </summary>
        /// <param name="node">A node that succeeds the selected node.</param>
        private static XmlNode GetNextNode(XmlNode node)
        {
            XmlNode nextNode = node.NextSibling;
            // Hidden and primary-key fields are passed over, so a move always swaps places with a
            // field the grid shows. A missing visible attribute counts as hidden.
            if ((nextNode == null) || (!GetBooleanAttribute(nextNode, "isPK") && GetBooleanAttribute(nextNode, "visible")))
            {
                return nextNode;
            }
            return GetNextNode(nextNode);
        }


        /// <summary>
        /// Returns a node that preceds the provided node.
        /// </summary>
        /// <param name="node">Node to determine the preceding node for.</param>
        private static XmlNode GetPreviousNode(XmlNode node)
        {
            XmlNode previousNode = node.PreviousSibling;
            if ((previousNode == null) || (!GetBooleanAttribute(previousNode, "isPK") && GetBooleanAttribute(previousNode, "visible")))
            {

                return previousNode;
            }
            return GetPreviousNode(previousNode);
        }


        /// <summary>
        /// Loads data of the BasicDataGrid1 grid with column XmlNodeList attributes of the corresponding XmlDoc.
        /// </summary>
        private void LoadAttributes()
        {
            DataTable dataTable = CreateDataTable();
            XmlDocument xmlDoc = GetFormXML();
            XmlNodeList nodesList = xmlDoc.SelectNodes("/form/field");
            foreach (XmlNode node in nodesList)
            {
                bool isPK = GetBooleanAttribute(node, "isPK");
                bool isVisible = GetBooleanAttribute(node, "visible");
                if (!isPK)
                {
                    if (isVisible)
                    {
                        DataRow dr = dataTable.NewRow();
                        dr["FieldColumn"] = node.Attributes["column"].Value;
                        // Assumes every visible field has fieldcaption and allowempty attributes;
                        // without them this throws.
                        dr["FieldName"] = node.Attributes["fieldcaption"].Value;
                        // Every rank is 0, so sorting on FieldRank keeps the row order of the XML.
                        dr["FieldRank"] = 0;
                        dr["FieldType"] = GetFieldName(node);
                        dr["AllowEmpty"] = bool.Parse(node.Attributes["allowempty"].Value);

                        // Add a new row
                        dataTable.Rows.Add(dr);

                    }
                }
            }

            // Bind the grid
            BasicDataGrid1.DataSource = dataTable;
            BasicDataGrid1.SortField = "FieldRank";

        }


        /// <summary>
        /// Remove the deleted field from a bizform's report fields.
        /// </summary>
        /// <param name="fieldName">Name of the field to be deleted.</param>
        private void RemoveReportField(string fieldName)

        {
            GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());

            DataClass bizFormObject = new DataClass("CMS.BizForm", FormID, cn);
            if (!bizFormObject.IsEmpty())
            {
                string rpFields = Convert.ToString(bizFormObject.GetValue("FormReportFields"));
                if (rpFields + "" != "")
                {
                    string newRpFields = null;
                    foreach (string fld in rpFields.Split(';'))
                    {
                        if (String.Compare(fld, fieldName, true) != 0)
                        {
                            if (newRpFields + "" != "")
                            {
                                newRpFields += ";";
                            }
                            newRpFields += fld;
                        }
                    }
                    // The row is only updated when something was actually removed. If every field
                    // was removed, newRpFields is null.
                    if (String.Compare(rpFields, newRpFields, true) != 0)
                    {
                        bizFormObject.SetValue("FormReportFields", newRpFields);
                        bizFormObject.Update();
                    }
                }
            }
        }
        #endregion

        #endregion
    }

    #endregion
}
