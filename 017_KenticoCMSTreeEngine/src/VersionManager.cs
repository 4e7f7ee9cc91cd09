using System;
using System.Web;
using System.Data;
using System.IO;
using System.Xml;
using System.Configuration;

using Microsoft.VisualBasic;
using Kentico.CMS.DataEngine;
using Kentico.DirectoryUtilities;

namespace Kentico.CMS.TreeEngine
{
	#region VersionManager

	/// <summary>
	/// VersionManager class.
	/// </summary>
	public class VersionManager
    {

        #region ProtectedMembers

		// Underlying TreeProvider object
		protected TreeProvider mTreeProvider = null;
        
        #endregion


		#region Public methods

        /// <summary>
        /// TreeProvider corresponding to the site the node belongs to.
        /// </summary>
        public TreeProvider TreeProvider
        {
            // Created on first read when no provider was given, so a null passed to the
            // constructor still yields a usable provider.
            get
            {
                if (this.mTreeProvider == null)
                {
                    this.mTreeProvider = new TreeProvider();
                }
                return this.mTreeProvider;
            }
            set
            {
                this.mTreeProvider = value;
            }
        }
        

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="tree">TreeProvider object (if null, 
		/// new instance of TreeProvider with the default user set is created).</param>
		public VersionManager(TreeProvider tree)
        {            
            this.mTreeProvider = tree;            
        }       


		/// <summary>
		/// Returns initialized node object storing historic version values.
		/// </summary>
		/// <param name="versionHistoryId">ID of the historic version to be retrieved.</param>
        public TreeNode GetVersion(int versionHistoryId)
        {
            TreeNode versionedNode = null;
            DataSet ds = new DataSet();

            // ID 0 means no version; callers such as PublishVersion rely on the null result.
            if (versionHistoryId == 0)
            {
                return null;
            }

            DataClass versionHistory = new DataClass("cms.versionhistory", versionHistoryId, this.TreeProvider.Connection);

            XmlParserContext context = new XmlParserContext(null, null, null, System.Xml.XmlSpace.None);
            // The stored NodeXML is an XML fragment, so it is read as element content with an
            // empty parser context rather than as a full document.
            XmlTextReader reader = new XmlTextReader(Convert.ToString(versionHistory.GetValue("NodeXML")), System.Xml.XmlNodeType.Element, context);
            ds.ReadXml(reader);
            // The class name comes from the class ID stored in the version, not from the current
            // node, so the versioned data is interpreted with the class it was saved under.
            string className = Convert.ToString(Kentico.CMS.TreeEngine.ClassInformationProvider.GetClassRow(Convert.ToInt32(ds.Tables[0].Rows[0]["classid"]), this.TreeProvider)["ClassName"]);
            // BLOB store - pre ContentVersion store
            if (className.ToLower() == "cms.file")
            {
                // A file version serialised through DataSet.GetXml holds its binary as Base64
                // text. The column is replaced with a byte[] column so FileBinary reads back as
                // bytes, which PublishFile casts to byte[].
                if (ds.Tables[0].Columns["filebinary"] != null)
                {
                    byte[] bytes = Convert.FromBase64String(Convert.ToString(ds.Tables[0].Rows[0]["filebinary"]));

                    ds.Tables[0].Columns.Remove("FileBinary");
                    ds.Tables[0].Columns.Add(new DataColumn("FileBinary", System.Type.GetType("System.Byte[]")));
                    ds.Tables[0].Rows[0]["FileBinary"] = bytes;
                }
            }

            // If actual node doesn't exist initialize new TreeNode with nodeID specified in the histori version
            TreeNode actualNode = this.TreeProvider.SelectSingleNode(Convert.ToInt32(versionHistory.GetValue("NodeID")));
            // A deleted document has no current node. The version is then rebuilt on a fresh node
            // of the stored class, carrying only the old NodeID so callers can still find its
            // history.
            if (actualNode == null)
            {
                versionedNode = new TreeNode(className, this.TreeProvider);

                versionedNode.SetValue("NodeID", versionHistory.GetValue("NodeID"));
            }
            // Initialize TreeNode for actual node
            else
            {
                // For an existing document, the current node object itself is overwritten with
                // version values, so the returned node is that same instance.
                versionedNode = actualNode;
            }

            bool isPublished = false;
            foreach (DataColumn col in versionedNode.DataRow.Table.Columns)
            {
                // Exclude values that need to be corrected
                if (ds.Tables[0].Columns[col.ColumnName] != null)
                {
                    // Tree position, ownership, lock, ACL and version-pointer columns keep the
                    // current node's values. A historic copy must not move the document, change
                    // who owns or locks it, or repoint its version links.
                    switch (col.ColumnName.ToLower())
                    {
                        case "nodeid":
                        case "idpath":
                        case "parentnodeid":
                        case "nodelevel":
                        case "foreignkeyvalue":
                        case "checkedoutbyuserid":
                        case "checkedoutversionhistoryid":
                        case "publishedversionhistoryid":
                        case "aclid":
                        case "createdbyuserid":
                        case "modifiedbyuserid":
                        case "owneruserid":
                            break;
                        default:
                            versionedNode.SetValue(col.ColumnName, ds.Tables[0].Rows[0][col.ColumnName]);
                            break;
                    }

                    if (col.ColumnName.ToLower() == "published")
                    {
                        isPublished = true;
                    }
                    else
                    {
                        isPublished = false;
                    }
                }
                else
                {
                    // A column that did not exist when the version was saved is cleared, so no
                    // current value leaks into the historic view.
                    versionedNode.SetValue(col.ColumnName, null);
                }
            }

            // The table is renamed to the lower-case class name so that later GetXml output and
            // class lookups see the versioned class.
            versionedNode.DataRow.Table.TableName = className.ToLower();

            return versionedNode;
        }


		/// <summary>
		/// Saves version of a node for version history purposes. This overload version 
		/// preserves the previous higher-level version code and comment properties.
		/// </summary>
		/// <param name="node">Node to be saved.</param>
		public void SaveVersion(TreeNode node)
        {
            // These marker strings mean "keep the stored value". The overload below writes
            // VersionNumber and VersionComment only when it receives something other than them.
            SaveVersion(node, "###EMPTYVERSIONNUMBER###", "###EMPTYVERSIONCOMMENT###");
        }


		/// <summary>
		/// Saves version of a node for version history purposes. This overload version
		/// allows to override the version code and comment higher-level properties.
		/// </summary>
		/// <param name="node">Node.</param>
		/// <param name="versionNumber">Version number.</param>
		/// <param name="versionComment">Version comment.</param>
        public void SaveVersion(TreeNode node, string versionNumber, string versionComment)
        {
            int ID = 0;
            DataClass versionHistory = null;

            // Check the permission to check in the document
            if (this.TreeProvider.UserID == 0)
            {
                throw new Exception("TreeProvider.ContentVersioning.CheckOut: No user specified.");
            }

            if (node != null)
            {
                TreeNode actualNode = this.TreeProvider.SelectSingleNode(Convert.ToInt32(node.GetValue("NodeID")));

                // The entry overwritten is the one the node currently points to through
                // CheckedOutVersionHistoryID. Saving a version therefore updates that entry in
                // place and does not add a new history row.
                ID = Convert.ToInt32(actualNode.GetValue("CheckedOutVersionHistoryID"));
                versionHistory = new DataClass("cms.versionhistory", ID, this.TreeProvider.Connection);

                versionHistory.SetValue("NodeNamePath", node.GetValue("NamePath"));
                // The whole DataSet of the node is serialised, so every column of the node,
                // including file binaries as Base64, ends up in NodeXML.
                versionHistory.SetValue("NodeXML", node.DataRow.Table.DataSet.GetXml());
                versionHistory.SetValue("ModifiedByUserID", this.TreeProvider.UserID);
                versionHistory.SetValue("ModifiedWhen", DateTime.Now);
                if (versionNumber != "###EMPTYVERSIONNUMBER###")
                {
                    versionHistory.SetValue("VersionNumber", versionNumber);
                }
                if (versionComment != "###EMPTYVERSIONCOMMENT###")
                {
                    versionHistory.SetValue("VersionComment", versionComment);
                }
                versionHistory.SetValue("PublishFrom", node.GetValue("PublishFrom"));
                versionHistory.SetValue("PublishTo", node.GetValue("PublishTo"));

                versionHistory.Update();

                // Update log
                CommonMethods.LogEvent(this.TreeProvider, "I", "CMS Content", "UPDATEDOC", Convert.ToInt32(node.GetValue("NodeID")), Convert.ToString(node.GetValue("NamePath")), "");
            }
            else
            {
                throw new Exception("TreeEngine.ContentVersioning.CheckOut: No node object specified.");
            }
        }


		/// <summary>
		/// Checks out the specified node and initialize version history entry.
		/// </summary>
		/// <param name="nodeId">ID of the node to be checked out.</param>
		/// <param name="versionComment">Version comment.</param>
        public void CheckOut(int nodeId, string versionComment)
        {
            TreeNode node = null;
            int ID = 0;
            DataClass versionHistory = null;
            DataClass actualVersionHistory = null;
            string versionNumber = null;

            // Check the permission to check out the document
            if (this.TreeProvider.UserID == 0)
            {
                throw new Exception("TreeProvider.ContentVersioning.CheckOut: No user specified.");
            }

            // Initialize information about the node from database            
            node = this.TreeProvider.SelectSingleNode(nodeId);

            if (node != null)
            {
                // Check the maximum length of version history
                if (((ConfigurationManager.AppSettings["CMSVersionHistoryLength"] != null) & (ConfigurationManager.AppSettings["CMSVersionHistoryLength"] + "" != "")))
                {
                    // Get actual number of versions kept in version history  
                    int versionHistoryMaxLength = Int32.Parse(ConfigurationManager.AppSettings["CMSVersionHistoryLength"]);
                    // Check the maximum version history value
                    if (versionHistoryMaxLength > 0)
                    {
                        // Minus 1 for new version
                        versionHistoryMaxLength--;
                    }

                    // Delete older versions of node
                    object[,] deleteVersionParams = new object[1, 3];
                    deleteVersionParams[0, 0] = "@nodeid";
                    deleteVersionParams[0, 1] = nodeId;

                    // Pruning runs before the lock check and outside the transaction below, so it
                    // stays in effect even if the check-out then fails.
                    this.TreeProvider.Connection.ExecuteQuery("cms.versionhistory.deleteolderversions", deleteVersionParams, versionHistoryMaxLength.ToString());

                }

                // Check if the node has been checked out by someone else
	                if ((node.GetValue("CheckedOutByUserID") != null & ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] != "false"))
                {
                    throw new Exception("TreeProvider.ContentVersioning.CheckOut: The node has been already checked out.");
                }

                try
                {
                    // Perform the commands below using single database connection, thus allow implicit transaction to be used

                    // Open connection
                    this.TreeProvider.Connection.DataConnection.Open();


                    // Begin transaction
                    this.TreeProvider.Connection.DataConnection.BeginTransaction();

                    // Initialize the VersionNumber attribute - use the last known version for it (if the document has been checked out/in already)
                    if (node.GetValue("CheckedOutVersionHistoryID") != null)
                    {
                        // The new entry copies the XML and version number of the entry the node
                        // last pointed to, so the history row starts as a copy of the last saved
                        // state, not of the live row.
                        actualVersionHistory = new DataClass("cms.versionhistory", Convert.ToInt32(node.GetValue("CheckedOutVersionHistoryID")), this.TreeProvider.Connection);

                        versionNumber = Convert.ToString(actualVersionHistory.GetValue("VersionNumber"));
                    }
                    else
                    {
                        // A document never checked out before starts at "0.0" and is snapshotted
                        // from its current live data.
                        versionNumber = "0.0";
                    }

                    // Save current version in the version history table
                    versionHistory = new DataClass("cms.versionhistory", this.TreeProvider.Connection);

                    versionHistory.SetValue("NodeID", nodeId);
                    versionHistory.SetValue("NodeNamePath", node.GetValue("NamePath"));
                    if (actualVersionHistory == null)
                    {
                        versionHistory.SetValue("NodeXML", node.DataRow.Table.DataSet.GetXml());
                    }
                    else
                    {
                        versionHistory.SetValue("NodeXML", actualVersionHistory.GetValue("NodeXML"));
                    }
                    versionHistory.SetValue("ModifiedByUserID", this.TreeProvider.UserID);
                    versionHistory.SetValue("ModifiedWhen", DateTime.Now);
                    versionHistory.SetValue("VersionNumber", versionNumber);
                    versionHistory.SetValue("VersionComment", versionComment);
                    versionHistory.SetValue("ToBePublished", 0);
                    versionHistory.Insert();

                    // The ID is read after Insert, which fills VersionHistoryID; the node is
                    // pointed at it below.
                    ID = Convert.ToInt32(versionHistory.GetValue("VersionHistoryID"));

                    // Get internal workflow step ID of the document for check-in step later
                    int internalEditStepId = 0;
                    DataClass stepClass = null;
                    if (node.GetValue("WorkflowStepID") != null)
                    {
                        internalEditStepId = Convert.ToInt32(node.GetValue("WorkflowStepID"));
                        stepClass = new DataClass("cms.workflowstep", internalEditStepId, this.TreeProvider.Connection);
                    }

                    // Check whether the workflow step is initialized
                    if ((stepClass == null) || (stepClass.IsEmpty()) || (Convert.ToString(stepClass.GetValue("StepName")).ToLower() == "published"))
                    {
                        DataRow documentClassRow = ClassInformationProvider.GetClassRow(node.ClassName, TreeProvider);

                        if (documentClassRow["WorkflowID"] != null)
                        {
                            int workflowId = Convert.ToInt32(documentClassRow["WorkflowID"]);
                            int stepId = 0;

                            object[,] selectWorkflowStepParams = new object[1, 3];
                            selectWorkflowStepParams[0, 0] = "@workflowid";
                            selectWorkflowStepParams[0, 1] = workflowId;

                            DataSet dsWorkflowStep = this.TreeProvider.Connection.ExecuteQuery("cms.workflowstep.selecteditstep", selectWorkflowStepParams);

                            // If the workflow has no edit step, WorkflowStepID keeps its current
                            // value.
                            if (dsWorkflowStep.Tables[0].Rows.Count > 0)
                            {
                                // Get the internal edit step ID
                                stepId = Convert.ToInt32(dsWorkflowStep.Tables[0].Rows[0]["StepID"]);
                                node.SetValue("WorkflowStepID", stepId);
                            }
                        }
                    }

                    // Save the node
                    node.SetValue("CheckedOutByUserID", this.TreeProvider.UserID);
                    // Lock fields are written last, in the same transaction as the new history
                    // row, so a failure leaves neither the lock nor the entry behind.
                    node.SetValue("CheckedOutWhen", DateTime.Now);
                    node.SetValue("CheckedOutVersionHistoryID", ID);
                    node.Update();

                    CommonMethods.LogEvent(this.TreeProvider, "I", "CMS Content", "CHECKOUT", nodeId, Convert.ToString(node.GetValue("NamePath")), "");

                    // Commit the transaction
                    this.TreeProvider.Connection.DataConnection.CommitTransaction();

                    // Close the connection
                    this.TreeProvider.Connection.DataConnection.Close();
                }
                catch (Exception ex)
                {
                    // Any failure rolls back every write made after BeginTransaction. The original
                    // exception is rethrown, which resets its stack trace.
                    this.TreeProvider.Connection.DataConnection.RollbackTransaction();

                    // Close the connection
                    this.TreeProvider.Connection.DataConnection.Close();

                    // Pass the exception higher
                    throw ex;
                }

            }
            else
            {
                throw new Exception("TreeEngine.ContentVersioning.CheckOut: Specified node does not exist.");
            }
        }


