using System;
using System.Data;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.Forums
{
    /// <summary>
    /// Forum
    /// </summary>
    public class Forum : DataClass
    {
        /// <summary>
        /// Class name
        /// </summary>
        public new const string CMSCLASSNAME = "CMSForums.Forum";
        /// <summary>
        /// Short class name, kept next to the full CMSForums class name.
        /// </summary>
        public new const string BASECMSCLASSNAME = "Forum";


        /// <summary>
        /// Construcor for a new empty object.
        /// </summary>
        public Forum() : base(CMSCLASSNAME)
        { }


        /// <summary>
        /// Construcor for a new empty object which is part of the connection specified.
        /// </summary>
        /// <param name="conn">GeneralConnection object</param>
        public Forum(GeneralConnection conn) : base(CMSCLASSNAME, conn)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="dataRow">DataRow containing the information</param>
        public Forum(DataRow dataRow) : base(CMSCLASSNAME, dataRow)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="dataRow">DataRow containing the information</param>
        /// <param name="conn">GeneralConnection object</param>
        public Forum(DataRow dataRow, GeneralConnection conn) : base(CMSCLASSNAME, dataRow, conn)
        { }


        /// <summary>
        /// Construcor for a defined object.
        /// </summary>
        /// <param name="forumID">Item ID</param>
        public Forum(int forumID)
            : base(CMSCLASSNAME, forumID)
        { }


        /// <summary>
        /// Construcor for a defined object which is part of the connection specified.
        /// </summary>
        /// <param name="forumID">Item ID</param>
        /// <param name="conn">GeneralConnection object</param>
        public Forum(int forumID, GeneralConnection conn)
            : base(CMSCLASSNAME, forumID, conn)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="forumCodeName">Item unique code name</param>
        public Forum(string forumCodeName) : base(CMSCLASSNAME)
        {
            // Loads the row whose code name matches; if none matches, the data set holds no rows.
            SelectData(forumCodeName);
        }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="forumCodeName">Item unique code name</param>
        /// <param name="conn">GeneralConnection object</param>
        public Forum(string forumCodeName, GeneralConnection conn)
            : base(CMSCLASSNAME, conn)
        {
            // Resolves the code name to an ID first. A missing code name yields int.MinValue,
            // which then goes on to the lookup.
            SelectData(ForumFunctions.GetIDByCodeName(this, forumCodeName));
        }


        /// <summary>
        /// ForumID.
        /// </summary>
        public int ForumID
        {
            get
            {
                return Convert.ToInt32(GetValue("ForumID"));
            }
            set
            {
                // A positive ID replaces the whole data set with the stored row for that ID, so
                // any values set earlier on this object are dropped. Zero or a negative ID is only
                // written into the field.
                if (value > 0)
                {
                    // This runs a database read through a new Forum on the default connection, not
                    // through this object's connection.
                    mDataSet = new Forum(value).mDataSet;
                    return;
                }
                SetValue("ForumID", value);
            }
        }


        /// <summary>
        /// ForumCodeName.
        /// </summary>
        public string ForumCodeName
        {
            get
            {
                return Convert.ToString(GetValue("ForumCodeName"));
            }
            set
            {
                SetValue("ForumCodeName", value);
            }
        }


        /// <summary>
        /// ForumDisplayName.
        /// </summary>
        public string ForumDisplayName
        {
            get
            {
                return Convert.ToString(GetValue("ForumDisplayName"));
            }
            set
            {
                SetValue("ForumDisplayName", value);
            }
        }


        /// <summary>
        /// ForumDescription.
        /// </summary>
        public string ForumDescription
        {
            get
            {
                return Convert.ToString(GetValue("ForumDescription"));
            }
            set
            {
                SetValue("ForumDescription", value);
            }
        }


        /// <summary>
        /// ForumOpen.
        /// </summary>
        public bool ForumOpen
        {
            get
            {
                return Convert.ToBoolean(GetValue("ForumOpen"));
            }
            set
            {
                SetValue("ForumOpen", value);
            }
        }


        /// <summary>
        /// ForumModerated.
        /// </summary>
        public bool ForumModerated
        {
            get
            {
                return Convert.ToBoolean(GetValue("ForumModerated"));
            }
            set
            {
                SetValue("ForumModerated", value);
            }
        }


        /// <summary>
        /// ForumSendEmailsTo.
        /// </summary>
        public string ForumSendEmailsTo
        {
            get
            {
                return Convert.ToString(GetValue("ForumSendEmailsTo"));
            }
            set
            {
                SetValue("ForumSendEmailsTo", value);
            }
        }


        /// <summary>
        /// ForumDisplayEmails.
        /// </summary>
        public bool ForumDisplayEmails
        {
            get
            {
                return Convert.ToBoolean(GetValue("ForumDisplayEmails"));
            }
            set
            {
                SetValue("ForumDisplayEmails", value);
            }
        }


        /// <summary>
        /// ForumRequireEmail.
        /// </summary>
        public bool ForumRequireEmail
        {
            get
            {
                return Convert.ToBoolean(GetValue("ForumRequireEmail"));
            }
            set
            {
                SetValue("ForumRequireEmail", value);
            }
        }


        /// <summary>
        /// ForumThreads.
        /// </summary>
        public int ForumThreads
        {
            get
            {
                return Convert.ToInt32(GetValue("ForumThreads"));
            }
            set
            {
                SetValue("ForumThreads", value);
            }
        }


        /// <summary>
        /// ForumPosts.
        /// </summary>
        public int ForumPosts
        {
            get
            {
                return Convert.ToInt32(GetValue("ForumPosts"));
            }
            set
            {
                SetValue("ForumPosts", value);
            }
        }


        /// <summary>
        /// ForumLastPostTime.
        /// </summary>
        public DateTime ForumLastPostTime
        {
            get
            {
                return Convert.ToDateTime(GetValue("ForumLastPostTime"));
            }
            set
            {
                SetValue("ForumLastPostTime", value);
            }
        }


        /// <summary>
        /// ForumLastPostUserName.
        /// </summary>
        public string ForumLastPostUserName
        {
            get
            {
                return Convert.ToString(GetValue("ForumLastPostUserName"));
            }
            set
            {
                SetValue("ForumLastPostUserName", value);
            }
        }


        /// <summary>
        /// ForumGroupID.
        /// </summary>
        public int ForumGroupID
        {
            get
            {
                return Convert.ToInt32(GetValue("ForumGroupID"));
            }
            set
            {
                SetValue("ForumGroupID", value);
            }
        }


        /// <summary>
        /// Inserts a new forum into the database.
        /// </summary>
        public override void Insert()
        {
            // Counters start from zero on a new forum, so values copied from another object are
            // never stored.
            ClearStats();
            // Validate may rename the code name before the insert, so read ForumCodeName back
            // afterwards rather than trusting the value that was set.
            Validate();
            base.Insert();
        }


        /// <summary>
        /// Inserts a new forum into the database as a member of the specified forum group.
        /// </summary>
        /// <param name="forumGroupCodeName">Code name of the forum group</param>
        public void Insert(string forumGroupCodeName)
        {
            // Here the code name is a forum group's code name. GetIDByCodeName returns
            // int.MinValue when no row matches.
            int parentId = ForumFunctions.GetIDByCodeName(ForumGroup.CMSCLASSNAME, forumGroupCodeName, Connection);
            if (parentId != int.MinValue)
            {
                // The group ID is set only after the lookup succeeds, so a failed lookup leaves
                // ForumGroupID unchanged.
                SetValue("ForumGroupID", parentId);
                Insert();
                return;
            }
            // A missing group is logged and nothing is inserted; the caller gets no exception.
            ForumFunctions.LogEvent("E", mClassName, "Insert", Convert.ToInt32(GetValue("ForumID")), Convert.ToString(GetValue("ForumCodeName")), "ForumGroup with GroupCodeName \"" + forumGroupCodeName + "\" doesn't exist.");
        }


        /// <summary>
        /// Selects the forum, associated with the instance of Forum object, from the database.
        /// </summary>
        /// <param name="forumCodeName">Code name of the current forum</param>
        public void SelectData(string forumCodeName)
        {
            mDataSet = ForumFunctions.SelectByCodeName(this, forumCodeName);
        }


        /// <summary>
        /// Updates the properties of the forum associated with this instance of Forum object.
        /// </summary>
        public override void Update()
        {
            // Update validates too, so saving an existing forum can also change its code name to
            // keep it unique.
            Validate();
            base.Update();
        }


        /// <summary>
        /// Deletes the forum from the database.
        /// </summary>
        public override void Delete()
        {
            // All posts count here, approved or not. Deleting is refused while any post remains,
            // so posts must be removed first.
            if (GetAllPosts().Tables[0].Rows.Count == 0)
            {
                base.Delete();
                return;
            }
            // The message is a resource-style key, not readable text.
            throw new Exception("NoDeletedHasForumPosts");
        }


        /// <summary>
        /// Deletes a forum from the database with the specified ID.
        /// </summary>
        /// <param name="forumID">ID of the forum being deleted</param>
        public static void DeleteForum(int forumID)
        {
            DeleteForum(forumID, new GeneralConnection());
        }


        /// <summary>
        /// Deletes a forum from the database with the specified ID that is a part of the defined connection.
        /// </summary>
        /// <param name="forumID">ID of the forum being deleted</param>
        /// <param name="conn">Connection to a database</param>
        public static void DeleteForum(int forumID, GeneralConnection conn)
        {
            Forum forum = new Forum(forumID, conn);
            forum.Delete();
            forum = null;
        }


        /// <summary>
        /// Validates the forum and extends the additional properties.
        /// </summary>
        public void Validate()
        {
            // Order matters: normalize first, then check uniqueness, so the uniqueness query sees
            // the name that will really be stored.
            string codeName = Convert.ToString(GetValue("ForumCodeName"));
            codeName = ForumFunctions.NormalizeCodeName(codeName);
            // The forum's own ID is passed so a forum keeping its own name is not treated as a
            // duplicate.
            codeName = ForumFunctions.EnsureUniqueCodeName(this, Convert.ToInt32(GetValue("ForumID")), codeName);
            SetValue("ForumCodeName", codeName);
        }


        /// <summary>
        /// Updates forum statistics.
        /// </summary>
        public void UpdateStats()
        {
            DataTable result = null;
            object[,] parameters = new object[1, 3];

            parameters[0, 0] = "@ForumID";
            parameters[0, 1] = ForumID;

            // The stats query supplies thread count, post count, last post time and last poster
            // for this forum.
            result = Connection.ExecuteQuery(mClassName + ".GetForumStats", parameters).Tables[0];
            // With no result row the forum is left unchanged and nothing is saved.
            if (result.Rows.Count > 0)
            {
                SetValue("ForumThreads", result.Rows[0]["ForumThreads"]);
                SetValue("ForumPosts", result.Rows[0]["ForumPosts"]);

                if (result.Rows[0]["ForumLastPostTime"] != DBNull.Value)
                {
                    SetValue("ForumLastPostTime", result.Rows[0]["ForumLastPostTime"]);
                }
                else
                {
                    // With no last post, the current time is used so the column is never left
                    // null.
                    SetValue("ForumLastPostTime", DateTime.Now);
                }

                // A null last poster is stored as an empty string.
                string forumLastPostUserName = "";

                if (result.Rows[0]["ForumLastPostUserName"] != DBNull.Value)
                {
                    forumLastPostUserName = Convert.ToString(result.Rows[0]["ForumLastPostUserName"]);
                }

                SetValue("ForumLastPostUserName", forumLastPostUserName);

                // Update also runs Validate, so refreshing stats can rewrite the code name.
                Update();
            }
        }


        /// <summary>
        /// Updates a forum statistics associated with the specified ID.
        /// </summary>
        /// <param name="forumID">ID of the forum being updated</param>
        public static void UpdateStats(int forumID)
        {
            UpdateStats(forumID, new GeneralConnection());
        }


        /// <summary>
        /// Updates a forum statistics associated with the specified ID that is a part of the defined connection.
        /// </summary>
        /// <param name="forumID">ID of the forum being updated</param>
        /// <param name="conn">Connection to a database</param>
        public static void UpdateStats(int forumID, GeneralConnection conn)
        {
            Forum forum = new Forum(forumID, conn);
            forum.UpdateStats();
            forum = null;
        }


        /// <summary>
        /// Gets a forum group associated with the specified forum.
        /// </summary>
        public ForumGroup GetForumGroup()
        {
            // Loads the group on the default connection, not on this forum's connection.
            return new ForumGroup(ForumGroupID);
        }


        /// <summary>
        /// Gets all posts of the forum with the specified ID from the database.
        /// </summary>
        public DataSet GetAllPosts()
        {
            object[,] parameters = new object[1, 3];

            parameters[0, 0] = "@ForumID";
            parameters[0, 1] = ForumID;

            DataSet ds = null;
            ds = Connection.ExecuteQuery("CMSForums.ForumPost.SelectAll", parameters);
            return ds;
        }


        /// <summary>
        /// Gets all approved posts of the forum with the specified ID from the database.
        /// </summary>
        public DataSet GetPosts()
        {
            object[,] parameters = new object[1, 3];

            parameters[0, 0] = "@ForumID";
            parameters[0, 1] = ForumID;

            DataSet ds = null;
            // Only posts with an approver are returned, ordered by PostTime. Unapproved posts are
            // left out.
            ds = Connection.ExecuteQuery("CMSForums.ForumPost.SelectList", parameters, "PostForumID = @ForumID and PostApprovedByUserID IS NOT NULL", "PostTime");
            return ds;
        }


        /// <summary>
        /// Gets all approved posts of the forum with the specified ID from the database as a ForumPostCollection object.
        /// </summary>
        public ForumPostCollection GetPostsCollection()
        {
            ForumPostCollection coll = null;
            DataTable dt = null;
            coll = new ForumPostCollection();
            dt = GetPosts().Tables[0];
            // One ForumPost per row, on this forum's connection. An empty table gives an empty
            // collection.
            for (int i = 0; i <= dt.Rows.Count - 1; i++)
            {
                ForumPost post = new ForumPost(dt.Rows[i], Connection);
                coll.Add(post);
            }
            return coll;
        }


        /// <summary>
        /// Resets forum statistics.
        /// </summary>
        void ClearStats()
        {
            ForumThreads = 0;
            ForumPosts = 0;
            // A new forum gets the current time as its last post time instead of a null.
            ForumLastPostTime = DateTime.Now;
            ForumLastPostUserName = "";
        }
    }
}
