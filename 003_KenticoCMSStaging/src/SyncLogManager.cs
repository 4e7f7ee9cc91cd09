using System;
using Kentico.CMS.DataEngine;
using Microsoft.VisualBasic;

namespace Kentico.CMS.Staging
{
    /// <summary>
    /// Manager of synchronization logs - database communication
    /// </summary>
    public class SyncLogManager
    {
        /// <summary>
        /// Adds synchronization log
        /// </summary>
        /// <param name="taskId">Synchronization task ID</param>
        /// <param name="serverId">Synchronization server ID</param>
        /// <param name="errorMessage">Error message (if any error has occured)</param>
        public void AddSyncLog(int taskId, int serverId, string errorMessage)
        {
            // Log the result
            DataClass SyncLog = new DataClass("CMS.SyncLog");
            // The log row links the task, the server and the time of the attempt.
            SyncLog.SetValue("SyncTaskID", taskId);
            SyncLog.SetValue("SyncServerID", serverId);
            SyncLog.SetValue("SyncTimeStamp", DateAndTime.Now);

            if ((errorMessage + "") != "")
            {
                // The column name here is written in a different case from the other branch.
                SyncLog.SetValue("syncErrorMessage", errorMessage);
            }
            else
            {
                // DBNull stores SQL NULL, so an empty message and a null message both leave no
                // error text.
                SyncLog.SetValue("SyncErrorMessage", System.DBNull.Value);
            }

            SyncLog.Insert();
        }


        /// <summary>
        /// Updates synchronization log
        /// </summary>
        /// <param name="syncLogId">Synchronization log id</param>
        /// <param name="errorMessage">Error message (if any error has occured)</param>
        public void UpdateSyncLog(int syncLogId, string errorMessage)
        {
            // Log the result
            DataClass SyncLog = new DataClass("CMS.SyncLog", syncLogId);
            if ((errorMessage + "") != "")
            {
                SyncLog.SetValue("SyncErrorMessage", errorMessage);
            }
            else
            {
                SyncLog.SetValue("SyncErrorMessage", System.DBNull.Value);
            }
            SyncLog.Update();
        }
    }
}
