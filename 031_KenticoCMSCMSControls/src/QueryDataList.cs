/*
 * Fills a data list from a named query run through GeneralConnection, with an optional where
 * condition and order by, and can keep the result in Context.Cache for a set number of minutes.
 * Settings are stored in ViewState. OnLoad turns view state off, assigns the item and alternating
 * templates from transformation names, then loads data and binds. Data is fetched only when no
 * DataSource has been set, and the cache key is either CacheItemName or a key built from the
 * request URL, the preferred culture and the client ID.
 */
namespace Kentico.CMS.CMSControls {
    using System;
    using System.Configuration;
    using System.ComponentModel;
    using System.Web;
    using System.Web.Caching;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Web.UI.HtmlControls;
    using Kentico.CMS.DataEngine;

    [ToolboxData("<{0}:QueryDataList runat=server></{0}:QueryDataList>")]
    public class QueryDataList : BasicDataList {
        #region [ Variables ]
        /// <summary>
        /// Created on first read by the GeneralConnection getter; a connection assigned from
        /// outside replaces it.
        /// </summary>
        GeneralConnection _GeneralConnection;
        #endregion

        #region [ Public properties ]
        [
        Category("Behavior"), 
        Description("Query name in format application.class.query."), 
        DefaultValue("")
        ]
        public string QueryName {
            get {
                // Convert.ToString turns a missing entry into an empty string, so readers get ""
                // rather than null.
                return Convert.ToString(ViewState["QueryName"]);
            }
            set {
                ViewState["QueryName"] = value;
            }
        }


        [
        Category("Behavior"), 
        Description("Order By expression."), 
        DefaultValue("")]
        public string OrderBy {
            get {
                return Convert.ToString(ViewState["OrderBy"]);
            }
            set {
                ViewState["OrderBy"] = value;
            }
        }


        [
        Category("Behavior"), 
        Description("Where condition."), 
        DefaultValue("")]
        public string WhereCondition {
            get {
                return Convert.ToString(ViewState["WhereCondition"]);
            }
            set {
                ViewState["WhereCondition"] = value;
            }
        }


        [
        Browsable(false), 
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public GeneralConnection GeneralConnection {
            get {
                // Creating a default connection on first read means LoadData always has a
                // connection to call ExecuteQuery on.
                if ((_GeneralConnection == null)) {
                    _GeneralConnection = new GeneralConnection();
                }
                return _GeneralConnection;
            }
            set {
                _GeneralConnection = value;
            }
        }


        [
        Category("Behavior"), 
        Description("Transformation name in format application.class.transformation."), 
        DefaultValue("")]
        public string TransformationName {
            get {
                // Writes "" into ViewState on the first read, so later reads find a stored value.
                if ((ViewState["TransformationName"] == null)) {
                    ViewState["TransformationName"] = "";
                }
                return Convert.ToString(ViewState["TransformationName"]);
            }
            set {
                ViewState["TransformationName"] = value;
            }
        }


        [
        Category("Behavior"), 
        Description("Transformation name in format application.class.transformation applied to alternating items."), 
        DefaultValue("")]
        public string AlternatingTransformationName {
            get {
                if ((ViewState["AlternatingTransformationName"] == null)) {
                    ViewState["AlternatingTransformationName"] = "";
                }
                return Convert.ToString(ViewState["AlternatingTransformationName"]);
            }
            set {
                ViewState["AlternatingTransformationName"] = value;
            }
        }


        [
        Category("Behavior"), 
        Description("Number of minutes the retrieved content is cached for. Zero indicates that the content will not be cached."), 
        DefaultValue((0))]
        public int CacheMinutes {
            get {
                if ((ViewState["CacheMinutes"] == null)) {
                    // Appending "" makes a missing setting count as empty. A stored setting stays
                    // a string until Convert.ToInt32 below converts it: "15" gives 15 minutes, and
                    // a non-numeric value makes the conversion throw.
                    if ((ConfigurationManager.AppSettings["CMSCacheMinutes"] + "") != "") {
                        ViewState["CacheMinutes"] = ConfigurationManager.AppSettings["CMSCacheMinutes"];
                    }
                    else {
                        ViewState["CacheMinutes"] = 0;
                    }
                }
                return Convert.ToInt32(ViewState["CacheMinutes"]);
            }
            set {
                ViewState["CacheMinutes"] = value;
            }
        }


        [
        Category("Behavior"), 
        Description("Name of the cache item the control will use."), 
        DefaultValue("")]
        public string CacheItemName {
            get {
                return Convert.ToString(ViewState["CacheItemName"]);
            }
            set {
                ViewState["CacheItemName"] = value;
            }
        }
        #endregion

        /// <summary>
        /// Templates must be in place before LoadData runs, because LoadData may call DataBind, and
        /// items are built from the templates at that point.
        /// </summary>
        protected override void OnLoad(EventArgs e) {
            // Do not use viewstate, data are retrieved from database
            this.EnableViewState = false;
            // Load item templates
            LoadItemTemplate();
            // Load data
            LoadData();
            base.OnLoad(e);
        }
        private void LoadItemTemplate() {
            // Item template and alternating item template
            if ((TransformationName + "") != "") {
                ItemTemplate = CommonControlFunctions.LoadTransformation(Page, TransformationName);
            }
            if ((AlternatingTransformationName + "") != "") {
                AlternatingItemTemplate = CommonControlFunctions.LoadTransformation(Page, AlternatingTransformationName);
            }
        }
        private void LoadData() {
            // Stays null when caching is off, because the key is only built in the caching branch.
            string CacheKey = null;

            // Get the data only when the datasource was not already set
            if ((DataSource == null)) {
                // Returning here also skips DataBind, so a list with no query name and no
                // DataSource is never bound by this control.
                if ((QueryName + "") == "") {
                    return;
                }

                // Zero runs the query on every load and leaves the cache untouched.
                if (CacheMinutes == 0) {
                    // Do not use caching, perform full query
                    DataSource = GeneralConnection.ExecuteQuery(QueryName, null, WhereCondition, OrderBy).Tables[0].DefaultView;
                }
                else {
                    // Use caching
                    if ((CacheItemName + "") == "") {
                        // Use culture specific cache item name
                        CacheKey = (this.Context.Request.Url.ToString() + ("|" + (CommonControlFunctions.GetPreferredCulture() + ("|" + this.ClientID))));
                    }
                    else {
                        // Use entered cache item name
                        CacheKey = CacheItemName;
                    }
                    // Check whether item is in cache
                    if (Context.Cache[CacheKey] == null) {
                        // Get item from database and add to cache
                        DataSource = GeneralConnection.ExecuteQuery(QueryName, null, WhereCondition, OrderBy).Tables[0].DefaultView;
                        // Keeps a null from being passed to Cache.Insert.
                        if (DataSource != null) {
                            // Absolute expiry with no sliding renewal: with CacheMinutes 10, the
                            // entry is dropped ten minutes after insertion, however often it is
                            // read.
                            Context.Cache.Insert(CacheKey, DataSource, null, Microsoft.VisualBasic.DateAndTime.Now.AddMinutes(CacheMinutes), Cache.NoSlidingExpiration);
                        }
                    }
                    else {
                        // The same cached DataView object is given to every request that finds
                        // this key. With the built key, two lists on one page, or one page viewed
                        // in two cultures, get separate entries.
                        DataSource = Context.Cache[CacheKey];
                    }
                }
            }

            // Bind controls if DataBindByDefault = true
            if (DataBindByDefault) {
                // When DataBindByDefault is false, the data is loaded but binding is left to the
                // page.
                DataBind();
            }
        }
    }
}
