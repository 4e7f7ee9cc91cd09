using System;
using System.Configuration;
using System.Data;
using System.Collections;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Threading;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.Staging
{
	/// <summary>
	/// Client methods for override by client instance
	/// </summary>
	[WebServiceBindingAttribute(Name = "SyncClientSoap", Namespace="http://www.contoso.com/")]
	public class SyncClient : System.Web.Services.Protocols.SoapHttpClientProtocol {
	
	    // Proxies object - containing SyncClientProxy objects
	    private static Hashtable proxies = new Hashtable();

        private TreeProvider mTreeProvider;

        protected GeneralConnection mConnection;

        #region "Public properties"
		/// <summary>
		/// Tree provider
		/// </summary>
        public TreeProvider TreeProvider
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
                mTreeProvider = value;
            }
        }


        /// <summary>
        /// Gets synchronization proxy for specific server
        /// </summary>
        /// <param name="serverId">ServerID to get proxy for</param>
        private SyncClientProxy GetProxy(int serverId)
        {
            // The cache is only read here; a newly built proxy is never stored in it, so each call
            // builds a fresh proxy for the server.
            SyncClientProxy proxy = (SyncClientProxy)proxies[serverId];

            if (proxy == null)
            {
                // A DataClass built by a constructor is never null, so the null check below always
                // passes; the ServerURL value is taken as it stands.
                DataClass Server = new DataClass("CMS.SyncServer", serverId);

                if (Server != null)
                {
                    proxy = new SyncClientProxy(Convert.ToString(Server.GetValue("ServerURL")));
                }
            }

            return proxy;
        }
        #endregion


        #region "Database and connections"
        /// <summary>
        /// Database connection.
        /// </summary>
        public virtual GeneralConnection Connection
        {
            get
            {
                if (mConnection == null)
                {
                    mConnection = new GeneralConnection();
                }
                return mConnection;
            }
            set
            {
                mConnection = value;
            }
        }
        #endregion


        #region "Sync methods"
        /// <summary>
        /// Runs synchronization task to specified server with username credentials
        /// </summary>
        /// <param name="serverId">Server ID</param>
        /// <param name="taskTitle">Task title</param>
        /// <param name="taskType">Task type</param>
        /// <param name="taskData">Task data</param>
        public string RunTaskUsername(int serverId, string taskTitle, string taskType, string taskData)
        {
            string errorMessage = "";
            SyncClientProxy proxy = null;

            try
            {
                // Get proxy for given server
                proxy = GetProxy(serverId);

                // Username Token
                Microsoft.Web.Services3.Security.Tokens.UsernameToken userToken = null;

                // UserName
                string username = ConfigurationManager.AppSettings["CMSStagingServiceUsername"];

                // Password
                string password = ConfigurationManager.AppSettings["CMSStagingServicePassword"];
                // The configured password is SHA1-hashed over its UTF-16 (Encoding.Unicode) bytes
                // and Base64-encoded, and that string is sent as the password. The receiving side
                // must hash the stored password the same way for the digest to match.
                System.Security.Cryptography.SHA1CryptoServiceProvider hash = new System.Security.Cryptography.SHA1CryptoServiceProvider();
                byte[] passwordBytes = System.Text.Encoding.Unicode.GetBytes(password);
                byte[] passwordHash = hash.ComputeHash(passwordBytes);
                password = Convert.ToBase64String(passwordHash);
                // SendHashed sends a digest of the already-hashed password with a nonce and
                // creation time, so the plain password never goes over the wire.
                userToken = new Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendHashed);

                // Set credentials
                proxy.SetClientCredential<Microsoft.Web.Services3.Security.Tokens.UsernameToken>(userToken);
                // Set policy
                proxy.SetPolicy("ClientPolicy");
                // The timeout is in milliseconds, so 60000 gives each remote call 60 seconds.
                proxy.Timeout = 60000;

                // The remote service returns an empty string or null on success and error text on
                // failure. Callers rely on that to set the task status.
                errorMessage = proxy.ProcessSyncTask(taskTitle, taskType, taskData);
            }
            catch (Exception ex)
            {
                // Exceptions are turned into a returned message rather than rethrown, so a failed
                // call is logged and marked FAILED like a remote error.
                errorMessage = ex.Message + ": " + ex.StackTrace;
            }

            return errorMessage;
        }


        /// <summary>
        /// Runs synchronization task to specified server with X509 certificate credentials
        /// </summary>
        /// <param name="serverId">Server ID</param>
        /// <param name="taskTitle">Task title</param>
        /// <param name="taskType">Task type</param>
        /// <param name="taskData">Task data</param>
        public string RunTaskX509(int serverId, string taskTitle, string taskType, string taskData)
        {
            string errorMessage = null;
            try
            {
                // Get proxy for given server
                SyncClientProxy proxy = GetProxy(serverId);

                // Get the security token
                Microsoft.Web.Services3.Security.Tokens.X509SecurityToken token = Functions.GetClientX509Token();

                if (token == null)
                {
                    // This message goes to the same catch and comes back as the error text, so a
                    // missing certificate marks the task FAILED.
                    throw new System.ApplicationException("Unable to obtain security token.");
                }

                // Set the server credentials
                proxy.SetClientCredential<Microsoft.Web.Services3.Security.Tokens.X509SecurityToken>(token);

                // The policy name must match a policy in the WSE policy configuration; the X509
                // path uses a different policy from the username path.
                proxy.SetPolicy("ClientX509Policy");
                proxy.Timeout = 60000;

                errorMessage = proxy.ProcessSyncTask(taskTitle, taskType, taskData);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message + ": " + ex.StackTrace;
            }

            return errorMessage;
        }


        /// <summary>
        /// Synchronzes the passed task to the specified server.
        /// </summary>
        /// <param name="taskId">TaskID</param>
        /// <param name="serverId">Destination server ID</param>
        public string RunSyncTask(int taskId, int serverId)
        {
            string errorMessage = null;

            // Get the task data
            DataClass TaskData = new DataClass("CMS.SyncTask", taskId);

            // Settings are compared case-insensitively; only the exact text "true" selects
            // certificates, and any other value or a missing setting falls back to the username
            // token.
            if (TaskData != null)
            {
                // Call the web service
                if ((ConfigurationManager.AppSettings["CMSStagingServiceUseX509Certificates"] != null) && (ConfigurationManager.AppSettings["CMSStagingServiceUseX509Certificates"].ToLower() == "true"))
                {
                    errorMessage = RunTaskX509(serverId, Convert.ToString(TaskData.GetValue("TaskTitle")), Convert.ToString(TaskData.GetValue("TaskType")), Convert.ToString(TaskData.GetValue("TaskData")));
                }
                else
                {
                    // Get the username and password from the configuration
                    errorMessage = RunTaskUsername(serverId, Convert.ToString(TaskData.GetValue("TaskTitle")), Convert.ToString(TaskData.GetValue("TaskType")), Convert.ToString(TaskData.GetValue("TaskData")));
                }

                // Log information
                SyncLogManager slm = new SyncLogManager();
                // A log row is written for every attempt, success or failure, before the status
                // changes.
                slm.AddSyncLog(taskId, serverId, errorMessage);

                // Update the sync status of the task as well.
                SyncTaskManager stm = new SyncTaskManager(TreeProvider);
                // Appending "" makes null and empty count the same, so both mean success.
                if ((errorMessage + "") != "")
                {
                    stm.SetSyncStatus(taskId, serverId, "FAILED");
                }
                else
                {
                    stm.SetSyncStatus(taskId, serverId, "SUCCESSFUL");
                }
            }

            return errorMessage;
        }


        /// <summary>
        /// Synchronzes the task to all the target servers
        /// </summary>
        /// <param name="taskId">TaskID</param>
        /// <param name="approvedOnly">If true, only "Approved" tasks should be processed</param>
        public string RunSyncTask(int taskId, bool approvedOnly)
        {
            // Get the Task servers
            string where = "TaskID=" + taskId;
            // approvedOnly limits the run to APPROVED rows; otherwise FAILED rows are retried as
            // well.
            if (approvedOnly)
            {
                where += " AND SyncStatus='APPROVED'";
            }
            else
            {
                where += " AND (SyncStatus='APPROVED' OR SyncStatus='FAILED')";
            }

            DataSet Servers = Connection.ExecuteQuery("cms.synchronization.selectlist", null, where, "TaskID ASC");

            string errorMessage = null;

            // Check the results
            if ((Servers != null) && (Servers.Tables.Count > 0))
            {
                // Servers are processed in order and the first failure stops the loop, so later
                // servers for this task are left untouched until the next run.
                foreach (DataRow row in Servers.Tables[0].Rows)
                {
                    // Update the server
                    errorMessage = RunSyncTask(taskId, Convert.ToInt32(row["ServerID"]));

                    // We ran into a problem so exit with an error
                    if ((errorMessage + "") != "")
                    {
                        return errorMessage;
                    }
                }
            }

            // Returns null when every server succeeded or when no rows matched.
            return null;
        }


        /// <summary>
        /// Runs all tasks accelerated for a specific server
        /// </summary>
        /// <param name="serverID">Server ID</param>
        /// <param name="approvedonly">If true, only runs "Approved" tasks, otherwise both "Approved" and "Failed" tasks</param>
        public void RunSynchronization(int serverID, bool approvedonly)
        {
            // Get the Task servers
            string where = "ServerID=" + serverID;
            if (approvedonly)
            {
                where += " AND SyncStatus='APPROVED'";
            }
            else
            {
                where += " AND (SyncStatus='APPROVED' OR SyncStatus='FAILED')";
            }
            // Tasks run in ascending TaskID order so older changes reach the server first. A
            // failed task does not stop the loop; its status records the failure.
            DataSet Tasks = Connection.ExecuteQuery("cms.synchronization.selectlist", null, where, "TaskID ASC");

            // Check the results
            if ((Tasks != null) && (Tasks.Tables.Count > 0))
            {
                // Loop through the data set for every row
                foreach (DataRow row in Tasks.Tables[0].Rows)
                {
                    // Update the server
                    RunSyncTask(Convert.ToInt32(row["TaskID"]), serverID);
                }
            }
        }

        /// <summary>
        /// Runs all tasks accelerated for all servers
        /// </summary>
        /// <param name="approvedOnly">If true, only runs "Approved" tasks, otherwise runs both "Approved" and "Failed" tasks</param>
        public void RunSynchronization(bool approvedOnly)
        {
            // Get the Task servers
            DataSet servers_ds = Connection.ExecuteQuery("cms.syncserver.selectallservers", null);

            // Check the results
            if ((servers_ds != null) && (servers_ds.Tables.Count > 0))
            {
                // Loop through the data set for every row
                foreach (DataRow row in servers_ds.Tables[0].Rows)
                {
                    // Update the server
                    RunSynchronization(Convert.ToInt32(row["ServerID"]), approvedOnly);
                }
            }
        }
        #endregion
    }
}