		/// <summary>
		/// Checks in the specified node and create new version in history from node version stored.
		/// </summary>
		/// <param name="nodeId">ID of the node.</param>
		/// <param name="versionNumber">Explicit or NULL version number.</param>
		/// <param name="versionComment">Comment string to be added to version history entry.</param>
        public void CheckIn(int nodeId, string versionNumber, string versionComment)
        {
            int ID = 0;
            TreeNode storedNode = null;
            TreeNode newVersionNode = null;

            // Check the ID of user performing the operation 
            if (this.TreeProvider.UserID == 0)
            {
                throw new Exception("TreeProvider.ContentVersioning.CheckOut: No user specified.");
            }


            // Get TreeNode object for given node ID
            storedNode = this.TreeProvider.SelectSingleNode(nodeId);

            if (storedNode != null)
            {
                // Check if the node has been checked out by specified user
                if ((storedNode.GetValue("CheckedOutByUserID") == null & ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] != "false"))
                {
                    throw new Exception("TreeProvider.ContentVersioning.CheckOut: The node has not been checked out.");
                }

                // The entry being checked in is the one created by CheckOut and edited through
                // SaveVersion.
                ID = Convert.ToInt32(storedNode.GetValue("CheckedOutVersionHistoryID"));

                // Save current state of the node in version history
                // Init with node values overwritten by 'lock' attributes from stored node
                newVersionNode = GetVersion(ID);
                newVersionNode.SetValue("NodeID", storedNode.GetValue("NodeID"));
                newVersionNode.SetValue("CheckedOutByUserID", null);
                newVersionNode.SetValue("CheckedOutWhen", null);
                newVersionNode.SetValue("CheckedOutVersionHistoryID", storedNode.GetValue("CheckedOutVersionHistoryID"));
                newVersionNode.SetValue("ACLID", storedNode.GetValue("AclID"));
                // The version number is computed from the entry's stored number. versionNumber is
                // passed as the old number, which GetNewVersion returns as is when
                // check-in/check-out is in use.
                SaveVersion(newVersionNode, GetNewVersion(ID, versionNumber, false), versionComment);

                // Release the lock
                storedNode.SetValue("CheckedOutByUserID", null);
                storedNode.SetValue("CheckedOutWhen", null);
                

                // The node keeps pointing at the same entry after check-in, so the next CheckOut
                // copies from it.
                storedNode.SetValue("CheckedOutVersionHistoryID", ID);
                storedNode.Update();

                CommonMethods.LogEvent(this.TreeProvider, "I", "CMS Content", "CHECKIN", nodeId, Convert.ToString(storedNode.GetValue("NamePath")), "");
            }
            else
            {
                throw new Exception("TreeEngine.ContentVersioning.CheckOut: No node object specified.");
            }

        }


