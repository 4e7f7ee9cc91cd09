using System;
using System.Data;
using System.Configuration;
using System.Collections.Generic;
using System.Web;
using System.Web.Caching;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;
using System.ComponentModel;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSControls
{
    [ToolboxData("<{0}:CMSPageManager runat=server></{0}:CMSPageManager>")]
    public class CMSPageManager : WebControl, INamingContainer
    {
        #region "Private variables"

        private TreeProvider mTreeProvider = null;

        private Dictionary<string, bool> mVersioning = null;
        private Dictionary<string, int> mCheckedOut = null;

        private string mCMSDeskPath = null;
        private string mCurrentPageAliasPath = null;

        private List<CMSEditableRegion> mEditableRegions = null;

        private Label mErrorLabel = null;
        private Label mSavedChanges = null;

        private LinkButton mSaveLinkButton = null;

        private Literal mScriptBlock = null;

        #endregion


        #region "Private methods"

        /// <summary>
        /// Collects all editable regions from the given control and all its sub-controls.
        /// </summary>
        /// <param name="parent">Control to retrieve regions from</param>
        /// <returns>List of editable regions</returns>
        private List<CMSEditableRegion> CollectEditableRegions(Control parent)
        {
            List<CMSEditableRegion> regions = new List<CMSEditableRegion>();

            CMSEditableRegion current;

            foreach (Control child in parent.Controls)
            {
                if (child is CMSEditableRegion)
                {
                    current = (CMSEditableRegion)child;
                    current.CMSPageManager = this;                                            
                    current.CurrentPageAliasPath = CurrentPageAliasPath;      

                    regions.Add(current);
                }                
                else
                {
                    regions.AddRange(CollectEditableRegions(child));
                }
            }

            return regions;
        }


        /// <summary>
        /// Collects all editable regions from the given control and all its sub-controls according to the given alias path.
        /// </summary>
        /// <param name="parent">Control to retrieve regions from</param>
        /// <param name="aliasPath">Alias path to control the retrieval from</param>
        /// <param name="currentDepth">Current folder depth (relative to master's root folder) of the inspected controls</param>
        /// <returns>List of editable regions</returns>
        private List<CMSEditableRegion> CollectEditableRegions(Control parent, string aliasPath, int currentDepth)
        {
            string[] path = CommonControlFunctions.RemoveCultureFromAliasPath(aliasPath).Trim('/').Split('/');
            string tempAliasPath = GetRootPath(aliasPath);

            List<CMSEditableRegion> regions = new List<CMSEditableRegion>();

            if (currentDepth >= 0)
            {
                // controls the depth level no more than the depth according to alias path
                for (int i = 0; i <= path.Length - 1; i++)
                {
                    if (i > currentDepth)
                    {
                        break;
                    }

                    if (!tempAliasPath.EndsWith("/"))
                    {
                        tempAliasPath += "/";
                    }

                    tempAliasPath += path[i];
                }
            }


            CMSEditableRegion current = null;

            foreach (Control child in parent.Controls)
            {
                current = child as CMSEditableRegion;
                if (current != null)
                {
                    current.CMSPageManager = this;
                    current.CurrentPageAliasPath = tempAliasPath;

                    regions.Add(current);
                }
                else
                {
                    int newDepth = currentDepth;

                    if (child is System.Web.UI.WebControls.ContentPlaceHolder)
                    {
                        newDepth++;
                    }

                    // control the depth according to alias path
                    if (newDepth < path.Length)
                    {
                        regions.AddRange(CollectEditableRegions(child, aliasPath, newDepth));
                    }
                }
            }

            return regions;
        }


        /// <summary>
        /// Combines the alias path with the preferred culture or default culture.
        /// </summary>
        /// <param name="aliasPath">Alias path to combine</param>
        /// <returns>Returns the combined alias path</returns>
        private string CombineAliasPathWithCulture(string aliasPath)
        {
            if (CommonControlFunctions.UseMultilingualSupport())
            {
                aliasPath = "/" + PreferredCultureCode + aliasPath;
            }

            return aliasPath;
        }


        /// <summary>
        /// Gets combined editable regions string - editable regions with unsaved changes are combined with regions with saved changes.
        /// </summary>
        /// <param name="aliasPath">Alias path for the page</param>
        /// <param name="localRegions">Editable regions list with unsaved changes</param>
        /// <returns>Combined editable regions</returns>
        private Dictionary<string, string> CombineEditableRegions(string aliasPath, List<CMSEditableRegion> localRegions)
        {
            Dictionary<string, string> regions = ReadEditableRegions(aliasPath);

            if (localRegions != null)
            {
                foreach (CMSEditableRegion region in localRegions)
                {
                    // hand-made editable regions overwrite the predefined one
                    if (regions.ContainsKey(region.ID))
                    {
                        regions[region.ID] = region.Value;
                    }
                    else
                    {
                        regions.Add(region.ID, region.Value);
                    }
                }
            }

            return regions;
        }


        /// <summary>
        /// Fills the editable regions with the given content.
        /// </summary>
        /// <param name="content">List of editable regions containing their content as objects</param>
        private void FillEditableRegions(Dictionary<string, string> content)
        {
            if (content == null)
            {
                return;
            }
            CMSEditableRegion er = null;

            // Fill regions
            foreach (KeyValuePair<string, string> region in content)
            {
                er = null;

                // Try to find editable region in cache
                er = GetCachedEditableRegion(region.Key);

                if (er != null)
                {
                    er.Value = region.Value;
                }
            }
        }


        /// <summary>
        /// Gets all editable regions which belong to the given alias path.
        /// </summary>
        /// <param name="aliasPath">Alias path for the page</param>
        /// <returns>Returns all editable regions</returns>
        private List<CMSEditableRegion> FilterCachedEditableRegions(string aliasPath)
        {
            List<CMSEditableRegion> regions = new List<CMSEditableRegion>();
            if (EditableRegions != null)
            {
                foreach (CMSEditableRegion region in EditableRegions)
                {
                    if (String.Compare(region.CurrentPageAliasPath, aliasPath, true) == 0)
                    {
                        regions.Add(region);
                    }
                }
            }

            return regions;
        }


        /// <summary>
        /// Finds a specific editable region according to its region ID.
        /// </summary>
        /// <param name="regionID">Region ID to find region by</param>
        /// <param name="parent">Control to retrieve regions from</param>
        /// <returns>Editable region or null</returns>
        private CMSEditableRegion FindEditableRegion(string regionID, Control parent)
        {
            CMSEditableRegion cer = null;
            foreach (Control child in parent.Controls)
            {
                if (child is CMSEditableRegion && String.Compare(child.ID, regionID, true) == 0)
                {
                    cer = (CMSEditableRegion)child;
                }
                else
                {
                    cer = FindEditableRegion(regionID, child);
                }

                if (cer != null)
                {
                    return (CMSEditableRegion)cer;
                }
            }

            return null;
        }


        /// <summary>
        /// Finds specified editable region in cached editable regions array.
        /// </summary>
        /// <param name="regionID">ID of region to find</param>
        private CMSEditableRegion GetCachedEditableRegion(string regionID)
        {
            // Find editable region
            if (this.EditableRegions != null)
            {
                foreach (CMSEditableRegion er in this.EditableRegions)
                {
                    if (String.Compare(er.ID, regionID, true) == 0)
                    {
                        return er;
                    }
                }
            }
            return null;
        }


        /// <summary>
        /// Gets an integer of the user ID, who has checked out the given document.
        /// </summary>
        /// <param name="aliasPath">Path of the document</param>
        /// <returns>User ID of the user, who has checked out the given document</returns>
        private int GetCheckedOutUserID(string aliasPath)
        {
            // Retrieve a node only if it doesn't exists in the mCheckedOut array
            if (mCheckedOut == null || !mCheckedOut.ContainsKey(aliasPath))
            {
                TreeNode node = TreeProvider.SelectSingleNode(aliasPath, TreePathTypeEnum.Children);
                int checkoutValue = Convert.ToInt32(node.GetValue("CheckedOutByUserID"));

                // Initialize mCheckedOut array if needed
                if (mCheckedOut == null)
                {
                    mCheckedOut = new Dictionary<string, int>();
                }

                // Add checkout value to array
                mCheckedOut.Add(aliasPath, checkoutValue);

                return checkoutValue;
            }

            return mCheckedOut[aliasPath];
        }


        /// <summary>
        /// Gets the menu item.
        /// </summary>
        /// <param name="aliasPath">The alias path of the menu item</param>
        /// <returns>Returns the menu item</returns>
        private TreeNode GetNode(string aliasPath)
        {
            TreeNode node = null;

            // Caching 
            if (CacheMinutes > 0)
            {
                string cacheName = null;
                if (String.IsNullOrEmpty(CacheItemName))
                {
                    cacheName = this.Context.Request.Url.ToString() + "|Node|" + aliasPath;
                }
                else
                {
                    cacheName = CacheItemName + "|Node|" + aliasPath;
                }

                if (this.Context.Cache[cacheName] == null)
                {
                    // No cahed content, load from the database                    
                    node = TreeProvider.SelectSingleNode(aliasPath, TreePathTypeEnum.Children);

                    if (node != null)
                    {
                        // Cache and return the node
                        this.Context.Cache.Insert(cacheName, node, null, DateTime.Now.AddMinutes(CacheMinutes), Cache.NoSlidingExpiration);
                    }
                }
                else
                {
                    // Get cached node                        
                    node = (TreeNode)this.Context.Cache[cacheName];
                }
            }
            else
            {
                node = TreeProvider.SelectSingleNode(aliasPath, TreePathTypeEnum.Children);
            }

            return node;
        }


        /// <summary>
        /// Returns the root path for given alias path. The root path is "/" or, in case the alias path
        /// contains a culture code, the culture folder, for example "/%PREF_CURRENT_CULTURE%/".
        /// </summary>
        /// <param name="aliasPath">Path of the document</param>
        /// <returns>Root path</returns>
        private string GetRootPath(string aliasPath)
        {
            string rootPath = "/";

            if (String.Compare(aliasPath, CommonControlFunctions.RemoveCultureFromAliasPath(aliasPath), true) != 0)
            {
                // path contains culture code
                rootPath = "/" + aliasPath.Trim('/').Split('/')[0] + "/";
            }

            return rootPath;            
        }


        /// <summary>
        /// Gets the ID of the current user from session, or from HTTP context.
        /// </summary>
        /// <returns>Returns the ID of the current user</returns>
        private int GetUserID()
        {
            if ((Context.Session["CMSUserID"] == null) && Context.User.Identity.IsAuthenticated)
            {
                SetCurrentUserID(Context.User.Identity.Name);
            }

            if (Context.Session["CMSUserID"] == null)
            {
                return 0;
            }
            else
            {
                return Convert.ToInt32(Context.Session["CMSUserID"]);
            }
        }


        /// <summary>
        /// Returns true if user is authorized for resource.
        /// </summary>
        /// <param name="resourceName">Resource name</param>
        /// <param name="permissionName">Permission name</param>
        private bool IsAuthorizedPerResource(string resourceName, string permissionName)
        {
            TreeSecurityProvider security = new TreeSecurityProvider(this.TreeProvider);

            if (this.CheckPermissionsForUserID == 0)
            {
                return security.IsAuthorizedPerResource(resourceName, permissionName, this.GetUserID());
            }
            else
            {
                return security.IsAuthorizedPerResource(resourceName, permissionName, this.CheckPermissionsForUserID);
            }
        }


        /// <summary>
        /// Returns true if user has permissions for the node.
        /// </summary>
        /// <param name="path">Node path</param>
        /// <param name="pathType">Path type</param>
        /// <param name="permission">Permission to check</param>
        private bool IsAuthorizedPerNode(string path, TreePathTypeEnum pathType, NodePermissionsEnum permission)
        {
            TreeSecurityProvider security = new TreeSecurityProvider(this.TreeProvider);

            if (CheckPermissionsForUserID == 0)
            {
                return security.IsAuthorizedPerNode(path, pathType, permission, this.GetUserID());
            }
            else
            {
                return security.IsAuthorizedPerNode(path, pathType, permission, this.CheckPermissionsForUserID);
            }
        }
        
       
        /// <summary>
        /// Gets editable regions from cache or from xml, depending on cache settings ("ViewState".."CacheMinutes" != 0, etc.). In case the editable regions don't come from the cache, they are automatically cached if needed.
        /// </summary>
        /// <param name="aliasPath">Alias path for the page</param>
        /// <returns>Returns editable regions</returns>
        private Dictionary<string, string> ReadEditableRegions(string aliasPath)
        {
            Dictionary<string, string> retval = null;

            // can the user see the page?
            if (CheckPermissionsForUserID > 0)
            {
                if (!IsAuthorizedPerNode(CurrentPageAliasPath, TreePathTypeEnum.Children, NodePermissionsEnum.Read)
                    && !IsAuthorizedPerResource("CMS.Content", "Read"))
                {
                    return null;
                }
            }

            // Caching 
            if (CacheMinutes > 0)
            {
                string cacheName = null;
                if (String.IsNullOrEmpty(CacheItemName))
                {
                    cacheName = this.Context.Request.Url.ToString() + "|" + aliasPath;
                }
                else
                {
                    cacheName = CacheItemName + "|" + aliasPath;
                }

                if (this.Context.Cache[cacheName] == null)
                {
                    // No cahed content, load from the database                    
                    retval = ReadEditableRegionsFromXml(aliasPath);

                    if (retval != null)
                    {
                        // cache and return editable regions
                        this.Context.Cache.Insert(cacheName, retval, null, DateTime.Now.AddMinutes(CacheMinutes), Cache.NoSlidingExpiration);
                    }
                }
                else
                {
                    // Get cached array                        
                    retval = (Dictionary<string, string>)this.Context.Cache[cacheName];
                }
            }
            else
            {
                retval = ReadEditableRegionsFromXml(aliasPath);
            }

            return retval;
        }


        /// <summary>
        /// Reads editable regions from xml. In edit mode, the checked out version of a versioned document is read.
        /// </summary>
        /// <param name="aliasPath">Alias path for the page</param>
        /// <returns>Returns editable regions</returns>
        private Dictionary<string, string> ReadEditableRegionsFromXml(string aliasPath)
        {
            TreeNode node = null;

            // Editable content will be stored here
            Dictionary<string, string> regionsArray = new Dictionary<string, string>();

            // Retrieve the node
            node = TreeProvider.SelectSingleNode(aliasPath, TreePathTypeEnum.Children);
            if (node != null && String.Compare(node.ClassName, "cms.menuitem", true) == 0)
            {
                // Should user see work in progress version?
                if (IsEditable && (UseVersioning(node)))
                {
                    TreeNode originalNode = node;

                    VersionManager nodeVM = new VersionManager(TreeProvider);
                    node = nodeVM.GetVersion(Convert.ToInt32(node.GetValue("CheckedOutVersionHistoryID")));

                    if (node == null)
                    {
                        node = originalNode;
                    }
                }

                string regions = Convert.ToString(node.GetValue("MenuItemPageContent"));

                // Read XML document
                XmlDocument xmlDoc = null;
                XmlNodeList childNodes = null;

                if (!String.IsNullOrEmpty(regions))
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.XmlResolver = null;
                    xmlDoc.LoadXml(regions);
                    // Get root node of the document
                    childNodes = xmlDoc.FirstChild.ChildNodes;

                    foreach (XmlNode child in childNodes)
                    {
                        regionsArray.Add(child.Attributes["id"].InnerText, child.InnerText);
                    }
                }
            }

            return regionsArray;
        }


        /// <summary>
        /// Saves editable regions into the database and the cache.
        /// </summary>
        /// <param name="aliasPath">Alias path of the page</param>
        /// <param name="regions">Regions to save</param>
        private void SaveEditableRegions(string aliasPath, Dictionary<string, string> regions)
        {
            // Save data to XML
            SaveEditableRegionsToXml(aliasPath, regions);

            // Cached the editable regions
            if (CacheMinutes > 0)
            {
                // Create key                
                string cacheName = null;
                if (String.IsNullOrEmpty(CacheItemName))
                {
                    cacheName = this.Context.Request.Url.ToString() + "|" + aliasPath;
                }
                else
                {
                    cacheName = CacheItemName + "|" + aliasPath;
                }

                // Store in the cache
                if (regions != null)
                {
                    this.Context.Cache.Insert(cacheName, regions, null, DateTime.Now.AddMinutes(CacheMinutes), Cache.NoSlidingExpiration);
                }
            }
        }

        /// <summary>
        /// Saves editable regions into the XML of the document. A versioned document is checked out,
        /// saved as a new version and, if check-in/check-out is not used, checked in again.
        /// </summary>
        /// <param name="aliasPath">Alias path of the page</param>
        /// <param name="regions">Regions to save</param>
        private void SaveEditableRegionsToXml(string aliasPath, Dictionary<string, string> regions)
        {
            // Initialize an XML document
            XmlDocument xmlDoc = new XmlDocument();

            XmlElement root = xmlDoc.CreateElement("content");

            foreach (KeyValuePair<string, string> region in regions)
            {
                XmlElement child = xmlDoc.CreateElement("region");

                XmlAttribute regionID = xmlDoc.CreateAttribute("id");
                regionID.InnerText = region.Key;

                child.Attributes.Append(regionID);
                child.AppendChild(xmlDoc.CreateCDataSection(region.Value));
                root.AppendChild(child);
            }

            xmlDoc.AppendChild(root);

            // Get page
            TreeNode node = TreeProvider.SelectSingleNode(aliasPath, TreePathTypeEnum.Children);
            // Check node
            if (node != null)
            {
                // Should the editable regions be checked out first?
                if (UseVersioning(node))
                {
                    bool useCheckinCheckout = (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] != "false");

                    TreeNode originalNode = node;

                    // Get version, work in progress version
                    VersionManager nodeVM = new VersionManager(TreeProvider);
                    node = nodeVM.GetVersion((int)(node.GetValue("CheckedOutVersionHistoryID")));

                    if (node == null)
                    {
                        node = originalNode;
                    }

                    TreeProvider.Connection.DataConnection.Open();
                    TreeProvider.Connection.DataConnection.BeginTransaction();

                    try
                    {
                        // Check out
                        int checkouted = (int)originalNode.GetValue("CheckedOutVersionHistoryID");
                        if (!useCheckinCheckout)
                        {
                            nodeVM.CheckOut((int)node.GetValue("NodeID"), "");
                        }
                        else if (checkouted == 0)
                        {
                            nodeVM.CheckOut((int)node.GetValue("NodeID"), "");
                        }

                        // Get the updated info
                        node.SetValue("CheckedOutByUserID", originalNode.GetValue("CheckedOutByUserID"));
                        node.SetValue("CheckedOutWhen", originalNode.GetValue("CheckedOutWhen"));
                        node.SetValue("CheckedOutVersionHistoryID", originalNode.GetValue("CheckedOutVersionHistoryID"));

                        // Set editable regions
                        node.SetValue("MenuItemPageContent", xmlDoc.InnerXml);

                        // Save the document
                        nodeVM.SaveVersion(node);

                        if (!useCheckinCheckout)
                        {
                            // Check in
                            nodeVM.CheckIn((int)node.GetValue("NodeID"), "", "");
                        }
                        else
                        {
                            // Open page lock
                            mScriptBlock.Text = "<script type=\"text/javascript\">" + "CMSOpenWindow('" + node.GetValue("IDPath") + "', 'lock', '" + node.ClassName + "')" + "</script>";
                        }

                        // Commit transaction
                        TreeProvider.Connection.DataConnection.CommitTransaction();
                    }
                    catch
                    {
                        TreeProvider.Connection.DataConnection.RollbackTransaction();
                        throw;
                    }
                    finally
                    {
                        // Close connection
                        TreeProvider.Connection.DataConnection.Close();
                    }
                }
                else
                {
                    // Set editable regions
                    node.SetValue("MenuItemPageContent", xmlDoc.InnerXml);
                    // Save document directly
                    node.Update();
                }
            }
        }


        /// <summary>
        /// Sets the IsAuthorized property on all editable regions contained in the given list to false.
        /// </summary>
        /// <param name="regions">List of editable regions</param>
        private void SetAuthorizedToFalse(List<CMSEditableRegion> regions)
        {
            if (regions != null)
            {
                foreach (CMSEditableRegion region in regions)
                {
                    region.IsAuthorized = false;
                }

                // Hide entire page manager
                this.Visible = false;
            }
        }


        /// <summary>
        /// Sets the ID of the current user in the session.
        /// </summary>
        /// <param name="userName">Name of the current user</param>
        private void SetCurrentUserID(string userName)
        {
            if ((userName + "") == "")
            {
                return;
            }

            // Get the connection
            GeneralConnection conn = TreeProvider.Connection;
            DataSet ds = null;

            object[,] parameters = new object[1, 3];
            // user name
            parameters[0, 0] = "@UserName";
            parameters[0, 1] = userName;

            ds = conn.ExecuteQuery("CMS.User.selectbyusername", parameters);
            if (ds.Tables[0].Rows.Count > 0)
            {
                this.Context.Session["CMSUserID"] = ds.Tables[0].Rows[0]["UserID"];
            }
        }


        /// <summary>
        /// Gets if given document is versioned.
        /// </summary>
        /// <param name="aliasPath">Path to the menu item</param>
        private bool UseVersioning(string aliasPath)
        {
            TreeNode node = GetNode(aliasPath);

            return (node != null && UseVersioning(node));
        }


        /// <summary>
        /// Gets if given node is versioned.
        /// </summary>
        /// <param name="node">Node</param>
        private bool UseVersioning(TreeNode node)
        {
            if ((mVersioning == null) || (!mVersioning.ContainsKey(node.ClassName)))
            {
                bool useVersioning = Convert.ToBoolean(ClassInformationProvider.GetClassRow(node.ClassName, this.TreeProvider)["UseVersioning"]);

                // Initialize mVersioning array if needed
                if (mVersioning == null)
                {
                    mVersioning = new Dictionary<string, bool>();
                }

                // Add versioning to array
                mVersioning.Add(node.ClassName, useVersioning);

                return useVersioning;
            }
            else
            {
                return mVersioning[node.ClassName];
            }
        }


        /// <summary>
        /// Validates an alias path in cache of database to make sure it exists and will not be used for insert/update attack.
        /// </summary>
        /// <param name="aliasPath">The alias path in question.</param>
        private bool ValidateAliasPath(string aliasPath)
        {
            if (string.IsNullOrEmpty(aliasPath))
            {
                return false;
            }

            string cacheName = "validatealiaspath_" + aliasPath;
            bool isValidated = false;

            // Try to get from cache
            if (CacheMinutes > 0 && this.Context.Cache[cacheName] != null)
            {
                isValidated = Convert.ToBoolean(this.Context.Cache[cacheName]);
            }
            else
            {
                GeneralConnection conn = TreeProvider.Connection;

                DataSet ds = null;

                object[,] parameters = new object[1, 3];
                // path
                parameters[0, 0] = "@AliasPath";
                parameters[0, 1] = aliasPath;

                ds = conn.ExecuteQuery("cms.menuitem.selectmenuitemfromaliaspath", parameters);

                if ((ds.Tables[0].Rows.Count > 0) && (String.Compare(aliasPath, Convert.ToString(ds.Tables[0].Rows[0]["AliasPath"]), true) == 0))
                {
                    isValidated = true;
                }

                if (CacheMinutes > 0)
                {
                    this.Context.Cache.Insert(cacheName, isValidated, null, DateTime.Now.AddMinutes(CacheMinutes), Cache.NoSlidingExpiration);
                }
            }

            return isValidated;
        }


        /// <summary>
        /// Validates all regions contained in the given list.
        /// </summary>
        /// <param name="regions">List of editable regions</param>
        private bool ValidateEditableRegions(List<CMSEditableRegion> regions)
        {
            if (regions != null)
            {
                foreach (CMSEditableRegion region in regions)
                {
                    if (!region.IsValid())
                    {
                        return false;
                    }
                }
            }

            return true;
        }


        /// <summary>
        /// MSaveLinkButton event handler, saves the currently edited regions.
        /// </summary>
        private void mSaveLinkButton_Click(object sender, EventArgs e)
        {
            // Get only the editable regions which belong to the current page alias path
            List<CMSEditableRegion> regions = FilterCachedEditableRegions(CurrentPageAliasPath);

            if (ValidateEditableRegions(regions))
            {
                SaveEditableRegions(CurrentPageAliasPath, CombineEditableRegions(CurrentPageAliasPath, regions));
                mSavedChanges.Text = ResMan.GetString("CMSPageManager.SavedChanges");
            }
            else
            {
                mErrorLabel.Text = ResMan.GetString("CMSPageManager.ValidationError");
            }
        }

        
        #endregion


        #region "Public methods"

        /// <summary>
        /// Creates the child controls.
        /// </summary>
        protected override void CreateChildControls()
        {
            Controls.Clear();

            this.mErrorLabel = new Label();
            this.mErrorLabel.CssClass = "CMSPageManagerError";
            this.mErrorLabel.EnableViewState = false;
            this.mErrorLabel.ID = "lblError";

            this.mSavedChanges = new Label();
            this.mSavedChanges.CssClass = "CMSPageManagerLabel";
            this.mSavedChanges.EnableViewState = false;
            this.mSavedChanges.ID = "lblInfo";

            // Create save link button
            this.mSaveLinkButton = new LinkButton();
            this.mSaveLinkButton.CssClass = "CMSPageManagerTextLink";
            this.mSaveLinkButton.CausesValidation = false;
            this.mSaveLinkButton.ID = "btnSave";
            this.mSaveLinkButton.Click += new EventHandler(mSaveLinkButton_Click);

            // Literal for script block
            this.mScriptBlock = new Literal();
            this.mScriptBlock.ID = "ltlScript";
            this.mScriptBlock.EnableViewState = false;

            // Add controls
            Controls.Add(this.mErrorLabel);
            Controls.Add(this.mSavedChanges);
            Controls.Add(this.mSaveLinkButton);
            Controls.Add(this.mScriptBlock);
        }


        /// <summary>
        /// On load, collects all editable regions and fills them in.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            if (String.IsNullOrEmpty(CurrentPageAliasPath))
            {
                return;
            }

            List<CMSEditableRegion> regions = EditableRegions;
            FillEditableRegions(ReadEditableRegions(CurrentPageAliasPath));

            // If using checkout, disable editing in other pages
            if (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] != "false")
            {
                // Check whether document is checked out
                if (GetCheckedOutUserID(CurrentPageAliasPath) == 0)
                {
                    // Check whether document is versioned
                    if (UseVersioning(CurrentPageAliasPath))
                    {
                        // Document is not checked out, disable editing
                        foreach (CMSEditableRegion region in regions)
                        {
                            if (String.Compare(region.CurrentPageAliasPath, CurrentPageAliasPath, true) == 0)
                            {
                                region.IsDisabled = true;
                            }
                        }
                    }
                }
            }

            base.OnLoad(e);
        }


        /// <summary>
        /// Controls the rendering of the option when Page Manager loads in IDE/Site manager/etc
        /// </summary>
        protected override void Render(HtmlTextWriter output)
        {
            // check if the context is not null, otherwise write the name of the control
            if (this.Context == null)
            {
                output.Write("CMSPageManager");
                return;
            }

            // Get menu item
            TreeNode node = GetNode(CurrentPageAliasPath);
            if (node == null)
            {
                return;
            }

            // Get menu item path
            string path = Convert.ToString(node.GetValue("IDPath"));

            // Get current tree path
            string currentTreePath = CurrentPageAliasPath;

            // Check permissions
            if (IsEditable
                // Checking Modify permission on page type
                && (IsAuthorizedPerNode(path, TreePathTypeEnum.Explicit, NodePermissionsEnum.Modify)
                // Checking Modify permission on CMS.Content for global admin
                || IsAuthorizedPerResource("CMS.Content", "Modify")))
            {
                // Checking Read permission on content tree
                if ((IsAuthorizedPerNode(currentTreePath, TreePathTypeEnum.Children, NodePermissionsEnum.Read))
                    || (IsAuthorizedPerResource("CMS.Content", "Read")))
                {
                    output.Write("<script type=\"text/javascript\">");
                    output.Write("\r\n");

                    output.Write("function CMSOpenWindow(path, mode, classname) {");
                    output.Write("\r\n");

                    if ((ConfigurationManager.AppSettings["CMSUseSiteModule"] != null) && (ConfigurationManager.AppSettings["CMSUseSiteModule"].ToLower() == "true"))
                    {
                        output.Write("var openWindow = window.open('" + this.CMSDeskPath + "/content/BrowseAndEditFrameset.aspx?pathtype=aliaspath&path=' + path + '&mode=' + mode + '&classname=' + classname + '&closeandupdate=1', null, 'height=600, width=800, status=1, toolbar=0, menubar=0, location=0');");
                        output.Write("\r\n");
                        output.Write("openWindow.focus();");
                    }
                    else
                    {
                        output.Write("if (top.frames['desktop']) {\r\n  top.frames['desktop'].frames['header'].SelectNodeWithModeExtra(path,mode,classname,parent.document.location.href);" +
                        "\r\n} else {\r\n  top.frames['header'].SelectNodeWithModeExtra(path,mode,classname,parent.document.location.href);\r\n}\r\n");
                    }

                    output.Write("\r\n");
                    output.Write("}");

                    output.Write("\r\n");
                    output.Write("</script>");
                    output.Write("\r\n");


                    // Start the outer table
                    output.Write("<table border=\"0\" class=\"CMSPageManager\" cellpadding=\"0\" cellspacing=\"0\">");
                    output.Write("<tr>");
                    output.Write("<td>");

                    if ((ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] != "false") && (UseVersioning(node)))
                    {
                        int checkoutUserID = Convert.ToInt32(node.GetValue("CheckedOutByUserID"));

                        // Document is not checked out
                        if (checkoutUserID == 0)
                        {
                            output.Write(String.Format(ResMan.GetString("CMSPageManager.PageNotCheckedOut"), "<a class=\"CMSPageManagerTextLink\" href=\"javascript:CMSOpenWindow(\'" + path + "\', \'lock\', \'" + node.ClassName + "\')\">", "</a>"));
                        }
                        // Document is checked out by current user
                        else if (checkoutUserID == this.GetUserID())
                        {
                            output.Write(ResMan.GetString("CMSPageManager.PageCheckedOutByCurrentUser") + " ");
                            this.mSaveLinkButton.Text = ResMan.GetString("CMSPageManager.SaveAndCheckIn");
                            this.mSaveLinkButton.RenderControl(output);
                        }
                        // Document is checked out by another user
                        else
                        {
                            output.Write(String.Format(ResMan.GetString("CMSPageManager.PageCheckedOutByAnotherUser"), "<a class=\"CMSPageManagerTextLink\" href=\"javascript:CMSOpenWindow(\'" + path + "\', \'lock\', \'" + node.ClassName + "\')\">", "</a>"));
                        }
                    }
                    else
                    {
                        this.mSaveLinkButton.Text = ResMan.GetString("CMSPageManager.Save");
                        this.mSaveLinkButton.RenderControl(output);
                    }

                    output.Write("</td>");

                    if (this.mSavedChanges.Text != "")
                    {
                        output.Write("<td class=\"CMSPageManagerTDlabel\"> ");
                        this.mSavedChanges.RenderControl(output);
                        output.Write("</td>");
                    }

                    output.Write("</tr>");

                    if (this.mErrorLabel.Text != "")
                    {
                        output.Write("<tr>");
                        output.Write("<td>");
                        this.mErrorLabel.RenderControl(output);
                        output.Write("</td>");
                        output.Write("</tr>");
                    }
                    
                    output.Write("</table>");

                    if (this.mScriptBlock.Text != "")
                    {
                        this.mScriptBlock.RenderControl(output);
                    }
                }
                else
                {
                    if (IsEditable)
                    {
                        SetAuthorizedToFalse(this.EditableRegions);
                    }
                }
            }
            else
            {
                if (IsEditable)
                {
                    SetAuthorizedToFalse(this.EditableRegions);
                }
            }
        }

        #endregion


        #region "Properties"

        /// <summary>
        /// CMSDesk folder path.
        /// </summary>
        private string CMSDeskPath
        {
            get
            {
                if (mCMSDeskPath == null)
                {
                    mCMSDeskPath = ConfigurationManager.AppSettings["CMSDeskVirtualPath"];

                    if ((mCMSDeskPath + "") == "")
                    {
                        mCMSDeskPath = "~/cmsdesk";
                    }

                    if (mCMSDeskPath.EndsWith("/"))
                    {
                        mCMSDeskPath = mCMSDeskPath.TrimEnd('/');
                    }
                }

                return this.ResolveUrl(mCMSDeskPath);
            }
        }


        /// <summary>
        /// Gets the collected editable regions. If the regions are not collected, performs the collection first.
        /// </summary>
        private List<CMSEditableRegion> EditableRegions
        {
            get
            {
                if (mEditableRegions == null)
                {
                    if (this.Page.Master == null)
                    {
                        mEditableRegions = CollectEditableRegions(this.Page);
                    }
                    else
                    {
                        // collect only according to alias path
                        mEditableRegions = CollectEditableRegions(this.Page.Master, this.CurrentPageAliasPath, -1);
                    }

                    // Remove this control if there are no editable regions
                    if (mEditableRegions == null || mEditableRegions.Count == 0)
                    {
                        this.Visible = false;
                    }
                }

                return mEditableRegions;
            }
        }


        /// <summary>
        /// Gets aliaspath for the current page.
        /// </summary>
        internal string CurrentPageAliasPath
        {
            get
            {
                if (mCurrentPageAliasPath == null)
                {
                    // Get aliaspath from query string
                    string aliasPath = this.Context.Request.QueryString["aliaspath"];

                    // Combine with preferred/default culture
                    aliasPath = CombineAliasPathWithCulture(aliasPath);
                    
                    // Get menu item path from the aliasPath
                    aliasPath = CommonControlFunctions.GetMenuItemAliasPath(aliasPath);

                    // Combine with default culture only in case no such page exists
                    if (!ValidateAliasPath(aliasPath) && CommonControlFunctions.UseMultilingualSupport() && CombineWithDefaultCulture)
                    {
                        aliasPath = ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + this.Context.Request.QueryString["aliaspath"];
                    }

                    // Synchronize aliaspath
                    if ((aliasPath != null) && (!aliasPath.StartsWith(System.Convert.ToString('/'))))
                    {
                        aliasPath = '/' + aliasPath;
                    }

                    // Validate aliaspath
                    if (ValidateAliasPath(aliasPath))
                    {
                        mCurrentPageAliasPath = aliasPath;
                    }
                    else
                    {
                        // Try to combine the default path with current or preferd culture
                        aliasPath = DefaultPageAliasPath;

                        // Combine with preferred/default culture
                        aliasPath = CombineAliasPathWithCulture(aliasPath);

                        // Combine with default culture only in case no such page exists
                        if (!ValidateAliasPath(aliasPath) && CommonControlFunctions.UseMultilingualSupport() && CombineWithDefaultCulture)
                        {
                            aliasPath = ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + this.DefaultPageAliasPath;
                        }

                        // Synchronize aliaspath
                        if ((aliasPath != null) && (!aliasPath.StartsWith(System.Convert.ToString('/'))))
                        {
                            aliasPath = '/' + aliasPath;
                        }

                        if (ValidateAliasPath(aliasPath))
                        {
                            mCurrentPageAliasPath = aliasPath;
                        }
                        else
                        {
                            mCurrentPageAliasPath = "";
                        }
                    }
                }

                return mCurrentPageAliasPath;
            }
        }


        /// <summary>
        /// Gets if browse mode is set to edit
        /// </summary>
        internal bool IsEditable
        {
            get
            {
                return  Context.User.Identity.IsAuthenticated && ((string)Convert.ToString(Context.Session["CMSBrowseMode"]) + "") == "edit";
            }
        }
        

        /// <summary>
        /// Name of the cache item the web part will use.
        /// </summary>
        [DefaultValue("")]
        [Description("Name of the cache item the control will use.")]
        [Category("Behavior")]
        public string CacheItemName
        {
            get
            {
                if (this.ViewState["CacheItemName"] == null)
                {
                    this.ViewState["CacheItemName"] = "";
                }

                return Convert.ToString(this.ViewState["CacheItemName"]);
            }

            set
            {
                this.ViewState["CacheItemName"] = value;
            }
        }


        /// <summary>
        /// Number of minutes the retrieved content is cached for. 0 indicates that the content will not be cached.
        /// Default value is read from configuration variables.
        /// </summary>
        [Category("Behavior"),
        Description("Number of minutes the retrieved content is cached for. Zero indicates that the content will not be cached."),
        DefaultValue(0)]
        public int CacheMinutes
        {
            get
            {
                // In case the page is in edit mode, always return 0 as the editable content must always be loaded from the database
                if (Context.Session != null && Context.Session["CMSBrowseMode"] != null && Context.Session["CMSBrowseMode"].ToString().ToLower() == "edit")
                {
                    return 0;
                }

                if (this.ViewState["CacheMinutes"] == null)
                {
                    if (!String.IsNullOrEmpty(ConfigurationManager.AppSettings["CMSCacheMinutes"]))
                    {
                        this.ViewState["CacheMinutes"] = int.Parse(ConfigurationManager.AppSettings["CMSCacheMinutes"]);
                    }
                    else
                    {
                        this.ViewState["CacheMinutes"] = 0;
                    }
                }

                return Convert.ToInt32(this.ViewState["CacheMinutes"]);
            }

            set
            {
                this.ViewState["CacheMinutes"] = value;
            }
        }


        /// <summary>
        /// Allows you to specify the UserID of the current user. If the value is 0 (default value) no permissions are checked.
        /// Otherwise, only nodes for which the user has read permission are displayed.
        /// </summary>
        [DefaultValue(0)]
        [Category("Behavior")]
        [Description("Allows you to specify the UserID of the current user. If the value is 0 (default value) no permissions are checked. Otherwise, only nodes for which the user has read permission are displayed.")]
        public int CheckPermissionsForUserID
        {
            get
            {
                if (this.ViewState["CheckPermissionsForUserID"] == null)
                {
                    this.ViewState["CheckPermissionsForUserID"] = 0;
                }

                return Convert.ToInt32(this.ViewState["CheckPermissionsForUserID"]);
            }

            set
            {
                this.ViewState["CheckPermissionsForUserID"] = value;
            }
        }


        /// <summary>
        /// Indicates if the results should be combined with default language versions in case the translated version is not available.
        /// </summary>
        [DefaultValue(false)]
        [Description("Indicates if the results should be combined with default language versions in case the translated version is not available.")]
        [Category("Behavior")]
        public bool CombineWithDefaultCulture
        {
            get
            {
                if (this.ViewState["CombineWithDefaultCulture"] == null)
                {
                    if ((ConfigurationManager.AppSettings["CMSCombineWithDefaultCulture"] + "").Trim().ToLower() == "true")
                    {
                        this.ViewState["CombineWithDefaultCulture"] = true;
                    }
                    else
                    {
                        this.ViewState["CombineWithDefaultCulture"] = false;
                    }
                }

                return Convert.ToBoolean(this.ViewState["CombineWithDefaultCulture"]);
            }

            set
            {
                this.ViewState["CombineWithDefaultCulture"] = value;
            }
        }


        /// <summary>
        /// Default path that is used if no alias path is provided in the query string or through friendly URL.
        /// </summary>
        [DefaultValue("")]
        [Description("Default path that is used if no alias path is provided in the query string or through friendly URL.")]
        [Category("Behavior")]
        public string DefaultPageAliasPath
        {
            get
            {
                if (this.ViewState["DefaultPageAliasPath"] == null)
                {
                    this.ViewState["DefaultPageAliasPath"] = "";
                }

                return Convert.ToString(this.ViewState["DefaultPageAliasPath"]);
            }

            set
            {
                this.ViewState["DefaultPageAliasPath"] = value;
            }
        }


        /// <summary>
        /// Code of the preferred culture (en-us, fr-fr, etc.). If it's not specified, it is read from the CMSPreferredCulture 
        /// session variable and then from the CMSDefaultCultureCode configuration key.
        /// </summary>
        [DefaultValue("")]
        [Description("Code of the preferred culture (en-us, fr-fr, etc.). If it's not specified, it is read from the CMSPreferredCulture session variable and then from the CMSDefaultCultureCode configuration key.")]
        [Category("Behavior")]
        public string PreferredCultureCode
        {
            get
            {
                if (this.Context != null)
                {
                    return CommonControlFunctions.GetPreferredCultureCode(this.ViewState);
                }

                return Convert.ToString(this.ViewState["PreferredCultureCode"]);
            }
            set
            {
                this.ViewState["PreferredCultureCode"] = value;
            }
        }


        /// <summary>
        /// Tree provider.
        /// </summary>
        [Browsable(false),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TreeProvider TreeProvider
        {
            get
            {
                if (mTreeProvider == null)
                {
                    mTreeProvider = new TreeProvider();
                    
                    mTreeProvider.CombineWithDefaultCulture = this.CombineWithDefaultCulture;
                    mTreeProvider.UserID = this.GetUserID();
                }

                return mTreeProvider;
            }
            set
            {
                mTreeProvider = value;
            }
        }


        /// <summary>
        /// Gets the HTML element used to represent the control on the client.
        /// </summary>
        /// <returns>Returns the HTML element</returns>
        protected override HtmlTextWriterTag TagKey
        {
            get
            {
                if ((ConfigurationManager.AppSettings["CMSControlElement"] != null) && (ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div"))
                {
                    return HtmlTextWriterTag.Div;
                }
                else
                {
                    return HtmlTextWriterTag.Span;
                }
            }
        }
        
        #endregion
    }
}
