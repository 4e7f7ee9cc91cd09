using Microsoft.VisualBasic;
using System;
using System.Data;
using System.Globalization;
using Kentico.CMS.DataEngine;
using Kentico.LicenseProvider;

namespace Kentico.CMS.TreeEngine
{
	/// <summary>
	/// Security provider
	/// </summary>
	public class TreeSecurityProvider
	{
		/// <summary>
		/// TreeProvider
		/// </summary>
		public TreeProvider mTreeProvider;

		/// <summary>
		/// TreeSecurityProvider constructor 
		/// </summary>
		/// <param name="treeProvider">TreeProvider</param>
		public TreeSecurityProvider(TreeProvider treeProvider)
		{
			mTreeProvider = treeProvider;
		}

		/// <summary>
		/// Determines if user is in role
		/// </summary>
		/// <param name="roleName">CMS role name</param>
		/// <returns>True if user is in specified role</returns>
		public virtual bool IsInRole(string roleName)
		{
			return IsInRole(roleName, mTreeProvider.UserID);
		}

        
		/// <summary>
		/// Determines if user is in role
		/// </summary>
		/// <param name="roleName">CMS role name</param>
		/// <param name="userID">User ID</param>
		/// <returns>True if user is in specified role</returns>
		public virtual bool IsInRole(string roleName, int userID)
		{
			DataSet ds = null;
			// Each row of the parameter array holds a name in column 0 and a value in column 1;
			// column 2 is left unset here.
			Object[,] QueryParams = new object[2, 3];
			bool result = false;

			QueryParams[0, 0] = "@UserID";
			QueryParams[0, 1] = userID;
			QueryParams[1, 0] = "@RoleName";
			QueryParams[1, 1] = roleName;

			ds = mTreeProvider.Connection.ExecuteQuery("CMS.User.IsInRole", QueryParams);
			// Any returned row counts as membership; the row contents are never read.
			if (ds.Tables[0].Rows.Count > 0)
			{
				result = true;
			}
			else
			{
				result = false;
			}

			return result;
		}


		/// <summary>
		/// Determines if user has per class authorization
		/// </summary>
		/// <param name="className">Class name</param>
		/// <param name="permissionName">Permission name</param>
		/// <returns>True if user has permission for specified class</returns>
		public virtual bool IsAuthorizedPerClass(string className, string permissionName)
		{
			return IsAuthorizedPerClass(className, permissionName, mTreeProvider.UserID);
		}


		/// <summary>
		/// Determines if user has per class authorization
		/// </summary>
		/// <param name="className">Class name</param>
		/// <param name="permissionName">Permission name</param>
		/// <param name="userID">User ID</param>
		/// <returns>True if user has permission for specified class</returns>
		public virtual bool IsAuthorizedPerClass(string className, string permissionName, int userID)
		{
			DataSet ds = null;
			Object[,] QueryParams = new object[3, 3];
			bool result = false;

			QueryParams[0, 0] = "@UserID";
			QueryParams[0, 1] = userID;
			QueryParams[1, 0] = "@ClassName";
			QueryParams[1, 1] = className;
			QueryParams[2, 0] = "@PermissionName";
			QueryParams[2, 1] = permissionName;

			// Authorization is decided by row existence alone, so the query must return no rows
			// when the permission is not granted.
			ds = mTreeProvider.Connection.ExecuteQuery("CMS.User.IsAuthorizedPerClass", QueryParams);
			if (ds.Tables[0].Rows.Count > 0)
			{
				result = true;
			}
			else
			{
				result = false;
			}
			
			return result;
		}


		/// <summary>
		/// Determines if user is authorized to do requested operation with node
		/// </summary>
		/// <param name="path">Path to the node (can contain wildcards: *)</param>
		/// <param name="pathType">Type of the path</param>
		/// <param name="permission">Permission to be checked</param>
		/// <returns>True if user has permission for operation to the node</returns>
		public virtual bool IsAuthorizedPerNode(string path, TreePathTypeEnum pathType, NodePermissionsEnum permission)
		{
			return IsAuthorizedPerNode(path, pathType, permission, mTreeProvider.UserID);
		}