		/// <summary>
		/// Destroys entire version history of the specified node. The actual node 
		/// itself is kept untouched. Applicable in destroy document action.
		/// </summary>
		/// <param name="nodeId">ID of the existing node for which version history is to 
		/// be destroyed</param>
        public void DestroyNodeHistory(int nodeId)
        {
            string namePath = null;
            TreeNode nodeForLog = null;

            // Obtain the node to log the event correctly
            nodeForLog = this.TreeProvider.SelectSingleNode(nodeId);
            // The node may already be gone; the log entry is then written with a null name path.
            if (nodeForLog != null)
            {
                namePath = Convert.ToString(nodeForLog.GetValue("NamePath"));
            }

            // Destroy the node history (all entries from related table)
            object[,] parameter = new object[1, 3];
            parameter[0, 0] = "@nodeID";
            parameter[0, 1] = nodeId;

            this.TreeProvider.Connection.ExecuteQuery("cms.versionhistory.deletebynodeid", parameter);

            // Log the version destroy action
            CommonMethods.LogEvent(this.TreeProvider, "I", "CMS Content", "DESTROYDOCHISTORY", nodeId, namePath, "");
        }


		/// <summary>
		/// Destroys version history entry and its related pre-content-versioning table 
		/// entries (handled by database triggers).
		/// </summary>
		/// <param name="versionHistoryId"></param>
        public void DestroyVersion(int versionHistoryId)
        {
            // The version is loaded only to get the name path and node ID for the log. An ID of 0
            // makes GetVersion return null, and the next line then throws.
            TreeNode verNode = GetVersion(versionHistoryId);

            string namePath = Convert.ToString(verNode.GetValue("NamePath"));
            int nodeId = Convert.ToInt32(verNode.GetValue("NodeID"));

            // Destroy the version history item (triggers clear the data in pre-content-versioning tables)
            object[,] parameter = new object[1, 3];
            parameter[0, 0] = "@ID";
            parameter[0, 1] = versionHistoryId;

            this.TreeProvider.Connection.ExecuteQuery("cms.versionhistory.delete", parameter);

            // Log the version destroy action
            CommonMethods.LogEvent(this.TreeProvider, "I", "CMS Content", "DESTROYVERSION", nodeId, namePath, "");

        }


