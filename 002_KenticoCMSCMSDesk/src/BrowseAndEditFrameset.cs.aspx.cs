namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Web;
    using CMS.TreeEngine;
    using CMS.MetadataEngine;

    public class BrowseAndEditFrameset : System.Web.UI.Page {
        protected string targetUrl;
        protected string idpath;
        protected int headerSize;
        protected string cultureCode = "";

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent() {
            this.Load += new System.EventHandler(Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }

        private void Page_Load(object sender, System.EventArgs e) {
            string path = null;
            TreePathTypeEnum pathType = TreePathTypeEnum.IDPath;
            string mode = null;
            string className = null;
            TreeProvider tree = null;
            TreeNode node = null;
            System.Data.DataSet ds = null;
            string childpath = null;
            string closeandupdate = null;
            headerSize = 50;

            // get url params
            path = Convert.ToString(Request.QueryString["path"]) + "";
            mode = Convert.ToString(Request.QueryString["mode"]) + "";
            className = Convert.ToString(Request.QueryString["classname"]) + "";
            closeandupdate = Convert.ToString(Request.QueryString["closeandupdate"]) + "";

            // check parameters
            if ((Microsoft.VisualBasic.Strings.Trim(path) + "") == "" | (Microsoft.VisualBasic.Strings.Trim(mode) + "") == "") {
                return;
            }

            // check culture
            if (Functions.UseMultilingualSupport()) {
                // culture defined
                cultureCode = path.Split('/')[1];
            }

            // get possible node type
            switch ((Convert.ToString(Request.QueryString["pathtype"]) + "").ToLower()) {
                case "aliaspath":
                    pathType = TreePathTypeEnum.AliasPath;
                    break;
                case "namepath":
                    pathType = TreePathTypeEnum.NamePath;
                    break;
                default:
                    pathType = TreePathTypeEnum.IDPath;
                    break;
            }

            // get document structure provider
            tree = Functions.GetTreeProvider();

            // check if path is other than aliaspath and if so converts it to aliaspath
            if (pathType != TreePathTypeEnum.AliasPath) {
                node = tree.SelectSingleNode(path, pathType);
                if (node != null) {
                    path = Convert.ToString(node.GetValue("AliasPath"));
                    pathType = TreePathTypeEnum.AliasPath;
                }
            }

            // update culture
            if (Functions.UseMultilingualSupport()) {
                cultureCode = path.Split('/')[1];
            }

            // get node reference
            if (mode == "new") {
                node = tree.SelectSingleNode(path, pathType);
                headerSize = 0;
            } else {
                // Select not new nodes
                node = tree.SelectSingleNode(path, pathType, className);
            }

            // header size 0 on delete mode
            if (mode == "delete") {
                headerSize = 0;
            }

            // try to find the node if it was not properly found (based just on path);
            // In case the passed node is not new and no node was found, try to select the node that does not
            // fulfil the class selection criteria and set the mode of the editation to view
            if (node != null) {
                // node found => use its IDPath
                idpath = Convert.ToString(node.GetValue("IDPath"));
            }
            else {
                if (path == "/") {
                    childpath = "/%";
                } else {
                    childpath = path + "/%";
                }
                ds = tree.SelectNodes(childpath, TreePathTypeEnum.AliasPath, className);
                if (ds.Tables[0].Rows.Count == 0) {
                    // If mode is defined as New => stop
                    if (mode != "new") {
                        // Check if node exists - if not new node will be reloaded
                        node = tree.SelectSingleNode(path, pathType);
                        if (node == null) {
                            // Culture version doesn't exist
                            if (Functions.UseMultilingualSupport()) {
                                TreeNode checkNode = null;
                                if (className + "" != "") {
                                    checkNode = tree.SelectSingleNode("/" + Functions.GetDefaultCulture() + Functions.RemoveCultureFromAliasPath(path), TreePathTypeEnum.AliasPath, className);
                                }
                                else {
                                    checkNode = tree.SelectSingleNode("/" + Functions.GetDefaultCulture() + Functions.RemoveCultureFromAliasPath(path), TreePathTypeEnum.AliasPath);
                                }
                                // Check if culture version doesn't exist - new culture version will create
                                if (checkNode == null) {
                                    mode = "new";
                                    TreeNode defaultCultureNode = tree.SelectSingleNode("/" + Functions.GetDefaultCulture() + Functions.RemoveCultureFromAliasPath(path), TreePathTypeEnum.AliasPath);
                                    if (defaultCultureNode == null) {
                                        return;
                                    }
                                    else {
                                        cultureCode = Functions.GetDefaultCulture();
                                        idpath = Convert.ToString(defaultCultureNode.GetValue("idpath"));
                                    }
                                } else {
                                    mode = "edit";
                                    idpath = Convert.ToString(checkNode.GetValue("IDPath"));
                                }
                            } else {
                                return;
                            }
                        }
                        else {
                            // If node found and mode is defined as New
                            mode = "new";
                            idpath = Convert.ToString(node.GetValue("idpath"));
                        }
                    }
                    else {
                        return;
                    }
                }
                else {
                    // Use the first child idpath
                    idpath = Convert.ToString(ds.Tables[0].Rows[0]["idpath"]);
                }
            }
            // get target url according to mode
            switch (mode) {
                case "new":
                    if (className + "" == "") {
                        // New document without type
                        targetUrl = "new.aspx?newwindow=true&idpath=" + HttpUtility.UrlEncode(idpath) + "&culture=" + HttpUtility.UrlEncode(cultureCode);
                    }
                    else {
                        // Check permission for current document type
                        if ((Functions.IsAuthorizedPerClass(className, "create"))
                            | (Functions.IsAuthorizedPerResource("CMS.Content", "Create"))
                            | (Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.IDPath, NodePermissionsEnum.Create))) {

                            // Get editing page according to document type settings
                            string url = MetadataProvider.GetSettingsValue(className, "CMSEditPage");
                            // Not defined document type page => use standard page
                            if (url + "" == "") {
                                url = "Edit.aspx";
                            }

                            targetUrl = url + "?newwindow=true&idpath=" + HttpUtility.UrlEncode(idpath) + "&action=insert&classname=" + HttpUtility.UrlEncode(className) + "&culture=" + HttpUtility.UrlEncode(cultureCode);
                        }
                        else {
                            Functions.RedirectToAccessDenied(idpath, "create");
                        }
                    }
                    break;
                case "edit":
                    // Edit document
                    targetUrl = "edit.aspx?newwindow=true&idpath=" + HttpUtility.UrlEncode(idpath) + "&culture=" + HttpUtility.UrlEncode(cultureCode);
                    break;
                case "view":
                    // View Document Properties
                    targetUrl = "viewFrameset.aspx?newwindow=true&idpath=" + HttpUtility.UrlEncode(idpath) + "&culture=" + HttpUtility.UrlEncode(cultureCode);
                    break;
                case "delete":
                    // Delete document
                    targetUrl = "delete.aspx?idpath=" + HttpUtility.UrlEncode(idpath) + "&culture=" + HttpUtility.UrlEncode(cultureCode);
                    break;
                case "properties":
                    // Document Properties
                    targetUrl = "properties.aspx?idpath=" + HttpUtility.UrlEncode(idpath) + "&culture=" + HttpUtility.UrlEncode(cultureCode);
                    break;
                case "lock":
                    // Lock document
                    targetUrl = "lock.aspx?idpath=" + HttpUtility.UrlEncode(idpath) + "&culture=" + HttpUtility.UrlEncode(cultureCode);
                    break;
                case "history":
                    // Show document history
                    targetUrl = "history.aspx?idpath=" + HttpUtility.UrlEncode(idpath) + "&culture=" + HttpUtility.UrlEncode(cultureCode);
                    break;
            }

            if (closeandupdate == "1") {
                targetUrl += "&closeandupdate=1";
            }
        }
    }
}