        /// <summary>
        /// Determines if user is authorized to do requested operation with node
        /// </summary>
        /// <param name="path">Path to the node (can contain wilcards: *)</param>
        /// <param name="pathType">Type of the path</param>
        /// <param name="permission">Permission to be checked</param>
        /// <param name="userID">User ID</param>
        /// <returns>True if user has permission for operation to the node</returns>
        public virtual bool IsAuthorizedPerNode(string path, TreePathTypeEnum pathType, NodePermissionsEnum permission, int userID)
        {
            pathType = TreeProvider.GetPathType(path, pathType);
            DataSet ds = null;
            Object[,] QueryParams = new object[4, 3];
            bool result = false;

            // If it is community server, check user ACL
            DataSet userACLSet = null;
            DataRow aclItemRow = null;
            int accessAllowedIntArr = 0;
            int accessDeniedIntArr = 0;
            AclProvider aclProvider = new AclProvider(mTreeProvider);

            string permissionName = null;
            // The permission name is only sent to the per-node query; the ACL branch below tests
            // the enum value as a bit position instead.
            permissionName = GetPermissionName(permission);

            // Create permission is checked through the per-node query only under product code
            // "CX"; for other products result stays false for Create and only the ACL union below
            // can grant it.
            if ((permission != NodePermissionsEnum.Create) || (LicenseManager.GetProductCode() == "CX"))
            {
                // First parameter is userid
                QueryParams[0, 0] = "@UserID";
                QueryParams[0, 1] = userID;
                // Second parameter is path
                QueryParams[1, 0] = "@Path";
                QueryParams[1, 1] = path;
                // Third parameter is path type
                QueryParams[2, 0] = "@pathType";
                QueryParams[2, 1] = pathType;
                // Fourth parameter is permission name
                QueryParams[3, 0] = "@PermissionName";
                QueryParams[3, 1] = permissionName;

                ds = mTreeProvider.Connection.ExecuteQuery("CMS.User.IsAuthorizedPerNode", QueryParams);
                if (ds.Tables[0].Rows.Count > 0)
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }

            // Under product code "CS" the ACL items override or extend the query result; other
            // product codes return the query result unchanged.
            if (LicenseManager.GetProductCode() == "CS")
            {
                userACLSet = aclProvider.GetACLItems(path, pathType, userID);
                if ((userACLSet != null) && (userACLSet.Tables.Count > 0) && (userACLSet.Tables[0].Rows.Count > 0))
                {
                    // Get union values of acl items
                    foreach (DataRow aclItemRow_loopVariable in userACLSet.Tables[0].Rows)
                    {
                        aclItemRow = aclItemRow_loopVariable;
                        // Allowed and denied masks are OR-ed across all ACL items that apply to
                        // the user, so one item granting a bit is enough, and one item denying it
                        // is enough.
                        accessAllowedIntArr = accessAllowedIntArr | Convert.ToInt32(aclItemRow["allowed"]);
                        accessDeniedIntArr = accessDeniedIntArr | Convert.ToInt32(aclItemRow["denied"]);
                    }
                    // Return value
                    return ((((accessAllowedIntArr >> Convert.ToInt32(permission)) % 2) == 1) || result) && !((((accessDeniedIntArr >> Convert.ToInt32(permission)) % 2) == 1));
                }
                else
                {
                    return result;
                }
            }

            // Return standard value
            return result;
        }