		/// <summary>
		/// Publishes version of a node for version history purposes.
		/// </summary>
		/// <param name="versionHistoryId">ID of the version history entry to be published.</param>
        public void PublishVersion(int versionHistoryId)
        {
            bool endConnectionOpen = false;
            bool endTransaction = false;

            // Init actual version
            DataClass versionHistory = new DataClass("cms.versionhistory", versionHistoryId, this.TreeProvider.Connection);

        	TreeNode filenode = null;
            // ID 0 returns without publishing anything, although the history entry object above
            // has already been built.
            if (versionHistoryId == 0)
            {
                return;
            }

            // Initialize old node information
            TreeNode oldNode = GetVersion(versionHistoryId);

            if (oldNode == null)
            {
                throw new Exception("TreeEngine.VersionManager.RestoreVersion: Old node not found.");
            }

            // Get actual node
            TreeNode actualNode = this.TreeProvider.SelectSingleNode(Convert.ToInt32(oldNode.GetValue("NodeID")));

            // A version whose document no longer exists is skipped without error, so
            // PublishAllScheduled can go on to the next version.
            if (actualNode == null)
            {
                return;
            }

            // Get the filenode before update...we remove the file associated with the filenode and replace it with its version history copy if necessary
            if (actualNode.ClassName.ToLower() == "cms.file")
            {
                // The file node is loaded separately before the update, so it keeps the currently
                // published file name and path. PublishFile needs them to delete the old file
                // after the name may change.
                filenode = this.TreeProvider.SelectSingleNode(Convert.ToInt32(oldNode.GetValue("NodeID")));
            }


            // Update the actual node
            DataClass oldPublished = new DataClass("cms.versionhistory", Convert.ToInt32(actualNode.GetValue("PublishedVersionHistoryID")), this.TreeProvider.Connection);

            if (actualNode == null)
            {
                throw new Exception("TreeEngine.VersionManager.RestoreVersion: Node not found: " + Convert.ToInt32(oldNode.GetValue("NodeID")));
            }

            actualNode.SetValue("PublishedVersionHistoryID", versionHistoryId);

            // Iterate through columns and set values
            foreach (DataColumn col in actualNode.DataRow.Table.Columns)
            {
                // Exclude values that should not be corrected in restore action
                if (oldNode.DataRow.Table.Columns[col.ColumnName] != null) // Continue if the column exists
                {
                    // The names are wrapped in semicolons so that only whole column names match.
                    // InStr returns 0 when a name is absent, so only columns not listed are copied
                    // from the version.
                    if (Strings.InStr(";idpath;aliaspath;nodealias;namepath;parentnodeid;nodelevel;modifiedwhen;modifiedbyuserid;owneruserid;checkedoutbyuserid;checkedoutwhen;workflowstepid;checkedoutversionhistoryid;publishedversionhistoryid;foreignkeyvalue;aclid;urlpath;", ";" + col.ColumnName.Trim().ToLower() + ";", CompareMethod.Binary) == 0)
                        actualNode.SetValue(col.ColumnName, oldNode.GetValue(col.ColumnName));
                }
            }

            try
            {
                 // Determine whether connection is to be closed explicitly
                if (this.TreeProvider.Connection.DataConnection.IsOpen() == false)
                {
                    // Perform the commands below using single database connection, thus allow implicit transaction to be used
                    this.TreeProvider.Connection.DataConnection.Open();
                    endConnectionOpen = true;
                }

                // Determine whether connection is to be closed explicitly
                if (this.TreeProvider.Connection.DataConnection.IsTransaction() == false)
                {
                    // Perform the commands below using single database connection, thus allow implicit transaction to be used
                    this.TreeProvider.Connection.DataConnection.BeginTransaction();
                    endTransaction = true;
                }

                actualNode.Update();

                // Set the version attributes
                versionHistory.SetValue("WasPublishedFrom", DateTime.Now);
                // The published entry takes over the node's PublishTo, while the previously
                // published entry is closed at the current time.
                versionHistory.SetValue("PublishTo", actualNode.GetValue("PublishTo"));
                versionHistory.SetValue("ToBePublished", false);
                // Passing true promotes to a major number when numbering is active, for example
                // "0.3" becomes "1.0".
                versionHistory.SetValue("VersionNumber", GetNewVersion(versionHistoryId, Convert.ToString(versionHistory.GetValue("VersionNumber")), true));
                versionHistory.Update();

                if (!oldPublished.IsEmpty())
                {
                    // Set the version attributes
                    oldPublished.SetValue("WasPublishedTo", DateTime.Now);
                    oldPublished.SetValue("PublishTo", DateTime.Now);
                    oldPublished.Update();
                }


               // FileBinary is null when the version holds no file data; the disk copy is then
               // left as it is.
               if (oldNode.ClassName.ToLower() == "cms.file" && oldNode.GetValue("FileBinary") != null)
                {
                    // This function is for publishing a file to the file system
                    // actualNode is the node being published.  filenode is the currentlypublishedversion or the file we are replacing

                    this.PublishFile(actualNode, filenode);
                }


                // Log the activity
                CommonMethods.LogEvent(TreeProvider, "I", "CMS Content", "PUBLISHDOC", Convert.ToInt32(actualNode.GetValue("NodeID")), Convert.ToString(actualNode.GetValue("NamePath")), "");

                // Commit changes
                if (endTransaction)
                {
                    // Synchronization is logged only after a commit done here, so nothing is
                    // logged for a publish whose outer transaction may still roll back.
                    this.TreeProvider.Connection.DataConnection.CommitTransaction();
                    // Log synchronization
                    CommonMethods.LogSynchronization(this.TreeProvider, actualNode, "PUBLISHDOC");

                    endTransaction = false;
                }
            }
            catch (Exception ex)
            {
                // Rollback transaction
                if (endTransaction)
                {
                    this.TreeProvider.Connection.DataConnection.RollbackTransaction();
                }

                // Close connection
                if (endConnectionOpen)
                {
                    this.TreeProvider.Connection.DataConnection.Close();
                }

                // Pass the exception higher
                throw ex;
            }

            // Close connection
            if (endConnectionOpen)
            {
                this.TreeProvider.Connection.DataConnection.Close();
            }
        }


