/*
 * Lets a user create or edit one application record, chosen by the "id" query string, behind
 * "CMS.MetaDesigner" permission checks. Page_Load runs on every request: it checks Read access,
 * sets ApplicationID, clears the message labels, localizes captions and, on a first visit for an
 * existing ID, fills the text boxes. btnOK_Click runs after Page_Load on postback and depends on
 * the ApplicationID it set. It validates the names, rejects duplicates, inserts or updates the
 * row, and on a rename moves the metadata folder and renames each class and its icons. Both
 * buttons reply by emitting a client script call.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.IO;

using Kentico.CMS.DataEngine;
using Kentico.CMS.WorkflowEngine;
using Kentico.CMS.MetadataEngine;
using Microsoft.VisualBasic;
using Kentico.DirectoryUtilities;

namespace Kentico.CMS.CMSDesk
{
    public class ApplicationEdit : System.Web.UI.Page
    {

        /// <summary>
        /// Zero means a new application is being created; any other value is the ID of the record
        /// being edited.
        /// </summary>
        protected int ApplicationID;
        protected Label lblHeader;
        protected Label lblError;
        protected Label lblInfo;
        protected System.Web.UI.WebControls.TextBox TextBox1;
        protected System.Web.UI.WebControls.TextBox TextBox2;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.TextBox txtApplicationDisplayName;
        protected System.Web.UI.WebControls.TextBox txtApplicationName;
        protected Literal ltlScript;
        protected Label lblApplicationID;
        protected Label lblApplicationIDValue;
        protected Label lblApplicationDisplayName;
        protected Label lblApplicationName;
        #region "Web Form Designer generated code"

        private object designerPlaceholderDeclaration;

        //'This call is required by the Web Form Designer.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
        }

        private void Page_Init(object sender, EventArgs e)
        {
            //'Required for Web Form Designer support
            InitializeComponent();
        }

        protected override void OnInit(EventArgs e)
        {
            // The event handlers are attached here, before Load fires, so Page_Load and the button
            // clicks are raised.
            InitializeComponent();
            base.OnInit(e);
        }

        #endregion

        private void Page_Load(System.Object sender, System.EventArgs e)
        {
            // Check permissions
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }


            GeneralConnection objQuery = null;
            DataClass objApplication = null;

            // Get the application ID
            if (Request.QueryString["id"] + "" != "")
            {
                // A value that is not an integer makes int.Parse throw.
                ApplicationID = int.Parse(Request.QueryString["id"]);
            }
            else
            {
                // A missing id gives null, and null + "" is "", so this branch also covers an
                // absent parameter.
                ApplicationID = 0;
            }

            // Both message labels are reset on every request, so earlier messages never carry over
            // to a later postback.
            lblError.Text = "";
            lblError.Visible = false;
            lblInfo.Text = "";
            lblInfo.Visible = false;

            lblHeader.Text = ResMan.GetString("ApplicationEdit.Header");
            lblApplicationID.Text = ResMan.GetString("ApplicationEdit.ApplicationID");
            lblApplicationName.Text = ResMan.GetString("ApplicationEdit.ApplicationName");
            lblApplicationDisplayName.Text = ResMan.GetString("ApplicationEdit.ApplicationDisplayName");
            btnOK.Text = ResMan.GetString("ApplicationEdit.OK");
            btnCancel.Text = ResMan.GetString("ApplicationEdit.Cancel");

            // The stored values are read only on the first visit; on postback the text boxes keep
            // what the user typed.
            if ((!this.Page.IsPostBack) & (ApplicationID != 0))
            {
                // Get the application properties
                objQuery = new GeneralConnection(Functions.GetConnectionString());
                objApplication = new DataClass("CMS.Application", ApplicationID, objQuery);
                txtApplicationName.Text = Convert.ToString(objApplication.GetValue("ApplicationName"));
                txtApplicationDisplayName.Text = Convert.ToString(objApplication.GetValue("ApplicationDisplayName"));
                this.lblApplicationIDValue.Text = Convert.ToString(objApplication.GetValue("ApplicationID"));
            }
            else
            {
                lblApplicationIDValue.Text = ResMan.GetString("EditApplication.NoApplicationIDValue");
            }
        }

        /// <summary>
        /// Creating (ID 0) needs Create permission and editing needs Modify. Each check is made
        /// again here because a click arrives as a separate postback.
        /// </summary>
        private void btnOK_Click(System.Object sender, System.EventArgs e)
        {
            // Suppress hackers
            if (ApplicationID == 0)
            {
                if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create"))
                {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
                    return;
                }
            }
            else
            {
                if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
                {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                    return;
                }
            }

            string strError = "";
            GeneralConnection objQuery = null;
            string[,] parameters = new string[1, 3];
            DataRow objRow = null;
            DataSet objSelect = null;
            string strInfo = null;
            DataClass objApplication = null;
            // Indicating whether to move folder in metadata
            bool IsNameModified = false;
            string previousName = null;

            // The trimmed name is written back into the box, so the checks, the stored value and
            // any folder or class rename all use it without outer spaces.
            txtApplicationName.Text = txtApplicationName.Text.Trim();

            // Check for existing or invalid application name
            if ((txtApplicationName.Text.Trim() + "") == "")
            {
                strError += ResMan.GetString("ApplicationEdit.ErrorEmptyApplicationName") + " ";
            }
            // Strings.InStr returns a 1-based position, or 0 when the text is absent, so > 0 means
            // the name contains a space. The dot check below works the same way.
            if ((Strings.InStr(txtApplicationName.Text, " ")) > 0)
            {
                strError += ResMan.GetString("ApplicationEdit.ErrorApplicationNameWithSpaces") + " ";
            }

            // Check for display name
            if ((txtApplicationDisplayName.Text.Trim() + "") == "")
            {
                strError += ResMan.GetString("ApplicationEdit.ErrorEmptyApplicationDisplayName") + " ";
            }

            // Check if special characters in application name are not used
            if ((Strings.InStr(txtApplicationName.Text, ".")) > 0)
            {
                // Messages are added together, so "my.app x" collects both the space error and the
                // dot error.
                strError += ResMan.GetString("ApplicationEdit.ErrorDot");
            }

            // Check for existing differnt application with the same name
            if ((strError + "") == "")
            {
                // Get the data of the selected application
                parameters[0, 0] = "@ApplicationName";
                parameters[0, 1] = txtApplicationName.Text.Trim();
                objQuery = new GeneralConnection(Functions.GetConnectionString());
                // The connection is opened explicitly here and kept open for the lookup, the save
                // and the class renames, then closed near the end of the method.
                objQuery.DataConnection.Open();
                objSelect = objQuery.ExecuteQuery("CMS.Application.SelectByApplicationName", parameters);

                if (ApplicationID == 0)
                {
                    // For a new record, any row with this name is a conflict.
                    if ((objSelect.Tables[0].Rows.Count) > 0)
                    {
                        strError += ResMan.GetString("ApplicationEdit.ErrorExistingApplicationName") + " ";
                    }
                }
                else
                {
                    foreach (DataRow objRow_loopVariable in objSelect.Tables[0].Rows)
                    {
                        objRow = objRow_loopVariable;
                        // While editing, a row with this name is a conflict only if it belongs to
                        // another application. The message is added once for each such row.
                        if (Convert.ToInt32(objRow["ApplicationID"]) != ApplicationID)
                        {
                            strError += ResMan.GetString("ApplicationEdit.ErrorExistingApplicationName") + " ";
                        }
                    }
                }

                // Update application
                if ((strError + "") == "")
                {
                    if (ApplicationID == 0)
                    {
                        // Insert new application object
                        objApplication = new DataClass("CMS.Application", objQuery);
                        objApplication.SetValue("ApplicationName", txtApplicationName.Text);
                        objApplication.SetValue("ApplicationDisplayName", txtApplicationDisplayName.Text);
                        objApplication.Insert();
                        // Clear entries
                        txtApplicationName.Text = "";
                        txtApplicationDisplayName.Text = "";

                        strInfo = ResMan.GetString("ApplicationEdit.ChangesInserted");
                    }
                    else
                    {
                        // Update the application object
                        objApplication = new DataClass("CMS.Application", ApplicationID, objQuery);

                        previousName = Convert.ToString((objApplication.GetValue("ApplicationName"))) + "";

                        // The comparison ignores case and outer spaces, so changing "Shop" to
                        // "shop" is not a rename, and no folder or class is touched.
                        if (previousName.Trim().ToLower() != txtApplicationName.Text.Trim().ToLower())
                        {
                            IsNameModified = true;
                        }

                        objApplication.SetValue("ApplicationName", txtApplicationName.Text);
                        objApplication.SetValue("ApplicationDisplayName", txtApplicationDisplayName.Text);
                        objApplication.Update();
                        // The metadata cache is cleared after the update so later reads see the
                        // new names.
                        MetadataProvider.ClearMetadata();

                        strInfo = ResMan.GetString("ApplicationEdit.ChangesSaved");

                        // Change class names of all classes belonging to modified application, if application name has been modified
                        if (IsNameModified)
                        {
                            // Try to rename application dir in metadata
                            if (Directory.Exists(Functions.GetMetadataPath() + "\\" + previousName))
                            {
                                // The metadata folder is moved only if it exists under the old
                                // name.
                                DirectoryHelper.MoveDirectory(Functions.GetMetadataPath() + "\\" + previousName, Functions.GetMetadataPath() + "\\" + txtApplicationName.Text.Trim());
                            }

                            DataSet objClasses = null;
                            DataRow objClass = null;
                            DataClass objDataClass = null;
                            string strClassName = null;
                            string strOldClassName = null;

                            // The query returns the classes whose applicationid matches, and each
                            // one is renamed in turn.
                            objClasses = objQuery.ExecuteQuery("cms.class.selectclassesofapplication", null, " applicationid = '" + ApplicationID.ToString() + "'");
                            foreach (DataRow objClass_loopVariable in objClasses.Tables[0].Rows)
                            {
                                objClass = objClass_loopVariable;
                                objDataClass = new DataClass("cms.class", objClass, objQuery);

                                // Rename class name
                                strOldClassName = Convert.ToString(objDataClass.GetValue("ClassName"));
                                // Only the part after the first dot is kept. "Shop.Product"
                                // becomes "Store.Product" when the new name is "Store", and
                                // "Shop.A.B" becomes "Store.A". An old class name without a dot
                                // leaves no element [1], and the indexing throws.
                                strClassName = txtApplicationName.Text.Trim() + "." + Strings.Split(strOldClassName, ".")[1];
                                objDataClass.SetValue("ClassName", strClassName);
                                objDataClass.Update();

                                // Rename icon
                                if (File.Exists(Server.MapPath("../design/icons/") + strOldClassName + ".gif"))
                                {
                                    // Each class icon lives in ../design/icons/ and is named after
                                    // its class, so the normal icon and the "_open" icon are moved
                                    // to the new class name. Missing icons are skipped.
                                    File.Move(Server.MapPath("../design/icons/") + strOldClassName + ".gif", Server.MapPath("../design/icons/") + strClassName + ".gif");
                                }
                                if (File.Exists(Server.MapPath("../design/icons/") + strOldClassName + "_open.gif"))
                                {
                                    File.Move(Server.MapPath("../design/icons/") + strOldClassName + "_open.gif", Server.MapPath("../design/icons/") + strClassName + "_open.gif");
                                }
                            }
                        }
                    }
                    // Refresh tree
                    ltlScript.Text = "<script language=\"javascript\">";
                    // RefreshTree() is emitted only after a successful insert or update, never
                    // when validation fails.
                    ltlScript.Text += " RefreshTree(); ";
                    ltlScript.Text += "</script>";
                }
                objQuery.DataConnection.Close();
            }
            if ((strError + "") != "")
            {
                lblError.Text = strError;
                lblError.Visible = true;
            }
            if ((strInfo + "") != "")
            {
                // strInfo stays null unless a save succeeded, and null + "" is "", so the info
                // label is shown only after a save.
                lblInfo.Text = strInfo;
                lblInfo.Visible = true;
            }
        }

        private void btnCancel_Click(System.Object sender, System.EventArgs e)
        {
            // Nothing is saved on Cancel. The page only emits a call to the client-side Cancel()
            // function.
            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text += " Cancel(); ";
            ltlScript.Text += "</script>";
        }
    }
}
