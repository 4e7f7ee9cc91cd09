using System;
using System.Data;
using Microsoft.VisualBasic;
using System.Configuration;
using System.Web;

namespace Kentico.CMS.TreeEngine
{
	/// <summary>
	/// Tree node - Provides access to db records in the cms_tree and the coupled class.
	/// </summary>
	public class TreeNode
	{
		#region Fields

		/// <summary>Maximum length of the name or alias</summary>
		protected const int MAXNAMEALIASLENGTH = 30;
		/// <summary>Maximum length of the URL path</summary>
		protected const int MAXURLPATHLENGTH = 450;
		/// <summary>String containing the characters which can not be used in the file system</summary>
		protected const string FORBIDDENFILESYSTEMVALUES = "\\/:*?\"<>|&%.'#[]";

		/// <summary>Cached instance of the tree provider</summary>
		protected TreeProvider mTreeProvider;
		/// <summary>Name of the class specifying the document type.</summary>
		protected string mClassName;
		/// <summary>The DataRow containing the document data of all available classes</summary>
		protected DataRow mDataRow;
		/// <summary>Tree class</summary>
		protected Kentico.CMS.DataEngine.DataClass mTreeClass;
		/// <summary>Coupled class</summary>
		protected Kentico.CMS.DataEngine.DataClass mCoupleClass;
		/// <summary>Original alias of the node. Is used to detect whether to update alias path of child nodes (if rows is updated and alias was changed)</summary>
		protected string mOriginalNodeAlias;
		/// <summary>Original name of the node. Is used to detect whether to update name path of child nodes (if rows is updated and name was changed)</summary>
		protected string mOriginalNodeName;
		/// <summary>Path to the node in the form of aliases. Is used to detect whether to update alias path of child nodes (if rows is updated and alias path was changed)</summary>
		protected string mOriginalAliasPath;
		/// <summary>Path to the node in the form of name. Is used to detect whether to update name path of child nodes (if rows is updated and name path was changed)</summary>
		protected string mOriginalNamePath;

		#endregion


		#region "Properties"

		/// <summary>
		/// Tree provider containing the database settings (connection, selection.. .)
		/// </summary>
		public virtual TreeProvider TreeProvider
		{
			get
			{
				if (mTreeProvider == null)
				{
					mTreeProvider = new TreeProvider();
				}
				return mTreeProvider;
			}
			set
			{
				// Setting the provider also moves the tree and coupled data classes onto its
				// connection, so later saves all use one connection and transaction.
				mTreeProvider = value;
				mTreeClass.Connection = value.Connection;
				if (mCoupleClass != null)
				{
					mCoupleClass.Connection = value.Connection;
				}
			}
		}


		/// <summary>
		/// Name of the class specifying the document type.
		/// </summary>
		public virtual string ClassName
		{
			get
			{
				return mClassName;
			}
		}


		/// <summary>
		/// The DataRow containing the document data of all available classes
		/// </summary>
		public virtual DataRow DataRow
		{
			get
			{
				return mDataRow;
			}
		}

        #endregion


        #region "Methods"

        /// <summary>
        /// Gets the value of the specified column.
        /// Wrapper for DataRow [columnName].
        /// </summary>
        /// <param name="columnName">Name of the column to get the value</param>
		public virtual object GetValue(string columnName)
        {
            if (this.DataRow[columnName] == DBNull.Value)
            {
                return null;
            }
            return this.DataRow[columnName];
        }


