namespace Kentico.CMS.Forums
{
    /// <summary>
    /// Provides posting properties for forum controls.
    /// </summary>
    public interface IForumPosts
    {
        /// <summary>
        /// Hides breadcrumbs navigation.
        /// </summary>
        bool HideBreadCrumbs
        {
            get;
            set;
        }


        /// <summary>
        /// Gets or sets the forum ID.
        /// </summary>
        int ForumID
        {
            get;
            set;
        }


        /// <summary>
        /// Gets or sets the forum code name.
        /// </summary>
        string ForumCodeName
        {
            get;
            set;
        }


        /// <summary>
        /// Gets or sets the forum group ID.
        /// </summary>
        int ForumGroupID
        {
            get;
            set;
        }


        /// <summary>
        /// Gets the forum group code name.
        /// </summary>
        string ForumGroupCodeName
        {
            // Read-only; implementers derive it instead of taking it from the caller.
            get;
        }


        /// <summary>
        /// Gets or sets the visibility of pager control.
        /// </summary>
        bool AllowPaging
        {
            get;
            set;
        }


        /// <summary>
        /// Gets or sets the page size.
        /// </summary>
        int PageSize
        {
            // Page size for the listing; only meaningful when AllowPaging is true.
            get;
            set;
        }
    }
}
