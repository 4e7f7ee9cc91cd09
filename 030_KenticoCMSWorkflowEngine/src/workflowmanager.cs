using System;
using System.Data;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;

using Microsoft.VisualBasic;

namespace Kentico.CMS.WorkflowEngine
{

    public class WorkflowManager
    {
        #region "Private variables"

        protected TreeProvider mTreeProvider = null;

        #endregion


        #region "Public properties"

        /// <summary>
        /// Property that returns and sets TreeProvider instance
        /// </summary>
        public TreeProvider TreeProvider
        {
            // Creates a default TreeProvider on first use when none was supplied, so every later
            // call on this manager shares one connection.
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
                this.mTreeProvider = value;
            }
        }

        #endregion


        #region "Constructors"

        /// <summary>
        /// Class constructor.
        /// </summary>
        public WorkflowManager()
        {
        }


        /// <summary>
        /// Constructor with tree provider instance passed.
        /// </summary>
        /// <param name="tree">TreeProvider instance</param> 
        public WorkflowManager(TreeProvider tree)
        {
            mTreeProvider = tree;
        }

        #endregion


        /// <summary>
        /// Get workflow step based on the actual step id of the document.
        /// </summary>
        /// <param name="nodeId">Node ID</param>
        /// <returns>DataClass with step info</returns>
        public DataClass GetStepInfo(int nodeId)
        {
            // Get node
            TreeNode currentNode = TreeProvider.SelectSingleNode(nodeId);
            if (currentNode == null)
            {
                throw new Exception("WorkflowEngine.WorkflowManager.GetStepInfo: The specified node does not exist.");
            }

            // A node with no step yet gets the first step of its workflow; the value is set only
            // on this in-memory node and not saved, and a first step ID of 0 means the node has no
            // workflow.
            if (currentNode.GetValue("WorkflowStepID") == null)
            {
                currentNode.SetValue("WorkflowStepID", GetWorkflowFirstStepId(nodeId));
                if (Convert.ToInt32(currentNode.GetValue("WorkflowStepID")) == 0)
                {
                    throw new Exception("WorkflowEngine.WorkflowManager.GetStepInfo: The specified node does not support workflow.");
                }
            }

            return new DataClass("cms.workflowstep", Convert.ToInt32(currentNode.GetValue("WorkflowStepID")), TreeProvider.Connection);
        }


        /// <summary>
        /// Get previous workflow step based on the actual step id of the document.
        /// </summary>
        /// <param name="nodeId">Node ID</param>
        /// <returns>DataClass with previous step info</returns>
        public DataClass GetPreviousStepInfo(int nodeId)
        {
            // Get node
            TreeNode currentNode = TreeProvider.SelectSingleNode(nodeId);
            if (currentNode == null)
            {
                throw new Exception("WorkflowEngine.WorkflowManager.GetPreviousStepInfo: The specified node does not exist.");
            }

            if (currentNode.GetValue("WorkflowStepID") == null)
            {
                currentNode.SetValue("WorkflowStepID", GetWorkflowFirstStepId(nodeId));
                if (Convert.ToInt32(currentNode.GetValue("WorkflowStepID")) == 0)
                {
                    throw new Exception("WorkflowEngine.WorkflowManager.GetPreviousStepInfo: The specified node does not support workflow.");
                }
            }

            // Query records
            object[,] parameters = new object[1, 3];
            parameters[0, 0] = "@CurrentStepID";
            parameters[0, 1] = Convert.ToInt32(currentNode.GetValue("WorkflowStepID"));
            DataSet dsStep = TreeProvider.Connection.ExecuteQuery("cms.workflowstep.getpreviousstep", parameters);

            // An empty result means the document is already at the first step, and callers take
            // null as "nothing to move back to".
            if (dsStep.Tables[0].Rows.Count == 0)
            {
                return null;
            }
            else
            {
                return new DataClass("cms.workflowstep", dsStep.Tables[0].Rows[0], TreeProvider.Connection);
            }
        }