		/// <summary>
		/// Removes the check out attribute, creates and empty version (used when document is new, has never been published).
		/// </summary>
		/// <param name="nodeId">ID of a node to undo checkout.</param>
        public void UndoCheckOut(int nodeId)
        {
            // Get existing node
            TreeNode node = this.TreeProvider.SelectSingleNode(nodeId);
            // The node is read before the transaction, and no check is made that the caller holds
            // the lock.
            int actualVersionHistoryId = Convert.ToInt32(node.GetValue("CheckedOutVersionHistoryID"));

            // Get previous version
            object[,] parameters = new object[1, 3];
            int previousVersionHistoryId = 0;

            DataSet previousVersion = null;

            try
            {
                // Perform the commands below using single database connection, thus allow implicit transaction to be used

                // Open connection
                this.TreeProvider.Connection.DataConnection.Open();

                // Begin transaction
                this.TreeProvider.Connection.DataConnection.BeginTransaction();

                // Destroy current checked version
                DestroyVersion(actualVersionHistoryId);

                parameters[0, 0] = "@NodeID";
                parameters[0, 1] = nodeId;
                previousVersion = this.TreeProvider.Connection.ExecuteQuery("cms.versionhistory.selectlastversionhistory", parameters);

                if (previousVersion.Tables[0].Rows.Count > 0)
                {
                    previousVersionHistoryId = Convert.ToInt32(previousVersion.Tables[0].Rows[0]["VersionHistoryID"]);
                }
                else
                {
                    // Throwing inside the try rolls back the deletion above, so a document with a
                    // single version keeps it.
                    throw new Exception("TreeEngine.VersionManager.UndoCheckOut: There's no previous version to roll back.");
                }

                // Release the document from check-out
                node.SetValue("CheckedOutByUserID", null);
                node.SetValue("CheckedOutWhen", null);
                // The query returns only an existing row, so this branch stays at 0 only if the
                // stored ID is 0.
                if (previousVersionHistoryId == 0)
                {
                    node.SetValue("CheckedOutVersionHistoryID", null);
                }
                else
                {
                    node.SetValue("CheckedOutVersionHistoryID", previousVersionHistoryId);
                }
                node.Update();

                CommonMethods.LogEvent(this.TreeProvider, "I", "CMS Content", "UPDATEDOC", Convert.ToInt32(node.GetValue("NodeID")), Convert.ToString(node.GetValue("NamePath")), "");

                // Commit the transaction
                this.TreeProvider.Connection.DataConnection.CommitTransaction();

                // Close the connection
                this.TreeProvider.Connection.DataConnection.Close();
            }
            catch (Exception ex)
            {
                this.TreeProvider.Connection.DataConnection.RollbackTransaction();

                // Close the connection
                this.TreeProvider.Connection.DataConnection.Close();

                // Pass the exception higher
                throw ex;
            }

        }


