/*
 * Inserts and updates rows of the CMS.SyncLog data class, each tying a sync task to a server with
 * an error message.
 */
using System;

using Microsoft.VisualBasic;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.Staging
{
	/// <remarks>Kentico sync log manager.</remarks>
	public class SyncLogManager
	{
		public void AddSyncLog(int taskId, int serverId, string errorMessage)
		{
			DataClass DataClass = new DataClass("CMS.SyncLog");
			DataClass.SetValue("SyncTaskID", taskId);
			DataClass.SetValue("SyncServerID", serverId);
			DataClass.SetValue("SyncTimeStamp", DateAndTime.Now);
			// Appending an empty string turns null into empty, so a null or empty message is
			// stored as a database null.
			if (errorMessage + "" != "")
			{
				DataClass.SetValue("syncErrorMessage", errorMessage);
			}
			else
			{
				DataClass.SetValue("SyncErrorMessage", DBNull.Value);
			}
		    DataClass.Insert();
		}
		public void UpdateSyncLog(int syncLogId, string errorMessage)
		{
			// The row is loaded by its ID so Update writes back to it, changing only the error
			// message.
			DataClass DataClass = new DataClass("CMS.SyncLog", syncLogId);
			if (errorMessage + "" != "")
			{
				DataClass.SetValue("SyncErrorMessage", errorMessage);
			}
			else
			{
                DataClass.SetValue("SyncErrorMessage", DBNull.Value);
			}
			DataClass.Update();
		}
	}
}
