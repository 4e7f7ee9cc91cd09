/*
 * Dialog page that adds document classes to the allowed-child list of the class given by the
 * "ClassID" query value. Search passes the typed text to the named query CMS.Class.SelectLike and
 * binds the matching classes, showing display names with ClassID as each item's value. OK checks
 * modify permission and inserts one parent/child pair for each selected class over a single open
 * connection. Both OK and Cancel send the browser to AllowedList.aspx for the same class.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class AllowedAdd : System.Web.UI.Page
    {
        protected Label lblHeader;
        protected TextBox txtSearch;
        protected ListBox lstClasses;
        protected Button btnSearch;
        protected Button btnOK;
        protected Button btnCancel;
        protected Literal ltlScript;
        
        private void Page_Load(object sender, System.EventArgs e)
        {
            #region "Security checks"

            // Check view permission
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            #endregion

            // Localization support
	        lblHeader.Text = ResMan.GetString("AllowedAdd.Header");
     	    btnCancel.Text = ResMan.GetString("AllowedAdd.Cancel");
	        btnOK.Text = ResMan.GetString("AllowedAdd.OK");
	        btnSearch.Text = ResMan.GetString("AllowedAdd.Search");
        }

        private void btnSearch_Click(object sender, System.EventArgs e)
        {
            GeneralConnection GC = new GeneralConnection();
            DataSet DS = null;
           
            // There is one parameter row: the name goes in column 0 and the value in column 1.
            object[,] param = new object[1, 3];
           
            GC.ConnectionString = Functions.GetConnectionString();       
            
            param[0, 0] = "@ClassDisplayName";
            // The text is passed as a parameter value unchanged; how it is matched is decided by
            // the named query.
            param[0, 1] = txtSearch.Text;
            DS = GC.ExecuteQuery("CMS.Class.SelectLike", param );

            lstClasses.DataSource = DS.Tables[0];
            lstClasses.DataTextField = "ClassDisplayName";
            lstClasses.DataValueField = "ClassID";
            lstClasses.DataBind();
        }

        private void btnOK_Click(object sender, System.EventArgs e)
        {
            #region "Security checks"

            // Check item modify permission
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            #endregion

            GeneralConnection GC = new GeneralConnection();
            ListItem li;
            object[,] param = new object[2, 3];

            param[0, 0] = "@ParentClassID";
            // The parent ID is parsed only when OK is pressed, so a missing or non-numeric ClassID
            // throws before any insert runs. Query string keys are case-insensitive, so this reads
            // the same value as "classid" in CloseWindow.
            param[0, 1] = int.Parse("" + Request.QueryString["ClassID"]);
            param[1, 0] = "@ChildClassID";

            GC.ConnectionString = Functions.GetConnectionString();
            GC.DataConnection.Open();
            foreach (ListItem tempLoopVar_li in lstClasses.Items)
            {
                li = tempLoopVar_li;
                if (li.Selected)
                {
                    // li.Value is the ClassID bound as DataValueField. It is passed as a string
                    // while the parent ID is an int.
                    param[1, 1] = li.Value;
                    GC.ExecuteQuery("CMS.AllowedChildClasses.Insert", param);
                }
            }
            GC.DataConnection.Close();
            CloseWindow();
        }

        private void CloseWindow()
        {
            ltlScript.Text = "<script language=\"javascript\">";
            // The class ID is URL-encoded, and any apostrophe is then replaced with %27, because
            // the value sits inside a single-quoted JavaScript string.
            ltlScript.Text += "  document.location.href = 'AllowedList.aspx?classid=" + HttpUtility.UrlEncode("" + Request.QueryString["classid"]).Replace("'", "%27") + "';";
            ltlScript.Text += "</script>";
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            CloseWindow();
        }

        #region "Web Form Designer generated code"

        private System.Object designerPlaceholderDeclaration;

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(Page_Load);
            this.btnSearch.Click += new System.EventHandler(btnSearch_Click);
            this.btnOK.Click += new System.EventHandler(btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(btnCancel_Click);
        }

        #endregion
    }
}