        /// <summary>
        /// Get next workflow step based on the actual step id of the document.
        /// </summary>
        /// <param name="nodeId">Node ID</param>
        /// <returns>DataClass with next step info</returns>
        public DataClass GetNextStepInfo(int nodeId)
        {
            // Get node
            TreeNode currentNode = TreeProvider.SelectSingleNode(nodeId);
            if (currentNode == null)
            {
                throw new Exception("WorkflowEngine.WorkflowManager.GetNextStepInfo: The specified node does not exist.");
            }

            if (currentNode.GetValue("WorkflowStepID") == null)
            {
                currentNode.SetValue("WorkflowStepID", GetWorkflowFirstStepId(nodeId));
                if (Convert.ToInt32(currentNode.GetValue("WorkflowStepID")) == 0)
                {
                    throw new Exception("WorkflowEngine.WorkflowManager.GetNextStepInfo: The specified node does not support workflow.");
                }
            }

            // Query records
            object[,] parameters = new object[1, 3];
            parameters[0, 0] = "@CurrentStepID";
            parameters[0, 1] = Convert.ToInt32(currentNode.GetValue("WorkflowStepID"));
            DataSet dsStep = TreeProvider.Connection.ExecuteQuery("cms.workflowstep.getnextstep", parameters);

            // An empty result means the document is at the last step, so MoveToNextStep leaves it
            // where it is and returns the current step ID.
            if (dsStep.Tables[0].Rows.Count == 0)
            {
                return null;
            }
            else
            {
                return new DataClass("cms.workflowstep", dsStep.Tables[0].Rows[0], TreeProvider.Connection);
            }
        }


        /// <summary>
        /// Function that moves document to next step based on the comment passed.
        /// If document is on last step of the workflow, it is published and state number is returned.
        /// </summary>
        /// <param name="nodeId">ID of the node to approve</param>
        /// <param name="comment">Approval comment</param>
        /// <returns>Next step ID</returns>
        public int MoveToNextStep(int nodeId, string comment)
        {
            // Both step lookups run before any connection or transaction is opened, so they are
            // read outside the transaction; the current step is captured here because it is the
            // one recorded in history after the node moves on.
            DataClass currentStep = GetStepInfo(nodeId);
            DataClass nextStep = GetNextStepInfo(nodeId);

            TreeNode docNode = null;
            VersionManager mVersionManager = new VersionManager(TreeProvider);
            DataClass dcTmpVersion = null;
            TreeNode currentNode = null;

            bool mConWasOpened = false;
            bool mTransWasStarted = false;

            if (nextStep != null)
            {
                // The connection and transaction are opened only if the caller has not already
                // done so, and the two flags record that ownership; the commit, rollback and close
                // below act only on what this method itself started.
                try
                {
                    // Open connection
                    if (!(TreeProvider.Connection.DataConnection.IsOpen()))
                    {
                        TreeProvider.Connection.DataConnection.Open();
                        mConWasOpened = true;
                    }

                    // Start transaction
                    if (!(TreeProvider.Connection.DataConnection.IsTransaction()))
                    {
                        TreeProvider.Connection.DataConnection.BeginTransaction();
                        mTransWasStarted = true;
                    }

                    // Get node
                    docNode = TreeProvider.SelectSingleNode(nodeId);

                    // Move to next step
                    docNode.SetValue("WorkflowStepID", Convert.ToInt32(nextStep.GetValue("StepID")));

                    // Update changes
                    docNode.Update();

                    // Log workflow history
                    LogWorkflowHistory(Convert.ToInt32(docNode.GetValue("CheckedOutVersionHistoryId")), Convert.ToInt32(currentStep.GetValue("StepID")), Convert.ToString(currentStep.GetValue("StepDisplayName")), TreeProvider.UserID, DateTime.Now, comment, false);

                    //Check if step is not published and product code is CX
                    if ((LicenseProvider.LicenseManager.GetProductCode() == "CX") && (Strings.InStr(";published;edit;", ";" + Convert.ToString(nextStep.GetValue("StepName")).Trim().ToLower() + ";", CompareMethod.Binary) == 0))
                    {
                        // This check runs after the node update and the history insert, so in a
                        // transaction this method started those writes are rolled back by the
                        // catch block; inside a caller's transaction they are left for the caller
                        // to undo.
                        throw new Exception("Kentico.CMS.WorkflowManager.MoveToNextStep: The Express Edition does not support other workflow steps than Edit and Published.");
                    }
                    // Get publish status
                    bool document_published = false;
                    // If the next step is published make the document actually published
                    if (Convert.ToString(nextStep.GetValue("StepName")).Trim().ToLower() == "published")
                    {

                        // Get version and Check if the version should be published immediately
                        currentNode = mVersionManager.GetVersion(Convert.ToInt32(docNode.GetValue("CheckedOutVersionHistoryID")));
                        // A version with no PublishFrom, or one whose PublishFrom is now or
                        // earlier, is published at once; a later PublishFrom only flags the
                        // version history record so it can be published when that time comes.
                        if ((currentNode.GetValue("PublishFrom") == null) || (Convert.ToDateTime(currentNode.GetValue("PublishFrom")) <= DateTime.Now))
                        {
                            // Publish version
                            mVersionManager.PublishVersion(Convert.ToInt32(docNode.GetValue("CheckedOutVersionHistoryID")));

                            // Make it actually published
                            document_published = true;
                        }
                        else
                        {
                            // Flag the version history record as "toBePublished"
                            dcTmpVersion = new DataClass("cms.versionhistory", Convert.ToInt32(docNode.GetValue("CheckedOutVersionHistoryID")), TreeProvider.Connection);
                            dcTmpVersion.SetValue("ToBePublished", true);
                            dcTmpVersion.Update();
                        }


                        // Get published step
                        DataClass dcPublished = GetStepInfo(Convert.ToInt32(currentNode.GetValue("NodeID")));

                        // Log workflow history
                        LogWorkflowHistory(Convert.ToInt32(docNode.GetValue("CheckedOutVersionHistoryId")), Convert.ToInt32(dcPublished.GetValue("StepID")), Convert.ToString(dcPublished.GetValue("StepDisplayName")), TreeProvider.UserID, DateTime.Now, "", false);

                    }

                    // Finish the transaction
                    if (mTransWasStarted)
                    {
                        // Finish transaction
                        TreeProvider.Connection.DataConnection.CommitTransaction();

                        // Log synchronization
                        if (document_published)
                        {
                            // Synchronization is logged only after this method's own commit; when
                            // the caller owns the transaction, nothing is logged here even if the
                            // document was published.
                            TreeNode publishNode = TreeProvider.SelectSingleNode(Convert.ToInt32(docNode.GetValue("NodeID")));
                            CommonMethods.LogSynchronization(TreeProvider, publishNode, "PUBLISHDOC");
                        }

                        // Clear transaction was started flag
                        mTransWasStarted = false;
                    }
                }
                catch (Exception ex)
                {
                    // Rollback the transaction
                    if (mTransWasStarted)
                    {
                        TreeProvider.Connection.DataConnection.RollbackTransaction();
                    }

                    // Close connection
                    if (mConWasOpened)
                    {
                        TreeProvider.Connection.DataConnection.Close();
                    }

                    // Rethrowing with "throw ex" resets the stack trace to this line, so the stack
                    // of the original failure is lost to the caller.
                    throw ex;
                }
                // Close connection
                if (mConWasOpened)
                {
                    TreeProvider.Connection.DataConnection.Close();
                }

                // Return new step ID
                return Convert.ToInt32(docNode.GetValue("WorkflowStepID"));
            }
            else
            {
                // Else return current step ID
                nextStep = GetStepInfo(nodeId);

                if (nextStep == null)
                {
                    return 0;
                }
                else
                {
                    return Convert.ToInt32(nextStep.GetValue("StepID"));
                }
            }
        }


