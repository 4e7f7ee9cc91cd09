using System;
using System.Configuration;
using System.Data;
using System.Web;

using Kentico.CMS.DataEngine;
using Kentico.CMS.EventLog;
using Kentico.Commerce;

using Microsoft.VisualBasic;

using Path = System.IO.Path;

namespace Kentico.CMS.TreeEngine
{
	/// <summary>
	/// Summary description for CommonMethods.
	/// </summary>
	public class CommonMethods
	{
		/// <summary>
		/// Writes specified log record
		/// </summary>
		/// <param name="tree">TreeProvider</param>
		/// <param name="eventType">Event type</param>
		/// <param name="source">Event source</param>
		/// <param name="eventCode">Event type</param>
		/// <param name="nodeId">Node id</param>
		/// <param name="nodeNamePath">Node name path</param>
		/// <param name="eventDescription">Event description</param>
		public static void LogEvent(TreeProvider tree, string eventType, string source, string eventCode, int nodeId, string nodeNamePath, string eventDescription)
		{
			EventLogProvider logProvider = new EventLogProvider(tree.Connection);
            // Without an HTTP context, as in scheduled tasks, the user name is loaded from the
            // database and the IP address is left empty.
            if (HttpContext.Current == null) //in case executed from scheduled tasks
            {
                string userName = "";
                if (tree.UserID != 0)
                {
                    DataClass user = new DataClass("cms.user", tree.UserID, tree.Connection);
                    if (!user.IsEmpty())
                    {
                        userName = Convert.ToString(user.GetValue("UserName"));
                    }
                }
                logProvider.LogEvent(eventType, DateAndTime.Now, source, eventCode, tree.UserID, userName, nodeId, nodeNamePath, "", eventDescription);
            }
            else
			    logProvider.LogEvent(eventType, DateAndTime.Now, source, eventCode, tree.UserID, HttpContext.Current.User.Identity.Name, nodeId, nodeNamePath, HttpContext.Current.Request.UserHostAddress, eventDescription);
		}


		/// <summary>
		/// Writes specified log record
		/// </summary>
		/// <param name="tree">TreeProvider</param>
		/// <param name="eventType">Event type</param>
		/// <param name="source">Event source</param>
		/// <param name="eventCode">Event type</param>
		/// <param name="nodeId">Node id</param>
		/// <param name="nodeNamePath">Node name path</param>
		/// <param name="eventDescription">Event description</param>
		/// <param name="userId">User id</param>
		/// <param name="userName">User name</param>
		public static void LogEvent(TreeProvider tree, string eventType, string source, string eventCode, int nodeId, string nodeNamePath, string eventDescription, int userId, string userName)
		{
			EventLogProvider logProvider = new EventLogProvider(tree.Connection);

			string userIp = "";

			if (HttpContext.Current != null)
			{
				userIp = HttpContext.Current.Request.UserHostAddress;
			}

            // If original is not specified, use current user
            if (userId == 0)
            {
                userId = tree.UserID;
            }

			logProvider.LogEvent(eventType, DateAndTime.Now, source, eventCode, userId, userName, nodeId, nodeNamePath, userIp, eventDescription);  
		}


		/// <summary>
		/// Adds synchronzation
		/// </summary>
		/// <param name="tree">TreeProvider</param>
		/// <param name="node">Node the synchronization is related to</param>
		/// <param name="eventCode">Event code</param>
		public static void LogSynchronization(TreeProvider tree, TreeNode node, string eventCode)
		{
			LogSynchronization(tree, node, eventCode, null);
		}


