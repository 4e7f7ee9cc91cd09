/*
 * Tests BasicForm in process, without a web server. A form is built from a one-row DataRow and an
 * XML field definition and loaded. Each field then gets a posted value through
 * IPostBackDataHandler, and the form is saved back into the same row, so the order is always
 * LoadForm, Post, then SaveData. ListConnection answers the SQL query of a drop-down field with
 * prepared rows and records which query type was used. Process-wide state (the app setting,
 * HttpContext.Current and a static licence flag) is set by the tests themselves.
 */
using System;
using System.Collections.Specialized;
using System.Configuration;
using System.Data;
using System.IO;
using System.Reflection;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.Form;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.CMS.MetadataEngine;
using Kentico.LicenseProvider;
using Xunit;

namespace Kentico.Controls.Tests
{
    public class BasicFormTests
    {
        /// <summary>Answers every query with the rows it is given and records the query type.</summary>
        class ListConnection : IDataConnection
        {
            /// <summary>
            /// Copied into each result, so every query returns a fresh table and callers cannot
            /// change these rows.
            /// </summary>
            public DataTable Rows = new DataTable();
            /// <summary>
            /// Type of the last query executed; it keeps its default value until ExecuteQuery runs.
            /// </summary>
            public MetadataQueryTypeEnum QueryType;
            public IDbConnection NativeConnection { get; set; }
            public string ConnectionString { get; set; }
            public DataSet ExecuteQuery(string queryText, object[,] queryParams, MetadataQueryTypeEnum queryType)
            {
                QueryType = queryType;
                DataSet ds = new DataSet();
                ds.Tables.Add(Rows.Copy());
                return ds;
            }
            public bool IsOpen() { return true; }
            public void Open() { }
            public void Close() { }
            public void BeginTransaction() { }
            public void CommitTransaction() { }
            public void RollbackTransaction() { }
            public bool IsTransaction() { return false; }
            public object GetBlobType() { return SqlDbType.Image; }
        }

        /// <summary>
        /// Builds a one-row table whose column type is taken from the value; for example, the
        /// string "2" makes a string column, which is why the drop-down test expects the string "1"
        /// back.
        /// </summary>
        static DataRow NewRow(string column, object value)
        {
            DataSet ds = new DataSet();
            ds.Tables.Add().Columns.Add(column, value.GetType());
            return ds.Tables[0].Rows.Add(value);
        }

        /// <summary>
        /// Sets up a form the way a page would (root-relative paths, an optional connection, the
        /// field definitions wrapped in a form element) and then calls LoadData, so that the
        /// controls exist and hold the row's values before a test renders or posts.
        /// </summary>
        static BasicForm LoadForm(DataRow row, string fieldXml, IDataConnection connection = null)
        {
            // The form resolves its URLs against the application root, as inside a web application.
            AppDomain.CurrentDomain.SetData(".appVPath", "/");
            BasicForm form = new BasicForm(row);
            form.ID = "form";
            form.AppRelativeTemplateSourceDirectory = "~/";
            // Set only when given; the HTML field test passes none because its field runs no
            // query.
            if (connection != null)
            {
                form.GeneralConnection = new GeneralConnection();
                form.GeneralConnection.DataConnection = connection;
            }
            form.FormXML = "<form>" + fieldXml + "</form>";
            form.FreeTextBoxSupportFolder = "../aspnet_client/";
            form.LoadData(row);
            return form;
        }

        /// <summary>
        /// Hands a posted value to a field control under its UniqueID, as ASP.NET does on postback;
        /// the cast throws if the control does not handle post data.
        /// </summary>
        static void Post(BasicForm form, string column, string value)
        {
            Control field = form.FindControl(column);
            ((IPostBackDataHandler)field).LoadPostData(field.UniqueID, new NameValueCollection { { field.UniqueID, value } });
        }

        /// <summary>
        /// An HTML field of a document form with either editor of the CMSWysiwygEditor setting:
        /// the form shows the stored text in the editor, and the posted text is saved into the row.
        /// </summary>
        [Theory]
        [InlineData("", "FreeTextBox")]
        [InlineData("fckeditor", "FCKeditor")]
        public void HtmlAreaShowsTheStoredTextAndSavesThePostedOne(string wysiwygEditor, string editorType)
        {
            // AppSettings is process-wide. Per the InlineData pairs, an empty value must yield a
            // FreeTextBox control and "fckeditor" an FCKeditor.
            ConfigurationManager.AppSettings.Set("CMSWysiwygEditor", wysiwygEditor);
            DataRow row = NewRow("ArticleText", "<p>Old</p>");
            BasicForm form = LoadForm(row, "<field column=\"ArticleText\" fieldcaption=\"Text\" fieldtype=\"htmlarea\" visible=\"true\" allowempty=\"false\" />");

            StringWriter html = new StringWriter();
            // Rendering needs an HttpContext; it is set only around RenderControl and cleared in
            // finally, so no context is left for other tests.
            HttpContext.Current = new HttpContext(new HttpRequest("", "http://localhost/", ""), new HttpResponse(TextWriter.Null));
            try
            {
                form.RenderControl(new HtmlTextWriter(html));
            }
            finally
            {
                HttpContext.Current = null;
            }
            Post(form, "ArticleText", "<p>New</p>");
            form.SaveData("");

            Assert.Equal(editorType, form.FindControl("ArticleText").GetType().Name);
            Assert.Contains("name=\"form$ArticleText\"", html.ToString());
            // The stored HTML appears encoded inside the textarea, while the posted value is saved
            // unencoded.
            Assert.Contains("&lt;p&gt;Old&lt;/p&gt;</textarea>", html.ToString());
            Assert.Equal("<p>New</p>", row["ArticleText"]);
        }

        /// <summary>
        /// A drop-down field filled by the SQL query of its definition: the query runs as plain
        /// SQL, its rows become the items, the stored value is selected and a posted one saved.
        /// </summary>
        [Fact]
        public void DropDownListTakesItsItemsFromTheFieldQuery()
        {
            // Sets the licence manager's private static flag through reflection, so the licence
            // counts as already checked.
            typeof(LicenseManager).GetField("mLicenseWasCheckedOK", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, true);
            ListConnection connection = new ListConnection();
            connection.Rows.Columns.Add("Value", typeof(int));
            connection.Rows.Columns.Add("Text");
            connection.Rows.Rows.Add(1, "New");
            connection.Rows.Rows.Add(2, "Done");
            // The stored value "2" should select the item "Done" from the second prepared row.
            DataRow row = NewRow("OrderStatusID", "2");
            BasicForm form = LoadForm(row, "<field column=\"OrderStatusID\" fieldcaption=\"Status\" fieldtype=\"dropdownlist\" visible=\"true\" allowempty=\"false\"><settings><query>SELECT StatusID, StatusName FROM Status</query></settings></field>", connection);

            DropDownList list = (DropDownList)form.FindControl("OrderStatusID");
            Assert.Equal(MetadataQueryTypeEnum.SQLQuery, connection.QueryType);
            Assert.Equal("Done", list.SelectedItem.Text);
            Post(form, "OrderStatusID", "1");
            form.SaveData("");
            Assert.Equal("1", row["OrderStatusID"]);
        }
    }
}