        /// <summary>
        /// Moves document to previous step.
        /// </summary>
        /// <param name="nodeId">Node ID</param>
        /// <param name="comment">Comment</param>
        /// <returns>Previous step ID</returns>
        public int MoveToPreviousStep(int nodeId, string comment)
        {
            DataClass currentStep = GetStepInfo(nodeId);
            DataClass previousStep = GetPreviousStepInfo(nodeId);

            TreeNode docNode = null;

            // Moving back runs without a transaction of its own, so if the history insert fails
            // after Update the step change is not undone here.
            if (previousStep != null)
            {
                // Get node
                docNode = TreeProvider.SelectSingleNode(nodeId);

                // Move to previous step
                docNode.SetValue("WorkflowStepID", Convert.ToInt32(previousStep.GetValue("StepID")));

                // Update changes
                docNode.Update();

                // Log workflow history
                LogWorkflowHistory(Convert.ToInt32(docNode.GetValue("CheckedOutVersionHistoryId")), Convert.ToInt32(currentStep.GetValue("StepID")), Convert.ToString(currentStep.GetValue("StepDisplayName")), TreeProvider.UserID, DateTime.Now, comment, true);

                // Return new step ID
                return Convert.ToInt32(docNode.GetValue("WorkflowStepID"));
            }
            else
            {
                // Else return current step ID
                previousStep = GetStepInfo(nodeId);

                if (previousStep == null)
                {
                    return 0;
                }
                else
                {
                    return Convert.ToInt32(previousStep.GetValue("StepID"));
                }
            }
        }