		/// <summary>
		/// Adds synchronzation
		/// </summary>
		/// <param name="tree">TreeProvider</param>
		/// <param name="node">Node the synchronization is related to</param>
		/// <param name="eventCode">Event code</param>
		/// <param name="nodePath">Node path - used to delete</param>
		public static void LogSynchronization(TreeProvider tree, TreeNode node, string eventCode, string nodePath)
		{
			// Nothing is logged unless the CMSStagingLogChanges app setting is "true",
			// case-insensitive.
			if ((ConfigurationManager.AppSettings["CMSStagingLogChanges"] == null) || (ConfigurationManager.AppSettings["CMSStagingLogChanges"].ToLower() != "true"))
			{
				return;
			}
            if ((node == null) || (Convert.ToString(node.GetValue("NodeName")) == ""))
			{
				return;
			}

            // A new provider replaces the one passed in, so the tree argument is not used after
            // this point.
            tree = new TreeProvider();
            SyncTaskManager syncManager = new SyncTaskManager(tree);

			string taskTitle = "";
			int nodeId = Convert.ToInt32(node.GetValue("NodeID"));
			DateTime taskTimeStamp = DateAndTime.Now;

            string taskType = "UPDATEDOC";
            switch (eventCode.ToLower())
			{
				// Update
				case "updatedoc":
				case "publishdoc":
				case "restoredoc":
                case "createdoc":
                    taskType = "UPDATEDOC";
					taskTitle = String.Format(ResMan.GetString("SyncTitle.Update"), Convert.ToString(node.GetValue("AliasPath")));
					break;

				// Delete
				case "deletedoc":
                    taskType = "DELETEDOC";
					taskTitle = String.Format(ResMan.GetString("SyncTitle.Delete"), Convert.ToString(node.GetValue("AliasPath")));
					break;

				// Move
				case "movedoc":
                    taskType = "MOVEDOC";
					taskTitle = String.Format(ResMan.GetString("SyncTitle.Move"), nodePath, Convert.ToString(node.GetValue("AliasPath")));
					break;

				// Unknown event codes create no task.
				default:
					return;
			}

            if (nodePath == null)
            {
                nodePath = Convert.ToString(node.GetValue("AliasPath"));
            }

            // Store previous AliasPath into data row
            if (nodePath != null)
            {
                // Added columns are removed after the XML is taken, so the node's DataRow is left
                // with its original columns; ClassName is left in place.
                node.DataRow.Table.Columns.Add("OldAliasPath");
                node.DataRow.Table.Rows[0]["OldAliasPath"] = nodePath;
            }

            // Store class name
            if (!node.DataRow.Table.Columns.Contains("ClassName"))
            {
                node.DataRow.Table.Columns.Add("ClassName");
                node.DataRow.Table.Rows[0]["ClassName"] = node.ClassName;
            }

            // Store product
            bool isProduct = (node.GetValue("ComProductID") != null);
            if (isProduct)
            {
                try
                {
                    int productID = Convert.ToInt32(node.GetValue("ComProductID"));
                    Product product = new Product(productID);
                    node.DataRow.Table.Columns.Add("ComProductData");
                    node.DataRow.Table.Rows[0]["ComProductData"] = product.DataRow.Table.DataSet.GetXml();
                }
                catch
                {
                }
            }

            // Store document relationships
            if (eventCode.ToLower() == "updatedoc")
            {
                GeneralConnection conn = new GeneralConnection();
                object[,] QueryParams = new object[1, 3];

                // Parameter - node ID
                QueryParams[0, 0] = "@NodeID";
                QueryParams[0, 1] = nodeId;

                // Get data
                DataSet rels = conn.ExecuteQuery("CMS.Relationship.SelectRelationshipsSync", QueryParams);
                if ((rels != null) && (rels.Tables.Count > 0) && (rels.Tables[0].Rows.Count > 0))
                {
                    // Copy the relationships data
                    DataTable table = rels.Tables[0];
                    // The table is detached from its dataset first, because a DataTable can belong
                    // to only one DataSet.
                    rels.Tables.Clear();
                    table.TableName = "CMS_Relationships";
                    node.DataRow.Table.DataSet.Tables.Add(table);
                }
            }

            // Get xml to store
            string taskData = null;
            taskData = node.DataRow.Table.DataSet.GetXml();

            // Remove items from the dataset
            if (nodePath != null)
            {
                node.DataRow.Table.Columns.Remove("OldAliasPath");
            }
            if (isProduct && node.DataRow.Table.Columns.Contains("ComProductData"))
            {
                node.DataRow.Table.Columns.Remove("ComProductData");
            }
            if (node.DataRow.Table.DataSet.Tables["CMS_Relationships"] != null)
            {
                node.DataRow.Table.DataSet.Tables.Remove("CMS_Relationships");
            }

            // Log the sync task
            syncManager.AddSyncTask(taskTitle, nodeId, taskTimeStamp, taskType, taskData);
        }


        /// <summary>
		///  Gets flag if use multilingual support.
		/// </summary>
		public static bool UseMultilingualSupport()
		{
			// Check the web config key
			if (Strings.Trim(Strings.LCase(Convert.ToString(ConfigurationManager.AppSettings["CMSUseMultilingualSupport"]))) == "true")
			{
				return true;
			}
			return false;
		}


		/// <summary>
		///  Gets default culture string from the web config
		/// </summary>
		public static string GetDefaultCulture()
		{
			// Appending "" returns an empty string when the setting is missing.
			return ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "";
		}
	}
}