		/// <summary>
		/// Sets the value to the specified column.
		/// Wrapper for DataRow [columnName] = value.
		/// </summary>
		/// <param name="columnName">Name of the column</param>
		/// <param name="value">Value to be set</param>
		public virtual void SetValue(string columnName, object value)
		{
			string parentPath = null;
			string cName = null;

			// Changing the name or alias also rebuilds the matching path from the current parent
			// path. For example, with parent "/News" and the name "A/B", the name path becomes
			// "/News/A&#47;B"; slashes in names are turned into entities so they do not add a path
			// level.
			if (columnName.Trim().ToLower() == "nodename")
			{
				parentPath = this.GetParentPath(TreePathTypeEnum.NamePath);
				if (value == DBNull.Value)
				{
					cName = "";
				}
				else
				{
					cName = Convert.ToString(value).Replace("/", "&#47;");
				}
				if (parentPath == "/")
				{
					this.SetValue("namepath", parentPath + cName);
				}
				else
				{
					this.SetValue("namepath", parentPath + "/" + cName);
				}
			}
			if (columnName.Trim().ToLower() == "nodealias")
			{
				parentPath = this.GetParentPath(TreePathTypeEnum.AliasPath);
				if (value == DBNull.Value)
				{
					cName = "";
				}
				else
				{
					cName = Convert.ToString(value);
				}
				if (parentPath == "/")
				{
					this.SetValue("aliaspath", parentPath + cName);
				}
				else
				{
					this.SetValue("aliaspath", parentPath + "/" + cName);
				}
			}

			// Null is stored as DBNull. If the assignment fails and the column is a double, the
			// value is retried with "." replaced by ","; for any other column type the failure is
			// ignored and the column keeps its old value.
			if (value == null)
			{
				this.DataRow[columnName] = DBNull.Value;
			}
			else
			{
				try
				{
					this.DataRow[columnName] = value;
				}
				catch (Exception)
				{
					if (this.DataRow.Table.Columns[columnName].DataType.FullName.ToLower() == "system.double")
					{
						this.DataRow[columnName] = Strings.Replace(Convert.ToString(value), ".", ",", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
					}
				}
			}
		}


		/// <summary>
		/// Gets the path to parent node.
		/// </summary>
		/// <param name="pathType">Which path of the current node should be used for determining the parent path.</param>
		public virtual string GetParentPath(TreePathTypeEnum pathType)
		{
			string currentPath = null;
			string parentPath = null;

			switch (pathType)
			{
				case TreePathTypeEnum.IDPath:
					// For IDPath and AliasPath the branch result is overwritten right after, so
					// only the final assignment decides currentPath.
					if (this.GetValue("AliasPath") == DBNull.Value)
					{
						currentPath = "";
					}
					else
					{
						currentPath = Convert.ToString(this.GetValue("AliasPath")) + "";
					}
					currentPath = Convert.ToString(this.GetValue("IDPath")) + "";
					break;
				case TreePathTypeEnum.AliasPath:
				case TreePathTypeEnum.Explicit:
					if (this.GetValue("AliasPath") == DBNull.Value)
					{
						currentPath = "";
					}
					else
					{
						currentPath = Convert.ToString(this.GetValue("AliasPath")) + "";
					}
					currentPath = Convert.ToString(this.GetValue("AliasPath")) + "";
					break;
				case TreePathTypeEnum.NamePath:
					if (this.GetValue("NamePath") == DBNull.Value)
					{
						currentPath = "";
					}
					else
					{
						currentPath = Convert.ToString(this.GetValue("NamePath")) + "";
					}
					break;
			}

			// A last slash at position 0, as in "/News", means the parent is the root, so "/" is
			// returned; "/News/Sport" gives "/News".
			if (currentPath.LastIndexOf("/") > 0)
			{
				parentPath = Strings.Left(currentPath, currentPath.LastIndexOf("/"));
			}
			else
			{
				parentPath = "/";
			}
			return parentPath;
		}


		/// <summary>
		/// Inserts the TreeNode object (and coupled class object) into database. If the object has defined primary key (e.g. ID = 50), updates the object.
		/// </summary>
		/// <param name="parentPath">Parent path.</param>
		/// <param name="pathType">Parent path type.</param>
		public virtual void Insert(string parentPath, TreePathTypeEnum pathType)
		{
			TreeNode parentNode = null;
			int transactionRollback = 0;
			int connectionOpen = 0;

			// Check NodeName
			if ((this.GetValue("NodeName") == DBNull.Value) || (string.Compare(Convert.ToString(this.GetValue("NodeName")).Trim(), "", false) == 0))
			{
				throw new Exception("TreeProvider.TreeNode: The NodeName value was not specified. Data cannot be saved.");
			}

			if (this.TreeProvider.Connection.DataConnection.IsOpen())
			{
				connectionOpen = 0;
			}
			else
			{
				this.TreeProvider.Connection.DataConnection.Open();
				connectionOpen = 1;
			}
			if (this.TreeProvider.Connection.DataConnection.IsTransaction())
			{
				transactionRollback = 0;
			}
			else
			{
				this.TreeProvider.Connection.DataConnection.BeginTransaction();
				transactionRollback = 1;
			}
			mTreeClass.Connection = this.TreeProvider.Connection;
			if (mCoupleClass != null)
			{
				mCoupleClass.Connection = this.TreeProvider.Connection;
			}

			try
			{
				// The parent is read inside the transaction; its ACLID is inherited below, and its
				// IDPath, NamePath and AliasPath are the base for this node's paths.
				parentNode = this.TreeProvider.SelectSingleNode(parentPath, pathType);

				if (string.Compare(Strings.Trim(Convert.ToString(this.GetValue("NodeAlias")) + ""), "", false) == 0)
				{
					SetValue("NodeAlias", this.GetValue("NodeName"));
				}
                if (this.GetValue("CreatedByUserID") == null && this.TreeProvider.UserID > 0)
                {
                    this.SetValue("CreatedByUserID", this.TreeProvider.UserID);
                }
                if (this.GetValue("CreatedWhen") == null)
                {
                    this.SetValue("CreatedWhen", DateTime.Now);
                }
                if (this.GetValue("OwnerUserID") == null && this.TreeProvider.UserID > 0)
                {
                    this.SetValue("OwnerUserID", this.TreeProvider.UserID);
                }
				if (this.GetValue("ModifiedWhen") == null)
				{
					SetValue("ModifiedWhen", DateTime.Now);
				}
				if (this.GetValue("ModifiedByUserID") == null && this.TreeProvider.UserID > 0)
				{
					this.SetValue("ModifiedByUserID", this.TreeProvider.UserID);
				}

				SetValue("ACLID", Convert.ToInt32(parentNode.GetValue("ACLID")));

				// Check if a value is not forbidden
				mDataRow["NodeName"] = CheckNameValue(mDataRow["NodeName"]);
				mDataRow["NodeAlias"] = CheckAliasValue(mDataRow["NodeAlias"]);
				mDataRow["UrlPath"] = CheckUrlPath(mDataRow["UrlPath"]);

				// The shared row is copied into the tree and coupled rows before the coupled
				// insert, so the coupled record's generated key can be linked as ForeignKeyValue.
				UpdateShadowDataRows();

				if (mCoupleClass != null)
				{
					mCoupleClass.Insert();
					mTreeClass.DataRow["ForeignKeyValue"] = mCoupleClass.DataRow[0];
					mDataRow["ForeignKeyValue"] = mTreeClass.DataRow["ForeignKeyValue"];
					mDataRow[mCoupleClass.DataRow.Table.Columns[0].ColumnName] = mCoupleClass.DataRow[0];
				}

				if (mTreeClass.DataRow["NodeAlias"] == DBNull.Value || string.Compare(Convert.ToString(mTreeClass.DataRow["NodeAlias"]), "", false) == 0)
				{
					mTreeClass.DataRow["NodeAlias"] = mTreeClass.DataRow["NodeName"];
					mDataRow["NodeAlias"] = mTreeClass.DataRow["NodeAlias"];
				}

				// Ensure unique alias and node name
				EnsureUniqueAlias(Convert.ToString(parentNode.GetValue("AliasPath")));
				EnsureUniqueName(Convert.ToString(parentNode.GetValue("NamePath")));

				if ((string.Compare(Convert.ToString(parentNode.DataRow["IDPath"]), "/", false) != 0))
				{
					// IDPath needs the NodeID, which exists only after the insert below, so a
					// placeholder segment is stored first and replaced once the ID is known; the
					// extra Update call further down writes the real path.
					mTreeClass.DataRow["IDPath"] = Convert.ToString(parentNode.DataRow["IDPath"]) + "/TMP";
					mTreeClass.DataRow["NamePath"] = Convert.ToString(parentNode.DataRow["NamePath"]) + "/" + Convert.ToString(mTreeClass.DataRow["NodeName"]);
					mTreeClass.DataRow["AliasPath"] = Convert.ToString(parentNode.DataRow["AliasPath"]) + "/" + Convert.ToString(mTreeClass.DataRow["NodeAlias"]);
				}
				else
				{
					mTreeClass.DataRow["IDPath"] = "/TMP";
					mTreeClass.DataRow["NamePath"] = "/" + Convert.ToString(mTreeClass.DataRow["NodeName"]);
					mTreeClass.DataRow["AliasPath"] = "/" + Convert.ToString(mTreeClass.DataRow["NodeAlias"]);
				}

				if ((GetConfig("CMSUseMultilingualSupport").ToLower() == "true") && (GetConfig("CMSUseMultilingualNamePathForUrlPath").ToLower() == "true"))
				{
					// With both settings on, the URL path is taken from the name path with its
					// first segment removed; RemoveCultureFromPath strips that segment only when
					// CMSUseMultilingualSupport is exactly "true" in lowercase.
					mTreeClass.DataRow["UrlPath"] = CheckUrlPath(RemoveCultureFromPath(Convert.ToString(mTreeClass.DataRow["NamePath"])));
					mDataRow["UrlPath"] = mTreeClass.DataRow["UrlPath"];
				}

				// NodeLevel counts the slashes in IDPath, so "/12/57" splits into three parts and
				// gives level 2; on insert this still reads the placeholder path "/parent/TMP",
				// which has the same depth as the real one.
				mTreeClass.DataRow["NodeLevel"] = Convert.ToString(mTreeClass.DataRow["IDPath"]).Split('/').GetUpperBound(0);

				mDataRow["NodeLevel"] = mTreeClass.DataRow["NodeLevel"];
				mDataRow["IDPath"] = mTreeClass.DataRow["IDPath"];
				mDataRow["NamePath"] = mTreeClass.DataRow["NamePath"];
				mDataRow["AliasPath"] = mTreeClass.DataRow["AliasPath"];

				// Set parent ID
				mTreeClass.DataRow["ParentNodeID"] = parentNode.DataRow["NodeID"];
				mDataRow["ParentNodeID"] = mTreeClass.DataRow["ParentNodeID"];

				// Store document tree data
				mTreeClass.Insert();

				// Set node ID-related paths
				mDataRow["NodeID"] = mTreeClass.DataRow["NodeID"];

				if ((string.Compare(Convert.ToString(parentNode.DataRow["IDPath"]), "/", false) != 0))
				{
					mTreeClass.DataRow["IDPath"] = Convert.ToString(parentNode.DataRow["IDPath"]) + "/" + Convert.ToString(mTreeClass.DataRow["NodeID"]);
				}
				else
				{
					mTreeClass.DataRow["IDPath"] = "/" + Convert.ToString(mTreeClass.DataRow["NodeID"]);
				}
				mDataRow["IDPath"] = mTreeClass.DataRow["IDPath"];

				mTreeClass.Update();

				this.mOriginalAliasPath = Convert.ToString(this.mDataRow["AliasPath"]);
				this.mOriginalNamePath = Convert.ToString(this.mDataRow["NamePath"]);
				this.mOriginalNodeAlias = Convert.ToString(this.mDataRow["NodeAlias"]);
				this.mOriginalNodeName = Convert.ToString(this.mDataRow["NodeName"]);

				CommonMethods.LogEvent(TreeProvider, "I", "CMS Content", "CREATEDOC", Convert.ToInt32(this.mDataRow["NodeID"]), Convert.ToString(this.mDataRow["NamePath"]), "");

				if (transactionRollback == 1)
				{
					this.TreeProvider.Connection.DataConnection.CommitTransaction();
					transactionRollback = 0;
				}

				// Synchronization is logged after the commit and outside of the transaction check,
				// so it runs even when a caller's transaction is still open and could still be
				// rolled back.
				if (!UseVersioning)
				{
					CommonMethods.LogSynchronization(this.TreeProvider, this, "CREATEDOC");
				}
			}
			catch (Exception ex)
			{
				if (transactionRollback == 1)
				{
					this.TreeProvider.Connection.DataConnection.RollbackTransaction();
				}
				if (connectionOpen == 1)
				{
					this.TreeProvider.Connection.DataConnection.Close();
				}
				throw ex;
			}

			if (connectionOpen == 1)
			{
				this.TreeProvider.Connection.DataConnection.Close();
				connectionOpen = 0;
			}
		}


		/// <summary>
		/// Updates the data row of the current tree node and coupled class (If couple class data row exist). Updates alias paths of all child nodes of the updated node.
		/// </summary>
		public virtual void Update()
		{
			int connectionOpen = 0;
			int transactionRollback = 0;

			// Check nodeName
			if ((this.GetValue("NodeName") == DBNull.Value) || (string.Compare(Convert.ToString(this.GetValue("NodeName")).Trim(), "", false) == 0))
			{
				throw new Exception("TreeProvider.TreeNode: The NodeName value was not specified. Data cannot be saved.");
			}

			if (this.TreeProvider.Connection.DataConnection.IsOpen())
			{
				connectionOpen = 0;
			}
			else
			{
				this.TreeProvider.Connection.DataConnection.Open();
				connectionOpen = 1;
			}
			if (this.TreeProvider.Connection.DataConnection.IsTransaction())
			{
				transactionRollback = 0;
			}
			else
			{
				this.TreeProvider.Connection.DataConnection.BeginTransaction();
				transactionRollback = 1;
			}
			mTreeClass.Connection = this.TreeProvider.Connection;
			if (mCoupleClass != null)
			{
				mCoupleClass.Connection = this.TreeProvider.Connection;
			}

			try
			{
				// Check if a value is not forbidden.
				// Check nodeName
				mDataRow["NodeName"] = CheckNameValue(mDataRow["NodeName"]);
				mDataRow["NodeAlias"] = CheckAliasValue(mDataRow["NodeAlias"]);
				mDataRow["UrlPath"] = CheckUrlPath(mDataRow["UrlPath"]);

				// Ensure unique alias and node name
				if (Convert.ToString(mDataRow["NodeAlias"]) != mOriginalNodeAlias)
				{
					EnsureUniqueAlias(GetParentPath(TreePathTypeEnum.AliasPath));
				}
				if (Convert.ToString(mDataRow["NodeName"]) != mOriginalNodeName)
				{
					EnsureUniqueName(GetParentPath(TreePathTypeEnum.NamePath));
				}

				SetValue("ModifiedWhen", DateAndTime.Now);
				if (this.TreeProvider.UserID != 0)
				{
					this.SetValue("ModifiedByUserID", this.TreeProvider.UserID);
				}

				UpdateShadowDataRows();

				// If the couple data row exists, update it
				if (mCoupleClass != null)
				{
					mCoupleClass.Update();
				}

				// Check alias
				if ((DBNull.Value == mTreeClass.DataRow["NodeAlias"]))
				{
					mTreeClass.DataRow["NodeAlias"] = mTreeClass.DataRow["NodeName"];
					mDataRow["NodeAlias"] = mTreeClass.DataRow["NodeAlias"];
				}
				else if (string.Compare(Convert.ToString(mTreeClass.DataRow["NodeAlias"]), "", false) == 0)
				{
					mTreeClass.DataRow["NodeAlias"] = mTreeClass.DataRow["NodeName"];
					mDataRow["NodeAlias"] = mTreeClass.DataRow["NodeAlias"];
				}

				if ((string.Compare(GetParentPath(TreePathTypeEnum.IDPath), "/", false) != 0))
				{
					mTreeClass.DataRow["NamePath"] = GetParentPath(TreePathTypeEnum.NamePath) + "/" + Convert.ToString(mTreeClass.DataRow["NodeName"]);
					mTreeClass.DataRow["AliasPath"] = GetParentPath(TreePathTypeEnum.AliasPath) + "/" + Convert.ToString(mTreeClass.DataRow["NodeAlias"]);
				}
				else
				{
					mTreeClass.DataRow["NamePath"] = "/" + Convert.ToString(mTreeClass.DataRow["NodeName"]);
					mTreeClass.DataRow["AliasPath"] = "/" + Convert.ToString(mTreeClass.DataRow["NodeAlias"]);
				}

				mTreeClass.DataRow["NodeLevel"] = Convert.ToString(mTreeClass.DataRow["IDPath"]).Split('/').GetUpperBound(0);

				mDataRow["NodeLevel"] = mTreeClass.DataRow["NodeLevel"];
				mDataRow["IDPath"] = mTreeClass.DataRow["IDPath"];
				mDataRow["NamePath"] = mTreeClass.DataRow["NamePath"];
				mDataRow["AliasPath"] = mTreeClass.DataRow["AliasPath"];

				// Set parent ID
				if (GetParentPath(TreePathTypeEnum.IDPath) == "/")
				{
					mTreeClass.DataRow["ParentNodeID"] = this.TreeProvider.SelectSingleNode("/", TreePathTypeEnum.IDPath).GetValue("NodeID");
				}
				else
				{
					string parentNodeString = Convert.ToString(mTreeClass.DataRow["IDPath"]);
					// The parent ID is the second-to-last segment of this node's IDPath, so
					// "/5/12/57" gives parent 12; this requires IDPath to hold the node's own ID
					// as its last segment.
					mTreeClass.DataRow["ParentNodeID"] = parentNodeString.Split('/')[parentNodeString.Split('/').GetUpperBound(0) - 1];
				}
				mDataRow["ParentNodeID"] = mTreeClass.DataRow["ParentNodeID"];

				// Store document tree data
				mTreeClass.Update();

				string origAliasPath = null;

				// Child paths are rewritten only when the name or alias of this node changed; a
				// change higher up in the tree that arrives through GetParentPath alone does not
				// trigger it.
				if (Convert.ToString(mDataRow["NodeAlias"]) != mOriginalNodeAlias | Convert.ToString(mDataRow["NodeName"]) != mOriginalNodeName)
				{
                    // The last segment of the name path as it was before this update is captured
                    // here, before the original fields are overwritten just below.
                    string nodeNameLastLevelOld = mOriginalNamePath.Substring(mOriginalNamePath.LastIndexOf('/')+1);
					object[,] queryPar = new object[4,3];
					queryPar[0,0] = "@OldAliasPath";
					queryPar[0,1] = mOriginalAliasPath;
					queryPar[1,0] = "@NewAliasPath";
					queryPar[1,1] = mDataRow["AliasPath"];
					queryPar[2,0] = "@OldNamePath";
					queryPar[2,1] = mOriginalNamePath;
					queryPar[3, 0] = "@NewNamePath";
					queryPar[3, 1] = mDataRow["NamePath"];

					this.TreeProvider.Connection.ExecuteQuery("CMS.Tree.UpdateChildNodesPath", queryPar);

					// The old alias path is kept so the synchronization log below can refer to
					// where the node used to be; the original fields then become the current
					// values, so a second Update with no changes skips this block.
					origAliasPath = mOriginalAliasPath;
					mOriginalAliasPath = Convert.ToString(mDataRow["AliasPath"]);
					mOriginalNamePath = Convert.ToString(mDataRow["NamePath"]);
					mOriginalNodeAlias = Convert.ToString(mDataRow["NodeAlias"]);
                    mOriginalNodeName = Convert.ToString(mDataRow["NodeName"]);

					// Delete all Resized images if name or Alias of a Path changed (multilanguage!!)
					if (ClassName.ToLower() == "cms.file")
					{
						try
						{
							// This runs after mOriginalAliasPath has already been set to the new
							// path, so it receives the new alias path together with the old name
							// segment. A failure here is swallowed so it cannot roll back the
							// update.
							Functions.deleteAllResizedImages(mOriginalAliasPath, nodeNameLastLevelOld );
						}
						catch (Exception)
						{ }
					}
				}

				CommonMethods.LogEvent(TreeProvider, "I", "CMS Content", "UPDATEDOC", Convert.ToInt32(this.mDataRow["NodeID"]), Convert.ToString(this.mDataRow["NamePath"]), "");

				// Commit and synchronization logging happen only when this method started the
				// transaction; inside a caller's transaction, neither the commit nor the
				// synchronization log happens here.
				if (transactionRollback == 1)
				{
					this.TreeProvider.Connection.DataConnection.CommitTransaction();
					if (!UseVersioning)
					{
						CommonMethods.LogSynchronization(this.TreeProvider, this, "UPDATEDOC", origAliasPath);
					}
					transactionRollback = 0;
				}
			}
			catch (Exception ex)
			{
				if (transactionRollback == 1)
				{
					this.TreeProvider.Connection.DataConnection.RollbackTransaction();
				}
				if (connectionOpen == 1)
				{
					this.TreeProvider.Connection.DataConnection.Close();
				}
				throw ex;
			}

			if (connectionOpen == 1)
			{
				this.TreeProvider.Connection.DataConnection.Close();
				connectionOpen = 0;
			}
		}

		/// <summary>
		/// Delete the document.
		/// </summary>
		public virtual void Delete()
		{
			int connectionOpen = 0; //0 -> nothing done, 1 - the connection was opened for this transaction
			int transactionRollback = 0; //0-> nothing done, 1 - the transaction was started for this method

			DataSet children = null;
			DataRow row = null;
			object[,] queryPar = new object[1,3];
			object[,] queryParDelete = new object[1, 3];

			if (this.TreeProvider.Connection.DataConnection.IsOpen())
			{
				connectionOpen = 0; //if connection was already open before the Delete method was called
			}
			else
			{
				this.TreeProvider.Connection.DataConnection.Open();
				connectionOpen = 1; //the connection was opened by this method and has to be closed
			}
			if (this.TreeProvider.Connection.DataConnection.IsTransaction())
			{
				transactionRollback = 0;
			}
			else
			{
				this.TreeProvider.Connection.DataConnection.BeginTransaction(); //starting new transaction
				transactionRollback = 1;
			}
			mTreeClass.Connection = this.TreeProvider.Connection;
			if (mCoupleClass != null)
			{
				mCoupleClass.Connection = this.TreeProvider.Connection;
			}

			try
			{
				// Get child data
				queryPar[0,0] = "@IDPath";
				queryPar[0,1] = mTreeClass.DataRow["IDPath"];

				// The query returns this node together with its descendants by IDPath; each row is
				// removed first from its document-type table, using ForeignKeyValue, and then from
				// the tree table.
				children = mTreeClass.Connection.ExecuteQuery("CMS.Tree.SelectNodeAndChildNodes", queryPar);

				// Delete child data.
				if (children.Tables.Count > 0)
				{
					foreach (DataRow childrenLoopVariable in children.Tables[0].Rows)
					{
						row = childrenLoopVariable;
						// Any row whose IDPath is "/" is skipped, so the root node is never
						// deleted by this loop.
						if (Convert.ToString(row["IDPath"]) != "/")
						{
							// Update last modified info for parent version history
							if (this.GetValue("CheckedOutVersionHistoryId") != null)
							{
								Kentico.CMS.DataEngine.DataClass vh = new Kentico.CMS.DataEngine.DataClass("cms.versionhistory", Convert.ToInt32(this.GetValue("CheckedOutVersionHistoryId")), this.TreeProvider.Connection);
								if (!vh.IsEmpty())
								{
									vh.SetValue("ModifiedByUserID", this.TreeProvider.UserID);
									vh.Update();
								}
							}
							// Delete all child data
							queryParDelete[0,0] = "@ID";
							queryParDelete[0,1] = row["ForeignKeyValue"];

							// The delete query name is built from the row's own class name, so
							// each descendant is removed from its own document-type table, not
							// from this node's.
							this.TreeProvider.Connection.ExecuteQuery(Convert.ToString(row["ClassName"]) + ".delete", queryParDelete);
							queryParDelete[0,0] = "@ID";
							queryParDelete[0,1] = row["NodeID"];
							this.TreeProvider.Connection.ExecuteQuery("CMS.Tree.delete", queryParDelete);
						}
					}
				}

				CommonMethods.LogEvent(TreeProvider, "I", "CMS Content", "DELETEDOC", Convert.ToInt32(this.mDataRow["NodeID"]), Convert.ToString(this.mDataRow["NamePath"]), "");

				if (transactionRollback == 1)
				{
					this.TreeProvider.Connection.DataConnection.CommitTransaction();
					transactionRollback = 0;
				}

				// Unlike Insert and Update, deletion is logged for synchronization whatever the
				// versioning setting.
				CommonMethods.LogSynchronization(this.TreeProvider, this, "DELETEDOC");
			}
			catch (Exception ex)
			{
				if (transactionRollback == 1)
				{
					this.TreeProvider.Connection.DataConnection.RollbackTransaction();
				}
				if (connectionOpen == 1)
				{
					this.TreeProvider.Connection.DataConnection.Close();
				}
				throw ex;
			}

			if (connectionOpen == 1)
			{
				this.TreeProvider.Connection.DataConnection.Close();
				connectionOpen = 0;
			}
		}


		/// <summary>
		/// Gets the dataset containing child nodes.
		/// </summary>
		public virtual DataSet GetChildNodes()
		{
			return GetChildNodes("");
		}


		/// <summary>
		/// Gets the dataset containing child nodes.
		/// </summary>
		/// <param name="where">WHERE condition.</param>
		public virtual DataSet GetChildNodes(string where)
		{
			return GetChildNodes(where, "");
		}


        /// <summary>
        /// Gets the dataset containing child nodes.
        /// </summary>
        /// <param name="where">WHERE condition.</param>
        /// <param name="orderBy">Order by expression</param>
        public virtual DataSet GetChildNodes(string where, string orderBy)
        {
            string complWhere = null;
            string order = null;
            object[,] queryPar = null;

            // Complete Where condition
            if (string.Compare(where + "", "", false) != 0)
            {
                complWhere = " (ParentNodeID = '" + Convert.ToString(this.DataRow["NodeID"]) + "') and (" + where + ")";
            }
            else
            {
                complWhere = " (ParentNodeID = '" + Convert.ToString(this.DataRow["NodeID"]) + "')";
            }

            // Complete the ORDER BY condition
            if (string.Compare(orderBy + "", "", false) == 0)
            {
                order = " NodeName ASC ";
            }
            else
            {
                order = orderBy;
            }

            return this.TreeProvider.Connection.ExecuteQuery("CMS.Tree.SelectChildNodes", queryPar, complWhere, order);
        }


        #endregion


		#region "Constructors"

		/// <summary>
		/// TreeNode constructor.
		/// </summary>
		public TreeNode(string className)
		{
			mClassName = className;

			// This constructor does not check for a missing class row, unlike the constructor that
			// takes a provider.
			DataRow classRow = ClassInformationProvider.GetClassRow(className, this.TreeProvider);

			mTreeClass = new Kentico.CMS.DataEngine.DataClass("CMS.Tree");
			mTreeClass.DataRow["ClassID"] = classRow["ClassID"];

			if (Convert.ToBoolean(classRow["IsCoupledClass"]))
			{
				mCoupleClass = new Kentico.CMS.DataEngine.DataClass(className);
			}

			BuildDataRow();
		}


		/// <summary>
		/// TreeNode constructor.
		/// </summary>
		public TreeNode(string className, TreeProvider treeProvider)
		{
			DataRow classRow = ClassInformationProvider.GetClassRow(className, treeProvider);
			if ((classRow == null))
			{
				throw new Exception("TreeNode.New error: The specified class \"" + className + "\" cannot be found. Please check the CMSDesk/Metadata folder");
			}

			mClassName = className;
			mTreeProvider = treeProvider;
			mTreeClass = new Kentico.CMS.DataEngine.DataClass("CMS.Tree");
			mTreeClass.DataRow["ClassID"] = classRow["ClassID"];
			mTreeClass.Connection = treeProvider.Connection;

			if (Convert.ToBoolean(classRow["IsCoupledClass"]))
			{
				mCoupleClass = new Kentico.CMS.DataEngine.DataClass(className);
				mCoupleClass.Connection = treeProvider.Connection;
			}

			BuildDataRow();
		}


		/// <summary>
		/// TreeNode constructor.
		/// </summary>
		public TreeNode(DataRow dataRow, string className)
		{
			NewInstanceFromDataRow(dataRow, className, null); //unknown treeProvider instance
		}


        /// <summary>
        /// TreeNode constructor.
        /// </summary>
        public TreeNode(DataRow dataRow, string className, TreeProvider treeProvider)
        {
            NewInstanceFromDataRow(dataRow, className, treeProvider);
        }


		/// <summary>
		/// Loads a new instance of the TreeNode from relational data
		/// </summary>
		protected virtual void NewInstanceFromDataRow(DataRow dataRow, string className, TreeProvider existingTreeProvider)
		{
			DataRow classRow = ClassInformationProvider.GetClassRow(className, existingTreeProvider);

			mOriginalNodeAlias = Convert.ToString(dataRow["NodeAlias"]);
			mOriginalNodeName = Convert.ToString(dataRow["NodeName"]);
			mOriginalAliasPath = Convert.ToString(dataRow["AliasPath"]);
			mOriginalNamePath = Convert.ToString(dataRow["NamePath"]);

			// The caller's row is used directly, not copied, so later SetValue calls change the
			// caller's DataRow.
			mDataRow = dataRow;
			mClassName = className;
			mTreeClass = new Kentico.CMS.DataEngine.DataClass("CMS.Tree");
			if (Convert.ToBoolean(classRow["IsCoupledClass"]))
			{
				mCoupleClass = new Kentico.CMS.DataEngine.DataClass(className);
			}

			UpdateShadowDataRows();

			if (existingTreeProvider == null)
			{
				mTreeClass.Connection = this.TreeProvider.Connection;
				if (mCoupleClass != null)
				{
					mCoupleClass.Connection = this.TreeProvider.Connection;
				}
			}
			else
			{
				this.TreeProvider = existingTreeProvider;
				mTreeClass.Connection = existingTreeProvider.Connection;
				if (mCoupleClass != null)
				{
					mCoupleClass.Connection = existingTreeProvider.Connection;
				}
			}
		}


		/// <summary>
		/// Updates datasets of all classes related to the current node.
		/// </summary>
		protected virtual void UpdateShadowDataRows()
		{
			int i = 0;

			for (i = 0; i <= mTreeClass.DataRow.Table.Columns.Count - 1; i++)
			{
				string columnName = mTreeClass.DataRow.Table.Columns[i].ColumnName;
				// Columns names in data row (used for document data) and current int are equal
				if (mDataRow.Table.Columns[columnName] != null)
				{
					mTreeClass.DataRow[columnName] = mDataRow[columnName];
				}
			}

			if (mCoupleClass != null)
			{
				for (i = 0; i <= mCoupleClass.DataRow.Table.Columns.Count - 1; i++)
				{
					string columnName = mCoupleClass.DataRow.Table.Columns[i].ColumnName;
					// Columns names in data row (used for document data) and current int are equal
					if (mDataRow.Table.Columns[columnName] != null)
					{
						mCoupleClass.DataRow[columnName] = mDataRow[columnName];
					}
				}
			}
		}


		/// <summary>
		/// Builts data row
		/// </summary>
		protected virtual void BuildDataRow()
		{
			DataSet ds = null;
			int i = 0;
			DataColumn column = null;

			// Create the ds with tables for tree and coupled class. If there is no couple class, the one table in ds is NULL with set structure.
			if (mDataRow == null)
			{
				ds = new DataSet();
				ds.Tables.Add(new DataTable());
				ds.Tables[0].Rows.Add(ds.Tables[0].NewRow());
				mDataRow = ds.Tables[0].Rows[0];

				for (i = 0; i <= mTreeClass.DataRow.Table.Columns.Count - 1; i++)
				{
					column = mTreeClass.DataRow.Table.Columns[i];
					mDataRow.Table.Columns.Add(new DataColumn(column.ColumnName, column.DataType));
					mDataRow[column.ColumnName] = mTreeClass.DataRow[i];
				}
				if (mCoupleClass != null)
				{
					for (i = 0; i <= mCoupleClass.DataRow.Table.Columns.Count - 1; i++)
					{
						column = mCoupleClass.DataRow.Table.Columns[i];
						mDataRow.Table.Columns.Add(new DataColumn(column.ColumnName, column.DataType));
						mDataRow[column.ColumnName] = mCoupleClass.DataRow[i];
					}
				}
			}
		}


		/// <summary>
		/// Ensures the unique alias by modifying the node alias if exists.
		/// The result can be: Article2008, Article 2008 (1), Article 2008 (13), etc. For administration purposes, it is useful to know that those two nodes are the same.
		/// </summary>
		/// <param name="parentAliasPath">The parent path.</param>
		protected virtual void EnsureUniqueAlias(string parentAliasPath)
		{
			string rootLevel = null;
			string modifiedNodeAlias = null;
			int counter = 1;
			int charCountToDelete = 0;

			if (parentAliasPath == "/")
			{
				rootLevel = "/";
			}
			else
			{
				rootLevel = parentAliasPath + "/";
			}

			// Get the second-level node
			TreeNode nextLevelNode = this.TreeProvider.SelectSingleNode(rootLevel + Convert.ToString(mDataRow["NodeAlias"]), TreePathTypeEnum.AliasPath);
			// If exists and it is not this node (in case of Insert, originalNodeAlias is empty so the condition is true, in case of Update, the condition checks if the node isn't it self)
			if (nextLevelNode != null && nextLevelNode.mOriginalNodeAlias != this.mOriginalNodeAlias)
			{
				do
				{
					// The suffix length grows with the counter: " (1)" takes 4 characters and "
					// (10)" takes 5. The base is cut to 30 minus that length, so the alias stays
					// within 30 characters before the forbidden characters are replaced.
					charCountToDelete = Strings.Len(" (" + counter + ")");
					// The loop asks the database once per candidate and stops at the first free
					// alias under the same parent.
					modifiedNodeAlias = CheckAliasValue(Strings.Left(Convert.ToString(mDataRow["NodeAlias"]), TreeNode.MAXNAMEALIASLENGTH - charCountToDelete) + " (" + counter + ")");
					counter++;
				} while (!(this.TreeProvider.SelectSingleNode(rootLevel + modifiedNodeAlias, TreePathTypeEnum.AliasPath) == null));

				mDataRow["NodeAlias"] = modifiedNodeAlias;
				mTreeClass.DataRow["NodeAlias"] = mDataRow["NodeAlias"];
			}
		}


		/// <summary>
		/// Ensures the unique name by modifying the node name if exists.
		/// The result can be: Article2008, Article 2008 (1), Article 2008 (13), etc. For administration purposes, it is useful to know that those two nodes are the same.
		/// </summary>
		/// <param name="parentNamePath">The parent path.</param>
		protected virtual void EnsureUniqueName(string parentNamePath)
		{
			string rootLevel = null;
			string modifiedNodeName = null;
			int counter = 1;
			int charCountToDelete = 0;

			if (parentNamePath == "/")
			{
				rootLevel = "/";
			}
			else
			{
				rootLevel = parentNamePath + "/";
			}

			// Get the second-level node
			TreeNode nextLevelNode = this.TreeProvider.SelectSingleNode(rootLevel + Convert.ToString(mDataRow["NodeName"]), TreePathTypeEnum.NamePath);

			// If exists and it is not this node (in case of Insert, originalNodeName is empty so the condition is true, in case of Update, the condition checks if the node isn't it self)
			if (nextLevelNode != null && Convert.ToString(nextLevelNode.GetValue("IDPath")) != Convert.ToString(this.GetValue("IDPath")))
			{
				do
				{
					charCountToDelete = Strings.Len(" (" + counter + ")");
					// One more character is reserved here than for the alias. For counter 1 the
					// base is cut to 30 - 4 - 1 = 25 characters before " (1)" is appended.
					modifiedNodeName = CheckNameValue(Convert.ToString(mDataRow["NodeName"]), TreeNode.MAXNAMEALIASLENGTH - charCountToDelete - 1) + " (" + counter + ")";
					counter++;
				} while (!(this.TreeProvider.SelectSingleNode(rootLevel + modifiedNodeName, TreePathTypeEnum.NamePath) == null));

				mDataRow["NodeName"] = modifiedNodeName;
				mTreeClass.DataRow["NodeName"] = mDataRow["NodeName"];
			}
		}


		/// <summary>
		/// Checks whether the new page name is not forbidden in the file system
		/// (and replaces the forbidden characters as is defined in GetForbiddenFileSystemCharacters and GetForbiddenCharactersReplacement methods).
		/// </summary>
		/// <param name="nodeName">The node name to check</param>
		protected virtual string CheckNameValue(object nodeName)
		{
			return CheckNameValue(nodeName, MAXNAMEALIASLENGTH);
		}


		/// <summary>
		/// Checks whether the new page name is not forbidden in the file system
		/// (and replaces the forbidden characters as is defined in GetForbiddenFileSystemCharacters and GetForbiddenCharactersReplacement methods).
		/// </summary>
		/// <param name="nodeName">The node name to check</param>
		/// <param name="maxLength">Maximum length of the node name after the operation is done</param>
		public virtual string CheckNameValue(object nodeName, int maxLength)
		{
			string checkedNodeName = null;
			int slashCount = 0;
			int i = 0;

			string cNodeName = (Convert.ToString(nodeName) + "").Trim();

			// Temporary trim string
			checkedNodeName = Strings.Trim(Strings.Left(cNodeName, maxLength));

			// Ensure the name length is shorter than 30 characters even with slashes replaced with entity names in document tree path - 1 slash + 1 space at the end
			for (i = 0; i <= checkedNodeName.Length - 1; i++)
			{
				if (checkedNodeName[i] == '/')
				{
					slashCount++;
				}
			}
			// Every slash later becomes the five-character "&#47;", so four characters per slash
			// are cut to keep the final name within maxLength. For example, 2 slashes with a
			// maxLength of 30 leave 22 characters.
			checkedNodeName = Strings.Left(checkedNodeName, maxLength - (slashCount * 4));

			// Names at or over the limit are shortened to end with " ...", at a space when one
			// falls in the second half, otherwise with "..." joined directly to the cut text.
			if (cNodeName.Length >= maxLength)
			{
				string appendix = " ...";
				int lastIndex = checkedNodeName.LastIndexOf(" ", checkedNodeName.Length - appendix.Length, checkedNodeName.Length - appendix.Length);
				if (lastIndex > (checkedNodeName.Length / 2))
				{
					checkedNodeName = checkedNodeName.Substring(0, lastIndex) + appendix;
				}
				else
				{
					checkedNodeName = checkedNodeName.Substring(0, checkedNodeName.Length - appendix.Length + 1) + appendix.Substring(1);
				}
			}
			else
			{
				// Trim string the 2nd time because there could be an entity replaced slash+space at the end
				checkedNodeName = checkedNodeName.Trim();
			}

			// Replace slashes with entities
			checkedNodeName = checkedNodeName.Replace("/", "&#47;");

			return checkedNodeName;
		}


		/// <summary>
		/// Checks whether the new page alias is not forbidden in the file system
		/// (and replaces the forbidden characters as is defined in GetForbiddenFileSystemCharacters and GetForbiddenCharactersReplacement methods).
		/// </summary>
		/// <param name="nodeAlias">The Alias value to be checked</param>
		public virtual string CheckAliasValue(object nodeAlias)
		{
			int i = 0;
			string checkedNodeAlias = "";

			checkedNodeAlias = Strings.Trim(Strings.Left(Convert.ToString(nodeAlias) + "", MAXNAMEALIASLENGTH));
			for (i = 0; i <= this.GetForbiddenFileSystemCharacters().Length - 1; i++)
			{
				// Every forbidden character, including any added in configuration, is replaced one
				// by one with the single replacement character.
				checkedNodeAlias = Strings.Replace(checkedNodeAlias, "" + this.GetForbiddenFileSystemCharacters()[i], Convert.ToString(this.GetForbiddenCharactersReplacement()), 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
			}

			return checkedNodeAlias;
		}


		/// <summary>
		/// Checks whether the new page URL path value is not forbidden in the file system
		/// (and replaces the forbidden characters as is defined in GetForbiddenFileSystemCharacters and GetForbiddenCharactersReplacement methods).
		/// </summary>
		/// <param name="urlPath">The URL path to check</param>
		public virtual string CheckUrlPath(object urlPath)
		{
			if ((urlPath == null) || (urlPath == DBNull.Value))
			{
				return "";
			}

			int i = 0;
			string checkedUrlPath = null;

			// Copy forbidden characters and remove characters allowed in URL but forbidden in file system
			string forbiddenFileSystem = this.GetForbiddenFileSystemCharacters();
			// The characters "%", "." and "/" are legal in a URL, so they are dropped from the
			// forbidden set for URL paths only.
			forbiddenFileSystem = forbiddenFileSystem.Replace("%", "");
			forbiddenFileSystem = forbiddenFileSystem.Replace(".", "");
			forbiddenFileSystem = forbiddenFileSystem.Replace("/", "");

			checkedUrlPath = Convert.ToString(urlPath) + "";

			// Remove double-dots and remove the last dot (avoid problems with converting it to file system)
			checkedUrlPath = System.Text.RegularExpressions.Regex.Replace(checkedUrlPath, @"\.\.+", ".").TrimEnd(new char[] { '.' });

			checkedUrlPath = Strings.Trim(Strings.Left(checkedUrlPath, MAXURLPATHLENGTH));
			for (i = 0; i <= forbiddenFileSystem.Length - 1; i++)
			{
				checkedUrlPath = Strings.Replace(checkedUrlPath, "" + forbiddenFileSystem[i], Convert.ToString(this.GetForbiddenCharactersReplacement()), 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
			}

			return checkedUrlPath;
		}


		/// <summary>
		/// Gets the characters that cannot be used in the file system (configurable by adding a string to appsettings CMSForbiddenFileSystemCharacters).
		/// </summary>
        protected virtual string GetForbiddenFileSystemCharacters()
        {
            // The configured characters are appended to the built-in set, and when the setting is
            // absent only the built-in set is used.
            return TreeNode.FORBIDDENFILESYSTEMVALUES + ConfigurationManager.AppSettings["CMSForbiddenFileSystemCharacters"];
        }

        /// <summary>
        /// Gets the characters that should be used as a replacement if an unallowed character is detected in a file or directory path.
        /// The default is "_", but this can be overriden in web.config by adding a string to appsettings CMSForbiddenCharactersReplacement
        /// The first character of the string is used for replacement
        /// </summary>
        protected virtual char GetForbiddenCharactersReplacement()
        {
            if (ConfigurationManager.AppSettings["CMSForbiddenCharactersReplacement"] == null || ConfigurationManager.AppSettings["CMSForbiddenCharactersReplacement"].Trim() == "")
            {
                return '_';
            }
            // Only the first character of the setting is used, and a value of only spaces falls
            // back to "_".
            return ConfigurationManager.AppSettings["CMSForbiddenCharactersReplacement"].ToCharArray()[0];
        }

        /// <summary>
        /// Gets the config value
        /// </summary>
        /// <param name="key">Key</param>
        private string GetConfig(string key)
        {
            if (ConfigurationManager.AppSettings[key] == null)
            {
                return "";
            }
            return ConfigurationManager.AppSettings[key];
        }


        /// <summary>
        /// Removes the culture path from path
        /// </summary>
        /// <param name="path">Path</param>
        private string RemoveCultureFromPath(string path)
        {
            if (path == null || path == "")
            {
                return "";
            }

            if (GetConfig("CMSUseMultilingualSupport") == "true")
            {
                // The first segment is dropped together with the slash that follows it, so
                // "/en-us/News" becomes "/News".
                return path.Substring(path.Split('/')[1].Length + 1);
            }

            return path;
        }


        public bool UseVersioning
        {
            get
            {
                // This looks up the class row by ClassID on every read, so each access queries
                // class information again.
                return Convert.ToBoolean(ClassInformationProvider.GetClassRow(Convert.ToInt32(GetValue("ClassID")), TreeProvider)["UseVersioning"]);
            }
        }

		#endregion
	}
}
