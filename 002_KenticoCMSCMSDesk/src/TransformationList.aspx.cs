/*
 * Lists the transformations of one class by scanning that class's Transformations folder under the
 * metadata path, and lets the user delete them. On the first request, DisplayTransformations
 * builds a one-table DataSet from the file names, tagging .config files as XSLT and .ascx files as
 * ASCX, and hands it to Grid1. Grid1_ItemDataBound adds a confirmation prompt and a tooltip to
 * each row's delete button. DeleteItem removes the files and asks the browser to reload the list.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Data;
    using System.IO;
    using System.Web;
    using System.Web.UI.WebControls;
    using System.Web.UI.HtmlControls;
    using Kentico.CMS.MetadataEngine;
    using Kentico.CMS.TreeEngine;
    using Kentico.CMS.CMSControls;

    public class TransformationList : System.Web.UI.Page {
        /// <summary>
        /// Filled in Page_Load on each request, before any grid binding in that request reads
        /// deleteHint.
        /// </summary>
        protected string editHint;
        protected string deleteHint;

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;
        protected System.Web.UI.WebControls.Literal ltlScript;
        protected Kentico.CMS.CMSControls.BasicDataGrid Grid1;
        private object designerPlaceholderDeclaration;

        #region "Page events"

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent() {
            this.Load += new System.EventHandler(Page_Load);
            this.Grid1.ItemDataBound += new DataGridItemEventHandler(Grid1_ItemDataBound);
        }
        protected override void OnInit(System.EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }
        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }
        private void Page_Load(object sender, System.EventArgs e) {
            
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read")) {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }
            
            // Resource strings
            editHint = ResMan.GetString("TransformationList.EditHint");
            deleteHint = ResMan.GetString("TransformationList.DeleteHint");
            Grid1.Columns[0].HeaderText = ResMan.GetString("TransformationList.Action");
            Grid1.Columns[1].HeaderText = ResMan.GetString("TransformationList.TransformationName");
            Grid1.Columns[2].HeaderText = ResMan.GetString("TransformationList.TransformationType");
            // A hidden field with id confirmationText carries the localized confirmation text into
            // the page for client script.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("TransformationList.ConfirmDelete") + "\">";
            lblHeader.Text = ResMan.GetString("TransformationList.Header");
            // The grid source is built only on the first request; after a delete, the emitted
            // client reload refreshes the list.
            if (!Page.IsPostBack) {
                DisplayTransformations();
            }
        }
        /// <summary>
        /// Expects a three-part dotted name of the same form as the TransformationFullName column.
        /// Example: cms.news.default deletes default.config and default.ascx under
        /// metadata\cms\news\Transformations, skipping whichever does not exist.
        /// </summary>
        public void DeleteItem(System.Object sender, DataGridCommandEventArgs e) {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete")) {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
                return;
            }

            string className = null;

            className = System.Convert.ToString(e.CommandArgument);
            string path = Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\Transformations\\" + className.Split('.')[2];

            if (File.Exists(path + ".config")) {
                File.Delete(path + ".config");
            }
            if (File.Exists(path + ".ascx")) {
                File.Delete(path + ".ascx");
            }
            // After deletion, cached metadata is cleared and a Reload() call is emitted so the
            // list is rebuilt in the browser.
            Kentico.CMS.MetadataEngine.MetadataProvider.ClearMetadata();
            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text = ltlScript.Text + " Reload(); ";
            ltlScript.Text = ltlScript.Text + "</script>";
        }
        #endregion
        #region "Methods"

        private void DisplayTransformations() {
            // Get the transformations

            int classID = 0;
            string className = null;
            string path = null;
            DirectoryInfo pDirInfo = null;
            FileInfo[] pFilInfo = null;
            string transformationName = null;
            int i = 0;
            DataSet ds = new DataSet();
            DataRow row = null;
    
            // classid must be an integer; a missing or non-numeric value makes int.Parse throw.
            classID = int.Parse("" + Request.QueryString["classid"]);
    
            className = System.Convert.ToString(Kentico.CMS.TreeEngine.ClassInformationProvider.GetClassRow(classID, Functions.GetTreeProvider())["ClassName"]);
            path = Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\Transformations";
            // The folder is created when missing, so a class without transformations shows an
            // empty grid instead of failing.
            if (!Directory.Exists(path)) {
                Kentico.DirectoryUtilities.DirectoryHelper.CreateDirectory(path);
            }
            pDirInfo = new DirectoryInfo(path);
            pFilInfo = pDirInfo.GetFiles();
            ds.Tables.Add(new DataTable());
            ds.Tables[0].Columns.Add(new DataColumn("TransformationFullName"));
            ds.Tables[0].Columns.Add(new DataColumn("TransformationName"));
            ds.Tables[0].Columns.Add(new DataColumn("TransformationType"));
            // Files with other extensions are skipped, and Replace removes every occurrence of the
            // extension, not only the trailing one. Example: for class cms.news, default.ascx
            // yields TransformationFullName cms.news.default, the name default and the ASCX label.
            for (i = pFilInfo.GetLowerBound(0); i <= pFilInfo.GetUpperBound(0); i++) {
                if (pFilInfo[i].Name.EndsWith(".config")) {
                    transformationName = Microsoft.VisualBasic.Strings.Replace("" + pFilInfo[i].Name, ".config", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
                    row = ds.Tables[0].NewRow();
                    row["TransformationFullName"] = className + "." + transformationName;
                    row["TransformationName"] = transformationName;
                    row["TransformationType"] = ResMan.GetString("TransformationList.XSLTTransformation");
                    ds.Tables[0].Rows.Add(row);
                } else if (pFilInfo[i].Name.EndsWith(".ascx")) {
                    transformationName = Microsoft.VisualBasic.Strings.Replace("" + pFilInfo[i].Name, ".ascx", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
                    row = ds.Tables[0].NewRow();
                    row["TransformationFullName"] = className + "." + transformationName;
                    row["TransformationName"] = transformationName;
                    row["TransformationType"] = ResMan.GetString("TransformationList.ASCXTransformation");
                    ds.Tables[0].Rows.Add(row);
                }
            }
            Grid1.DataSource = ds;
        }
        private void Grid1_ItemDataBound(System.Object sender, DataGridItemEventArgs e) {
    
            ImageButton btnDelete = null;
    
            // Only data rows carry a delete button; header, footer and other item types are left
            // alone. Returning ConfirmDelete's result from onclick lets a false answer cancel the
            // postback.
            if (e.Item.ItemType == ListItemType.AlternatingItem | e.Item.ItemType == ListItemType.Item) {
                btnDelete = (ImageButton)(e.Item.Cells[0].FindControl("btnDelete"));
                btnDelete.Attributes.Add("OnClick", "return ConfirmDelete();");
                btnDelete.Attributes.Add("title", deleteHint);
            }
        }
        #endregion    
    }
}
