/*
 * Lists the classes of one application in a query-bound grid and deletes a class together with
 * what belongs to it. Page_Load checks read permission and sets the localized grid headers and a
 * hidden confirmation text. On the first request it points the grid at its query through
 * DisplayClasses. dtg_ItemDataBound adds a client confirmation to each row's delete button.
 * DeleteItem removes the class row, its data table, its definition folder and icons, then clears
 * cached metadata and reloads the page.
 */
using System;
using System.IO;
using System.Web.UI.WebControls;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
    public partial class ClassList : System.Web.UI.Page
    {
        protected string editHint = null;
        protected System.Web.UI.WebControls.Label lblError;
        protected string deleteHint = null;
        protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;
        protected System.Web.UI.WebControls.Label lblHeader;

        protected System.Web.UI.WebControls.Literal ltlScript;

        #region "Page events"

        /// <summary>
        /// InitializeComponent
        /// </summary>
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dtg_ItemDataBound);
        }


        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Page_Load
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            editHint = ResMan.GetString("ClassList.EditHint");
            deleteHint = ResMan.GetString("ClassList.DeleteHint");

            lblError.Text = "";

            ((DataGrid) QueryDataGrid1).Columns[0].HeaderText = ResMan.GetString("ClassList.Action");
            ((DataGrid)QueryDataGrid1).Columns[1].HeaderText = ResMan.GetString("ClassList.ClassDisplayName");
            ((DataGrid)QueryDataGrid1).Columns[2].HeaderText = ResMan.GetString("ClassList.ClassName");

            // A hidden input with id confirmationText carries the localized delete prompt into the
            // page.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("ClassList.ConfirmDelete") + "\">";


            lblHeader.Text = ResMan.GetString("ClassList.Header");

            if (!this.Page.IsPostBack)
            {
                DisplayClasses();
            }
        }


        /// <summary>
        /// The command argument is the class ID; a non-numeric value makes Int32.Parse throw. The
        /// root class is refused before anything is deleted.
        /// </summary>
        public void DeleteItem(object sender, DataGridCommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
                return;
            }

            int Index = Int32.Parse(Convert.ToString(e.CommandArgument));
            Kentico.CMS.DataEngine.GeneralConnection GC = Functions.GetTreeProvider().Connection;
            string[,] Param = new String[1, 3];
            string className = Convert.ToString(Kentico.CMS.TreeEngine.ClassInformationProvider.GetClassRow(Index, Functions.GetTreeProvider())["ClassName"]);

            if (className.ToLower().Trim() == "cms.root")
            {
                lblError.Text = ResMan.GetString("ClassList.ErrorCannotDeleteRootClass");
                return;
            }

            // The table name is read from metadata before the class row is deleted and the caches
            // are cleared, so the lookup still finds the class.
            string tableName = Kentico.CMS.MetadataEngine.MetadataProvider.GetSettingsValue(className, "tablename");
            

            Param[0, 0] = "@ID";
            Param[0, 1] = Index.ToString();

            GC.ConnectionString = Functions.GetConnectionString();
            GC.ExecuteQuery("CMS.Class.Delete", Param);

            // A table is dropped only when the class has a table name. Closing brackets are
            // doubled so a name containing ] stays one bracketed identifier, e.g. a]b becomes
            // [a]]b].
            if (("" + tableName + "") != "")
            {
                GC.DataConnection.ExecuteQuery("DROP TABLE [" + tableName.Replace("]", "]]") + "]", null, Kentico.CMS.MetadataEngine.MetadataQueryTypeEnum.SQLQuery);
            }

            // Folder deletion failures are ignored so the cleanup continues; the path uses only
            // the first two dot parts of the name.
            try
            {
                //Delete class definition directory
                Directory.Delete(Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1], true);
            }
            catch (Exception)
            { }

            // Both icons share one try, so if the first delete throws, the second is skipped.
            try
            {
                File.Delete(Server.MapPath("..\\design\\icons\\" + className + ".gif"));
                File.Delete(Server.MapPath("..\\design\\icons\\" + className + "_open.gif"));
            }
            catch (Exception)
            { }

            // The caches are cleared last so they are rebuilt without the deleted class; the
            // script then reloads the page.
            Kentico.CMS.MetadataEngine.MetadataProvider.ClearMetadata(); ;
            Kentico.CMS.TreeEngine.ClassInformationProvider.ClearMetadata(); ;

            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text = ltlScript.Text + " Reload(); ";
            ltlScript.Text = ltlScript.Text + "</script>";
        }


        /// <summary>
        /// DisplayClasses
        /// </summary>
        private void DisplayClasses()
        {
            // Only sets the grid's connection, query name and filter; the grid runs the query
            // itself. Single quotes in applicationid are doubled inside the quoted literal, and a
            // missing value gives applicationid = ''.
            Kentico.CMS.DataEngine.GeneralConnection GC = new Kentico.CMS.DataEngine.GeneralConnection();
            GC.ConnectionString = Functions.GetConnectionString();
            QueryDataGrid1.GeneralConnection = GC;
            QueryDataGrid1.QueryName = "CMS.Class.SelectClassesOfApplication";
            QueryDataGrid1.WhereCondition = " applicationid = '" + ("" + Request.QueryString["applicationid"]).Replace("'", "''") + "'";
        }


        private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            ImageButton btn = null;
            // Header and footer rows have no delete button, so only item and alternating rows are
            // touched. OnClick returns ConfirmDelete's result, so a false answer stops the
            // button's postback.
            if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
            {
                btn = (ImageButton)((TableCell)((TableRow)e.Item).Cells[0]).FindControl("btnDelete");
                btn.Attributes.Add("OnClick", "return ConfirmDelete();");
                btn.Attributes.Add("title", deleteHint);
            }
        }

        #endregion

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
