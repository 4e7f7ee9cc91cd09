/*
 * Shows a grid of roles against permissions for the resource or class named by the id query value,
 * and toggles one permission when a request carries an action. Page_Load checks Read permission
 * and makes sure the session holds a token. Only when the request's token matches does it call
 * SetPermission, which checks Modify permission itself and logs the change. GetMatrix then renders
 * the table, so the shown state already includes that change. The page URL with id and token is
 * written into a hidden field. GetMatrix expects the query rows to be grouped by role, with every
 * role listing its permissions in the same order as the first role.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class PermissionMatrix : System.Web.UI.Page
	{
        protected Literal ltlMatrix;
        protected Literal ltlPageURL;

        #region "Private methods"

        /// <summary>
        /// OnInit event.
        /// </summary>
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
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

            // the matrix's own links carry this session's token, so a link from another site changes nothing
            if (Session["PermissionMatrixToken"] == null)
            {
                // The "N" format gives 32 hex digits without hyphens. The token is created once
                // per session and reused on later requests.
                Session["PermissionMatrixToken"] = Guid.NewGuid().ToString("N");
            }

            // prepare message if id not set
            if ("" + Request.QueryString["id"] + "" == "")
            {
                // Without an id, no query runs and only the prompt text is shown.
                ltlMatrix.Text = ResMan.GetString("PermissionMatrix.ChooseSome");
            }
            else
            {
                // set permission if action is set
                if ("" + Request.QueryString["action"] + "" != "" && Request.QueryString["token"] == (string)Session["PermissionMatrixToken"])
                {
                    // Concatenating with "" turns a missing value into "", and int.Parse("")
                    // throws a FormatException. A request with an action must therefore also carry
                    // a numeric RoleID and PermissionID.
                    SetPermission(int.Parse("" + Request.QueryString["action"] + ""), int.Parse("" + Request.QueryString["RoleID"] + ""), int.Parse("" + Request.QueryString["PermissionID"] + ""));
                }

                // get matrix
                ltlMatrix.Text = GetMatrix("" + Request.QueryString["id"]);
            }

            // setup page url
            ltlPageURL.Text = "<input type=\"hidden\" ID=\"pageURL\" value=\"" + HttpUtility.HtmlAttributeEncode(Page.Request.Path + "?id=" + Request.QueryString["id"] + "&token=" + Session["PermissionMatrixToken"]) + "\">";
        }


        /// <summary>
        /// Return permission matrix for resource or class.
        /// </summary>
        /// <param name="combinedID">ID of resource or class prefixed with 'r' or 'c'</param>
        private string GetMatrix(string combinedID)
        {
            GeneralConnection conn = new GeneralConnection();           // SQL handler
            DataRow row = null;                                         // SQL datarow
            // -1 serves as the "no role yet" marker in the data loop below.
            int roleId = -1;                                            // role ID
            // Each parameter takes one row of the array: its name in column 0 and its value in
            // column 1. Column 2 is left null.
            Object[,] pars = new Object[2, 3];                          // SQL parameters
            // The first character picks the source type and the rest is parsed as the ID. For
            // example, "r12" gives type "r" and ID 12, and "C7" gives type "c" and ID 7. A
            // non-numeric rest makes int.Parse throw.
            string sourceType = Strings.Left(combinedID, 1).ToLower();  // source type (class or resource)
            int sourceId = 0;                                           // source ID
            DataSet ds = null;                                          // source dataset
            string matrix = null;                                       // matrix rendering


            // prepare source ID and SQL procedure name
            sourceId = int.Parse(Strings.Right(combinedID, Strings.Len(combinedID) - 1));

            pars[0, 0] = "@ID";                 // add source id
            pars[0, 1] = sourceId;
            pars[1, 0] = "@Type";               // add source type
            pars[1, 1] = sourceType;

            // get data
            conn.ConnectionString = Functions.GetConnectionString();
            ds = conn.ExecuteQuery("CMS.Permission.GetPermissionMatrix", pars);

            // A source with no rows gets the localized empty message instead of a table.
            if (ds.Tables[0].Rows.Count == 0)
            {
                matrix = ResMan.GetString("PermissionMatrix.Empty");
            }
            else
            {
                // compose header
                matrix = "<table cellpadding=0 cellspacing=0 class=\"PermissionMatrixTable\">" +
                         "<tr><td class=\"PermissionMatrixEmptyCell\">&nbsp;</td>";
                // The header row lists the permission names of the first role only. The loop stops
                // at the first row with a different RoleID, so for roles A and B each with Read
                // and Modify, the headers are Read and Modify.
                roleId = Convert.ToInt32(ds.Tables[0].Rows[0]["RoleID"]);
                foreach (DataRow row1 in ds.Tables[0].Rows)
                {
                    row = row1;
                    if (roleId != Convert.ToInt32(row["RoleID"]))
                    {
                        matrix = matrix + "</tr>";
                        break;
                    }


                    matrix += "<td class=\"PermissionMatrixHeader\">" + Convert.ToString(row["PermissionDisplayName"]) +
                              "</td>";
                }


                // compose data
                roleId = -1;
                // roleId is reset so the first row always opens a new table row.
                foreach (DataRow row2 in ds.Tables[0].Rows)
                {
                    row = row2;
                    // A new table row starts each time RoleID changes. Rows of one role that are
                    // not contiguous would be split across several table rows.
                    if (roleId != Convert.ToInt32(row["RoleID"]))
                    {
                        matrix = matrix + "</tr>" + "<tr>" + "<td class=\"PermissionMatrixHeader\">" +
                                 Convert.ToString(row["RoleDisplayName"]) + "</td>";
                        roleId = Convert.ToInt32(row["RoleID"]);
                    }

                    matrix = matrix + "<td class=\"PermissionMatrixCell\">";
                    // Each cell's click offers the opposite of its state: an allowed cell passes
                    // '0' (deny) and a denied cell passes '1', which SetPermission treats as
                    // allow.
                    if (Convert.ToInt32(row["Allowed"]) == 1)
                    {
                        matrix = matrix + "<img src=\"../../design/buttons/allowed.gif\" style=\"cursor:hand\" " +
                                 "onclick=\"javascript:setPerm('" + Convert.ToInt32(row["RoleID"]) + "', '" +
                                 Convert.ToInt32(row["PermissionID"]) + "', '0')\">";
                    }
                    else
                    {
                        matrix = matrix + "<img src=\"../../design/buttons/denied.gif\" style=\"cursor:hand\" " +
                                 "onclick=\"javascript:setPerm('" + Convert.ToInt32(row["RoleID"]) + "', '" +
                                 Convert.ToInt32(row["PermissionID"]) + "', '1')\">";
                    }

                    matrix = matrix + "</td>";
                }


                // This closes the last role's row and the table.
                matrix = matrix + "</tr></table>";
            }
            return matrix;
        }


        /// <summary>
        /// Set given permissions according to action.
        /// </summary>
        /// <param name="action">1 - Add permission, otherwise remove permission</param>
        /// <param name="roleID">Role ID</param>
        /// <param name="permissionID">Permission ID</param>
        private void SetPermission(int action, int roleID, int permissionID)
        {
            // check UIProfile
            if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.Administration", "Modify");
                // If the redirect call returns, this return skips the change and the logging;
                // Page_Load still renders the matrix afterwards.
                return;
            }

            // sql handling
            GeneralConnection conn = new GeneralConnection();           // SQL handler
            Object[,] pars = new Object[2, 3];                          // SQL parameters

            conn.ConnectionString = Functions.GetConnectionString();


            pars[0, 0] = "@roleid";
            pars[0, 1] = roleID;
            pars[1, 0] = "@permissionid";
            pars[1, 1] = permissionID;

            // add permission, remove permission
            if (action == 1)
            {
                // Only action 1 grants. Every other value, including the 0 sent by allowed cells,
                // goes to the deny query.
                conn.ExecuteQuery("CMS.Permission.AllowPermission", pars);
            }
            else
            {
                conn.ExecuteQuery("CMS.Permission.DenyPermission", pars);
            }

            // do logging
            string strRole = "";            // role name
            string strPerm = "";            // permission name
            string resourceName = "";       // resource name

            // get role name
            DataClass role = new DataClass("cms.role", roleID, conn);

            // get permission name
            DataClass perm = new DataClass("cms.permission", permissionID, conn);

            // The non-short-circuit | evaluates both lookups. The log entry is written only when
            // both the role and the permission records were found; otherwise the change stays
            // unlogged.
            if (!(role.IsEmpty() | perm.IsEmpty()))
            {
                strRole = Convert.ToString(role.GetValue("RoleDisplayName"));
                strPerm = Convert.ToString(perm.GetValue("PermissionName"));

                // get resource name
                DataClass resource = null;
                // A permission with no ClassID is looked up as belonging to a resource, and
                // otherwise to a class. If that record is missing, resourceName stays "" and the
                // log text ends with a comma.
                if (perm.GetValue("ClassID") == null)
                {
                    resource = new DataClass("cms.resource", Convert.ToInt32(perm.GetValue("resourceid")), conn);
                    if (!resource.IsEmpty())
                    {
                        resourceName = Convert.ToString(resource.GetValue("ResourceName"));
                    }
                }
                else
                {
                    resource = new DataClass("cms.class", Convert.ToInt32(perm.GetValue("classid")), conn);
                    if (!resource.IsEmpty())
                    {
                        resourceName = Convert.ToString(resource.GetValue("ClassName"));
                    }
                }

                if (action == 1)
                {
                    // The description joins role, permission and resource with commas. For
                    // example, role "Editors", permission "Read" and resource "X" give
                    // "Editors,Read,X".
                    Functions.LogEvent("I", "CMS-Administration", "GRANTGLOBALPERMISSION", 0, "", strRole + "," + strPerm + "," + resourceName);
                }
                else
                {
                    Functions.LogEvent("I", "CMS-Administration", "REMOVEGLOBALPERMISSION", 0, "", strRole + "," + strPerm + "," + resourceName);
                }
            }
        }

        #endregion

        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            // The Load handler must be attached before base.OnInit so that Page_Load runs later in
            // the cycle.
            base.OnInit(e);
        }        
	}
}