		/// <summary>
		/// Rolls back the specified version to the appropriate tables.
		/// </summary>
		/// <param name="versionHistoryId">ID of the version history entry to be rolled back.</param>
        public void RollbackVersion(int versionHistoryId)
        {
            TreeNode filenode = null;
            TreeNode rollbackNode = null;

            // Check the ID of user performing the operation 
            if (this.TreeProvider.UserID == 0)
            {
                throw new Exception("TreeProvider.ContentVersioning.RollbackVersion: No user specified.");
            }

            // Get necessary objects
            GeneralConnection conn = this.TreeProvider.Connection;

            // The entry to roll back to is loaded before the node, because it supplies the node
            // ID.
            DataClass versionHistory = new DataClass("cms.versionhistory", versionHistoryId, conn);

            // Get the actual node
            TreeNode actualNode = this.TreeProvider.SelectSingleNode(Convert.ToInt32(versionHistory.GetValue("NodeID")));

            // Get the filenode before update...we remove the file associated with the filenode and replace it with its version history copy if necessary
            if (actualNode.ClassName.ToLower() == "cms.file")
            {
                filenode = this.TreeProvider.SelectSingleNode(Convert.ToInt32(versionHistory.GetValue("NodeID")));
            }


            // Rolling back is refused while anyone holds the lock, since the node's version
            // pointer is about to change.
            if (actualNode.GetValue("CheckedOutByUserID") != null)
            {
                throw new Exception("TreeProvider.ContentVersioning.RollbackVersion: The version cannot be rolled back since the document is currently checked out.");
            }

            try
            {
                // Perform the commands below using single database connection, thus allow implicit transaction to be used

                // Open connection
                this.TreeProvider.Connection.DataConnection.Open();


                // Begin transaction
                this.TreeProvider.Connection.DataConnection.BeginTransaction();


                // Create a new version
                versionHistory.SetValue("ModifiedWhen", System.DateTime.Now);
                versionHistory.SetValue("ModifiedByUserID", this.TreeProvider.UserID);
                versionHistory.SetValue("ToBePublished", 0);
                versionHistory.SetValue("WasPublishedFrom", null);
                versionHistory.SetValue("WasPublishedTo", null);

                // Inserting the loaded entry writes it as a new row with fresh modification data
                // and cleared publish dates. The old entry stays in history unchanged.
                versionHistory.Insert();

                // Check out the version
                actualNode.SetValue("CheckedOutVersionHistoryID", versionHistory.GetValue("VersionHistoryID"));
                // Only the version pointer is moved; live content changes only when the new entry
                // is published.
                actualNode.Update();

                // restore the file from the filesystem, if available
                if (actualNode.ClassName.ToLower() == "cms.file" && Convert.ToInt32(actualNode.GetValue("PublishedVersionHistoryID")) == versionHistoryId)
                {
                    // The version is reloaded by its original ID, whose XML is the same as the
                    // copy just inserted, so the file on disk matches the rolled-back content.
                    rollbackNode = GetVersion(versionHistoryId);
                    PublishFile(rollbackNode, filenode);
                }

                // update log
                CommonMethods.LogEvent(this.TreeProvider, "I", "CMS Content", "RESTOREDOC", Convert.ToInt32(actualNode.GetValue("NodeID")), Convert.ToString(actualNode.GetValue("NamePath")), "");

                // Try to read the comment to prevent any exception
                try
                {
                    Convert.ToString(versionHistory.GetValue("VersionComment"));
                }
                catch (Exception)
                {
                }

                // Commit the transaction
                this.TreeProvider.Connection.DataConnection.CommitTransaction();

                // Close the connection
                this.TreeProvider.Connection.DataConnection.Close();
            }
            catch (Exception ex)
            {
                // Rollback the transaction
                this.TreeProvider.Connection.DataConnection.RollbackTransaction();

                // Close the connection
                this.TreeProvider.Connection.DataConnection.Close();

                // Pass the exception higher
                throw ex;
            }


            // Get the class row
            DataRow documentClassRow = ClassInformationProvider.GetClassRow(actualNode.ClassName, TreeProvider);

            // The workflow step is reset after the commit, on the connection's own terms, so a
            // failure here does not undo the rollback already committed.
            if (documentClassRow["WorkflowID"] != null)
            {
                int workflowId = Convert.ToInt32(documentClassRow["WorkflowID"]);
                int stepId = 0;

                object[,] selectWorkflowStepParams = new object[1, 3];
                selectWorkflowStepParams[0, 0] = "@workflowid";
                selectWorkflowStepParams[0, 1] = workflowId;

                DataSet dsWorkflowStep = this.TreeProvider.Connection.ExecuteQuery("cms.workflowstep.selecteditstep", selectWorkflowStepParams);

                if (dsWorkflowStep.Tables[0].Rows.Count > 0)
                {
                    // Get the internal edit step ID
                    stepId = Convert.ToInt32(dsWorkflowStep.Tables[0].Rows[0]["StepID"]);

                    // Update the node
                    actualNode.SetValue("WorkflowStepID", stepId);
                    actualNode.Update();
                }
            }
        }


		/// <summary>
		/// Publishes the versions that are set to be published.
		/// </summary>
        public void PublishAllScheduled()
        {
            DataSet versions = null;
            DataRow versionRow = null;

            versions = this.TreeProvider.Connection.ExecuteQuery("cms.versionhistory.selectdocumentstobepublished", (object[,])null);

            // Each publish shares this provider's connection. Because PublishVersion opens and
            // commits only when no transaction is active, each version normally commits on its
            // own, and a failure stops the remaining ones.
            foreach (DataRow row in versions.Tables[0].Rows)
            {
                versionRow = row;
                PublishVersion(Convert.ToInt32(versionRow["VersionHistoryID"]));
            }
        }


