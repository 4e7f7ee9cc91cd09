using System;
using System.Configuration;
using System.Data;
using System.IO;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class FileManagerTreeData : System.Web.UI.Page
    {
        private const string cImageBasePath = "../Design/Tree";
        private const string cIconsBasePath = "../Design/FileIcons/";

        protected System.Web.UI.WebControls.Literal ltlRender;
    
        #region "Web Form Designer generated code "
        private object designerPlaceholderDeclaration;

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);

        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //Initialize controls
            this.InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        #endregion

        private void Page_Load(System.Object sender, System.EventArgs e)
        {
            string Action = null;

            Action = Strings.LCase(Strings.Trim("" + Request.QueryString["action"] + ""));

            ltlRender.Text = "<script language=\"javascript\">\r\n";

            switch (Action)
            {
                case "expandnode":
                    if (!Functions.IsAuthorizedPerResource("CMS.Files", "Read"))
                    {
                        ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToRead"));
                        break;
                    }
                    AddRenderScript(GetChildNodes("" + Request.QueryString["nodeid"], "" + Request.QueryString["sample"], "" + Request.QueryString["value"]), "" + Request.QueryString["nodeid"]);

                    if ("" + Request.QueryString["selectID"] + "" != "")
                    {
                        AddSelectNodeScript("" + Request.QueryString["selectID"], false, true);
                    }

                    break;

                case "delete":
                    if (!Functions.IsAuthorizedPerResource("CMS.Files", "Delete"))
                    {
                        ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToDeleteFile"));
                        break;
                    }
                    AddSelectNodeScript(DeleteNode("" + Request.QueryString["idpath"]), true, false);
                    AddReloadSelectedNodeScript();
                    break;

                case "copy":
                    if (!(Functions.IsAuthorizedPerResource("CMS.Files", "Read") & Functions.IsAuthorizedPerResource("CMS.Files", "Create")))
                    {
                        ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToCopyFile"));
                        break;
                    }
                    if (("" + Request.QueryString["idpath"] + "").ToLower().StartsWith("" + Request.QueryString["sourceIDPath"].ToLower()))
                    {
                        ShowErrorMessage(ResMan.GetString("FileManagerTreeData.CannotCopyInside"));
                        break;
                    }
                    CopyNode("" + Request.QueryString["sourceIDPath"], "" + Request.QueryString["idpath"]);
                    AddSelectNodeScript("" + Request.QueryString["idpath"], true, false);
                    AddReloadSelectedNodeScript();
                    break;

                case "move":
                    if (!Functions.IsAuthorizedPerResource("CMS.Files", "Modify"))
                    {
                        ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToMove"));
                    }
                    else if (("" + Request.QueryString["idpath"] + "").ToLower().StartsWith("" + Request.QueryString["sourceIDPath"].ToLower()))
                    {
                        ShowErrorMessage(ResMan.GetString("FileManagerTreeData.CannotMoveInside"));
                    }
                    else
                    {
                        MoveNode("" + Request.QueryString["sourceIDPath"], "" + Request.QueryString["idpath"]);
                        AddSelectNodeScript("" + Request.QueryString["idpath"], true, false);
                        AddRemoveNodeScript("" + Request.QueryString["sourceIDPath"]);
                        AddReloadSelectedNodeScript();
                    }
                    break;
            }

            ltlRender.Text += "</script>";
        }

        #region "Javascript functions"

        /// <summary>
        /// Adds script to the output literal, which remove the direct childs HTML of the node.
        /// </summary>
        /// <param name="nodeIDPath">Node idpath to remove content</param>
        public void AddRemoveNodeScript(string nodeIDPath)
        {
            ltlRender.Text += " parent.frames['tree'].document.getElementById('nodeID_" + nodeIDPath + "').innerHTML = '';";
        }


        /// <summary>
        /// Adds script which reload current node using current idpath.
        /// </summary>
        public void AddReloadSelectedNodeScript()
        {
            ltlRender.Text += " parent.frames['tree'].ReloadSelectedNode();\r\n";
        }


        /// <summary>
        /// Adds script which selects specified node if it's visible.
        /// </summary>
        /// <param name="selectID">Node to be selected.</param>
        /// <param name="selectDesktop">If true, also desktop icon gets selected</param>
        /// <param name="selectMenu">If true, also idpath gets changed in menu frame</param>
        public void AddSelectNodeScript(string selectIDPath, bool selectDesktop, bool selectMenu)
        {
            ltlRender.Text += " SelectNode('" + selectIDPath.Replace("'", "&apos;") + "'); \r\n function SelectNode(selectID) {\r\n  //try {\r\n  parent.frames['tree'].SelectNode(selectID);\r\n";
            if (selectDesktop)
            {
                ltlRender.Text += "  parent.frames['header'].SelectNode(selectID);\r\n";
            }
            if (selectMenu)
            {
                ltlRender.Text += "  parent.frames['header'].document.getElementById('idpath').value = selectID;\r\n";
            }
            ltlRender.Text += "  //} catch(e) { } \r\n } \r\n";
        }

        /// <summary>
        /// Adds script which renders data to the specified idpath (HTML content under it).
        /// </summary>
        /// <param name="content">Content to be rendered</param>
        /// <param name="targetNodeIDPath">Target node ident path to display content to</param>
        public void AddRenderScript(string content, string targetNodeIDPath)
        {
            string script = null;

            script = Strings.Replace("" + content + "", "'", "\\'", 1, -1, 0);
            script = Strings.Replace(script, "\"", "\\\"", 1, -1, 0);
            script = Strings.Replace(script, "\r\n", " ", 1, -1, 0);

            ltlRender.Text += " RenderData(); \r\n function RenderData() {\r\n  // try {\r\n  parent.frames['tree'].document.getElementById('sub_" + targetNodeIDPath + "').innerHTML = '" + script + "'; \r\n";

            if ("" + script + "" == "")
            {
                ltlRender.Text += " parent.frames['tree'].document.getElementById('sub_" + targetNodeIDPath + "').style.display = 'none'; \r\n";
            }

            ltlRender.Text += "  // } catch(e) { } \r\n } \r\n";
        }

        #endregion

        #region "Data manipulating methods perfomed by the page"

        /// <summary>
        /// Returns a string that contains the child nodes of the corresponding node.
        /// </summary>
        /// <param name="NodeID">The ID of the parent node.</param>
        /// <param name="Sample">The sample.</param>
        /// <returns>A String that contains the child nodes of this node.</returns>
        public string GetChildNodes(string NodeID, string Sample, string Value)
        {
            TreeNodes dsNodes = new TreeNodes();
            int i = 0;
            FileSystemInfo[] dirs = null;


            dsNodes.ImagePathBase = cImageBasePath;

            dirs = GetFileSystemInfos(NodeID);


            ///
            /// For folders
            /// 

            //adjust null node string if root path is empty
            if (NodeID == "/")
            {
                NodeID = "";
            }

            for (i = dirs.GetLowerBound(0); i <= dirs.GetUpperBound(0); i++)
            {
                if ((dirs[i].Attributes & System.IO.FileAttributes.Directory) == System.IO.FileAttributes.Directory)
                {
                    if (System.Configuration.ConfigurationSettings.AppSettings["CMSShowHiddenFolders"] == null || (System.Configuration.ConfigurationSettings.AppSettings["CMSShowHiddenFolders"].ToLower() != "false") || ((dirs[i].Attributes & System.IO.FileAttributes.Hidden) != System.IO.FileAttributes.Hidden))
                    {
                        dsNodes.NewNode(dirs[i].Name, Value, cIconsBasePath + "folder.gif", cIconsBasePath + "folder_open.gif", dirs[i].Name, "parent.frames['header'].SelectNode('" + NodeID + "/" + dirs[i].Name + "')", NodeID + "/" + dirs[i].Name, Sample, true);
                    }
                }
            }

            ///
            /// For files
            /// 

            for (i = dirs.GetLowerBound(0); i <= dirs.GetUpperBound(0); i++)
            {
                if ((dirs[i].Attributes & System.IO.FileAttributes.Directory) != System.IO.FileAttributes.Directory)
                {
                    if (System.Configuration.ConfigurationSettings.AppSettings["CMSShowHiddenFiles"] == null || (System.Configuration.ConfigurationSettings.AppSettings["CMSShowHiddenFiles"].ToLower() != "false") || ((dirs[i].Attributes & System.IO.FileAttributes.Hidden) != System.IO.FileAttributes.Hidden))
                    {
                        dsNodes.NewNode(dirs[i].Name, Value, cIconsBasePath + "file.gif", cIconsBasePath + "file_open.gif", dirs[i].Name, "parent.frames['header'].SelectNode('" + Server.UrlEncode(NodeID + "/" + dirs[i].Name.Replace("'", "&apos;")) + "')", NodeID + "/" + dirs[i].Name, Sample, false);
                    }
                }
            }

            return dsNodes.NodesHTML();
        }

        /// <summary>
        /// Deletes selected node.
        /// </summary>
        /// <param name="IDPath">Node IDPath to be deleted</param>
        /// <returns>Return parent node's idpath</returns>
        public string DeleteNode(string IDPath)
        {
            string tempIDPath = null;

            if (IsFile(IDPath))
            {
                File.Delete(GetDiskPath(IDPath));
            }
            else
            {
                Directory.Delete(GetDiskPath(IDPath), true);
            }

            tempIDPath = Strings.Left(IDPath, Strings.Len(IDPath) - Strings.Len(Strings.Split(IDPath, "/", -1, 0)[Strings.Split(IDPath, "/", -1, 0).GetUpperBound(0)]));

            if (tempIDPath != "/" & Strings.Right(tempIDPath, 1) == "/")
            {
                tempIDPath = Strings.Left(tempIDPath, Strings.Len(tempIDPath) - 1);
            }

            //return parent node's idpath
            return tempIDPath;
        }

        /// <summary>
        /// Copies specified node to its new location.
        /// </summary>
        /// <param name="sourceIDPath">Source node idpath</param>
        /// <param name="targetIDPath">Target node idpath</param>
        public void CopyNode(string sourceIDPath, string targetIDPath)
        {
            string uniqueTargetPath = null;

            if (IsFile(sourceIDPath))
            {
                uniqueTargetPath = GetUniqueFilePath(GetDiskPath(targetIDPath) + "\\" + System.IO.Path.GetFileName(GetDiskPath(sourceIDPath)));
                File.Copy(GetDiskPath(sourceIDPath), uniqueTargetPath, true);
            }
            else
            {
                uniqueTargetPath = GetUniqueFolderPath(GetDiskPath(targetIDPath) + "\\" + System.IO.Path.GetFileName(GetDiskPath(sourceIDPath)));
                CopyDirectory(GetDiskPath(sourceIDPath), uniqueTargetPath);
            }
        }

        /// <summary>
        /// Move the specified node to its new location.
        /// </summary>
        /// <param name="sourceIDPath">Souce node idpath</param>
        /// <param name="targetIDPath">Target node idpath</param>
        public void MoveNode(string sourceIDPath, string targetIDPath)
        {
            string uniqueTargetPath = null;

            if (IsFile(sourceIDPath))
            {
                uniqueTargetPath = GetUniqueFilePath(GetDiskPath(targetIDPath) + "\\" + System.IO.Path.GetFileName(GetDiskPath(sourceIDPath)));
                File.Move(GetDiskPath(sourceIDPath), uniqueTargetPath);
            }
            else
            {
                uniqueTargetPath = GetUniqueFolderPath(GetDiskPath(targetIDPath) + "\\" + System.IO.Path.GetFileName(GetDiskPath(sourceIDPath)));
                Kentico.DirectoryUtilities.DirectoryHelper.MoveDirectory(GetDiskPath(sourceIDPath), uniqueTargetPath);
            }
        }

        protected string GetUniqueFilePath(string path)
        {
            int i = 0;
            string targetPath = null;
            string tempExt = null;
            string tempFile = null;

            targetPath = path;

            while (File.Exists(targetPath))
            {
                if (Strings.InStr(targetPath, ".", 0) > 0)
                {
                    tempFile = targetPath.Substring(0, targetPath.LastIndexOf("."));
                    tempExt = targetPath.Substring(targetPath.LastIndexOf("."));
                    targetPath = tempFile + " (" + i + ")" + tempExt;
                }
                else
                {
                    targetPath = path + " (" + i + ")";
                }
                i++;
            }

            return targetPath;
        }

        protected string GetUniqueFolderPath(string path)
        {
            int i = 0;
            string targetPath = null;

            targetPath = path;

            while (Directory.Exists(targetPath))
            {
                targetPath = path + " (" + i + ")";
                i++;
            }

            return targetPath;
        }

        /// <summary>
        /// Returns information about the folder's contents
        /// </summary>
        /// <param name="relativePath">Clients' folder's filesystem path</param>
        /// <returns>Returns an array of FilesystemInfo objects encapsulating the contents of the folder even the systems files</returns>
        /// <remarks></remarks>
        protected FileSystemInfo[] GetFileSystemInfos(string relativePath)
        {
            string ClientFilesFileSystemPath = null;
            DirectoryInfo d = null;

            ClientFilesFileSystemPath = GetPathInFilesFolder("" + relativePath + "");

            //workaround: directoryinfo-fileinfos array won't return system files, therefore i'm using the new GetFileSystemInfos method, returning a FileSystemInfo object for ALL files and folders
            d = new DirectoryInfo(ClientFilesFileSystemPath);
            return d.GetFileSystemInfos();

        }

        /// <summary>
        /// Identifies whether the item represented by the provided relative path is a file or not
        /// </summary>
        /// <param name="IDPath">The IDPath to check</param>
        /// <returns>Returns true if the idpath represents an object that is a file, otherwise returns false</returns>
        /// <remarks></remarks>
        protected bool IsFile(string IDPath)
        {
            FileInfo fi = null;
            string DiskPath = null;

            DiskPath = GetDiskPath(IDPath);
            fi = new FileInfo(DiskPath);

            if ((fi.Attributes & System.IO.FileAttributes.Directory) != System.IO.FileAttributes.Directory)
            {
                return true;
            }
            else
            {
                return false;
            }

        }

        /// <summary>
        /// Returns full path to file on disk.
        /// </summary>
        /// <param name="IDPath">Item IDPath</param>
        /// <value></value>
        /// <returns>Full path</returns>
        /// <remarks></remarks>
        protected string GetDiskPath(string IDPath)
        {
            return GetPathInFilesFolder(IDPath);
        }

        private static string GetPathInFilesFolder(string relativePath)
        {
            string diskPath = Functions.GetFilesPath() + Strings.Replace(relativePath, "/", "\\", 1, -1, 0);
            if (!Functions.IsInFilesPath(diskPath))
            {
                throw new UnauthorizedAccessException("The path is outside of the files folder.");
            }
            return diskPath;
        }

        /// <summary>
        /// Copies the contents of one directory to the other. Created sub-directories will not exist after source directory deletion
        /// </summary>
        /// <param name="sourceDirectory"></param>
        /// <param name="targetDirectory"></param>
        public void CopyDirectory(string sourceDirectory, string targetDirectory)
        {
            Kentico.DirectoryUtilities.DirectoryHelper.CopyDirectory(sourceDirectory, targetDirectory);
        }

        /// <summary>
        /// Displays error with specified message
        /// </summary>
        /// <param name="message">Message transferred to tree</param>
        public void ShowErrorMessage(string message)
        {
            ltlRender.Text += " alert('" + Strings.Replace("" + message + "", "'", "\\'", 1, -1, 0) + "');";
        }

        #endregion

    }

}
