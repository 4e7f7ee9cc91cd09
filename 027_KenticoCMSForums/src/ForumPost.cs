using System;
using System.Data;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.Forums
{
    /// <summary>
    /// ForumPost
    /// </summary>
    public class ForumPost : DataClass
    {
        /// <summary>
        /// Class name
        /// </summary>
        public new const string CMSCLASSNAME = "CMSForums.ForumPost";
        /// <summary>
        /// Short class name, kept next to the full CMSForums class name.
        /// </summary>
        public new const string BASECMSCLASSNAME = "ForumPost";


        /// <summary>
        /// Construcor for a new empty object.
        /// </summary>
        public ForumPost()
            : base(CMSCLASSNAME)
        { }


        /// <summary>
        /// Construcor for a new empty object which is part of the connection specified.
        /// </summary>
        /// <param name="conn">GeneralConnection object</param>
        public ForumPost(GeneralConnection conn)
            : base(CMSCLASSNAME, conn)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="dataRow">DataRow containing the information</param>
        public ForumPost(DataRow dataRow)
            : base(CMSCLASSNAME, dataRow)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="dataRow">DataRow containing the information</param>
        /// <param name="conn">GeneralConnection object</param>
        public ForumPost(DataRow dataRow, GeneralConnection conn)
            : base(CMSCLASSNAME, dataRow, conn)
        { }


        /// <summary>
        /// Construcor for a defined object.
        /// </summary>
        /// <param name="forumPostID">Item ID</param>
        public ForumPost(int forumPostID)
            : base(CMSCLASSNAME, forumPostID)
        { }


        /// <summary>
        /// Construcor for a defined object which is part of the connection specified.
        /// </summary>
        /// <param name="forumPostID">Item ID</param>
        /// <param name="conn">GeneralConnection object</param>
        public ForumPost(int forumPostID, GeneralConnection conn)
            : base(CMSCLASSNAME, forumPostID, conn)
        { }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="forumPostCodeName">Item unique code name</param>
        public ForumPost(string forumPostCodeName)
            : base(CMSCLASSNAME)
        {
            // The given string is resolved as a code name; its ID selects the post by primary key
            // through the base class's SelectData(object).
            SelectData(ForumFunctions.GetIDByCodeName(this, forumPostCodeName));
        }


        /// <summary>
        /// Construcor for an existing object.
        /// </summary>
        /// <param name="forumPostCodeName">Item unique code name</param>
        /// <param name="conn">GeneralConnection object</param>
        public ForumPost(string forumPostCodeName, GeneralConnection conn)
            : base(CMSCLASSNAME, conn)
        {
            SelectData(ForumFunctions.GetIDByCodeName(this, forumPostCodeName));
        }


        /// <summary>
        /// PostID.
        /// </summary>
        public int PostID
        {
            get
            {
                return Convert.ToInt32(GetValue("PostID"));
            }
            set
            {
                SetValue("PostID", value);
            }
        }


        /// <summary>
        /// PostIDPath.
        /// </summary>
        public string PostIDPath
        {
            get
            {
                return Convert.ToString(GetValue("PostIDPath"));
            }
            set
            {
                SetValue("PostIDPath", value);
            }
        }


        /// <summary>
        /// ParentPostID.
        /// </summary>
        public int ParentPostID
        {
            get
            {
                return Convert.ToInt32(GetValue("ParentPostID"));
            }
            set
            {
                SetValue("ParentPostID", value);
            }
        }


        /// <summary>
        /// PostSubject.
        /// </summary>
        public string PostSubject
        {
            get
            {
                return Convert.ToString(GetValue("PostSubject"));
            }
            set
            {
                SetValue("PostSubject", value);
            }
        }


        /// <summary>
        /// PostUserName.
        /// </summary>
        public string PostUserName
        {
            get
            {
                return Convert.ToString(GetValue("PostUserName"));
            }
            set
            {
                SetValue("PostUserName", value);
            }
        }


        /// <summary>
        /// PostUserEmail.
        /// </summary>
        public string PostUserEmail
        {
            get
            {
                return Convert.ToString(GetValue("PostUserEmail"));
            }
            set
            {
                SetValue("PostUserEmail", value);
            }
        }


        /// <summary>
        /// PostText.
        /// </summary>
        public string PostText
        {
            get
            {
                return Convert.ToString(GetValue("PostText"));
            }
            set
            {
                SetValue("PostText", value);
            }
        }


        /// <summary>
        /// PostTime.
        /// </summary>
        public DateTime PostTime
        {
            get
            {
                return Convert.ToDateTime(GetValue("PostTime"));
            }
            set
            {
                SetValue("PostTime", value);
            }
        }


        /// <summary>
        /// PostApprovedByUserID.
        /// </summary>
        public int PostApprovedByUserID
        {
            get
            {
                return Convert.ToInt32(GetValue("PostApprovedByUserID"));
            }
            set
            {
                SetValue("PostApprovedByUserID", value);
            }
        }


        /// <summary>
        /// PostForumID.
        /// </summary>
        public int PostForumID
        {
            get
            {
                return Convert.ToInt32(GetValue("PostForumID"));
            }
            set
            {
                SetValue("PostForumID", value);
            }
        }


        /// <summary>
        /// Inserts a new post into the database.
        /// </summary>
        public override void Insert()
        {
            // Stats are refreshed only after the row exists, so the new post is counted.
            base.Insert();
            Forum.UpdateStats(PostForumID, Connection);
        }


        /// <summary>
        /// Inserts a new post into the forum with the specified code name.
        /// </summary>
        /// <param name="forumPostCodeName">Code name of the forum</param>
        public void Insert(string forumPostCodeName)
        {
            // A null parent makes the new post a top-level post.
            Insert(forumPostCodeName, null);
        }


        /// <summary>
        /// Inserts a new post into the forum with the specified code name as a child of the post with the specified ID.
        /// </summary>
        /// <param name="forumPostCodeName">Code name of the forum</param>
        /// <param name="parentPostID">ID of parent post</param>
        public void Insert(string forumPostCodeName, object parentPostID)
        {
            // The parent is set before the lookup, so it stays set even when the forum is missing.
            SetValue("ParentPostID", parentPostID);
            // Here the code name is the forum's code name. int.MinValue means the forum was not
            // found.
            int parentId = ForumFunctions.GetIDByCodeName(this, forumPostCodeName);
            if (parentId != int.MinValue)
            {
                SetValue("PostForumID", parentId);
                Insert();
                return;
            }
            // A missing forum is logged and nothing is inserted; the caller gets no exception.
            ForumFunctions.LogEvent("E", mClassName, "Insert", Convert.ToInt32(GetValue("PostID")), Convert.ToString(GetValue("PostIDPath")), "Forum with ForumCodeName \"" + forumPostCodeName + "\" doesn't exist.");
        }


        /// <summary>
        /// Selects the post, associated with the instance of ForumPost object, from the database.
        /// </summary>
        /// <param name="postIDPath">ID path of the current post</param>
        public void SelectData(string postIDPath)
        {
            mDataSet = ForumFunctions.SelectByIDPath(this, postIDPath);
        }


        /// <summary>
        /// Updates the properties of the post associated with this instance of ForumPost object.
        /// </summary>
        public override void Update()
        {
            // Every save refreshes the parent forum's stats, including saves done through Approve.
            base.Update();
            Forum.UpdateStats(PostForumID, Connection);
        }


        /// <summary>
        /// Deletes the post from the database.
        /// </summary>
        public override void Delete()
        {
            // All children are counted, approved or not, so a post with any replies cannot be
            // deleted.
            object[,] parameters = new object[1, 3];
            parameters[0, 0] = "@PostID";
            parameters[0, 1] = PostID;
            if (Connection.ExecuteQuery("CMSForums.ForumPost.SelectList", parameters, "ParentPostID = @PostID").Tables[0].Rows.Count == 0)
            {
                // The forum ID is read before the delete so stats can still be refreshed for the
                // right forum afterwards.
                int postId = PostForumID;
                base.Delete();
                Forum.UpdateStats(postId, Connection);
                return;
            }
            // The message is a resource-style key, not readable text.
            throw new Exception("NoDeletedHasChildPosts");
        }


        /// <summary>
        /// Deletes a post from the database with the specified ID.
        /// </summary>
        /// <param name="forumPostID">ID of the post being deleted</param>
        public static void DeleteForumPost(int forumPostID)
        {
            DeleteForumPost(forumPostID, new GeneralConnection());
        }


        /// <summary>
        /// Deletes a post from the database with the specified ID that is a part of the defined connection.
        /// </summary>
        /// <param name="forumPostID">ID of the post being deleted</param>
        /// <param name="conn">Connection to a database</param>
        public static void DeleteForumPost(int forumPostID, GeneralConnection conn)
        {
            ForumPost post = new ForumPost(forumPostID, conn);
            post.Delete();
            post = null;
        }


        /// <summary>
        /// Approves the post by specified user.
        /// </summary>
        /// <param name="approvedByUserId">ID of user that approves the post</param>
        public void Approve(int approvedByUserId)
        {
            // Setting an approver is what makes the post count as approved: GetPosts and
            // GetChildPosts filter on this field not being null.
            SetValue("PostApprovedByUserID", approvedByUserId);
            Update();
        }


        /// <summary>
        /// Gets a forum associated with the specified post.
        /// </summary>
        public Forum GetForum()
        {
            // Loads the forum on the default connection.
            return new Forum(Convert.ToInt32(GetValue("PostForumID")));
        }


        /// <summary>
        /// Gets all posts of the current post from the database.
        /// </summary>
        public DataSet GetChildPosts()
        {
            object[,] parameters = new object[1, 3];

            parameters[0, 0] = "@PostID";
            parameters[0, 1] = PostID;

            DataSet ds = null;
            // Only approved direct replies are returned, not deeper descendants.
            ds = Connection.ExecuteQuery("CMSForums.ForumPost.SelectList", parameters, "ParentPostID = @PostID and PostApprovedByUserID IS NOT NULL");
            return ds;
        }


        /// <summary>
        /// Gets all posts of the current post from the database as a ForumPostCollection object.
        /// </summary>
        public ForumPostCollection GetChildPostsCollection()
        {
            ForumPostCollection coll = null;
            DataTable dt = null;
            coll = new ForumPostCollection();
            dt = GetChildPosts().Tables[0];
            // Each child post keeps this post's connection.
            for (int i = 0; i <= dt.Rows.Count - 1; i++)
            {
                ForumPost post = new ForumPost(dt.Rows[i], Connection);
                coll.Add(post);
            }
            return coll;
        }
    }
}
