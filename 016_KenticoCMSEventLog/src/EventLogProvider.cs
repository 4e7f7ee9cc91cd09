using System;
using System.Data;
using System.Configuration;
using System.Security.Principal;
using System.Data.SqlClient;
using Kentico.CMS;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.EventLog
{  
/// <summary>
/// EventLogProvider encapsulates methods that support creating and managing the cms_eventlog table
/// </summary>
public class EventLogProvider 
{    
    protected GeneralConnection mConnection = null;


    public EventLogProvider() {}

    ///<param name="conn"></param>
    public EventLogProvider(GeneralConnection conn) 
    {
        mConnection = conn;
    }

    /// <param name="userID"></param>
    /// <param name="userName"></param>
    public void ClearEventLog(int userID, string userName, string ipAddress)
    {
        // Clear cms_eventLog table and log it in the eventlog.
        GeneralConnection.DataConnection.Open();
        // The clear and its own log entry form one unit of work.
        GeneralConnection.DataConnection.BeginTransaction();
        try
        {
            GeneralConnection.ExecuteQuery("cms.eventlog.clearevents", null);
            // Runs after the delete inside the same transaction, so the CLEARLOG entry is the one
            // row left and is rolled back with the clear if either fails. If CMSLogEvents is
            // "false", the table is still cleared but no entry is written.
            LogEvent(Convert.ToString('I'), DateTime.Now, "CMS-Administration", "CLEARLOG", userID, userName, 0, null, ipAddress, "");
            GeneralConnection.DataConnection.CommitTransaction();
        }
        catch
        {
            // Undoes the delete as well, so a failed log insert never leaves an emptied table
            // behind; the original exception is rethrown.
            GeneralConnection.DataConnection.RollbackTransaction(); 
            throw;
        }
        finally
        {
            // Runs on success and failure alike, so the connection opened above is always closed.
            GeneralConnection.DataConnection.Close();
        }
    }


    /// <param name="eventID"></param>
    public DataRow GetEvent(int eventID)
    {
        DataClass DC = new DataClass("CMS.EventLog", eventID, GeneralConnection);
        if (DC != null)
        {
            return DC.DataRow;
        }
        else
        {
            return null;
        }
    }

   
    /// <param name="whereCondition"></param>
    /// <param name="orderBy"></param>
    public DataSet GetAllEvents(string whereCondition, string orderBy) 
    {
        DataSet ds = null;
        
        ds = GeneralConnection.ExecuteQuery("cms.eventlog.selectlist", null, whereCondition, orderBy);

        return ds;
    }


    /// <summary>
    /// Log eventlog event
    /// </summary>
    /// <param name="eventType">I = information, E = error, W = warning</param>
    /// <param name="eventTime">Date and Time of the event</param>
    /// <param name="source">Part of the application in which the event occurred</param>
    /// <param name="eventCode">Event code</param>
    public void LogEvent(string eventType, DateTime eventTime, string source, string eventCode)
    {
        // The shorter overloads pass zero IDs and null strings, which end up stored as NULL.
        LogEvent(eventType, eventTime, source, eventCode, 0, null, 0, null, null, null);
    }

    /// <summary>
    /// Log eventlog event
    /// </summary>
    /// <param name="eventType">I = information, E = error, W = warning</param>
    /// <param name="eventTime">Date and Time of the event</param>
    /// <param name="source">Part of the application in which the event occurred</param>
    /// <param name="eventCode">Event code</param>
    /// <param name="userID">User ID</param>
    /// <param name="userName">Username</param>
    public void LogEvent(string eventType, DateTime eventTime, string source, string eventCode, int userID, string userName)
    {
        LogEvent(eventType, eventTime, source, eventCode, userID, userName, 0, null, null, null);
    }

    /// <summary>
    /// Log eventlog event
    /// </summary>
    /// <param name="eventType">I = information, E = error, W = warning</param>
    /// <param name="eventTime">Date and Time of the event</param>
    /// <param name="source">Part of the application in which the event occurred</param>
    /// <param name="eventCode">Event code</param>
    /// <param name="userID">User ID</param>
    /// <param name="userName">Username</param>
    /// <param name="nodeID">Node ID</param>
    /// <param name="nodeNamePath">Node name path</param>
    public void LogEvent(string eventType, DateTime eventTime, string source, string eventCode, int userID, string userName, int nodeID, string nodeNamePath)
    {
        LogEvent(eventType, eventTime, source, eventCode, userID, userName, nodeID, nodeNamePath, null, null);
    }

    /// <summary>
    /// Log eventlog event
    /// </summary>
    /// <param name="eventType">I = information, E = error, W = warning</param>
    /// <param name="eventTime">Date and Time of the event</param>
    /// <param name="source">Part of the application in which the event occurred</param>
    /// <param name="eventCode">Event code</param>
    /// <param name="userID">User ID</param>
    /// <param name="userName">Username</param>
    /// <param name="nodeID">Node ID</param>
    /// <param name="nodeNamePath">Node name path</param>
    /// <param name="ipAddress">IP address of client</param>
    public void LogEvent(string eventType, DateTime eventTime, string source, string eventCode, int userID, string userName, int nodeID, string nodeNamePath, string ipAddress)
    {
       LogEvent(eventType, eventTime, source, eventCode, userID, userName, nodeID, nodeNamePath, ipAddress, null);
    }


    /// <summary>
    /// Log eventlog event
    /// </summary>
    /// <param name="eventType">I = information, E = error, W = warning</param>
    /// <param name="eventTime">Date and Time of the event</param>
    /// <param name="source">Part of the application in which the event occurred</param>
    /// <param name="eventCode">Event code</param>
    /// <param name="userID">User ID</param>
    /// <param name="userName">Username</param>
    /// <param name="nodeID">Node ID</param>
    /// <param name="nodeNamePath">Node name path</param>
    /// <param name="ipAddress">IP address of client</param>
    /// <param name="eventDescription">Event description</param>
    public void LogEvent(string eventType, DateTime eventTime, string source, string eventCode, int userID, string userName, int nodeID, string nodeNamePath, string ipAddress, string eventDescription)
    {
        // Ignore logging events to CMS EventLog
        if ((ConfigurationManager.AppSettings["CMSLogEvents"] != null) && (ConfigurationManager.AppSettings["CMSLogEvents"].Trim().ToLower() == "false"))
        {
            return;
        }

        if (source == null) throw new ArgumentNullException("source");
        if (eventCode == null) throw new ArgumentNullException("eventCode");
        
        // eventType must not be null, since it is upper-cased before checking.
        eventType = eventType.ToUpper();
        if ("IEW".IndexOf(eventType) == -1)
        {
            throw new ArgumentException("Value of eventType parameter is invalid. Only these values are allowed: I = information, E = error, W = warning");  
        }

        object nodeIdObj = null;
        // Zero or negative IDs are stored as database NULL rather than as a number.
        if (nodeID > 0)
        {
            nodeIdObj = nodeID;
        }

        object userIdObj = null;
        if (userID > 0)
        {
            userIdObj = userID;
        }


        // Clear LOG if EventLogLength setting specified
        if ((ConfigurationManager.AppSettings["CMSEventLogLength"] != null) && (ConfigurationManager.AppSettings["CMSEventLogLength"] + "" != ""))
        {
            try
            {
                // The setting is reduced by one: 100 passes "99", 1 passes "0", and 0 or a
                // negative value is clamped to "0".
                int logLength = int.Parse(ConfigurationManager.AppSettings["CMSEventLogLength"]) - 1;
                if (logLength < 0)
                {
                    logLength = 0;
                }                
                GeneralConnection.ExecuteQuery("cms.eventlog.deleteolderlogs", null, logLength.ToString());
            }
            catch (Exception) { }
        }

        // Insert new log
        DataClass DC = new DataClass("CMS.EventLog", GeneralConnection);
        
        DC.SetValue("EventType", eventType);
        DC.SetValue("EventTime", eventTime);
        DC.SetValue("Source", source);
        DC.SetValue("EventCode", eventCode);            
        DC.SetValue("UserID", userIdObj);
        DC.SetValue("UserName", userName);
        DC.SetValue("NodeID", nodeIdObj);
        DC.SetValue("NodeNamePath", nodeNamePath);
        DC.SetValue("IPAddress", ipAddress);
        DC.SetValue("EventDescription", eventDescription);
               
        DC.Insert();
    }


    /// <summary>
    /// Returns general connection object. If not set, new object is created
    /// </summary>
    public GeneralConnection GeneralConnection
    {
        get
        {
            // Creates a default connection on first use and keeps it, so all later calls on this
            // instance share it; assigning null makes the next access create a new one.
            return mConnection != null ? mConnection : (mConnection = new GeneralConnection());
        }
        set
        {
            mConnection = value;
        }
    }
}
}