		/// <summary>
		/// Restores the deleted node.
		/// Returns the restored node.
		/// </summary>
		/// <param name="versionHistoryId"></param>
        public TreeNode RestoreDeletedNode(int versionHistoryId)
        {
            TreeNode deletedNode;

            // Init actual version
            DataClass versionHistory = new DataClass("cms.versionhistory", versionHistoryId, this.TreeProvider.Connection);

            // Initialize old node information
            deletedNode = GetVersion(versionHistoryId);

            // Check whether the parent node exists
            if (this.TreeProvider.SelectSingleNode(deletedNode.GetParentPath(TreePathTypeEnum.AliasPath), TreePathTypeEnum.AliasPath) == null)
            {
                throw new Exception("TreeEngine.VersionManager.RestoreDeletedNode: The given node cannot be restored because its parent node no longer exists.");
            }

            // Get needed parameters
            object[,] parameters = new object[2, 3];

            int oldNodeId = 0;
            int newNodeId = 0;

            try
            {
                // Perform the commands below using single database connection, thus allow implicit transaction to be used

                // Open connection
                this.TreeProvider.Connection.DataConnection.Open();


                // Begin transaction
                this.TreeProvider.Connection.DataConnection.BeginTransaction();


                // Get the old node ID
                oldNodeId = Convert.ToInt32(deletedNode.GetValue("NodeID"));

                // Insert the node with new ID
                deletedNode.Insert(deletedNode.GetParentPath(TreePathTypeEnum.AliasPath), TreePathTypeEnum.AliasPath);

                // Get the new node ID
                newNodeId = Convert.ToInt32(deletedNode.GetValue("NodeID"));

                // Call procedure to change the ID of the node in version history
                parameters[0, 0] = "@OldNodeID";
                parameters[0, 1] = oldNodeId;
                parameters[1, 0] = "@NewNodeID";
                parameters[1, 1] = newNodeId;
                // History rows are moved from the old ID to the new one in the same transaction,
                // so the restored node keeps its full history.
                this.TreeProvider.Connection.ExecuteQuery("cms.versionhistory.changenodeid", parameters);

                // Update the event log
                CommonMethods.LogEvent(this.TreeProvider, "I", "CMS Content", "RESTOREDOC", Convert.ToInt32(deletedNode.GetValue("NodeID")), Convert.ToString(deletedNode.GetValue("NamePath")), "");

                // Commit the transaction
                this.TreeProvider.Connection.DataConnection.CommitTransaction();

                // Close the connection
                this.TreeProvider.Connection.DataConnection.Close();

                return deletedNode;
            }
            catch (Exception ex)
            {
                // Rollback the transaction
                this.TreeProvider.Connection.DataConnection.RollbackTransaction();

                // Close the connection
                this.TreeProvider.Connection.DataConnection.Close();

                // Pass the exception higher
                throw ex;
            }
        }


