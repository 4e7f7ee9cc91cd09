using System;
using System.Data;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.TreeEngine
{
	/// <summary>
	/// Synchronization task manager class
	/// </summary>
	public class SyncTaskManager
	{
		// Private variables
		private TreeProvider mTreeProvider = null;

		/// <summary>
		/// TreeProvider
		/// </summary>
		public TreeProvider TreeProvider
		{
			get
			{
				// A provider is created lazily when none was given or it was set to null.
				if (mTreeProvider == null)
				{
					mTreeProvider = new TreeProvider();
				}
				return mTreeProvider;
			}
            set
            {
                mTreeProvider = value;
            }
		}

		/// <summary>
		/// SyncTaskManager class constructor
		/// </summary>
		/// <param name="treeProvider">Tree provider</param>
		public SyncTaskManager(TreeProvider treeProvider)
		{
			mTreeProvider = treeProvider;
        }

        #region "Task management"

        /// <summary>
        /// Adds synchronization task
		/// </summary>
		/// <param name="taskTitle">Task title</param>
		/// <param name="taskPkValue">Task related object PK value</param>
		/// <param name="taskTimeStamp">Task timestamp</param>
		/// <param name="taskType">Task type</param>
		/// <param name="taskData">Serialized dataset with the task data</param> 
		public void AddSyncTask(string taskTitle, int taskPkValue, DateTime taskTimeStamp, string taskType, string taskData)
		{
			int taskId = 0;
            // The task list is filtered only by the related object's PK value, using a
            // concatenated where condition.
            DataSet tasks = TreeProvider.Connection.ExecuteQuery("cms.synctask.selectlist", null, "taskPkValue=" + taskPkValue);

            if ((tasks != null) && (tasks.Tables.Count > 0))
            {
                foreach (DataRow row in tasks.Tables[0].Rows)
                {
                    switch (Convert.ToString(row["TaskType"]).ToLower())
                    {
                        case "updatedoc":
                            // A new update replaces an older update unless child tasks exist for
                            // the node; a new delete always replaces an older update. Older tasks
                            // of other types are kept.
                            switch (taskType.ToLower())
                            {
                                case "updatedoc":
                                    try
                                    {
                                        if (!this.ChildTasksExist(Convert.ToInt32(row["TaskID"]), taskPkValue))
                                        {
                                            // Remove older tasks
                                            this.DeleteTask(Convert.ToInt32(row["TaskID"]));
                                        }
                                    }
                                    catch
                                    {
                                    }
                                    break;

                                case "deletedoc":
                                    // Remove older tasks
                                    this.DeleteTask(Convert.ToInt32(row["TaskID"]));
                                    break;
                            }
                            break;
                    }
                }
            }

			// Insert task
			DataClass taskObj = new DataClass("CMS.SyncTask", TreeProvider.Connection);
			taskObj.SetValue("TaskTitle", taskTitle);
			taskObj.SetValue("TaskPkValue", taskPkValue);
			taskObj.SetValue("TaskTimeStamp", taskTimeStamp);
			taskObj.SetValue("TaskType", taskType);
			taskObj.SetValue("TaskData", taskData);
			taskObj.Insert();

			// The ID is read back after Insert and used to create one status record per target
			// server.
			taskId = Convert.ToInt32(taskObj.GetValue("TaskID"));

			// Set default task state to all target servers
			SetSyncStatus(taskId, "NEW");
		}


        /// <summary>
        /// Determines whether child tasks for specified node exist
        /// </summary>
        /// <param name="taskid">Task ID</param>
        /// <param name="nodeid">Node ID</param>
        private bool ChildTasksExist(int taskid, int nodeid)
        {
            Object[,] QueryParams = new object[1, 3];

            // Parameter - Task ID
            QueryParams[0, 0] = "@TaskID";
            QueryParams[0, 1] = taskid;

            // Child tasks are matched by the node ID as a segment of IDPath, e.g. node 12 matches
            // "/1/12/40/" but not "/1/120/".
            DataSet tasks = TreeProvider.Connection.ExecuteQuery("cms.synctask.selectchildtasks", QueryParams, "IDPath LIKE '%/" + Convert.ToString(nodeid) + "/%'");

            if ((tasks != null) && (tasks.Tables.Count > 0) && (tasks.Tables[0].Rows.Count > 0))
            {
                return true;
            }

            return false;
        }


		/// <summary>
		/// Deletes synchronization task
		/// </summary>
		/// <param name="taskId">Task id</param>
		public void DeleteTask(int taskId)
		{
			Object[,] QueryParams = new object[1, 3];

			// Parameter - Task Id
			QueryParams[0, 0] = "@ID";
			QueryParams[0, 1] = taskId;

			TreeProvider.Connection.ExecuteQuery("cms.synctask.deletetask", QueryParams);
		}


		/// <summary>
		/// Deletes server entry
		/// </summary>
		/// <param name="serverId">Server id</param>
		public void DeleteServer(int serverId)
		{
			Object[,] QueryParams = new object[1, 3];

			// Parameter - Server Id
			QueryParams[0, 0] = "@ID";
			QueryParams[0, 1] = serverId;

			TreeProvider.Connection.ExecuteQuery("cms.syncserver.deleteserver", QueryParams);
		}


		/// <summary>
		/// Deletes all synchronization tasks
		/// </summary>
		public void DeleteAllTasks()
		{
			DataSet tasks = TreeProvider.Connection.ExecuteQuery("cms.synctask.selectalltasks", null);

			if ((tasks != null) && (tasks.Tables.Count > 0))
			{
				foreach (DataRow row in tasks.Tables[0].Rows)
				{
					DeleteTask(Convert.ToInt32(row["TaskID"]));
				}
			}
		}


		public void DeleteInvalidTasks()
		{
		}


        #endregion



		#region "Synchronization management"


		/// <summary>
		/// Sets task sync status to all sync servers.
		/// </summary>
		/// <param name="taskId">Task id</param>
		/// <param name="taskStatusCode">Status code</param>
		public void SetSyncStatus(int taskId, string taskStatusCode)
		{
			DataSet servers = TreeProvider.Connection.ExecuteQuery("cms.syncserver.selectallservers", null);

			if ((servers != null) && (servers.Tables.Count > 0))
			{
				foreach (DataRow row in servers.Tables[0].Rows)
				{
					SetSyncStatus(taskId, Convert.ToInt32(row["ServerID"]), taskStatusCode);
				}
			}
		}


		/// <summary>
		/// Sets task sync status to specific sync server.
		/// </summary>
		/// <param name="taskId">Task id</param>
		/// <param name="serverId">Server id</param>
		/// <param name="taskStatusCode">Status code</param>
		public void SetSyncStatus(int taskId, int serverId, string taskStatusCode)
		{
			// Get the record
			DataSet sync = TreeProvider.Connection.ExecuteQuery("cms.synchronization.selectlist", null, "TaskID=" + taskId + " AND ServerID=" + serverId);
	
			// Only the first matching record is updated; with no record a new one is inserted, so
			// at most one record per task and server is created here.
			if ((sync != null) && (sync.Tables.Count > 0) && (sync.Tables[0].Rows.Count > 0))
			{
				// Update
				DataRow updateRow = sync.Tables[0].Rows[0];
				DataClass updateObj = new DataClass("CMS.Synchronization", updateRow);
				updateObj.SetValue("SyncStatus", taskStatusCode);
				updateObj.Update();
			}
			else
			{
				// Insert
				DataClass insertObj = new DataClass("CMS.Synchronization");
				insertObj.SetValue("ServerID", serverId);
				insertObj.SetValue("TaskID", taskId);
				insertObj.SetValue("SyncStatus", taskStatusCode);
				insertObj.Insert();
			}

			// Approve on server approval
			if (taskStatusCode.ToLower() == "approved")
			{
				Object[,] QueryParams = new object[2, 3];

				// Parameters - Task ID and Server ID
				QueryParams[0, 0] = "@TaskID";
				QueryParams[0, 1] = taskId;
				QueryParams[1, 0] = "@ServerID";
				QueryParams[1, 1] = serverId;

				// Approve
				TreeProvider.Connection.ExecuteQuery("cms.synctask.approveprevioustasks", QueryParams);
			}
		}

		/// <summary>
		/// Prepares complete synchronization (of all current nodes).
		/// </summary>
		/// <param name="startingAliasPath">Web site path where the synchronization should be started</param>
		public void PrepareCompleteSync(string startingAliasPath)
		{
			// Appending "" turns a null path into an empty string.
			startingAliasPath += "";

			// The root or an empty path has no node of its own, so only its descendants get tasks.
			if (startingAliasPath != "/" && startingAliasPath != "")
			{
				// Create update task for this node only
				TreeNode node = TreeProvider.SelectSingleNode(startingAliasPath, TreePathTypeEnum.AliasPath);
				if (node != null)
				{
					// Synchronize node
					CommonMethods.LogSynchronization(TreeProvider, node, "UPDATEDOC");
				}
			}

			// Create additional task for every child node
			if (!startingAliasPath.EndsWith("/"))
			{
				startingAliasPath += "/";
			}

			// "_%" wants at least one character after the slash, so the root ("/") is not among its own descendants.
			// Ordering by level then ID logs parents before their children.
			DataSet children = TreeProvider.SelectNodes(startingAliasPath + "_%", TreePathTypeEnum.AliasPath, "", "", "NodeLevel, NodeID");

			if ((children != null) && (children.Tables.Count > 0))
			{
				foreach (DataRow row in children.Tables[0].Rows)
				{
					// Create a sync node
					TreeNode node = TreeProvider.SelectSingleNode(Convert.ToString(row["IDPath"]), TreePathTypeEnum.IDPath);
					if (node != null)
					{
						// Synchronize node
						CommonMethods.LogSynchronization(TreeProvider, node, "UPDATEDOC");
					}
				}
			}
		}


		/// <summary>
		/// Prepares complete synchronization (of all nodes).
		/// </summary>
		public void PrepareCompleteSync()
		{
			// Delete tasks
			this.DeleteAllTasks();

			// Prepare all tasks
			this.PrepareCompleteSync("/");
		}


        /// <summary>
        /// Approves complete synchronization to specified server.
        /// </summary>
        /// <param name="serverId">Server id</param>
        public void ApproveCompleteSync(int serverId)
        {
            DataSet tasks = TreeProvider.Connection.ExecuteQuery("cms.synchronization.selectlist", null, "ServerID=" + serverId);

            if ((tasks != null) && (tasks.Tables.Count > 0))
            {
                foreach (DataRow row in tasks.Tables[0].Rows)
                {
                    this.SetSyncStatus(Convert.ToInt32(row["TaskID"]), serverId, "APPROVED");
                }
            }
        }

        /// <summary>
        /// Approves complete synchronization to all servers.
        /// </summary>
        public void ApproveCompleteSync()
        {
            DataSet servers = TreeProvider.Connection.ExecuteQuery("cms.syncserver.selectallservers", null);

            if ((servers != null) && (servers.Tables.Count > 0))
            {
                foreach (DataRow row in servers.Tables[0].Rows)
                {
                    this.ApproveCompleteSync(Convert.ToInt32(row["ServerID"]));
                }
            }
        }


        /// <summary>
		/// Approves all tasks to all servers.
		/// </summary>
		public void ApproveAllTasks()
		{
			DataSet tasks = TreeProvider.Connection.ExecuteQuery("cms.synctask.selectnotsuccessful", null);

			if ((tasks != null) && (tasks.Tables.Count > 0))
			{
				foreach (DataRow row in tasks.Tables[0].Rows)
				{
					this.SetSyncStatus(Convert.ToInt32(row["TaskID"]), "APPROVED");
				}
			}
		}


		#endregion



    }   
}