		/// <summary>
		/// Determines if user is authorized to do requested operation with node
		/// </summary>
		/// <param name="aclId">ACL ID</param>
		/// <param name="permission">Permission to be checked</param>
		/// <param name="userId">User ID</param>
		/// <returns>True if user has permission for operation to the node</returns>
		public virtual bool IsAuthorizedPerACL(int aclId, NodePermissionsEnum permission, int userId)
		{
			DataSet userAclSet = null;
			DataRow aclItemRow = null;
			int accessAllowedIntArr = 0;
			int accessDeniedIntArr = 0;
			AclProvider aclProvider = new AclProvider(mTreeProvider);

            // A missing ACL grants every permission, while an existing ACL with no items for the
            // user grants none.
            if (!aclProvider.AclExists(aclId))
            {
                // If acl doesn't exist - return true (backward compatibility)
                return true;
            }
            userAclSet = aclProvider.GetACLItems(aclId, userId);
            if ((userAclSet != null) && (userAclSet.Tables.Count > 0) && (userAclSet.Tables[0].Rows.Count > 0))
            {
                // Get union values of acl items
                foreach (DataRow aclItemRow_loopVariable in userAclSet.Tables[0].Rows)
                {
                    aclItemRow = aclItemRow_loopVariable;
                    accessAllowedIntArr = accessAllowedIntArr | Convert.ToInt32(aclItemRow["allowed"]);
                    accessDeniedIntArr = accessDeniedIntArr | Convert.ToInt32(aclItemRow["denied"]);
                }
                // Return value
                return ((accessAllowedIntArr >> Convert.ToInt32(permission)) % 2) == 1 && !(((accessDeniedIntArr >> Convert.ToInt32(permission)) % 2) == 1);
            }
            else
            {
                return false;
            }

		}


		/// <summary>
		/// Determines if user is authorized to do specified operation only with specified resource.
		/// Because all combination of operation can exist on each resource, user has to have explicitly allowed permission for operation with resource.
		/// </summary>
		/// <param name="resourceName">Resource name</param>
		/// <param name="permissionName">Permission name</param>
		/// <returns>True if user is authorized to do specified operations only with specified resource</returns>
		public virtual bool IsAuthorizedPerResource(string resourceName, string permissionName)
		{
			return IsAuthorizedPerResource(resourceName, permissionName, mTreeProvider.UserID);
		}

		/// <summary>
		/// Determines if user is authorized to do specified operation only with specified resource.
		/// Because all combination of operation can exist on each resource, user has to have explicitly allowed permission for operation with resource.
		/// </summary>
		/// <param name="resourceName">Resource name</param>
		/// <param name="permissionName">Permission name</param>
		/// <param name="userID">User ID</param>
		/// <returns>True if user is authorized to do specified operations only with specified resource</returns>
		public virtual bool IsAuthorizedPerResource(string resourceName, string permissionName, int userID)
		{
			DataSet ds = null;
			Object[,] QueryParams = new object[3, 3];
			bool result = false;

			QueryParams[0, 0] = "@UserID";
			QueryParams[0, 1] = userID;
			QueryParams[1, 0] = "@ResourceName";
			QueryParams[1, 1] = resourceName;
			QueryParams[2, 0] = "@PermissionName";
			QueryParams[2, 1] = permissionName;

			ds = mTreeProvider.Connection.ExecuteQuery("CMS.User.IsAuthorizedPerResource", QueryParams);
			if (ds.Tables[0].Rows.Count > 0)
			{
				result = true;
			}
			else
			{
				result = false;
			}
			
			return result;
		}


