using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class PermissionsMenu : System.Web.UI.Page
	{
        protected Label lblChooseResource;
        protected DropDownList drpResource;
        protected Button btnShow;
        protected Literal ltlScript;

        #region "Private methods"

        /// <summary>
        /// OnInit event.
        /// </summary>
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnShow.Click += new EventHandler(this.btnShow_Click);
        }


        /// <summary>
        /// Page init event handler.
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }


        /// <summary>
        /// Pages loaded event handler.
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void Page_Load(object sender, System.EventArgs e)
        {
            // check UIProfile
            if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.Administration", "Read");
                return;
            }

            // sql handling
            GeneralConnection conn = new GeneralConnection();       // SQL handler
            DataSet ds = null;                                      // SQL reusult sets
            
            // init control
            lblChooseResource.Text = ResMan.GetString("PermissionsMenu.ChooseResource");
            btnShow.Text = ResMan.GetString("PermissionsMenu.Show");

            if (this.Page.IsPostBack == false)
            {
                // fill resource and class names
                conn.ConnectionString = Functions.GetConnectionString();
                ds = conn.ExecuteQuery("CMS.Resource.SelectListOfBoth", null);

                drpResource.DataSource = ds.Tables[0];
                drpResource.DataTextField = "ResourceDisplayName";
                drpResource.DataValueField = "ResourceCombinedID";
                drpResource.DataBind();


            }
        }


        /// <summary>
        /// Button 'Show' clicked event handler.
        /// </summary>
        /// <param name="sender">Sender object</param>
        /// <param name="e">Event arguments</param>
        private void btnShow_Click(object sender, EventArgs e)
        {
            ltlScript.Text = "<script language=\"javascript\">  parent.frames['details'].location.href='permissionmatrix.aspx?id=" + drpResource.SelectedItem.Value + "'</script>";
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
	}
}
