/*
 * Serves a stored CMS file as a download. Page_Load first settles on an ID path from the query
 * string, taken from nodeid, aliaspath or idpath, or found by searching a folder for a file name
 * given in filepath. When no VersionHistoryID is supplied, it checks read permission and selects
 * the cms.file node. It then finds the file on disk, writing it from the database through SaveFile
 * first when CMSStoreFilesInDatabase allows, and streams the bytes as an attachment. With a
 * VersionHistoryID it serves the FileBinary stored in that version, after checking read permission
 * on the node the version belongs to.
 */
using System;
using System.Data;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using HtmlControls = System.Web.UI.HtmlControls;

using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
using Kentico.DirectoryUtilities;

namespace Kentico.CMS.CMSDesk
{
    public class GetFile : Page
    {
        public GetFile()
        {
        }
        
        #region "Handling methods"

        private void Page_Init(Object sender, EventArgs e)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        { 
            Load += this.Page_Load;
        }

        private void Page_Load(Object sender, EventArgs e)
        {
            TreeProvider treeProvider = Functions.GetTreeProvider();
            TreeNode node = null;

            // Get the file
            TreeNode file = null;
            string fileName = null;
            string fileAliasPath = null;
            string filePath = null;
            // idpath is the fallback source of the ID path; String.Concat turns a missing
            // parameter into an empty string instead of null.
            string idPath = String.Concat("", Request.QueryString["idpath"]);
            byte[] byteBuffer = null;
            FileStream fs = null;
            // Get the length of the file           
            int length = 0;

            // Initialize VersionHistoryID 
            int VersionHistoryID = 0;
      
            // filepath holds a folder path plus a file name, for example "/Docs/Report.pdf". It is
            // resolved to a node further down, but only when no version is requested.
            string aliaspath = String.Concat("", Request.QueryString["filepath"]);

            // The file pages link a file by its node ID or alias path
            if (String.Concat("", Request.QueryString["nodeid"]) != "")
            {
                // nodeid wins over aliaspath when both are present. A nodeid that is not an
                // integer makes int.Parse throw.
                idPath = Convert.ToString(treeProvider.SelectSingleNode(int.Parse(Request.QueryString["nodeid"])).GetValue("IDPath"));
            }
            else if (String.Concat("", Request.QueryString["aliaspath"]) != "")
            {
                idPath = Convert.ToString(treeProvider.SelectSingleNode(Request.QueryString["aliaspath"], TreePathTypeEnum.AliasPath).GetValue("IDPath"));
            }

            if (String.Concat("", Request.QueryString["VersionHistoryID"]) != "")
            {
                // Any non-empty value must parse as an integer. A value of 0 behaves like no
                // version at all.
                VersionHistoryID = int.Parse(String.Concat("", Request.QueryString["VersionHistoryID"]));
            }

            if (VersionHistoryID == 0)
            {
                if ((aliaspath != null) && (String.Concat(aliaspath, "") != ""))
                {
                    // For "/Docs/Report.pdf" this gives the directory "/Docs" (backslashes from
                    // Path are turned back into slashes) and the file name "Report.pdf".
                    string fileDirectory = Path.GetDirectoryName(aliaspath).Replace("\\", "/");
                    string fileNameFromFile = Path.GetFileName(aliaspath);

                    // Prepare subpath
                    if (!fileDirectory.EndsWith("/"))
                    {
                        // A file at the root, such as "/Report.pdf", yields the directory "/"
                        // here, which already ends with a slash, so nothing is added.
                        fileDirectory += "/";
                    }
                    // The trailing % forms the path pattern passed to SelectNodes with
                    // TreePathTypeEnum.Children, so "/Docs/" becomes "/Docs/%".
                    fileDirectory += "%";

                    string siteCultureCode = null;

                    // Set Culture prefix
                    string cultureDirectory = fileDirectory;
          
                    if ((System.Configuration.ConfigurationSettings.AppSettings["CMSUseMultilingualSupport"] != null) && (System.Configuration.ConfigurationSettings.AppSettings["CMSUseMultilingualSupport"] == "true"))
                    {
                        siteCultureCode = Functions.GetPreferredContentCultureCode();
                        // When multilingual support is on, the preferred culture is put in front
                        // of the path, so "/Docs/%" becomes "/en-us/Docs/%" for culture en-us.
                        cultureDirectory = "/" + siteCultureCode + fileDirectory;
                    }

                    // Select specified file
                    DataSet ds = treeProvider.SelectNodes(cultureDirectory, TreePathTypeEnum.Children, "cms.file", " filename = N'" + fileNameFromFile.Replace("'", "''") + "' ");
                    // Single quotes in the name were doubled above so that it fits inside the
                    // N'...' literal, for example O'Neil.pdf becomes O''Neil.pdf. Only the first
                    // matching row supplies the ID path.
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        idPath = Convert.ToString(ds.Tables[0].Rows[0]["IDPath"]);
                    }
                    else
                    {
                        // No match ends the request with an empty response and no error message.
                        return;
                    }
                }

                // The non-short-circuit | evaluates both checks. Read access on the CMS.Content
                // resource or on the node itself is enough.
                if (Functions.IsAuthorizedPerResource("CMS.Content", "read") | Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.Single, NodePermissionsEnum.Read))
                {
                    // Get the file
                    node = treeProvider.SelectSingleNode(idPath, TreePathTypeEnum.Single, "cms.file");
                    if (node == null)
                    {
                        // The ID path may point to a node that is not a cms.file. In that case
                        // nothing is sent.
                        return;
                    }
                    file = node;
                    fileName = Convert.ToString(file.GetValue("FileName"));
                    fileAliasPath = Convert.ToString(file.GetValue("AliasPath"));
                    // The disk location is the folder derived from the node's alias path, joined
                    // with the stored file name.
                    filePath = Functions.GetFileFolderPath(fileAliasPath) + "\\" + fileName;

                    // If blobber file not found check if is stored in database                    
                    if (!File.Exists(filePath) && (System.Configuration.ConfigurationSettings.AppSettings["CMSStoreFilesInDatabase"] != null) && (System.Configuration.ConfigurationSettings.AppSettings["CMSStoreFilesInDatabase"].ToLower() == "true"))
                    {
                        // SaveFile writes the database copy to filePath, so the File.Exists check
                        // that follows can succeed and the disk copy is reused on later requests.
                        SaveFile(file);
                    }

                    // Read the file if it exists
                    if (File.Exists(filePath))
                    {
                        // The whole file is read into memory in one buffer before anything is
                        // written to the response.
                        fs = File.OpenRead(filePath);
                        length = Convert.ToInt32(fs.Length);

                        byteBuffer = new Byte[length];
                        fs.Read(byteBuffer, 0, length);
                        fs.Close();
                    }
                    else
                    {
                        return;
                    }

                    // Write file to the HTTP output
                    Response.Clear();
                    // The MIME type comes from the node, not from the file extension.
                    Response.ContentType = Convert.ToString(file.GetValue("FileMimeType"));

                    // The name is URL-encoded, so "My Report.pdf" is sent as My+Report.pdf.
                    Response.AddHeader("Content-Disposition", "attachment; filename=" + FilenameEncode(fileName));

                    Response.OutputStream.Write(byteBuffer, 0, length);
                    // Response.End stops page processing, so nothing rendered later is appended to
                    // the file bytes.
                    Response.End();
                }
            }
            else
            {
                // Get versionManager
                VersionManager versionManager = new VersionManager(treeProvider);

                // Get file from file history
                file = versionManager.GetVersion(VersionHistoryID);
                if (file == null)
                {
                    // An unknown VersionHistoryID ends the request with an empty response.
                    return;
                }
                // Get node of this version
                TreeNode fileNode = treeProvider.SelectSingleNode(Convert.ToInt32(file.GetValue("NodeID")));
                // Permission is checked against the live node's ID path, which is looked up
                // through the version's NodeID, rather than against the version data.
                if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") | Functions.IsAuthorizedPerNode(Convert.ToString(fileNode.GetValue("IDPath")), TreePathTypeEnum.Single, NodePermissionsEnum.Read)))
                {
                    return;
                }

                // If it's a file - download
                fileName = Convert.ToString(file.GetValue("FileName"));
                fileAliasPath = Convert.ToString(file.GetValue("AliasPath"));
                // The version's bytes come straight from its FileBinary value; this branch never
                // touches the disk.
                byteBuffer = (byte[])(file.GetValue("FileBinary"));

                // Write file to the HTTP output
                Response.Clear();
                Response.ContentType = Convert.ToString(file.GetValue("FileMimeType"));
                Response.OutputStream.Write(byteBuffer, 0, byteBuffer.Length);
                Response.AddHeader("Content-Disposition", "attachment; filename=" + FilenameEncode(fileName));

                Response.End();
            }
        }
        #endregion

        /// <summary>
        /// Encodes with the response's own encoding, so non-ASCII characters become percent-escapes
        /// of those bytes.
        /// </summary>
        private string FilenameEncode(string filename)
        {
            return HttpUtility.UrlEncode(filename, Response.ContentEncoding);
        }

        /// <summary>
        /// Store files from database to disk
        /// </summary>
        private string SaveFile(TreeNode node)
        {
            string result = null;
            // Only cms.file nodes whose data row carries a FileBinary column are written; anything
            // else leaves the disk untouched.
            if (node.ClassName.ToLower() == "cms.file" && (node.DataRow.Table.Columns["FileBinary"] != null))
            {
                string filePath = Functions.GetFileFolderPath(Convert.ToString(node.GetValue("AliasPath"))) + "\\" + Convert.ToString(node.GetValue("fileName"));
                if (File.Exists(filePath))
                {
                    // An existing file is deleted first, so the new content fully replaces it.
                    File.Delete(filePath);
                }
                // Creates any missing folders on the path before the stream opens.
                DirectoryHelper.EnsureDiskPath(filePath, null);
                FileStream fs = new FileStream(filePath, FileMode.OpenOrCreate);
                // Writes FileSize bytes from FileBinary, so the stored size must not exceed the
                // length of the binary.
                fs.Write((byte[])node.GetValue("FileBinary"), 0, Convert.ToInt32(node.GetValue("FileSize")));
                fs.Close();
            }

            return result;
        }


        #region "Web Form Designer generated code"
        /// <summary>
        /// Wires the Load handler during initialization, before Load fires.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }
        
        #endregion
}
}