		/// <summary>
		/// Authenticate user
		/// </summary>
		/// <param name="userName">Username to authenticate</param>
		/// <param name="password">Password to check</param>
		/// <returns>Authentication result</returns>
		public virtual AuthenticationResultEnum AuthenticateUser(string userName, string password)
		{
			Object[,] QueryParams = new object[2, 3];
			DataSet ds = null;
			AuthenticationResultEnum authResult = AuthenticationResultEnum.WrongUserNameOrPassword;

			// Hash password
			string passwordHash = Functions.GetPasswordHash(password);

			QueryParams[0, 0] = "@UserName";
			QueryParams[0, 1] = userName;
			QueryParams[1, 0] = "@Password";
			QueryParams[1, 1] = passwordHash;
			// Appending "" turns a null password into an empty string so that null and empty both
			// use the blank-password query.
			if ((password + "") == "")
			{
				ds = mTreeProvider.Connection.ExecuteQuery("CMS.User.AuthenticateUserBlank", QueryParams);
			}
			else
			{
				ds = mTreeProvider.Connection.ExecuteQuery("CMS.User.AuthenticateUser", QueryParams);
			}

			// Check is user enabled
			if (ds.Tables[0].Rows.Count > 0)
			{
				// The first column of the first row must read "1" for success; any other value, or
				// no row, leaves the result as WrongUserNameOrPassword.
				if (Convert.ToString(ds.Tables[0].Rows[0][0], CultureInfo.InvariantCulture) == "1")
				{
					authResult = AuthenticationResultEnum.OK;
				}
			}

            // Log the event
            int userID = 0;
            // The user ID is looked up separately so failed sign-ins still log the user's ID when
            // the name exists; it stays 0 for an unknown name.
            QueryParams = new object[1, 3];
            QueryParams[0, 0] = "@UserName";
            QueryParams[0, 1] = userName;
            DataSet tempUser = mTreeProvider.Connection.ExecuteQuery("cms.user.selectbyusername", QueryParams);
            if (tempUser.Tables[0].Rows.Count > 0)
            {
                userID = Convert.ToInt32(tempUser.Tables[0].Rows[0]["UserID"]);
            }

            if (authResult == AuthenticationResultEnum.OK)
            {
                CommonMethods.LogEvent(mTreeProvider,"I", "SECURITY", "LOGONSUCCESSFUL", 0, "", "username=" + userName, userID, userName);
            }
            else
            {
                CommonMethods.LogEvent(mTreeProvider, "W", "SECURITY", "LOGONFAILED", 0, "", "username=" + userName, userID, userName);
            }

			return authResult;
		}


		/// <summary>
		/// Filter dataset by specified permission
		/// </summary>
		/// <param name="sourceDataSet">Source dataset for filter</param>
		/// <param name="permission">Permission</param>
		/// <returns>Filtered dataset</returns>
		public virtual DataSet FilterDataSetByClassPermissions(DataSet sourceDataSet, NodePermissionsEnum permission)
		{
			return FilterDataSetByClassPermissions(sourceDataSet, permission, mTreeProvider.UserID);
		}

		/// <summary>
		/// Filter dataset by specified permission
		/// </summary>
		/// <param name="sourceDataSet">Source dataset for filter</param>
		/// <param name="permission">Permission</param>
		/// <param name="userID">User ID</param>
		/// <returns>Filtered dataset</returns>
		public virtual DataSet FilterDataSetByClassPermissions(DataSet sourceDataSet, NodePermissionsEnum permission, int userID)
		{
			// Clone copies only the schema, so each result table starts empty and receives
			// imported rows.
			DataSet resultDataSet = sourceDataSet.Clone();
			DataTable sourceNodeTable = null;
			DataTable resultNodeTable = null;
			string idArray = null;
			string[] idArr = null;
			string filteredIdArray = null;
			DataRow tableRow = null;
			int i = 0;
			int j = 0;

			for (i = 0; i <= (sourceDataSet.Tables.Count - 1); i++)
			{
				sourceNodeTable = sourceDataSet.Tables[i];
				resultNodeTable = resultDataSet.Tables[i];
		
				// Class IDs are collected as ";1;5;" so a search for ";id;" finds exact IDs only;
				// ";1;" does not match inside ";12;".
				idArray = ";";
				foreach (DataRow tableRow_loopVariable in sourceNodeTable.Rows)
				{
					tableRow = tableRow_loopVariable;
					if (Strings.InStr(idArray, ";" + Convert.ToString(tableRow["classid"]) + ";", CompareMethod.Binary) == 0)
					{
						idArray = idArray + Convert.ToString(tableRow["classid"]) + ";";
					}
				}

				if (idArray != ";")
				{
					// Splitting ";1;5;" yields empty first and last entries, which the
					// empty-string test in the loop skips.
					idArr = idArray.Split(';');
					filteredIdArray = ";";
					for (j = idArr.GetLowerBound(0); j <= idArr.GetUpperBound(0); j++)
					{
						// The resource-level check does not depend on the class, yet it is
						// repeated for every distinct class ID.
						if ((Convert.ToString(idArr[j], CultureInfo.InvariantCulture) != "") && ((IsAuthorizedPerClass(Convert.ToString(ClassInformationProvider.GetClassRow(Int32.Parse(idArr[j]), mTreeProvider)["ClassName"]), GetPermissionName(permission), userID)) | (IsAuthorizedPerResource("cms.content", GetPermissionName(permission), userID))))
						{
							filteredIdArray += idArr[j] + ";";
						}
					}

					if (filteredIdArray != ";")
					{
						foreach (DataRow tableRow_loopVariable in sourceNodeTable.Rows)
						{
							tableRow = tableRow_loopVariable;
							if (Strings.InStr(filteredIdArray, ";" + Convert.ToString(tableRow["classid"]) + ";", CompareMethod.Binary) > 0)
							{
								resultNodeTable.ImportRow(tableRow);
							}
						}
					}
				}
			}

			return resultDataSet;
		}

