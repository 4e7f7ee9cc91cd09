using System;
using System.Web;
using System.IO;
using System.Data;
using System.Web.SessionState;
using System.Web.Mail;
using System.Web.Caching;
using System.Web.Security;
using System.Web.UI;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.Forums;


namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Class for Forum web part functions.
	/// </summary>
	public sealed class ForumWebFunctions
	{
        #region "Constants"

        /// <summary>
		/// Main namespace for a document.
		/// </summary>
		public const string MAIN_NAMESPACE = "CMS.Forums";


		/// <summary>
		/// Main class prefix for a document class.
		/// </summary>
		public const string MAIN_CLASS_PREFIX = "CMSForums.";

        #endregion

        #region "Permissions methods"

        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <returns>Whether user CAN.</returns>
        public static bool CanCreate()
        {
            bool canCreate = false;

            canCreate = Functions.IsAuthorizedPerResource(MAIN_NAMESPACE, "Create");

            return canCreate;

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanCreate(string className)
        {
            return HasMainPermissions(className, "Create");

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <param name="aliasPath">Forum node alias path.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanCreate(string className, string aliasPath)
        {
            return HasFullPermissions(aliasPath, NodePermissionsEnum.Insert);

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <returns>Whether user CAN.</returns>
        public static bool CanRead()
        {
            return Functions.IsAuthorizedPerResource(MAIN_NAMESPACE, "Read");

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanRead(string className)
        {
            return HasMainPermissions(className, "Read");

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <param name="aliasPath">Forum node alias path.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanRead(string className, string aliasPath)
        {
            return HasFullPermissions(aliasPath, NodePermissionsEnum.Read);

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <returns>Whether user CAN.</returns>
        public static bool CanModify()
        {
            return Functions.IsAuthorizedPerResource(MAIN_NAMESPACE, "Modify");

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanModify(string className)
        {
            return HasMainPermissions(className, "Modify");

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <param name="aliasPath">Forum node alias path.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanModify(string className, string aliasPath)
        {
            return HasFullPermissions(aliasPath, NodePermissionsEnum.Modify);

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <returns>Whether user CAN.</returns>
        public static bool CanDelete()
        {
            return Functions.IsAuthorizedPerResource(MAIN_NAMESPACE, "Delete");

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanDelete(string className)
        {
            return HasMainPermissions(className, "Delete");

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <param name="aliasPath">Forum node alias path.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanDelete(string className, string aliasPath)
        {
            return HasFullPermissions(aliasPath, NodePermissionsEnum.Delete);

        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <returns>Whether user CAN.</returns>
        public static bool CanCreateRedirect()
        {
            if (!Functions.IsAuthorizedPerResource(MAIN_NAMESPACE, "Create"))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Create");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanCreateRedirect(string className)
        {
            if (!HasMainPermissions(className, "Create"))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Create");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <param name="aliasPath">Forum node alias path.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanCreateRedirect(string className, string aliasPath)
        {
            if (!HasFullPermissions(aliasPath, NodePermissionsEnum.Insert))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Create");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <returns>Whether user CAN.</returns>
        public static bool CanReadRedirect()
        {
            if (!Functions.IsAuthorizedPerResource(MAIN_NAMESPACE, "Read"))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Read");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanReadRedirect(string className)
        {
            if (!HasMainPermissions(className, "Read"))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Read");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <param name="aliasPath">Forum node alias path.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanReadRedirect(string className, string aliasPath)
        {
            if (!HasFullPermissions(aliasPath, NodePermissionsEnum.Read))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Read");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <returns>Whether user CAN.</returns>
        public static bool CanModifyRedirect()
        {
            if (!Functions.IsAuthorizedPerResource(MAIN_NAMESPACE, "Modify"))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Modify");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanModifyRedirect(string className)
        {
            if (!HasMainPermissions(className, "Modify"))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Modify");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <param name="aliasPath">Forum node alias path.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanMoCanModifyRedirectdify(string className, string aliasPath)
        {
            if (!HasFullPermissions(aliasPath, NodePermissionsEnum.Modify))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Modify");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <returns>Whether user CAN.</returns>
        public static bool CanDeleteRedirect()
        {
            if (!Functions.IsAuthorizedPerResource(MAIN_NAMESPACE, "Delete"))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Delete");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanDeleteRedirect(string className)
        {
            if (!HasMainPermissions(className, "Delete"))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Delete");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized.
        /// </summary>
        /// <param name="className">Forum class name.</param>
        /// <param name="aliasPath">Forum node alias path.</param>
        /// <returns>Whether user CAN.</returns>
        public static bool CanDeleteRedirect(string className, string aliasPath)
        {
            if (!HasFullPermissions(aliasPath, NodePermissionsEnum.Delete))
            {
                Functions.RedirectToAccessDenied(MAIN_NAMESPACE, "Delete");
                return false;
            }
            return true;
        }


        /// <summary>
        /// Determine if current user is authorized to main permission related to this module.
        /// </summary>
        /// <param name="className">Class name.</param>
		/// <param name="permision">Permision type.</param>
		public static bool HasMainPermissions(string className, string permision)
        {
            bool valid = false;
            if (className.IndexOf(".") < 0)
            {
                className = MAIN_CLASS_PREFIX + className;
            }
            valid = Functions.IsAuthorizedPerClass(className, permision);

            return valid;
        }


        /// <summary>
        /// Determine if current user is authorized to main permission for the document.
        /// </summary>
        /// <param name="aliasPath">Node alias path.</param>
		/// <param name="permision">Permision type.</param>
		public static bool HasFullPermissions(string aliasPath, NodePermissionsEnum permision)
        {
            return Functions.IsAuthorizedPerNode(aliasPath, TreePathTypeEnum.Single, permision);
        }

        #endregion

        #region "Main functions"

		/// <summary>
		/// Entry script for "Back" buttons.
		/// </summary>
        public static string GoBack()
        {
			string res = null;
			res = "<script language=\"javascript\">";
            res += " GoBack(); ";
            res += "</script>";
            return res;
        }


		/// <summary>
		/// Entry script for "Back" buttons. (Info and Error messages.)
		/// </summary>
		/// <param name="info">Information string.</param>
		/// <param name="err">Error string.</param>
        public static string GoBack(string info, string err)
        {
            string query = null;
         
            // Add info info query if exists
            if ((info + "") != "")
            {
                query += info;
            }
            // Add error info query if exists
            if ((query + "") != "")
            {
                if ((err + "") != "")
                {
                    query = "?" + query + "&" + err;
                }
                else
                {
                    query = "?" + query;
                }
            }
            else
            {
                if ((err + "") != "")
                {
                    query = query + "?" + err;
                }
            }
            query = "<script language=\"javascript\">GoBackQuery('" + EncodeScriptString(query) + "');</script>";


            return query;
        }


        /// <summary>
        /// Escapes text for use inside a single-quoted JavaScript string literal.
        /// </summary>
        /// <param name="value">Text to escape.</param>
        private static string EncodeScriptString(string value)
        {
            if (value == null)
            {
                return "";
            }
            return value.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"")
                .Replace("\r", "\\r").Replace("\n", "\\n").Replace("<", "\\x3C").Replace(">", "\\x3E");
        }


		/// <summary>
		/// Reloads the current page without "create" parameter.
		/// </summary>
		/// <param name="currentContext">Request context.</param>
		/// <param name="selectionType">Selection type.</param>
		/// <param name="keyPrefix">Key prefix.</param>
		public static void ReloadPage(HttpContext currentContext, ref ForumFunctions.SelectionTypeEnum selectionType, ref string keyPrefix, ref string keyValue)
        {
            // If required refresh path
            if (selectionType == ForumFunctions.SelectionTypeEnum.ByCodeName)
            {
                string query = currentContext.Request.Url.Query;
                string codeName = keyPrefix + "codename";

                // Refresh code name
                string codeNameValue = currentContext.Request.QueryString[codeName];
                query = query.Replace(codeName + "=" + codeNameValue, codeName + "=" + keyValue);

                // Redirect to new url				
                currentContext.Response.Redirect(Functions.GetRawPath() + query);
            }
            else
            {
                currentContext.Response.Redirect(currentContext.Request.RawUrl);
            }
        }


        /// <summary>
        /// Returns key value for the given Request. This function is for modify the item.
        /// </summary>
        /// <param name="currentRequest">Request.</param>
        /// <param name="keyPrefix">Key prefix for the cheked key (FM - "forum"; FMG - "forumgroup").</param>
        /// <param name="selectionType">Selection type.</param>
        public static string ProcessRequestQueryModify(HttpRequest currentRequest, string keyPrefix, ref ForumFunctions.SelectionTypeEnum selectionType)
        {
            string keyValue = null;
            // Default type
            selectionType = ForumFunctions.SelectionTypeEnum.NotSpecified;

            // path
            keyValue = currentRequest.QueryString["idpath"];
            if ((keyValue != null) && (keyValue + "") != "")
            {
                if (!CanModifyRedirect())
                {
                    return null;
                }
                selectionType = ForumFunctions.SelectionTypeEnum.ByIDPath;
            }
            else
            {
                // Id
                keyValue = currentRequest.QueryString[keyPrefix + "id"];
                if ((keyValue != null) && (keyValue + "") != "")
                {
                    if (!CanModifyRedirect())
                    {
                        return null;
                    }
                    selectionType = ForumFunctions.SelectionTypeEnum.ByID;
                }
                else
                {
                    // CodeName
                    keyValue = currentRequest.QueryString[keyPrefix + "codename"];
                    if ((keyValue != null) && (keyValue + "") != "")
                    {
                        if (!CanModifyRedirect())
                        {
                            return null;
                        }
                        selectionType = ForumFunctions.SelectionTypeEnum.ByCodeName;
                    }
                    else if (!CanCreateRedirect())
                    {
                        return null;
                    }
                }
            }

            return keyValue;
        }


        /// <summary>
        /// Returns key value for the given Request. This function is for modify the item.
        /// </summary>
        /// <param name="currentRequest">Request.</param>
        /// <param name="keyPrefix">Key prefix for the cheked key (FM - "forum"; FMG - "forumgroup"; SRCH - "searchengine").</param>
        /// <param name="keyPrefixParent">Key prefix for the cheked parent key (FM - "forumgroup"; FMG - "document"; SRCH - "index").</param>
        /// <param name="selectionType">Selection type.</param>
        public static string ProcessRequestQueryModify(HttpRequest currentRequest, string keyPrefix, string keyPrefixParent, ref ForumFunctions.SelectionTypeEnum selectionType)
        {
            string keyValue = null;
            // Default type
            selectionType = ForumFunctions.SelectionTypeEnum.NotSpecified;


            // If path is given -> for items
            keyValue = currentRequest.QueryString["idpath"];
            if ((keyValue != null) && (keyValue + "") != "")
            {
                if (!CanModifyRedirect())
                {
                    return null;
                }
                selectionType = ForumFunctions.SelectionTypeEnum.ByIDPath;
            }
            else
            {
                // If id is given -> for modification of the item
                keyValue = currentRequest.QueryString[keyPrefix + "id"];
                if ((keyValue != null) && (keyValue + "") != "")
                {
                    if (!CanModifyRedirect())
                    {
                        return null;
                    }
                    selectionType = ForumFunctions.SelectionTypeEnum.ByID;
                }
                else
                {


                    // If code name is given -> for modification of the item
                    keyValue = currentRequest.QueryString[keyPrefix + "codename"];
                    if ((keyValue != null) && (keyValue + "") != "")
                    {
                        if (!CanModifyRedirect())
                        {
                            return null;
                        }
                        selectionType = ForumFunctions.SelectionTypeEnum.ByCodeName;
                    }
                    else
                    {

                        // If parent id is given
                        keyValue = currentRequest.QueryString[keyPrefixParent + "id"];
                        if ((keyValue != null) && (keyValue + "") != "" && Microsoft.VisualBasic.Information.IsNumeric(keyValue))
                        {
                            // Always new item
                            selectionType = ForumFunctions.SelectionTypeEnum.InsertNewByForumGroupID;
                        }
                        else
                        {
                            // If parent code name is given
                            keyValue = currentRequest.QueryString[keyPrefixParent + "codename"];
                            if ((keyValue != null) && (keyValue + "") != "")
                            {
                                selectionType = ForumFunctions.SelectionTypeEnum.InsertNewByForumGroupCodeName;
                            }
                        }

                        if (!CanCreateRedirect())
                        {
                            return null;
                        }
                    }
                }
            }
            return keyValue;
        }


        /// <summary>
        /// Returns key value for the given Request. This function is for viewing the item.
        /// </summary>
        /// <param name="currentRequest">Request.</param>
        /// <param name="keyPrefix">Key prefix for the cheked key (FM - "forum"; FMG - "forumgroup").</param>
        /// <param name="keyPrefixParent">Key prefix for the cheked parent key (FM - "forumgroup"; FMG - "document").</param>
        /// <param name="selectionType">Selection type.</param>
        public static string[] ProcessRequestQueryList(HttpRequest currentRequest, string keyPrefix, string keyPrefixParent, ref ForumFunctions.SelectionTypeEnum selectionType)
        {
            if (!CanReadRedirect())
            {
                return null;
            }
            string keyValue = null;
            string[] keys = new string[2];

            // Default type
            selectionType = ForumFunctions.SelectionTypeEnum.NotSpecified;

            // Key
            keyValue = currentRequest.QueryString["idpath"];
            if ((keyValue != null) && (keyValue + "") != "")
            {
                selectionType = ForumFunctions.SelectionTypeEnum.ByIDPath;
            }
            else
            {
                // If id is given
                keyValue = currentRequest.QueryString[keyPrefix + "id"];
                if ((keyValue != null) && (keyValue + "") != "")
                {
                    selectionType = ForumFunctions.SelectionTypeEnum.ByID;
                }
                else
                {


                    // If code name is given
                    keyValue = currentRequest.QueryString[keyPrefix + "codename"];
                    if ((keyValue != null) && (keyValue + "") != "")
                    {
                        selectionType = ForumFunctions.SelectionTypeEnum.ByCodeName;
                    }
                    else
                    {
                        keyValue = "";
                    }
                }
            }
            keys[1] = keyValue;

            // Parent key
            // If parent id is given
            keyValue = currentRequest.QueryString[keyPrefixParent + "id"];
            if ((keyValue != null) && (keyValue + "") != "" && Microsoft.VisualBasic.Information.IsNumeric(keyValue))
            {
                // Always new item
                selectionType = ForumFunctions.SelectionTypeEnum.InsertNewByForumGroupID;
            }
            else
            {
                // If parent code name is given
                keyValue = currentRequest.QueryString[keyPrefixParent + "codename"];
                if ((keyValue != null) && (keyValue + "") != "")
                {
                    selectionType = ForumFunctions.SelectionTypeEnum.InsertNewByForumGroupCodeName;
                }
                else
                {
                    keyValue = "";
                }
            }
            keys[0] = keyValue;

            return keys;
        }


		/// <summary>
		/// Returns true if the forum group exists.
		/// </summary>
		/// <param name="forumGroupID">Forum group ID.</param>
        public static bool ForumGroupExists(int forumGroupID)
        {
            bool isIn = false;

            // Prepare the parameters
            object[,] parameters = new object[1, 3];
            parameters[0, 0] = "@ID";
            parameters[0, 1] = forumGroupID;

            // Get the data
            GeneralConnection mConn = new GeneralConnection();
            DataSet ds = mConn.ExecuteQuery("CMSForums.ForumGroup.Select", parameters);
            if (ds.Tables[0].Rows.Count > 0)
            {
                isIn = true;
            }

            return isIn;
        }


		/// <summary>
		/// Returns true if the forum group code name exists..
		/// </summary>
		/// <param name="forumGroupCodeName">Forum group code name.</param>
        public static bool ForumGroupExists(string forumGroupCodeName)
        {
            bool isIn = (ForumFunctions.GetIDByCodeName("CMSForums.ForumGroup", forumGroupCodeName, new GeneralConnection()) != Int32.MinValue);

            return isIn;
        }


		/// <summary>
		/// Creates new forum and returns newly created forum object.
		/// </summary>
		/// <param name="groupCodeName">Forum group code name.</param>
		/// <param name="forumCodeName">Forum code name.</param>
		/// <param name="conn">Database connection is sed if it is not null.</param>
        public static Forum CreateNewSavedForum(string groupCodeName, string forumCodeName, GeneralConnection conn)
        {
            // Get ID
            int forumGroupID = ForumFunctions.GetIDByCodeName("CMSForums.ForumGroup", groupCodeName, conn);

            return CreateNewSavedForum(forumGroupID, forumCodeName, conn);
        }


		/// <summary>
		/// Creates new forum and returns newly created forum object.
		/// </summary>
		/// <param name="groupID">Forum group ID.</param>
		/// <param name="forumCodeName">Forum code name.</param>
		/// <param name="conn">Database connection is sed if it is not null.</param>
		public static Forum CreateNewSavedForum(int groupID, string forumCodeName, GeneralConnection conn)
		{
			Forum newForum = null;
			if (groupID != Int32.MinValue)
			{
				// Create new forum object
				newForum = new Forum(conn);

				newForum.ForumCodeName = forumCodeName;
				newForum.ForumGroupID = groupID;
                newForum.ForumOpen = true;
                newForum.ForumModerated = false;
                newForum.ForumDisplayEmails = false;
                newForum.ForumRequireEmail = false;
				string displayName = newForum.ForumDisplayName;
				string codeName = newForum.ForumCodeName;
				ValidateNewNames(MAIN_CLASS_PREFIX + "Forum", ref displayName, ref codeName);
				newForum.ForumDisplayName = displayName;
				newForum.ForumCodeName = codeName;

				// Save changes to database
				newForum.Insert();
            }
            else
            {
                // Forum group doesn't exists 
                newForum = null;
                throw new Exception("Forum group doesn't exists.");
            }

			return newForum;
        }


        /// <summary>
        /// Adjusts new names to format required by Form/Tree engine.
        /// </summary>
        /// <param name="displayName">Display name.</param>
        /// <param name="className">Forum class name.</param>
        /// <param name="codeName">Forum code name.</param>
        public static string ValidateNewNames(string className, ref string displayName, ref string codeName)
        {
            displayName = (displayName + "").Trim();
            codeName = (codeName + "").Trim();

            // Correct them according to requirements - display name must be filled, code name is optional
            if ((displayName + "") == "")
            {
                if ((codeName + "") == "")
                {
                    displayName = ResMan.GetString(className + ".New" + className + "DisplayName");
                    codeName = ResMan.GetString(className + ".New" + className + "CodeName");
                }
                else
                {
                    displayName = codeName;
                }
            }
            else if ((codeName + "") == "")
            {
                codeName = displayName;
            }
			return "";
        }

        #endregion

        #region "Internal funuctions"

        /// <summary>
        /// Iterates the control and display its ID's.
        /// </summary>
        /// <param name="ctrl">Control.</param>
        internal static string IterateControls(Control ctrl, string pre)
        {
            string res = "";
            for (int i = 0; i <= ctrl.Controls.Count - 1; i++)
            {
                Control c = ctrl.Controls[i];
                res += pre + " | " + c.ID + " | " + c.UniqueID + " | " + c.GetType().Name + "<br>";
                if (c.HasControls())
                {
                    res += IterateControls(c, pre + "++++");
                }
            }
            return res;
        }

        /// <summary>
        /// Iterates the control and display its ID's.
        /// </summary>
        /// <param name="ctrl">Control.</param>
        internal static string IterateControls(Control ctrl)
        {
            return IterateControls(ctrl, "");
        }

        #endregion

    }
}
