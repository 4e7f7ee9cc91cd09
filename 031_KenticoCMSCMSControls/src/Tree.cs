using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;


namespace Kentico.CMS.CMSControls
{
    /// <summary>
    /// Control used to display CMSTree.
    /// </summary>
    [DefaultProperty("Text")]
    [ToolboxData("<{0}:Tree runat=server></{0}:Tree>")]
    public class Tree : WebControl
    {
        /// <summary>
        /// Loading text.
        /// </summary>
        public string mLoadingText;

        /// <summary>
        /// Page used to render tree.
        /// </summary>
        public string mRenderPageURL;

        /// <summary>
        /// Frame with tree page.
        /// </summary>
        public string mRenderFrame;
        public string mTreeID;

        /// <summary>
        /// Root node alias path.
        /// </summary>
        public string mStartingPath;

        /// <summary>
        /// Placeholder for root node content - used for loading text.
        /// </summary>
        public string content;

        #region "Public Properties"

        /// <summary>
        /// Root node alias path.
        /// </summary>
        [Bindable(true), Category("Behaviour"), DefaultValue(""), Description("Starting path of the root node")]
        public string StartingPath
        {
            get
            {
                // Appending "" makes null and empty alike, so both fall back to "/". The default
                // is stored back into the field on first read.
                if (mStartingPath + "" == "")
                {
                    mStartingPath = "/";
                }
                return mStartingPath;
            }
            set
            {
                this.mStartingPath = value;
                return;
            }
        }


        /// <summary>
        /// URL of the page providing data.
        /// </summary>
        [Bindable(true), Category("Behaviour"), DefaultValue(""), Description("URL of the page providing data.")]
        public string RenderPage
        {
            get
            {
                return this.mRenderPageURL;
            }
            set
            {
                this.mRenderPageURL = value;
                return;
            }
        }


        /// <summary>
        /// Frame with tree - pass "frame" if you're using frame for tree rendering.
        /// </summary>
        [Bindable(true), Category("Behaviour"), DefaultValue(""), Description("Name of the frame providing data.")]
        public string RenderFrame
        {
            get
            {
                return this.mRenderFrame;
            }
            set
            {
                this.mRenderFrame = value;
                return;
            }
        }


        /// <summary>
        /// Text displayed when loading child nodes.
        /// </summary>
        [Bindable(true), Category("Behaviour"), DefaultValue(""), Description("Text displayed when loading child nodes.")]
        public string TextWhenLoading
        {
            get
            {
                // Null or empty falls back to "Loading Data..." and is stored back, so later reads
                // skip the check.
                if (mLoadingText + "" == "")
                {
                    mLoadingText = "Loading Data...";
                }
                return mLoadingText;
            }
            set
            {
                this.mLoadingText = value;
                return;
            }
        }


        /// <summary>
        /// ID of the tree.
        /// </summary>
        [Bindable(true), Category("Behaviour"), DefaultValue(""), Description("ID of the tree")]
        public string TreeID
        {
            get
            {
                // Null or empty gives "1". Since the setter never stores an empty value unchanged
                // except "", reading always returns a non-empty id.
                if (mTreeID + "" == "")
                {
                    mTreeID = "1";
                }
                return mTreeID;
            }
            set
            {
                // Spaces become underscores because the value goes into an element id. For example
                // "my tree" gives "my_tree". A null value throws here.
                mTreeID = value.Replace(" ", "_");
                return;
            }
        }

        #endregion


        #region "Methods"

        protected override void Render(HtmlTextWriter output)
        {
            // The span id is built from StartingPath, so with the default "/" it becomes "sub_/".
            // StartingPath and TextWhenLoading are written without HTML encoding.
            this.content = "<span id=\"sub_" + StartingPath + "\"> " + TextWhenLoading + " </span>\r\n";

            // The id "TreeLoadingText" is fixed, so several trees on one page each emit an input
            // with the same id.
            this.content += "<input id=\"TreeLoadingText\" type=\"hidden\" value=\"" + TextWhenLoading + "\">\r\n";
            // The hidden field id carries TreeID, so two trees on one page need different TreeID
            // values for their "selectedNode_" fields to stay distinct.
            this.content += "<input type=\"hidden\" id=\"selectedNode_" + TreeID + "\" value=\"\" />\r\n";

            output.Write(this.content);
        }
        #endregion
    }
}