		/// <summary>
		/// Filter dataset by specified permission
		/// </summary>
		/// <param name="sourceDataSet">Source dataset for filter</param>
		/// <param name="permission">Permission</param>
		/// <returns>Filtered dataset</returns>
		public virtual DataSet FilterDataSetByPermissions(DataSet sourceDataSet, NodePermissionsEnum permission)
		{
			return FilterDataSetByPermissions(sourceDataSet, permission, mTreeProvider.UserID);
		}

		/// <summary>
		/// Filter dataset by specified permission
		/// </summary>
		/// <param name="sourceDataSet">Source dataset for filter</param>
		/// <param name="permission">Permission</param>
		/// <param name="userId">User id</param>
		/// <returns>Filtered dataset</returns>
		public virtual DataSet FilterDataSetByPermissions(DataSet sourceDataSet, NodePermissionsEnum permission, int userId)
		{
			// First check if user has the permission for the whole content
			if (IsAuthorizedPerResource("cms.content", GetPermissionName(permission), userId))
			{
				return sourceDataSet;
			}

			// If cms kit then filter per class
			if (LicenseManager.GetProductCode() == "CX")
			{
				return FilterDataSetByClassPermissions(sourceDataSet, permission, userId);
			}

			// Do pre-filtering - mark nodes which are permitted by class
			sourceDataSet = this.PreFilterDataSetByClassPermissions(sourceDataSet, permission, userId);

			DataSet resultDataSet = sourceDataSet.Clone();
			DataTable sourceNodeTable = null;
			DataTable resultNodeTable = null;
			string idArray = null;
			string[] idArr = null;
			string filteredIdArray = null;
			DataRow tableRow = null;
			int i = 0;
			int j = 0;

			for (i = 0; i <= (sourceDataSet.Tables.Count - 1); i++)
			{
				sourceNodeTable = sourceDataSet.Tables[i];
				resultNodeTable = resultDataSet.Tables[i];
		
				idArray = ";";
				foreach (DataRow tableRow_loopVariable in sourceNodeTable.Rows)
				{
					tableRow = tableRow_loopVariable;
					if (Strings.InStr(idArray, ";" + Convert.ToString(tableRow["aclid"]) + ";", CompareMethod.Binary) == 0)
					{
						idArray = idArray + Convert.ToString(tableRow["aclid"]) + ";";
					}
				}

				if (idArray != ";")
				{
					idArr = idArray.Split(';');
					filteredIdArray = ";";
					for (j = idArr.GetLowerBound(0); j <= idArr.GetUpperBound(0); j++)
					{
						// ACL IDs are checked once each; IsAuthorizedPerACL grants access when the
						// ACL no longer exists.
						if ((Convert.ToString(idArr[j], CultureInfo.InvariantCulture) != "") && (IsAuthorizedPerACL(Int32.Parse(idArr[j]), permission, userId)))
						{
							filteredIdArray += idArr[j] + ";";
						}
					}

					// When no ACL passes, rows allowed only by class permission are still
					// imported.
					foreach (DataRow tableRow_loopVariable in sourceNodeTable.Rows)
					{
						tableRow = tableRow_loopVariable;
						// A row is kept if its class was permitted by pre-filtering or its ACL
						// grants the permission.
						if ((Convert.ToInt32(tableRow["##PermissionResult##"]) == 1) || (Strings.InStr(filteredIdArray, ";" + Convert.ToString(tableRow["aclid"]) + ";", CompareMethod.Binary) > 0))
						{
							resultNodeTable.ImportRow(tableRow);
						}
					}
				}
			}

			return resultDataSet;
		}


