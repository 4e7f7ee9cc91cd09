using System;
using System.Data;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.Forums
{
    /// <summary>
    /// ForumGroup
    /// </summary>
    public class ForumGroup : DataClass
    {
        /// <summary>
        /// Class name
        /// </summary>
        public new const string CMSCLASSNAME = "CMSForums.ForumGroup";
        /// <summary>
        /// Short class name, kept next to the full CMSForums class name.
        /// </summary>
        public new const string BASECMSCLASSNAME = "ForumGroup";


        /// <summary>
        /// Construcor for a new empty object.
        /// </summary>
        public ForumGroup()
            : base(CMSCLASSNAME)
        { }


        /// <summary>
        /// Construcor for a new empty object which is part of the connection specified.
        /// </summary>
        /// <param name="conn">GeneralConnection object</param>
        public ForumGroup(GeneralConnection conn)
            : base(CMSCLASSNAME, conn)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="dataRow">DataRow containing the information</param>
        public ForumGroup(DataRow dataRow)
            : base(CMSCLASSNAME, dataRow)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="dataRow">DataRow containing the information</param>
        /// <param name="conn">GeneralConnection object</param>
        public ForumGroup(DataRow dataRow, GeneralConnection conn)
            : base(CMSCLASSNAME, dataRow, conn)
        { }


        /// <summary>
        /// Construcor for a defined object.
        /// </summary>
        /// <param name="forumGroupID">Item ID</param>
        public ForumGroup(int forumGroupID)
            : base(CMSCLASSNAME, forumGroupID)
        { }


        /// <summary>
        /// Construcor for a defined object which is part of the connection specified.
        /// </summary>
        /// <param name="forumGroupID">Item ID</param>
        /// <param name="conn">GeneralConnection object</param>
        public ForumGroup(int forumGroupID, GeneralConnection conn)
            : base(CMSCLASSNAME, forumGroupID, conn)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="forumGroupCodeName">Item unique code name</param>
        public ForumGroup(string forumGroupCodeName)
            : base(CMSCLASSNAME)
        {
            // Resolves the code name to an ID first. A missing name yields int.MinValue, which
            // then goes on to the lookup.
            SelectData(ForumFunctions.GetIDByCodeName(this, forumGroupCodeName));
        }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="forumGroupCodeName">Item unique code name</param>
        /// <param name="conn">GeneralConnection object</param>
        public ForumGroup(string forumGroupCodeName, GeneralConnection conn)
            : base(CMSCLASSNAME, conn)
        {
            SelectData(ForumFunctions.GetIDByCodeName(this, forumGroupCodeName));
        }


        /// <summary>
        /// GroupID.
        /// </summary>
        public int GroupID
        {
            get
            {
                return Convert.ToInt32(GetValue("GroupID"));
            }
            set
            {
                SetValue("GroupID", value);
            }
        }


        /// <summary>
        /// GroupCodeName.
        /// </summary>
        public string GroupCodeName
        {
            get
            {
                return Convert.ToString(GetValue("GroupCodeName"));
            }
            set
            {
                SetValue("GroupCodeName", value);
            }
        }


        /// <summary>
        /// GroupDisplayName.
        /// </summary>
        public string GroupDisplayName
        {
            get
            {
                return Convert.ToString(GetValue("GroupDisplayName"));
            }
            set
            {
                SetValue("GroupDisplayName", value);
            }
        }


        /// <summary>
        /// GroupDescription.
        /// </summary>
        public string GroupDescription
        {
            get
            {
                return Convert.ToString(GetValue("GroupDescription"));
            }
            set
            {
                SetValue("GroupDescription", value);
            }
        }


        /// <summary>
        /// Inserts a new group into the database.
        /// </summary>
        public override void Insert()
        {
            // Validate may rename the code name before the insert.
            Validate();
            base.Insert();
        }


        /// <summary>
        /// Selects the group, associated with the instance of ForumGroup object, from the database.
        /// </summary>
        /// <param name="forumGroupCodeName">Code name of the current group</param>
        public void SelectData(string forumGroupCodeName)
        {
            mDataSet = ForumFunctions.SelectByCodeName(this, forumGroupCodeName);
        }


        /// <summary>
        /// Updates the properties of the group associated with this instance of ForumGroup object.
        /// </summary>
        public override void Update()
        {
            // Saving an existing group also re-validates its code name and may change it.
            Validate();
            base.Update();
        }


        /// <summary>
        /// Deletes the group from the database.
        /// </summary>
        public override void Delete()
        {
            // Any forum still in the group blocks the delete, so move or delete the forums first.
            if (this.GetForums().Tables[0].Rows.Count == 0)
            {
                base.Delete();
                return;
            }
            // The message is a resource-style key, not readable text.
            throw new Exception("NoDeletedHasForums");
        }


        /// <summary>
        /// Deletes a group from the database with the specified ID.
        /// </summary>
        /// <param name="forumGroupID">ID of the group being deleted</param>
        public static void DeleteForumGroup(int forumGroupID)
        {
            DeleteForumGroup(forumGroupID, new GeneralConnection());
        }


        /// <summary>
        /// Deletes a group from the database with the specified ID that is a part of the defined connection.
        /// </summary>
        /// <param name="forumGroupID">ID of the group being deleted</param>
        /// <param name="conn">Connection to a database</param>
        public static void DeleteForumGroup(int forumGroupID, GeneralConnection conn)
        {
            ForumGroup group = new ForumGroup(forumGroupID, conn);
            group.Delete();
            group = null;
        }


        /// <summary>
        /// Validates the group and extends the additional properties.
        /// </summary>
        public void Validate()
        {
            // Same order as for forums: normalize first, then make unique, with this group's ID
            // excluded from the duplicate check.
            string codeName = Convert.ToString(GetValue("GroupCodeName"));
            codeName = ForumFunctions.NormalizeCodeName(codeName);
            codeName = ForumFunctions.EnsureUniqueCodeName(this, Convert.ToInt32(GetValue("GroupID")), codeName);
            SetValue("GroupCodeName", codeName);
        }


        /// <summary>
        /// Gets all forums of the group with the specified ID from the database.
        /// </summary>
        public DataSet GetForums()
        {
            object[,] parameters = new object[1, 3];

            parameters[0, 0] = "@ForumGroupID";
            parameters[0, 1] = GroupID;

            DataSet ds = null;
            // Filters by GroupID. An unsaved group has no stored ID to match.
            ds = Connection.ExecuteQuery("CMSForums.Forum.SelectList", parameters, "ForumGroupID = @ForumGroupID");
            return ds;
        }


        /// <summary>
        /// Gets all forums of the group with the specified ID from the database as a ForumCollection object.
        /// </summary>
        public ForumCollection GetForumsCollection()
        {
            ForumCollection coll = null;
            DataTable dt = null;
            coll = new ForumCollection();
            dt = this.GetForums().Tables[0];
            // Each forum keeps this group's connection. No rows gives an empty collection.
            for (int i = 0; i <= dt.Rows.Count - 1; i++)
            {
                Forum forum = new Forum(dt.Rows[i], Connection);
                coll.Add(forum);
            }
            return coll;
        }


        /// <summary>
        /// Gets all forums of the specified group.
        /// </summary>
        public static DataSet GetForums(ForumGroup group)
        {
            // Uses the group's own connection instead of opening a new one.
            return GetForums(group.GroupID, group.Connection);
        }


        /// <summary>
        /// Gets all forums of the group with the specified ID from the database.
        /// </summary>
        /// <param name="groupID">ID of the group</param>
        public static DataSet GetForums(int groupID)
        {
            // Opens a new default connection for this single query.
            return GetForums(groupID, new GeneralConnection());
        }


        /// <summary>
        /// Gets all forums of the group with the specified ID from the database that is a part of the defined connection.
        /// </summary>
        /// <param name="groupID">ID of the group</param>
        /// <param name="conn">Connection to a database</param>
        public static DataSet GetForums(int groupID, GeneralConnection conn)
        {
            object[,] parameters = new object[1, 3];

            parameters[0, 0] = "@ForumGroupID";
            parameters[0, 1] = groupID;

            DataSet ds = null;
            ds = conn.ExecuteQuery("CMSForums.Forum.SelectList", parameters, "ForumGroupID = @ForumGroupID");
            return ds;
        }


        /// <summary>
        /// Gets all forums of the specified forum group.
        /// </summary>
        /// <param name="group">ForumGroup object</param>
        public static ForumCollection GetForumsCollection(ForumGroup group)
        {
            ForumCollection coll = null;
            DataTable dt = null;
            coll = new ForumCollection();
            // Same result as the instance GetForumsCollection of the group passed in.
            dt = group.GetForums().Tables[0];
            for (int i = 0; i <= dt.Rows.Count - 1; i++)
            {
                Forum forum = new Forum(dt.Rows[i], group.Connection);
                coll.Add(forum);
            }
            return coll;
        }
    }
}