		/// <summary>
		/// Gets web application virtual path defined in web.config file.
		/// </summary>
        public static string GetWebApplicationVirtualPath()
        {
            // An unset or empty setting falls back to the application root "~/".
            if ((ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"]) == null | (ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] + "" == ""))
            {
                return "~/";
            }
            else
            {
                return ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"];
            }
        }


        /// <summary>
        /// Returns path without culture.
        /// </summary>
        /// <param name="path">Path</param>
        protected string GetPathWithoutCulture(string path)
        {
            // Check if multilingual-support is in web.config
            if (ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] != null && ConfigurationManager.AppSettings["CMSUseMultilingualSupport"].ToLower() == "true")
            {
                // Multilingual supoort is on, remove culture from the path
                string originalPath = path;

                // Get culture
                if (originalPath.Split('/').GetUpperBound(0) >= 2)
                {
                    // Remove culture part
                    return originalPath.Substring(originalPath.Split('/')[1].Length + 1);
                }
                else
                {
                    return "/";
                }
            }
            else
            {
                // No multilingual support
                return path;
            }
        }


        /// <summary>
        /// Ensure the physical path on the filesystem. Does not modify the directory path in any way. This is a proxy to the DirectoryHelper.EnsureDiskPath function.
        /// </summary>
        /// <param name="path">Path to be created.</param>
        /// <param name="startingPath">Physical path of a web application.</param>
        public static void EnsureDiskPath(string path, string startingPath)
        {
            DirectoryHelper.EnsureDiskPath(path, startingPath);
        }


        /// <summary>
        /// Publishes a file given the filenode to publish, and the filenode for the file to copy to the filesystem.
        /// </summary>
        /// <param name="publishThisNode">The filenode we are publishing to the filesystem.</param>
        /// <param name="currentlyPublishedNode">The published node we are copying the files to... in places, we replace this file with another file.</param>
        protected virtual void PublishFile(TreeNode publishThisNode, TreeNode currentlyPublishedNode)
        {



            //  No documents have the chance to be published so there is no need to have databinding support.  It always has to go to the file system

            // Publish copy of the document to the file system
            if ((publishThisNode.DataRow.Table.Columns["FileBinary"] != null) && (publishThisNode.GetValue("FileBinary") != null))
            {
                // Delete physically the *existing* file located on local disc, filename has to be stored because
                //   the node has been already replaced by new version so the name could have been changed

                string oldFileName = Convert.ToString(currentlyPublishedNode.GetValue("FileName"));
                string existingPath = null;
                string filePath = null;
                string parentPath = currentlyPublishedNode.GetParentPath(TreePathTypeEnum.AliasPath);
                string publishedParentPath = GetPathWithoutCulture(parentPath);

                string attachmentsPath = "";

                // Paths under "/files" map to the files folder, and that prefix is removed below.
                // All other documents map to the attachments folder or the application root.
                if (publishedParentPath.ToLower().Trim().StartsWith("/files"))
                {
                    // Set attachment path according to settings in web.config
                    if ((ConfigurationManager.AppSettings["CMSFilesFolder"] != null) && (ConfigurationManager.AppSettings["CMSFilesFolder"] + "" != ""))
                    {
                        existingPath = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSFilesFolder"]);
                    }
                    else
                    {
                        // No custom path is set, use default style
                        existingPath = HttpContext.Current.Server.MapPath("~/files");
                    }
                }
                else
                {
                    // Set attachment path according to settings in web.config
                    if ((ConfigurationManager.AppSettings["CMSAttachmentsFolder"] != null) && (ConfigurationManager.AppSettings["CMSAttachmentsFolder"].Trim()) != "")
                    {
                        // A value starting with "/" or "~" is virtual and must be mapped. Any
                        // other value is used as a physical path as it stands.
                        if (ConfigurationManager.AppSettings["CMSAttachmentsFolder"].StartsWith("/") | ConfigurationManager.AppSettings["CMSAttachmentsFolder"].StartsWith("~"))
                        {
                            existingPath = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSAttachmentsFolder"]);
                        }
                        else
                        {
                            existingPath = ConfigurationManager.AppSettings["CMSAttachmentsFolder"];
                        }
                    }
                    else
                    {
                        // No custom path is set, use default style
                        existingPath = HttpContext.Current.Server.MapPath(Functions.GetWebApplicationVirtualPath());
                    }
                }

                // Remove the final backward slash (\)
                if (existingPath.EndsWith("\\"))
                {
                    // The trailing backslash is removed so that joining the tree path below does
                    // not produce a double separator.
                    existingPath = existingPath.Substring(0, existingPath.Length - 1);
                }

                attachmentsPath = existingPath;
                if (publishedParentPath.ToLower().Trim().StartsWith("/files"))
                {
                    // For example a folder "D:\site\files" and a parent path "/files/docs" give
                    // "D:\site\files\docs". filePath later takes the old name and existingPath the
                    // new one.
                    filePath = existingPath + publishedParentPath.Substring(Strings.Len("/files")).Replace('/', '\\');
                    existingPath = existingPath + publishedParentPath.Substring(Strings.Len("/files")).Replace('/', '\\');
                }
                else
                {
                    filePath = existingPath + publishedParentPath.Replace('/', '\\');
                    existingPath = existingPath + publishedParentPath.Replace('/', '\\');
                }

                if (existingPath.EndsWith("\\"))
                {
                    existingPath += Convert.ToString(publishThisNode.GetValue("FileName"));
                }
                else
                {
                    existingPath = existingPath + "\\" + Convert.ToString(publishThisNode.GetValue("FileName"));
                }

                if (filePath.EndsWith("\\"))
                {
                    filePath += oldFileName;
                }
                else
                {
                    filePath = filePath + "\\" + oldFileName;
                }

                // Both files have to be located within the attachments folder
                if (!IsPathInFolder(filePath, attachmentsPath) || !IsPathInFolder(existingPath, attachmentsPath))
                {
                    throw new Exception("TreeEngine.VersionManager.PublishFile: The file path is outside of the attachments folder.");
                }

                // Delete "old" file from the old location (in case that the new version has another file name)
                if (System.IO.File.Exists(filePath))
                {
                    // The old file is deleted first, so a rename does not leave the previous file
                    // behind. The new path is also cleared before it is written.
                    System.IO.File.Delete(filePath);
                }

                if (System.IO.File.Exists(existingPath))
                {
                    System.IO.File.Delete(existingPath);
                }

                // Create the directory if it doesn't exist
                EnsureDiskPath(existingPath, attachmentsPath);

                // Write binary data to file
                FileStream f = new FileStream(existingPath, FileMode.OpenOrCreate);
                f.Write((byte[])publishThisNode.GetValue("FileBinary"), 0, Convert.ToInt32(publishThisNode.GetValue("FileSize")));
                f.Close();
            }
        }


        /// <summary>
        /// Returns true if the given path resolves to a location inside the given folder.
        /// </summary>
        /// <param name="path">Path to check.</param>
        /// <param name="folder">Base folder.</param>
        private static bool IsPathInFolder(string path, string folder)
        {
            // A separator is appended so that a sibling such as "D:\files2" does not pass as
            // inside "D:\files". An empty folder means the current directory. The comparison
            // ignores case, as Windows paths do.
            string fullFolder = Path.GetFullPath(String.IsNullOrEmpty(folder) ? "." : folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase);
        }


		/// <summary>
		/// Increments the specified version number.
		/// </summary>
		/// <param name="versionHistoryId">Version history ID.</param>
		/// <param name="oldVersionNumber">Old version number.</param>
		/// <param name="isMajorVersion">Force incrementing the major version number (e.g. 1.x 
		/// instead 0.x)</param>
        protected virtual string GetNewVersion(int versionHistoryId, string oldVersionNumber, bool isMajorVersion)
        {
            bool content = false;
            DataClass versionHistory = null;

            string versionNumber = null;
            string result = null;

            int majorNumber = 0;
            int minorNumber = 0;


            // Check whether the check out check in is used
            if ((ConfigurationManager.AppSettings.Get("CMSUseCheckinCheckout") != null) && (ConfigurationManager.AppSettings.Get("CMSUseCheckinCheckout").Trim().ToLower() == "false"))
            {
                content = true;
            }

            if (!content)
            {
                return oldVersionNumber;
            }

            // Initialize the objects
            versionHistory = new DataClass("cms.versionhistory", versionHistoryId, this.TreeProvider.Connection);

            // Get the version number
            versionNumber = Convert.ToString(versionHistory.GetValue("VersionNumber"));

            // Restore empty version number to "0.1"
            if ((versionNumber == null) || (versionNumber + "" == ""))
            {
                if (isMajorVersion)
                {
                    result = "1.0";
                }
                else
                {
                    result = "0.1";
                }
            }
            else
            // Update the version number
            {
                try
                {
                    // Version number without a dot, set it to 0.1
                    if (versionNumber.Split('.').GetUpperBound(0) == 0)
                    {
                        majorNumber = 1;
                        minorNumber = 0;
                    }
                    else
                    {
                        // Get major and minor numbers
                        try
                        {
                            minorNumber = Int32.Parse(versionNumber.Split('.')[0]);
                            majorNumber = Int32.Parse(versionNumber.Split('.')[1]);
                        }
                        catch (Exception)
                        {
                            majorNumber = 1;
                            minorNumber = 0;
                        }

                        if (isMajorVersion)
                        {
                            minorNumber++;
                            majorNumber = 0;
                        }
                        else
                        {
                            majorNumber++;
                        }
                    }

                    // Get the new version number
                    result = minorNumber.ToString() + "." + majorNumber.ToString();

                }
                catch (Exception)
                {
                    return result;
                }
            }

            return result;
        }
		#endregion

	}
	#endregion

}