		/// <summary>
		/// Get permission name string
		/// </summary>
		/// <param name="permission">Permission</param>
		public virtual string GetPermissionName(NodePermissionsEnum permission)
		{
			string permissionName = null;
			switch (permission)
			{
				case NodePermissionsEnum.Read:
					permissionName = "read";
					break;

                case NodePermissionsEnum.Modify:
                    permissionName = "modify";
                    break;

                case NodePermissionsEnum.Create:
                    permissionName = "create";
                    break;

                case NodePermissionsEnum.Delete:
                    permissionName = "delete";
                    break;

                case NodePermissionsEnum.Destroy:
                    permissionName = "destroy";
                    break;

                case NodePermissionsEnum.ExploreTree:
                    permissionName = "exploretree";
                    break;

                case NodePermissionsEnum.ModifyPermissions:
                    permissionName = "modifypermissions";
                    break;

			}

			// Enum values outside the listed cases return null.
			return permissionName;
		}


		/// <summary>
		/// Prefilter data set by permissions - this method will set data set column - ##PermissionResult## to 1 for any class
		/// permitted by permission. Then can be used FilterDataSetByPermissions.
		/// </summary>
		/// <param name="sourceDataSet">Source data set</param>
		/// <param name="permission">Permission</param>
		/// <param name="userID">User id</param>
		protected virtual DataSet PreFilterDataSetByClassPermissions(DataSet sourceDataSet, NodePermissionsEnum permission, int userID)
		{
			DataTable sourceNodeTable = null;
				

			foreach (DataTable sourceNodeTable_loopVariable in sourceDataSet.Tables)
			{
				sourceNodeTable = sourceNodeTable_loopVariable;
				string idArray = ";";
				string[] idArr = null;
				string filteredIdArray = ";";
				DataRow tableRow = null;
				int i = 0;
			

				// Add PermissionResult column
				sourceNodeTable.Columns.Add(new DataColumn("##PermissionResult##"));

				foreach (DataRow tableRow_loopVariable in sourceNodeTable.Rows)
				{
					tableRow = tableRow_loopVariable;
					if (Strings.InStr(idArray, ";" + Convert.ToString(tableRow["classid"]) + ";", CompareMethod.Binary) == 0)
					{
						idArray = idArray + Convert.ToString(tableRow["classid"]) + ";";
					}

					// Every row starts at 0 so that rows of unpermitted classes read as 0, not
					// DBNull, in the later Convert.ToInt32.
					tableRow["##PermissionResult##"] = 0;
				}

				if (idArray != ";")
				{
					idArr = idArray.Split(';');
					for (i = idArr.GetLowerBound(0); i <= idArr.GetUpperBound(0); i++)
					{
						if ((Convert.ToString(idArr[i], CultureInfo.InvariantCulture) != "") && ((IsAuthorizedPerClass(Convert.ToString(ClassInformationProvider.GetClassRow(Int32.Parse(idArr[i]), mTreeProvider)["ClassName"]), GetPermissionName(permission), userID)) | (IsAuthorizedPerResource("cms.content", GetPermissionName(permission), userID))))
						{
							filteredIdArray += idArr[i] + ";";
						}
					}

					if (filteredIdArray != ";")
					{
						foreach (DataRow tableRow_loopVariable in sourceNodeTable.Rows)
						{
							tableRow = tableRow_loopVariable;
							if (Strings.InStr(filteredIdArray, ";" + Convert.ToString(tableRow["classid"]) + ";", CompareMethod.Binary) > 0)
							{
								tableRow["##PermissionResult##"] = 1;
							}
						}
					}
				}	
			}

			return sourceDataSet;
		}

	}
}