        /// <summary>
        /// Writes one history row per approval or rejection and then logs an event; the step passed
        /// in is the one being left, not the one being entered.
        /// </summary>
        public void LogWorkflowHistory(int versionHistoryId, int stepId, string stepDisplayName, int approvedByUserId, DateTime approvedWhen, string comment, bool wasRejected)
        {
            DataClass dcHistory = new DataClass("cms.workflowhistory", TreeProvider.Connection);
            dcHistory.SetValue("VersionHistoryId", versionHistoryId);
            dcHistory.SetValue("StepID", stepId);
            dcHistory.SetValue("StepDisplayName", stepDisplayName);
            dcHistory.SetValue("ApprovedByUserID", approvedByUserId);
            dcHistory.SetValue("ApprovedWhen", approvedWhen);
            dcHistory.SetValue("Comment", comment);
            dcHistory.SetValue("WasRejected", wasRejected);
            dcHistory.Insert();

            int nodeId = 0;
            string docName = "";
            DataClass dcVersion = new DataClass("cms.versionhistory", versionHistoryId, TreeProvider.Connection);
            // If the version history record is missing, the event is still logged, with node ID 0
            // and an empty document name.
            if (!(dcVersion.IsEmpty()))
            {
                nodeId = Convert.ToInt32(dcVersion.GetValue("NodeID"));
                docName = Convert.ToString(dcVersion.GetValue("NodeNamePath"));

            }

            if (wasRejected)
            {
                CommonMethods.LogEvent(TreeProvider, "I", "CMS Content", "REJECTEDDOC", nodeId, docName, stepDisplayName);
            }
            else
            {
                CommonMethods.LogEvent(TreeProvider, "I", "CMS Content", "APPROVEDDOC", nodeId, docName, stepDisplayName);
            }
        }


        /// <summary>
        /// Function checks if actually logged user can approve actual version of specified node.
        /// </summary>
        /// <param name="nodeId">ID of the node to check</param>
        /// <returns>True if the actual logged user can user can approve document</returns>
        public bool CanUserApprove(int nodeId)
        {
            return CanUserApprove(nodeId, TreeProvider.UserID);
        }


        /// <summary>
        /// Function checks if specified user can approve actual version of specified node.
        /// </summary>
        /// <param name="nodeId">ID of the node to check</param>
        /// <param name="userId">User ID</param>
        /// <returns>True if the actual specified user can approve document</returns>
        public bool CanUserApprove(int nodeId, int userId)
        {
            // Create tree security provider
            TreeSecurityProvider securityProvider = new TreeSecurityProvider(TreeProvider);

            // Check if user has ManageWorkflow permission
            if (securityProvider.IsAuthorizedPerResource("cms.content", "ManageWorkflow", userId))
            {
                return true;
            }

            object[,] parameters = new object[2, 3];
            parameters[0, 0] = "@NodeID";
            parameters[0, 1] = nodeId;
            parameters[1, 0] = "@UserID";
            parameters[1, 1] = userId;

            // Query records
            DataSet dsUser = TreeProvider.Connection.ExecuteQuery("cms.workflowstep.canuserapprove", parameters);

            // If data returned return true
            if (dsUser.Tables[0].Rows.Count > 0)
            {
                return true;
            }

            return false;
        }


        /// <summary>
        /// Function that returns users that can approve document on step specified.
        /// </summary>
        /// <param name="stepId">Document step ID</param>
        /// <returns>Users that can approve document</returns>
        public DataSet GetUsersWhoCanApprove(int stepId)
        {
            object[,] parameters = new object[1, 3];
            parameters[0, 0] = "@StepID";
            parameters[0, 1] = stepId;

            // Query records part
            return TreeProvider.Connection.ExecuteQuery("cms.workflowstep.getuserswhocanapprove", parameters);
        }


        /// <summary>
        /// Returns first step id for the workflow assigned for the node.
        /// </summary>
        /// <param name="nodeId">Node ID</param>
        /// <returns>Step ID</returns>
        public int GetWorkflowFirstStepId(int nodeId)
        {
            //Prepare parameters
            object[,] parameters = new object[1, 3];
            DataSet dsStep = null;
            parameters[0, 0] = "@NodeID";
            parameters[0, 1] = nodeId;

            dsStep = TreeProvider.Connection.ExecuteQuery("cms.workflowstep.getfirststep", parameters);

            // Returns 0 when no first step is found; the step getters treat that 0 as "workflow
            // not supported" and throw.
            if (dsStep.Tables[0].Rows.Count == 0)
            {
                return 0;
            }
            else
            {
                return Convert.ToInt32(dsStep.Tables[0].Rows[0]["StepID"]);
            }
        }
    }
}
