/*
 * Reads and changes the access control lists of content tree nodes. Each node points at an ACL
 * through its ACLID, and each ACL row holds an OwnerNodeID and a comma-separated InheritedACLs
 * chain of ancestor ACL ids. Queries resolve a path to its node-and-ACL row through GetNodeAndAcl,
 * then fetch the items of the whole chain in one query. Changes first give a node its own ACL
 * through EnsureOwnAcl, then rewrite descendants with PropagateAclId or strip ids from them with
 * RemoveAclIds. RestoreInheritance, BreakInherintance and SetOperatorPermissions open a
 * transaction on the shared connection and call these helpers inside it, so their writes commit or
 * roll back together, while RemoveOperator and ClearPermissions run their queries without one.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Security;
using System.Security.Principal;

using Kentico.CMS.DataEngine;
using Kentico.CMS.IDataConnectionLibrary;


namespace Kentico.CMS.TreeEngine
{
    /// <summary>
    /// AclProvider class provides operations for working with ACL in CMS database
    /// </summary>
    public class AclProvider
    {
        #region "Variables"

        /// <summary>
        /// Shared TreeProvider that supplies the database connection, the current user's ID stored
        /// as LastModifiedByUserID, and node lookup by path; every query and transaction in this
        /// class goes through its Connection.
        /// </summary>
        protected TreeProvider mTree;

        #endregion


        #region "Constructors"

        /// <summary>
        /// Initializes new instance of the AclProvider class.
        /// </summary>
        /// <param name="treeProvider">TreeProvider instance</param>
        public AclProvider(TreeProvider treeProvider)
        {
            mTree = treeProvider;
        }

        #endregion


        #region "Methods"

        #region "Inquiring methods"

        /// <summary>
        /// Returns dataset of operators and allowed denied permissions for given path
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        public virtual DataSet GetACLItems(string path, TreePathTypeEnum pathType)
        {
            // Returns null when the path resolves to no node; otherwise returns the items of the
            // node's ACL together with those of every ACL in its InheritedACLs chain, so inherited
            // permissions come back alongside the node's own ones.
            DataSet ds = null;
            DataRow nodeAndAcl = null;
            string idPathArr = null;

            nodeAndAcl = GetNodeAndAcl(path, pathType);
            if (nodeAndAcl != null)
            {
                idPathArr = Convert.ToString(nodeAndAcl["InheritedACLs"]);
                // Builds the id list for the IN clause by appending the node's ACLID to its chain:
                // InheritedACLs "3,7" with ACLID 12 gives "3,7,12", while a blank chain gives just
                // "12", so the list never starts with a comma.
                if (idPathArr.Trim() + "" == "")
                {
                    idPathArr += Convert.ToInt32(nodeAndAcl["ACLID"]).ToString();
                }
                else
                {
                    idPathArr = idPathArr + "," + Convert.ToInt32(nodeAndAcl["ACLID"]).ToString();
                }

                // The id list is inserted as text into the extra WHERE condition of the named
                // query; no parameters are bound for this query.
                ds = mTree.Connection.ExecuteQuery("CMS.ACLItem.selectaclitemsandoperators", null, " cms_acl.ACLID IN (" + idPathArr + ") ");

                return ds;
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Returns dataset of operators and allowed denied permissions for given ACL
        /// </summary>
        /// <param name="aclId">ACL ID</param>
        /// <param name="userId">User ID</param>
        public virtual DataSet GetACLItems(int aclId, int userId)
        {
            DataSet ds = null;
            DataClass acl = null;
            string idPathArr = null;
            // Parameter arrays in this class hold one row per parameter, with the name in column 0
            // and the value in column 1; column 2 is left unset.
            object[,] parameters = new object[1, 3];

            // Loads the ACL row by ID; an ID with no row raises an exception, whereas the path
            // overloads return null for a missing node.
            acl = new DataClass("cms.acl", aclId, mTree.Connection);
            if ((acl.IsEmpty()))
            {
                throw new Exception("TreeEngine.AclProvider.GetACLItems(aclId): The specified aclId (" + aclId.ToString() + ") does not exist.");
            }

            // Same chain-building rule as the path overload, with the given aclId as the last
            // entry: a blank chain and aclId 5 give "5".
            idPathArr = Convert.ToString(acl.GetValue("InheritedACLs"));
            if (idPathArr.Trim() + "" == "")
            {
                idPathArr += aclId.ToString();
            }
            else
            {
                idPathArr = idPathArr + "," + aclId.ToString();
            }

            parameters[0, 0] = "@UserID";
            parameters[0, 1] = userId;

            // Passes the user as @UserID to the named by-user query, with the same IN condition
            // over the combined chain.
            ds = mTree.Connection.ExecuteQuery("CMS.ACLItem.selectaclitemsbyaclidanduserid", parameters, " cms_acl.ACLID IN (" + idPathArr + ") ");

            return ds;
        }


        /// <summary>
        /// Returns dataset of operators and allowed denied permissions for given path and user
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        /// <param name="userId">User ID</param>
        public virtual DataSet GetACLItems(string path, TreePathTypeEnum pathType, int userId)
        {
            DataSet ds = null;
            DataRow nodeAndAcl = null;
            string idPathArr = null;
            object[,] parameters = new object[1, 3];

            // Like the path-only overload, but passes the user as @UserID and runs the by-user
            // query; a path with no node again yields null.
            nodeAndAcl = GetNodeAndAcl(path, pathType);
            if (nodeAndAcl != null)
            {
                idPathArr = Convert.ToString(nodeAndAcl["InheritedACLs"]); ;
                if (idPathArr.Trim() + "" == "")
                {
                    idPathArr += Convert.ToInt32(nodeAndAcl["ACLID"]).ToString();
                }
                else
                {
                    idPathArr = idPathArr + "," + Convert.ToInt32(nodeAndAcl["ACLID"]).ToString();
                }

                parameters[0, 0] = "@UserID";
                parameters[0, 1] = userId;

                ds = mTree.Connection.ExecuteQuery("CMS.ACLItem.selectaclitemsbyaclidanduserid", parameters, " cms_acl.ACLID IN (" + idPathArr + ") ");

                return ds;
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Returns dataset with node and corresponding ACL of given path and type
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        public virtual DataRow GetNodeAndAcl(string path, TreePathTypeEnum pathType)
        {
            // Normalises the path type through TreeProvider.GetPathType before it is sent as
            // @PathType.
            pathType = TreeProvider.GetPathType(path, pathType);
            // Prepare the parameters
            object[,] parameters = new object[2, 3];
            DataSet ds = null;

            parameters[0, 0] = "@Path";
            parameters[0, 1] = path;
            parameters[1, 0] = "@PathType";
            parameters[1, 1] = pathType;

            ds = mTree.Connection.ExecuteQuery("cms.acl.selectnodeandacl", parameters);
            // Only the first row of the first table is used; a result with no tables or no rows
            // gives null.
            if ((ds != null) && (ds.Tables.Count > 0) && (ds.Tables[0].Rows.Count > 0))
            {
                return ds.Tables[0].Rows[0];
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Indicates if node at given path inherits or doesn't inherit permissions from parent nodes
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        public virtual bool DoesNodeInheritPermissions(string path, TreePathTypeEnum pathType)
        {
            DataRow nodeAndAcl = GetNodeAndAcl(path, pathType);
            // A node inherits when the ACL it points to belongs to another node, or when it owns
            // the ACL but still has a non-empty InheritedACLs chain; only an owned ACL with an
            // empty chain, the state BreakInherintance leaves behind, returns false.
            if ((Convert.ToInt32(nodeAndAcl["OwnerNodeID"]) != Convert.ToInt32(nodeAndAcl["NodeID"])) | (Convert.ToInt32(nodeAndAcl["OwnerNodeID"]) == Convert.ToInt32(nodeAndAcl["NodeID"]) & Convert.ToString(nodeAndAcl["InheritedACLs"]).Trim() + "" != ""))
            {
                return true;
            }
            else
            {
                return false;
            }
        }


        /// <summary>
        /// Indictes if ACL with given ID exists
        /// </summary>
        /// <param name="aclId">ACL ID</param>
        public virtual bool AclExists(int aclId)
        {
            DataClass acl = new DataClass("cms.acl", aclId, mTree.Connection);
            // An ACL exists when loading it by ID gives a non-empty DataClass.
            return !acl.IsEmpty();
        }

        #endregion


        #region "Function methods"

        /// <summary>
        /// Restores node's inheritance, it uses parent's current inherited ACLs
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        public virtual void RestoreInheritance(string path, TreePathTypeEnum pathType)
        {
            // Opens the connection and starts a transaction so that the ACL update, the
            // propagation to descendants and the log entry commit together, or all roll back in
            // the catch block.
            try
            {
                // Open the connection
                mTree.Connection.DataConnection.Open();
                mTree.Connection.DataConnection.BeginTransaction();

                string parentPath = null;
                // The root has no parent to inherit from, so the transaction is committed with no
                // changes and the method returns.
                if (path == "/")
                {
                    mTree.Connection.DataConnection.CommitTransaction();
                    mTree.Connection.DataConnection.Close();
                    return;
                }
                else
                {
                    // The parent path is everything before the last slash: "/news/archive" gives
                    // "/news", and "/news" gives "", which is replaced by "/" for the root.
                    parentPath = path.Substring(0, path.LastIndexOf('/'));
                    if (parentPath + "" == "")
                    {
                        parentPath = @"/";
                    }
                }

                // Both lookups use the same pathType, so the parent path is resolved in the same
                // way as the node's own path.
                DataRow nativeNai = GetNodeAndAcl(path, pathType);
                DataRow parentNai = GetNodeAndAcl(parentPath, pathType);
                // The new chain is the parent's own chain followed by the parent's ACLID: parent
                // InheritedACLs "3" and ACLID 7 give "3,7"; a parent with an empty chain gives
                // "7".
                string parentIAs = Convert.ToString(parentNai["InheritedACLs"]);
                if (parentIAs + "" != "")
                {
                    parentIAs += ",";
                }
                parentIAs += Convert.ToInt32(parentNai["ACLID"]).ToString();

                // Writes the parent's chain onto the ACL the node currently points to, so a node
                // that owned an ACL with an empty chain inherits again.
                DataClass nativeAcl = new DataClass("cms.acl", Convert.ToInt32(nativeNai["ACLID"]), mTree.Connection);
                nativeAcl.SetValue("InheritedACLs", parentIAs);
                nativeAcl.Update();
                // Passing the node's ACLID as both the old and the new id means no descendant is
                // re-pointed; descendants with their own ACLs get this ACLID and then the parent's
                // chain appended to their InheritedACLs, and subtrees with broken inheritance are
                // skipped.
                this.PropagateAclId(Convert.ToString(nativeNai["IDPath"]), Convert.ToInt32(nativeNai["ACLID"]), Convert.ToInt32(nativeNai["ACLID"]), parentIAs);

                // The node's NamePath and NodeId go into the log entry; a node that cannot be
                // selected is logged with "" and 0.
                TreeNode node = mTree.SelectSingleNode(path, pathType);
                string siteName = "";
                int nodeSiteId = 0;
                if (node != null)
                {
                    siteName = Convert.ToString(node.GetValue("NamePath")); ;
                    nodeSiteId = Convert.ToInt32(node.GetValue("NodeId"));
                }

                CommonMethods.LogEvent(mTree, "I", "CMS-Administration", "RESTOREINHERITANCE", nodeSiteId, siteName, "");

                // Close the connection
                mTree.Connection.DataConnection.CommitTransaction();
                mTree.Connection.DataConnection.Close();
            }
            catch (Exception exc)
            {
                // Close the connection
                mTree.Connection.DataConnection.RollbackTransaction();
                mTree.Connection.DataConnection.Close();

                // Rethrows after the rollback and close, so the caller still sees the failure.
                throw exc;
            }
        }


        /// <summary>
        /// Creates own ACL of node. If copyParentPermissions, existing operators with their permission will be copied
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        /// <param name="copyParentPermissions">Indicates if existing operators with their permission will be copied</param>
        public virtual void BreakInherintance(string path, TreePathTypeEnum pathType, bool copyParentPermissions)
        {
            try
            {
                // Open the connection
                mTree.Connection.DataConnection.Open();
                mTree.Connection.DataConnection.BeginTransaction();

                // Reads the effective items, inherited ones included, before anything changes,
                // because the items of the own ACL are deleted below and the copy has to come from
                // this earlier snapshot.
                DataSet existingAclItems = GetACLItems(path, pathType);

                // Also read before EnsureOwnAcl, so IDPath and InheritedACLs describe the node as
                // it was before it got its own ACL.
                DataRow nativeNai = GetNodeAndAcl(path, pathType);
                // Creates an own ACL if the node only points at an inherited one; its writes run
                // inside the transaction opened above.
                int ownAclId = EnsureOwnAcl(path, pathType);
                DataClass newAcl = new DataClass("cms.acl", ownAclId, mTree.Connection);
                // An owned ACL with an empty InheritedACLs chain is what
                // DoesNodeInheritPermissions and PropagateAclId treat as broken inheritance.
                newAcl.SetValue("InheritedACLs", "");
                newAcl.Update();

                // Strips the previously inherited ACL ids from the ACLs in the node's subtree, so
                // descendants stop seeing permissions granted above this node.
                this.RemoveAclIds(Convert.ToString(nativeNai["IDPath"]), Convert.ToString(nativeNai["InheritedACLs"]));

                // Prepare the parameters
                object[,] parameters = new object[1, 3];

                parameters[0, 0] = "@ACLID";
                parameters[0, 1] = ownAclId;

                // Clears every item of the own ACL; without copying, the node is left with no
                // permissions of its own.
                mTree.Connection.ExecuteQuery("cms.aclitem.deletebyaclid", parameters);

                if (copyParentPermissions)
                {
                    DataRow row = null;
                    DataClass ai = null;
                    int allow = 0;
                    int deny = 0;
                    int i = 0;
                    string LastOperator = "";
                    string newOperator = null;
                    // Expects the snapshot rows for one operator to be adjacent; each run of rows
                    // with the same Operator becomes a single new item on the own ACL.
                    for (i = 0; i < existingAclItems.Tables[0].Rows.Count; i++)
                    {
                        allow = 0;
                        deny = 0;
                        row = existingAclItems.Tables[0].Rows[i];
                        ai = new DataClass("cms.aclitem", mTree.Connection);
                        ai.SetValue("ACLID", ownAclId);
                        newOperator = Convert.ToString(row["Operator"]);
                        // Operator values are a prefix letter followed by an ID: "U12" stores
                        // UserID 12, and any other prefix letter followed by 4 stores RoleID 4,
                        // with the other column set to null.
                        if (newOperator.StartsWith("U"))
                        {
                            ai.SetValue("UserID", int.Parse(newOperator.Substring(1)));
                            ai.SetValue("RoleID", null);
                        }
                        else
                        {
                            ai.SetValue("UserID", null);
                            ai.SetValue("RoleID", int.Parse(newOperator.Substring(1)));
                        }

                        ai.SetValue("LastModified", System.DateTime.Now);
                        ai.SetValue("LastModifiedByUserID", mTree.UserID);

                        // Merges the run by OR-ing bit masks: rows for "U12" with Allowed 1 and
                        // Allowed 4 give Allowed 5; the denied values merge the same way.
                        LastOperator = (string)row["Operator"];
                        do
                        {
                            allow = allow | (int)row["Allowed"];
                            deny = deny | (int)row["denied"];
                            i = i + 1;
                        } while (!(i >= existingAclItems.Tables[0].Rows.Count || Convert.ToString(existingAclItems.Tables[0].Rows[i]["Operator"]) != LastOperator));
                        // The do-while stops on the first row of the next operator or past the
                        // last row, so i steps back one to let the for loop's increment land on
                        // that row.
                        i = i - 1;
                        ai.SetValue("Allowed", allow);
                        ai.SetValue("Denied", deny);

                        ai.Insert();
                    }
                }

                // Logs NamePath and NodeId the same way as RestoreInheritance, with the
                // BREAKINHERITANCE action.
                TreeNode nativeNode = mTree.SelectSingleNode(path, pathType);
                string siteName = "";
                int nodeSiteId = 0;
                if (nativeNode != null)
                {
                    siteName = Convert.ToString(nativeNode.GetValue("NamePath")); ;
                    nodeSiteId = Convert.ToInt32(nativeNode.GetValue("NodeId"));
                }

                CommonMethods.LogEvent(mTree, "I", "CMS-Administration", "BREAKINHERITANCE", nodeSiteId, siteName, "");

                // Close the connection
                mTree.Connection.DataConnection.CommitTransaction();
                mTree.Connection.DataConnection.Close();
            }
            catch (Exception exc)
            {
                // Close the connection
                mTree.Connection.DataConnection.RollbackTransaction();
                mTree.Connection.DataConnection.Close();

                throw exc;
            }
        }


        /// <summary>
        /// Sets permissions for given user
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        /// <param name="allowed">Permission</param>
        /// <param name="denied">Permission</param>
        /// <param name="userId">User ID</param>
        public virtual void SetUserPermissions(string path, TreePathTypeEnum pathType, int allowed, int denied, int userId)
        {
            // Passes 0 as the role; SetOperatorPermissions picks the user branch only for a
            // non-zero userId, so a userId of 0 would be handled as role 0.
            this.SetOperatorPermissions(path, pathType, allowed, denied, userId, 0);
        }


        /// <summary>
        /// Sets permissions for given role
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        /// <param name="allowed">Permission</param>
        /// <param name="denied">Permission</param>
        /// <param name="roleId">Role ID</param>
        public virtual void SetRolePermissions(string path, TreePathTypeEnum pathType, int allowed, int denied, int roleId)
        {
            // Passes 0 as the user so SetOperatorPermissions takes the role branch.
            this.SetOperatorPermissions(path, pathType, allowed, denied, 0, roleId);
        }


        /// <summary>
        /// Ensures that node has own ACL. If not, new ACL will be created. Returns own node's ACL ID
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        protected virtual int EnsureOwnAcl(string path, TreePathTypeEnum pathType)
        {
            // Runs on the caller's open connection and transaction and starts neither itself. A
            // node owns its ACL when the ACL's OwnerNodeID equals the node's NodeID; otherwise a
            // new ACL is created for it.
            DataRow nativeNai = GetNodeAndAcl(path, pathType);
            int ownAclId = 0;

            // If node does not own its ACL
            if (Convert.ToInt32(nativeNai["OwnerNodeID"]) != Convert.ToInt32(nativeNai["NodeID"]))
            {
                // create new acl for native node
                DataClass newAcl = new DataClass("cms.acl", mTree.Connection);

                // ACL  id's of parents may be null
                string newIAs = null;
                // The new ACL inherits the old chain plus the ACL the node pointed to:
                // InheritedACLs "3" and ACLID 7 give "3,7", and an empty chain gives "7".
                newIAs = Convert.ToString(nativeNai["InheritedACLs"]);
                if (newIAs + "" != "")
                {
                    newIAs += ",";
                }
                newIAs += Convert.ToInt32(nativeNai["ACLID"]).ToString();

                newAcl.SetValue("OwnerNodeID", nativeNai["NodeID"]);
                newAcl.SetValue("InheritedACLs", newIAs);
                newAcl.Insert();

                // Reads back the ACLID assigned on insert.
                ownAclId = Convert.ToInt32(newAcl.GetValue("ACLID"));

                // Prepare the parameters
                object[,] parameters = new object[2, 3];

                // Update documents ACL id
                parameters[0, 0] = "@ACLID";
                parameters[0, 1] = ownAclId;
                parameters[1, 0] = "@NodeID";
                parameters[1, 1] = nativeNai["NodeID"];

                // Points the node at its new ACL. The PropagateAclId call that follows re-points
                // descendants still using the old ACL to the new one and appends the new id, with
                // no extra ids, to the chains of descendants that own ACLs.
                mTree.Connection.ExecuteQuery("cms.tree.updateaclid", parameters);

                // Recalculate all viewable ACLID's
                this.PropagateAclId(Convert.ToString(nativeNai["IDPath"]), Convert.ToInt32(nativeNai["ACLID"]), ownAclId, "");
            }
            else
            {
                // The node already owns its ACL, so its ACLID is returned and nothing is written.
                ownAclId = Convert.ToInt32(nativeNai["ACLID"]);
            }

            return ownAclId;
        }


        /// <summary>
        /// Sets operators allowed and denied permissions
        /// </summary>
        /// <param name="path">Path to node</param>
        /// <param name="pathType">Path type</param>
        /// <param name="allowed">Allowed</param>
        /// <param name="denied">Denied</param>
        /// <param name="userId">User ID</param>
        /// <param name="roleId">Role ID</param>
        protected virtual void SetOperatorPermissions(string path, TreePathTypeEnum pathType, int allowed, int denied, int userId, int roleId)
        {
            // One transaction covers creating the own ACL, replacing the operator's item and
            // logging.
            try
            {
                // Open the connection
                mTree.Connection.DataConnection.Open();
                mTree.Connection.DataConnection.BeginTransaction();
                int newAclId = EnsureOwnAcl(path, pathType);

                DataSet aclItems = null;

                object[,] parameters = new object[2, 3];

                parameters[0, 0] = "@ACLID";
                parameters[0, 1] = newAclId;

                // A non-zero userId selects the user; otherwise roleId is used, so callers pass 0
                // for the one they do not use.
                if (userId != 0)
                {
                    parameters[1, 0] = "@UserID";
                    parameters[1, 1] = userId;

                    aclItems = mTree.Connection.ExecuteQuery("cms.aclitem.selectbyaclidanduserid", parameters);
                }
                else
                {
                    parameters[1, 0] = "@RoleID";
                    parameters[1, 1] = roleId;

                    aclItems = mTree.Connection.ExecuteQuery("cms.aclitem.selectbyaclidandroleid", parameters);
                }

                DataRow row = null;

                // Prepare the parameters
                object[,] parameter = new object[1, 3];

                parameter[0, 0] = "@ID";

                // Deletes every existing item of this operator on the own ACL before inserting
                // one, so the call replaces the operator's permissions rather than merging with
                // them; inherited ACLs are not touched.
                foreach (DataRow currentRow in aclItems.Tables[0].Rows)
                {
                    row = currentRow;
                    parameter[0, 1] = row["ACLItemID"];
                    mTree.Connection.ExecuteQuery("cms.aclitem.delete", parameter);
                }


                // Only the chosen operator column is set on the new item.
                DataClass newAi = new DataClass("cms.aclitem", mTree.Connection);

                newAi.SetValue("ACLID", newAclId);
                if (userId != 0)
                {
                    newAi.SetValue("UserID", userId);
                }
                else
                {
                    newAi.SetValue("RoleID", roleId);
                }
                // Allowed and Denied are stored as given; they are the same bit masks that
                // BreakInherintance merges with OR.
                newAi.SetValue("Allowed", allowed);
                newAi.SetValue("Denied", denied);
                newAi.SetValue("LastModified", System.DateTime.Now);
                newAi.SetValue("LastModifiedByUserID", mTree.UserID);

                newAi.Insert();

                TreeNode node = mTree.SelectSingleNode(path, pathType);
                string siteName = "";
                int nodeSiteId = 0;
                if (node != null)
                {
                    siteName = Convert.ToString(node.GetValue("NamePath"));
                    nodeSiteId = Convert.ToInt32(node.GetValue("NodeId"));
                }

                // The log detail is the operator's name followed by the masks, such as ",
                // allowed=5, denied=0"; a missing user gives an empty name, and a missing role
                // leaves roleName null, which concatenates as empty.
                if (userId != 0)
                {
                    string userName = "";
                    DataClass user = new DataClass("cms.user", userId, mTree.Connection);
                    if (!user.IsEmpty())
                    {
                        userName = Convert.ToString(user.GetValue("UserName"));
                    }

                    CommonMethods.LogEvent(mTree, "I", "CMS-Administration", "SETUSERPERMISSIONS", nodeSiteId, siteName, userName + ", allowed=" + allowed + ", denied=" + denied);
                }
                else
                {
                    string roleName = null;
                    DataClass role = new DataClass("cms.role", roleId, mTree.Connection);
                    if (!role.IsEmpty())
                    {
                        roleName = Convert.ToString(role.GetValue("RoleDisplayName"));
                    }

                    CommonMethods.LogEvent(mTree, "I", "CMS-Administration", "SETROLEPERMISSIONS", nodeSiteId, siteName, roleName + ", allowed=" + allowed + ", denied=" + denied);
                }

                // Close the connection
                mTree.Connection.DataConnection.CommitTransaction();
                mTree.Connection.DataConnection.Close();
            }
            catch (Exception exc)
            {
                // Close the connection
                mTree.Connection.DataConnection.RollbackTransaction();
                mTree.Connection.DataConnection.Close();

                throw exc;
            }
        }


        /// <summary>
        /// Changes all viewable ACL ids. Clears old own ACL id if node doesnt have own permissions and sets new ACL id
        /// </summary>
        /// <param name="idPath">IDPath string</param>
        /// <param name="oldAclId">Old ACL ID</param>
        /// <param name="aclId">New ACL ID</param>
        /// <param name="extraAclIds">Extra inherited ACL IDs appended to the nodes' own ACLs</param>
        protected virtual void PropagateAclId(string idPath, int oldAclId, int aclId, string extraAclIds)
        {
            DataSet nodesAcls = null;
            DataRow nai = null;
            string lastNoPermIdPath = "";
            int i = 0;
            DataClass acl = null;
            string newIAs = null;

            // Trims one trailing slash so the LIKE pattern below becomes idPath plus "/%",
            // matching only descendants and not nodes whose IDPath merely starts with the same
            // digits.
            if (idPath.EndsWith("/"))
            {
                idPath = idPath.Substring(0, idPath.Length - 1);
            }

            // Rows come sorted by IDPath so that each subtree is contiguous, which the skipping
            // loop below relies on.
            nodesAcls = mTree.Connection.ExecuteQuery("cms.acl.selectnodesandacls", null, "IDPath LIKE N'" + idPath.Replace("'", "''") + "/%'", "IDPath");

            for (; i < nodesAcls.Tables[0].Rows.Count; i++)
            {
                nai = nodesAcls.Tables[0].Rows[i];
                // A descendant that owns an ACL with an empty chain has broken inheritance, so it
                // and its whole subtree are left untouched.
                if (Convert.ToString(nai["InheritedACLs"]).Trim() + "" == "" & Convert.ToInt32(nai["NodeID"]) == Convert.ToInt32(nai["OwnerNodeID"]))
                {
                    lastNoPermIdPath = Convert.ToString(nai["IDPath"]).TrimEnd('/') + "/";
                    // Advances past every row under that node: with prefix "/1/4/5/", rows
                    // "/1/4/5" and "/1/4/5/8" are skipped while "/1/4/50" is not, because of the
                    // appended slash.
                    while (!(i >= nodesAcls.Tables[0].Rows.Count || !(Convert.ToString(nodesAcls.Tables[0].Rows[i]["IDPath"]) + "/").StartsWith(lastNoPermIdPath)))
                    {
                        i = i + 1;
                    }
                    // Steps back one so the for loop's increment resumes at the first row outside
                    // the skipped subtree.
                    i = i - 1;
                }
                else
                {
                    // Rows already pointing at the new ACL need no change.
                    if (Convert.ToInt32(nai["ACLID"]) != aclId)
                    {
                        if (Convert.ToInt32(nai["NodeID"]) == Convert.ToInt32(nai["OwnerNodeID"]))
                        {
                            acl = new DataClass("cms.acl", Convert.ToInt32(nai["ACLID"]), mTree.Connection);
                            // For a descendant that owns its ACL, aclId is appended to the chain,
                            // followed by extraAclIds: chain "3", aclId 9 and extraAclIds "3,7"
                            // give "3,9,3,7"; with no extra ids the result is "3,9".
                            newIAs = Convert.ToString(acl.GetValue("InheritedACLs"));
                            if (newIAs.Trim() + "" != "")
                            {
                                newIAs += ",";
                            }
                            newIAs += Convert.ToString(aclId); ;
                            if (extraAclIds != null & extraAclIds + "" != "")
                            {
                                newIAs = newIAs + "," + extraAclIds;
                            }
                            acl.SetValue("InheritedACLs", newIAs);
                            acl.Update();
                        }
                        else if (Convert.ToInt32(nai["ACLID"]) == oldAclId)
                        {
                            // Prepare the parameters
                            object[,] parameters = new object[2, 3];

                            // Update the acl id of document
                            parameters[0, 0] = "@ACLID";
                            // A descendant without its own ACL that still points at the old ACL is
                            // re-pointed to the new one; descendants pointing at some other
                            // inherited ACL are left as they are.
                            parameters[0, 1] = aclId;
                            parameters[1, 0] = "@NodeID";
                            parameters[1, 1] = nai["NodeID"];

                            mTree.Connection.ExecuteQuery("cms.tree.updateaclid", parameters);
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Removes given ACL IDs from viewable IDPaths
        /// </summary>
        /// <param name="idPath">IDPath of node</param>
        /// <param name="removeIDs">String containing comaseparated ACL IDs which will be removed</param>
        protected virtual void RemoveAclIds(string idPath, string removeIDs)
        {
            // Splits the comma-separated ids; an empty removeIDs gives a single empty entry, which
            // is skipped below just like the empty entries from doubled commas.
            string[] idPathArr = removeIDs.Split(',');
            int i = 0;

            object[,] parameters = new object[1, 3];

            parameters[0, 0] = "@ACLID";

            // Appends a slash so the LIKE pattern only matches IDPaths that continue past this
            // path at a slash boundary.
            if (!idPath.EndsWith("/"))
            {
                idPath += "/";
            }

            for (i = 0; i <= idPathArr.GetUpperBound(0); i++)
            {
                if (idPathArr[i] + "" != "")
                {
                    parameters[0, 1] = idPathArr[i];
                    // Runs the removal query once per id, each time limited to rows whose IDPath
                    // starts with that prefix.
                    mTree.Connection.ExecuteQuery("cms.acl.removeaclid", parameters, " IDPath LIKE '" + idPath.Replace("'", "''") + "%'");
                }
            }
        }


        /// <summary>
        /// Returns DataSet with all ACLItems containing given opereator
        /// </summary>
        /// <param name="path">Path to node</param>
        /// <param name="pathType">Path type</param>
        /// <param name="userId">User ID</param>
        /// <param name="roleId">Role ID</param>
        protected virtual System.Data.DataSet GetOperatorNativeAclItems(string path, TreePathTypeEnum pathType, int userId, int roleId)
        {
            // Only a node that owns its ACL has items that can be removed directly; for a node
            // pointing at an inherited ACL, null is returned.
            DataRow nativeNai = GetNodeAndAcl(path, pathType);

            // Check if node is native node
            if (Convert.ToInt32(nativeNai["OwnerNodeID"]) == Convert.ToInt32(nativeNai["NodeID"]))
            {
                // Prepare the parameters
                object[,] parameters = new object[2, 3];
                DataSet aclItems = null;

                parameters[0, 0] = "@ACLID";
                parameters[0, 1] = nativeNai["ACLID"];

                if (userId != 0)
                {
                    parameters[1, 0] = "@UserID";
                    parameters[1, 1] = userId;

                    aclItems = mTree.Connection.ExecuteQuery("cms.aclitem.selectbyaclidanduserid", parameters);
                }
                else
                {
                    parameters[1, 0] = "@RoleID";
                    parameters[1, 1] = roleId;

                    aclItems = mTree.Connection.ExecuteQuery("cms.aclitem.selectbyaclidandroleid", parameters);
                }

                // Items of the owned ACL that match the user when userId is non-zero, or the role
                // otherwise.
                return aclItems;
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Removes ACL item containing specified user from ACL on node
        /// </summary>
        /// <param name="path">Path to node</param>
        /// <param name="pathType">Path type</param>
        /// <param name="userId">User ID</param>
        public virtual void RemoveUser(string path, TreePathTypeEnum pathType, int userId)
        {
            RemoveOperator(path, pathType, userId, 0);
        }


        /// <summary>
        /// Removes ACL item containing specified role from ACL on node
        /// </summary>
        /// <param name="path">Path to node</param>
        /// <param name="pathType">Path type</param>
        /// <param name="roleId">Role ID</param>
        public virtual void RemoveRole(string path, TreePathTypeEnum pathType, int roleId)
        {
            RemoveOperator(path, pathType, 0, roleId);
        }


        /// <summary>
        /// Removes ACL items containing specified operator from ACL on node
        /// </summary>
        /// <param name="path">Path to node</param>
        /// <param name="pathType">Path type</param>
        /// <param name="userId">User ID</param>
        /// <param name="roleId">Role ID</param>
        protected virtual void RemoveOperator(string path, TreePathTypeEnum pathType, int userId, int roleId)
        {
            // Unlike SetOperatorPermissions, this method starts no transaction, so each delete
            // below runs as a separate query.
            DataSet aclItems = null;

            if (userId != 0)
            {
                aclItems = GetOperatorNativeAclItems(path, pathType, userId, 0);
            }
            else
            {
                aclItems = GetOperatorNativeAclItems(path, pathType, 0, roleId);
            }

            // Null means the node does not own its ACL, so the operator's items belong to an
            // ancestor's ACL and the removal is refused; the message names the public method that
            // applies.
            if (aclItems == null)
            {
                if (userId != 0)
                {
                    throw new Exception("TreeEngine.AclProvider.RemoveUser: The user account no. " + userId.ToString() + " cannot be removed from the ACL since it's inherited from the parent node.");
                }
                else
                {
                    throw new Exception("TreeEngine.AclProvider.RemoveRole: The role no. " + roleId.ToString() + " cannot be removed from the ACL since it's inherited from the parent node.");
                }
            }

            DataRow row = null;

            // Prepare the parameters
            object[,] parameters = new object[1, 3];

            // Remove all occurences of the operator
            parameters[0, 0] = "@ID";

            // Deletes every item of the operator on the owned ACL; an operator with no items
            // causes no deletes but is still logged.
            foreach (DataRow currentRow in aclItems.Tables[0].Rows)
            {
                row = currentRow;
                parameters[0, 1] = Convert.ToInt32(row["ACLItemID"]);
                mTree.Connection.ExecuteQuery("cms.aclitem.delete", parameters);
            }

            TreeNode nativeNode = mTree.SelectSingleNode(path, pathType);
            string siteName = "";
            int nodeSiteId = 0;
            if (nativeNode != null)
            {
                siteName = Convert.ToString(nativeNode.GetValue("NamePath"));
                nodeSiteId = Convert.ToInt32(nativeNode.GetValue("NodeId"));
            }

            // Logs the user name or the role display name; a missing user logs "", and a missing
            // role passes null as the detail.
            if (userId != 0)
            {
                string userName = "";
                DataClass user = new DataClass("cms.user", userId, mTree.Connection);
                if (!user.IsEmpty())
                {
                    userName = Convert.ToString(user.GetValue("UserName"));
                }

                CommonMethods.LogEvent(mTree, "I", "CMS-Administration", "REMOVEUSERFROMACL", nodeSiteId, siteName, userName);
            }
            else
            {
                string roleName = null;
                DataClass role = new DataClass("cms.role", roleId, mTree.Connection);
                if (!role.IsEmpty())
                {
                    roleName = Convert.ToString(role.GetValue("RoleDisplayName"));
                }

                CommonMethods.LogEvent(mTree, "I", "CMS-Administration", "REMOVEROLEFROMACL", nodeSiteId, siteName, roleName);
            }
        }


        /// <summary>
        /// Clears all ACLs and ACL items in given path
        /// </summary>
        /// <param name="path">Path in tree</param>
        /// <param name="pathType">Path type</param>
        /// <param name="newAclId">ID of new acl which will be assigned to all nodes in this path</param>
        public virtual void ClearPermissions(string path, TreePathTypeEnum pathType, int newAclId)
        {
            // Normalises the path type as GetNodeAndAcl does, then leaves all the work to the
            // named query with @Path, @PathType and @NewACLID.
            pathType = TreeProvider.GetPathType(path, pathType);
            // Prepare the parameters
            object[,] parameters = new object[3, 3];

            parameters[0, 0] = "@Path";
            parameters[0, 1] = path;
            parameters[1, 0] = "@PathType";
            parameters[1, 1] = pathType;
            parameters[2, 0] = "@NewACLID";
            parameters[2, 1] = newAclId;

            mTree.Connection.ExecuteQuery("cms.acl.clearacls", parameters);
        }

        #endregion

        #endregion
    }
}
