/*
 * Lists every file under the upload folder in a grid and imports the checked ones into the content
 * tree as file documents under a chosen alias path. On the first request, loadDataGrid walks the
 * folder through getFilesInDir, which fills the shared files list box, and binds a table of
 * relative paths and results to DataGrid1. On the import click, each checked row's relative path
 * becomes an alias path. Missing folder documents are created level by level, then a file document
 * is inserted, with the file's bytes optionally copied to disk and into the document. isAllowed
 * and CheckAllowedChildType decide each insert from permissions and allowed child classes, and
 * GetMimeType fills a lookup table from a text file the first time it is needed.
 */
using System;
using System.Data;
using System.Configuration;
using System.Collections;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;

using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
using Kentico.CMS.DataEngine;
using System.IO;

using Kentico.DirectoryUtilities;

namespace Kentico.CMS.CMSDesk
{
  public partial class ImportedFilesList : System.Web.UI.Page
  {
    /// <summary>
    /// Upload-relative file paths such as "/docs/a.pdf", filled by getFilesInDir and turned into
    /// grid rows by loadDataGrid; both loadDataGrid and the click handler clear it first.
    /// </summary>
    private ListBox files = new ListBox();
    /// <summary>
    /// Table bound to the grid; loadDataGrid adds its columns on every call, so it can run at most
    /// once per request on this instance.
    /// </summary>
    private DataTable dt = new DataTable();
    /// <summary>
    /// Messages from the last import, in grid order, for rows whose source file was not deleted;
    /// loadDataGrid pairs them with the re-scanned files by position.
    /// </summary>
    private ArrayList resultList = new ArrayList();
    /// <summary>
    /// Set in Page_Load and used by isAllowed and by the inserts in the click handler.
    /// </summary>
    private TreeProvider tree;
    private void Page_Init(object sender, System.EventArgs e)
    {
      //
      // CODEGEN: This call is required by the ASP.NET Web Form Designer.
      //
      InitializeComponent();
    }

    #region "Web event handlers"

    /// <summary>
    /// Runs on every request, before the click handler, so tree and the labels are always ready
    /// when an import starts.
    /// </summary>
    private void Page_Load(object sender, System.EventArgs e)
    {
      // check user permissions
      if (!Functions.IsAuthorizedPerResource("CMS.FileImport", "ImportFiles"))
      {
        // The return stops the rest of the page setup once access is denied.
        Functions.RedirectToAccessDenied("CMS.FileImport", "ImportFiles");
        return;
      }

      // get tree provider
      tree = Functions.GetTreeProvider();

      // init labels
      lblHeader.Text = ResMan.GetString("Tools.FileImport.Header");
      lblTitle.Text = ResMan.GetString("Tools.FileImport.ImportedFiles");
      lblTargetAliasPath.Text = ResMan.GetString("Tools.FileImport.TargetAliasPath");
      lblDeleteImported.Text = ResMan.GetString("Tools.FileImport.DeleteImported");
      btnStartImport.Text = ResMan.GetString("Tools.FileImport.StartImport");
      // The selector window gets targetID so it knows which page element should receive the chosen
      // alias path.
      this.ltlChoosePath.Text = "<input class=\"formButton\" onclick=\"window.open('../../Content/SelectNodeFrameset.aspx?targetID=txtTargetAliasPath&pathtype=aliaspath', '_blank', 'height=500,width=600,left=100,top=50,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');\" type=\"button\" value=\"" + ResMan.GetString("Tools.FileImport.SelectPath") + "\">";

      // On postback the rows come back from view state; rebinding here would rebuild them before
      // btnStartImport_Click reads the check boxes.
      if (!IsPostBack)
      {
        // load dataGrid with imported files in upload directory
        loadDataGrid();
      }
     
      // set headers
      DataGrid1.Columns[0].HeaderText = ResMan.GetString("Tools.FileImport.DataGrid.ColumnSelect");
      DataGrid1.Columns[1].HeaderText = ResMan.GetString("Tools.FileImport.DataGrid.ColumnFile");
      DataGrid1.Columns[2].HeaderText = ResMan.GetString("Tools.FileImport.DataGrid.ColumnResult");
    }

    #endregion


    #region "Private functions"

    /// <summary>
	/// Loads dataGrid with imported files in upload directory
	/// </summary>
    private void loadDataGrid()
    {
      //define columns
      dt.Columns.Add("FileID");
      dt.Columns.Add("FileVirtualPath");
      dt.Columns.Add("Result");

      // A CMSUploadFolder setting overrides the default and is made app-relative: "files" becomes
      // "~/files", "/files" becomes "~/files", and "~/files" is kept.
      string path = "~/upload";
      files.Items.Clear();
      if (ConfigurationSettings.AppSettings["CMSUploadFolder"] != null && ConfigurationSettings.AppSettings["CMSUploadFolder"] + "" != "")
      {
          path = ConfigurationSettings.AppSettings["CMSUploadFolder"];
          if (!(path.StartsWith("~/") || path.StartsWith("/")))
          {
              path = "~/" + path;
          }
          else if (path.StartsWith("/"))
          {
              path = "~" + path;
          }
      }
      path = HttpContext.Current.Server.MapPath(path);
      getFilesInDir(path, path);

      // Only rows are cleared here; the columns were added just above.
      dt.Rows.Clear();

	// insert rows
	int id = 0;
	// i indexes resultList in step with the file rows.
	int i = 0;

	DataRow dr;
	foreach(ListItem li in files.Items)
	{
	  dr = dt.NewRow();
	  dr["FileID"] = id;
	  dr["FileVirtualPath"] = li.ToString();
	  // Rows past the end of resultList, or with a null entry, get an empty result, as happens on
	  // a first load when the list is empty.
	  if(resultList != null && i < resultList.Count && resultList[i] != null)
	  {
		dr["Result"] = resultList[i] + "";
	  }
	  else
	  {
		dr["Result"] = "";
	  }

	  dt.Rows.Add(dr);
	  i++;
	}

	DataGrid1.DataSource = dt;
	DataGrid1.DataBind();
    }

    
    /// <summary>
	/// Adds files in specified directory (path) recursively
	/// </summary>
	/// <param name="path">Path to the directory</param>
    private void getFilesInDir(string path, string rootPath)
    {
      FileInfo fi = null;
	  DirectoryInfo subDi = null;
	  DirectoryInfo di = new DirectoryInfo(path);
	  string tmpString = null;
      // A missing folder adds nothing, which leaves an empty grid.
      if (!Directory.Exists(path))
      {
        return;
      }
      // Subfolders are walked before this folder's own files, so "/sub/b.txt" is listed before
      // "/a.txt".
      DirectoryInfo[] SubDirCollection = di.GetDirectories();
      foreach (DirectoryInfo subDi_loopVariable in SubDirCollection)
	  {
		subDi = subDi_loopVariable;
		getFilesInDir(subDi.FullName, rootPath);
	  }
      FileInfo[] FileColecteion = di.GetFiles();
      foreach (FileInfo fi_loopVariable in FileColecteion)
	  {
		fi = fi_loopVariable;
		// Backslashes become slashes so the path can be split on '/' into alias segments in the
		// click handler.
		tmpString = fi.FullName.Substring(rootPath.Length).Replace("\\", "/");
		files.Items.Add(tmpString);
	  }
    }
	
	
    /// <summary>
	/// Imports selected files into corporate web (target alias path).
	/// </summary>
    private void btnStartImport_Click(object sender, System.EventArgs e)
    {
      //set needed variables
      TreeNode node = null;

      FileStream fss = null;
      FileStream fsd = null;
      byte[] bytes = null;

      string src = null;
      string trgOrig = null;
      string aliasPath = null;
      FileInfo srcFile = null;

      string results = "";
      string cmsRoot = Functions.GetCMSWebSiteBaseAliasPath();
      string tmpString = null;
      string trgAbsPath = null;

      int i = 0;

      bool succes = false;
      bool deleted = false;
      bool isDeleted = false;
      int counter = 0;

      string preferredCulture = "";

      // The source folder is worked out with the same override rules as loadDataGrid, so src
      // points at the same file the grid listed.
      string srcPath = Functions.AddWebApplicationPath("/upload");

      files.Items.Clear();

      if (ConfigurationSettings.AppSettings["CMSUploadFolder"] != null && ConfigurationSettings.AppSettings["CMSUploadFolder"] + "" != "")
      {
          srcPath = ConfigurationSettings.AppSettings["CMSUploadFolder"];
          if (!(srcPath.StartsWith("~/") || srcPath.StartsWith("/")))
          {
              srcPath = "~/" + srcPath;
          }
          else if (srcPath.StartsWith("/"))
          {
              srcPath = "~" + srcPath;
          }
      }

      lblWereImported.Text = "";

      // With multilingual support on, every alias path gets "/" plus the preferred culture code as
      // a prefix.
      if (Functions.UseMultilingualSupport())
      {
        preferredCulture = "/" + Functions.GetPreferredContentCultureCode();
      }
      
      // The base alias path gets a leading slash so it joins cleanly after the culture prefix.
      if (cmsRoot + "" != "" && !cmsRoot.StartsWith("/"))
      {
        cmsRoot = "/" + cmsRoot;
      }

      // Culture and base are stripped from the user's path and re-added in a fixed order; with
      // both empty, "/Products" gives trgAbsPath "/Products".
      trgOrig = Functions.RemoveCultureFromAliasPath(txtTargetAliasPath_name.Text);
      trgOrig = Functions.RemoveBaseAliasPath(trgOrig);
      
      trgAbsPath = preferredCulture + cmsRoot + trgOrig;

      // The root becomes empty so later joins such as trgOrig + "/docs" do not produce "//docs";
      // trgAbsPath has already kept "/".
      if (trgOrig == "/")
      {
        trgOrig = "";
      }

      results = "";
	  resultList.Clear();

      // A single check of the target runs before any row; if it fails, every checked row gets the
      // NotAllowed message and nothing is inserted.
      if (isAllowed(trgAbsPath))
      {
        foreach (DataGridItem dgi in DataGrid1.Items)
        {
          CheckBox chk = (CheckBox)dgi.FindControl("chkSelect");
          // Unchecked rows end up with an empty result.
          results = "";
          isDeleted = false;

          if ((chk != null) && chk.Checked)
          {
            // Success is assumed first and is overwritten by any failure message further down.
            results = ResMan.GetString("Tools.FileImport.ImportOK");

            //Common part of source and target path
            tmpString = dgi.Cells[1].Text;
            // This folder node is used only to normalize each path segment through
            // CheckAliasValue.
            TreeNode actualNode = new TreeNode("cms.folder");
            string[] splitedPaths = tmpString.Split(new char[] { '/' });
            aliasPath = "";

            // Empty segments, such as the one before the leading slash, are skipped, so
            // "/docs/a.pdf" gives "/docs/" plus the normalized "a.pdf".
            for(i = splitedPaths.GetLowerBound(0); i <= splitedPaths.GetUpperBound(0); i++)
			{
              if (splitedPaths[i] + "" != "")
              {
                string newAlias = actualNode.CheckAliasValue(splitedPaths[i]);
                aliasPath = aliasPath + "/" + newAlias;
              }
            }

            // The extension is taken from the raw path, and the alias is assumed to end in the dot
            // plus the extension: an alias ending "report.pdf" becomes "report_pdf", while the
            // node name becomes "report.pdf".
            string extension = System.IO.Path.GetExtension(tmpString);
            string nodeName = aliasPath.Substring(aliasPath.LastIndexOf("/") + 1);

            if (extension + "" != "")
            {
              extension = extension.Substring(1);
              aliasPath = aliasPath.Substring(0, aliasPath.Length - extension.Length - 1) + "_" + extension;
              nodeName = nodeName.Substring(0, nodeName.Length - extension.Length - 1) + "." + extension;
            }

            // Full absolute alias path, e.g. "/en" + "" + "/Products" + "/docs/report_pdf" when
            // the culture code is "en" and the base is empty.
            aliasPath = preferredCulture + cmsRoot + trgOrig + aliasPath;

            //Source path
            src = srcPath + dgi.Cells[1].Text;
            
            tmpString = aliasPath;
            

            /* START create parent directories */
            //splited path parts
            splitedPaths = tmpString.Split(new char[] { '/' });
              //path constructing variables
            string nodeNamePath = "";
            string nodeAliasPath = "/";
            

            succes = true;
            // Index 0 (empty) and the last index (the file) are skipped, so only folder levels are
            // visited; for "/docs/sub/report_pdf", i=1 gives name path "/docs" under "/", and i=2
            // gives "/docs/sub" under "/docs".
            for (i = splitedPaths.GetLowerBound(0) + 1; i <= splitedPaths.GetUpperBound(0) - 1; i++)
			{
              if (succes) {
                
                nodeNamePath = nodeNamePath + "/" + splitedPaths[i];
                if (i >= (splitedPaths.GetLowerBound(0) + 2))
                {
                  if(!(nodeAliasPath.EndsWith("/")))
                  {
                    nodeAliasPath += "/";
                  }
                  nodeAliasPath += splitedPaths[i - 1];
                }
				// The culture and base prefixes are not created as folders, and levels that
				// already exist are left alone.
				if (nodeNamePath + "" != "" && nodeNamePath != preferredCulture && nodeNamePath != cmsRoot && nodeNamePath != preferredCulture + cmsRoot && tree.SelectSingleNode(nodeNamePath, TreePathTypeEnum.Explicit) == null)
				{
                  TreeNode parentNode = new TreeNode("cms.folder", tree);
                  // Each folder needs its parent to exist, which holds because levels are created
                  // top-down; a refusal clears succes, so the deeper levels and the file are
                  // skipped.
                  if (isAllowed(nodeAliasPath, Convert.ToInt32(parentNode.GetValue("ClassID")))) {
                    parentNode.SetValue("NodeName", splitedPaths[i]);
                    parentNode.SetValue("NodeAlias", splitedPaths[i]);
                    parentNode.Insert(nodeAliasPath, TreePathTypeEnum.Explicit);
                  } else {
                    results = String.Format(ResMan.GetString("Tools.FileImport.FolderNotAllowed"), @nodeAliasPath);
                    succes = false;
                  }
                }
			  }
            }
           /* END create parent directories */
			
            //create new document of type file
            if (succes)
            {
				// Parent of the file node; a file directly under the root gives an empty string,
				// which becomes "/".
				nodeAliasPath = aliasPath.Substring(0, aliasPath.LastIndexOf('/'));
				if(nodeAliasPath+""=="")
				{
					nodeAliasPath="/";
				}

              // src is an app-relative path, so it is mapped to a physical path before the
              // existence check.
              srcFile = new FileInfo(HttpContext.Current.Server.MapPath(src));
              if (srcFile != null && File.Exists(srcFile.FullName))
              {
                node = new TreeNode("cms.file", tree);
                if (isAllowed(nodeAliasPath, Convert.ToInt32(node.GetValue("ClassID"))))
                {
                  node.SetValue("NodeName", nodeName);
                  node.SetValue("NodeAlias", aliasPath.Substring(aliasPath.LastIndexOf("/") + 1));

                  if (srcFile.Extension != null && srcFile.Extension + "" != "")
                  {
                    node.SetValue("FileExtension", srcFile.Extension.Substring(1));
                  }
                  node.SetValue("FileSize", srcFile.Length);
                  if (srcFile.Extension + "" != "")
                  {
                    node.SetValue("FileMimeType", GetMimeType(srcFile.Extension.Substring(1)));
                  }
                  else
                  {
                    node.SetValue("FileMimeType", "");
                  }
                  node.SetValue("FileName", nodeName);

                  // The bytes are read when no file exists at the app path built from the
                  // culture-free alias, or when database storage is switched on.
                  if (!File.Exists(Functions.AddWebApplicationPath(Functions.RemoveCultureFromAliasPath(aliasPath))) ||
                      (ConfigurationSettings.AppSettings["CMSStoreFilesInDatabase"] != null &&
                        ConfigurationSettings.AppSettings["CMSStoreFilesInDatabase"].ToLower().Trim() == "true"))
                  {
                    fss = File.OpenRead(srcFile.FullName);
                    bytes = new byte[Convert.ToInt32(srcFile.Length)];
                    fss.Read(bytes, 0, Convert.ToInt32(srcFile.Length));

                    fss.Close();

                    // save physical file
                    string newFile = Functions.GetFileFolderPath(aliasPath);
                    // The physical copy goes into the alias's file folder under the original file
                    // name, and an existing file there is left untouched.
                    if (!newFile.EndsWith("\\"))
                    {
                      newFile += "\\";
                    }
                    newFile += nodeName;
                    if (!File.Exists(newFile))
                    {
                      DirectoryHelper.EnsureDiskPath(newFile, Functions.GetFileFolderPath("/"));
                      fsd = File.OpenWrite(newFile);
                      fsd.Write(bytes, 0, (int)srcFile.Length);
                      fsd.Close();
                    }

                    // The setting matches "true" after trimming, without regard to case, in both
                    // places it is read.
                    if (ConfigurationSettings.AppSettings["CMSStoreFilesInDatabase"] != null &&
                        ConfigurationSettings.AppSettings["CMSStoreFilesInDatabase"].ToLower().Trim() == "true")
                    {
                      node.SetValue("FileBinary", bytes);
                    }
                  }

                  // create document
                  node.Insert(nodeAliasPath, TreePathTypeEnum.Explicit);


                  // Counts only documents that were inserted, and feeds the WereImported message.
                  counter++;

                  //If import checked to delete exported files.
                  if (chkDeleteImported.Checked)
                  {
                    // The source is deleted only after the insert; isDeleted keeps this row's
                    // message out of resultList, and deleted triggers the grid reload.
                    srcFile.Delete();

                    deleted = true;
                    isDeleted = true;
                  }

                }
                else
                {
                  results = String.Format(ResMan.GetString("Tools.FileImport.FileNotAllowed"), dgi.Cells[1].Text);
                }
              }
              else
              {
                results = String.Format(ResMan.GetString("Tools.FileImport.NotFound"), srcPath + dgi.Cells[1].Text);
              }
            }
          }

          // The message is shown in the current row right away, even if the grid is rebuilt below.
          dgi.Cells[2].Text = results;
          if (!isDeleted)
          {
            resultList.Add(results);
          }
        }
      }
      else
      {
        // The same NotAllowed message goes to every checked row, and unchecked rows are cleared.
        results = String.Format(ResMan.GetString("Tools.FileImport.NotAllowed"), trgAbsPath);
        foreach (DataGridItem dgi in DataGrid1.Items)
        {
          CheckBox chk = (CheckBox)dgi.FindControl("chkSelect");
          if ((chk != null) && chk.Checked)
          {
            dgi.Cells[2].Text = results;
          }
          else
          {
            dgi.Cells[2].Text = "";
          }
        }
      }

      //return document count
      lblWereImported.Text += String.Format(ResMan.GetString("Tools.FileImport.WereImported"), Convert.ToString(counter));

      // Only deletions change the folder contents, so the grid is re-scanned only then; resultList
      // supplies the messages for the rows that remain.
      if (deleted)
      {
        loadDataGrid();
      }
    }

    /// <summary>
    /// Lookup from extension to MIME type, built on the first GetMimeType call for this page
    /// instance.
    /// </summary>
    protected Hashtable mimes;

    /// <summary>
    /// Returns the Mime-Type for given file extension
    /// </summary>
    /// <param name="extension">Extension to return the mime-type for</param>
    public string GetMimeType(string extension)
    {
      //create the list of mime types
      if (mimes == null)
      {
        mimes = new Hashtable(500);
        StreamReader s = null;
        string myline = null;

        try
        {
          // Each line reads "extension,type", e.g. "PDF, application/pdf" is stored as "pdf" to
          // "application/pdf"; blank lines and lines with one field or an empty part are skipped,
          // and a repeated extension makes Hashtable.Add throw.
          string mimeFile = Functions.GetCMSDeskPath() + "/Tools/FileImport/mimetypes.txt";
          s = System.IO.File.OpenText(HttpContext.Current.Server.MapPath(mimeFile));
        }
        catch (Exception exc)
        {
          // Resetting to null makes the next call try to load the file again; only the message of
          // the original exception is kept.
          mimes = null;
          throw new Exception(exc.Message);
        }

        while (s.Peek() > -1)
        {
          myline = s.ReadLine();
          if (@Strings.Trim(myline + "") + "" != "")
          {
            string[] TempqueryList = myline.Split(',');
            if (TempqueryList.GetUpperBound(0) != 0 && (TempqueryList[0].Trim() + "") != "" && (TempqueryList[1].Trim() + "") != "")
            {
              mimes.Add((TempqueryList[0].Trim().ToLower()), (TempqueryList[1].Trim().ToLower()));
            }
          }
        }

      }

      //return the correct mime type

      if (mimes.ContainsKey(extension.ToLower()))
      {
        return Convert.ToString(mimes[extension.ToLower()]);
      }
      else
      {
        return "*/*";
      }
    }

    /// <summary>
    /// Returns if node of ClassID is allowed under parentPath.
    /// </summary>
    /// <param name="parentPath">Alias path of parent node.</param>
    /// <param name="childClassID">Type of child node</param>
    public bool isAllowed(string parentPath, int childClassID)
    {
      // A missing parent counts as not allowed, which is why folder levels must be created before
      // what goes under them.
      TreeNode parentNode = tree.SelectSingleNode(parentPath, TreePathTypeEnum.Explicit);
      if (parentNode == null)
      {
        return false;
      }

      // test if allowed child type
      int parentClassID = Convert.ToInt32(parentNode.GetValue("ClassID"));
      string parentClassName = Convert.ToString(ClassInformationProvider.GetClassRow(parentClassID, Functions.GetTreeProvider())["ClassName"]);
      string childClassName = Convert.ToString(ClassInformationProvider.GetClassRow(childClassID, Functions.GetTreeProvider())["ClassName"]);

      // Read access to the parent comes from any one of three grants, and create access from
      // either of two; the non-short-circuit | evaluates every check.
      if ((!(Functions.IsAuthorizedPerResource("CMS.Content", "read") | 
            Functions.IsAuthorizedPerNode(parentPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Read) | 
            Functions.IsAuthorizedPerClass(parentClassName, "read"))) | 
         (!(Functions.IsAuthorizedPerResource("CMS.Content", "create") | 
            Functions.IsAuthorizedPerClass(childClassName, "create"))))
      {
        return false;
      }

      // Permissions alone are not enough; the parent's class must also list the child's class as
      // an allowed child.
      if(!CheckAllowedChildType(parentClassID, childClassID))
      {
		return false;
      }

      return true;
    }

    /// <summary>
    /// Coarse check of the import target: it must exist and be readable, and it must accept folders
    /// or files as children; create rights are checked for each item later.
    /// </summary>
    public bool isAllowed(string targetPath)
	{
      TreeNode parentNode = tree.SelectSingleNode(targetPath, TreePathTypeEnum.Explicit);
      if (parentNode == null)
      {
        return false;
      }

      // test if allowed child type
      int parentClassID = Convert.ToInt32(parentNode.GetValue("ClassID"));
      string parentClassName = Convert.ToString(ClassInformationProvider.GetClassRow(parentClassID, Functions.GetTreeProvider())["ClassName"]);

      TreeNode folder = new TreeNode("cms.folder");
      int childClassIDFolder = Convert.ToInt32(folder.GetValue("ClassID"));
      TreeNode file = new TreeNode("cms.file");
      int childClassIDFile = Convert.ToInt32(file.GetValue("ClassID"));

      if ((!(Functions.IsAuthorizedPerResource("CMS.Content", "read") | 
            Functions.IsAuthorizedPerNode(targetPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Read) | 
            Functions.IsAuthorizedPerClass(parentClassName, "read"))))
      {
        return false;
      }

      if (CheckAllowedChildType(parentClassID, childClassIDFolder) || CheckAllowedChildType(parentClassID, childClassIDFile))
      {
		return true;
      }

      return false;
    }

    /// <summary>
    /// Checks if ChildType (by childClassID) is allowed as child of ParentType (by parentClassID)
    /// </summary>
    /// <param name="parentClassID">Parent class id</param>
    /// <param name="childClassID">Child class id</param>
    /// <returns></returns>
    private bool CheckAllowedChildType(int parentClassID, int childClassID)
    {
      // Builds a where clause from both IDs and treats any returned row as permission for the
      // pair.
      GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
      DataSet ds = null;

      ds = cn.ExecuteQuery("cms.allowedchildclasses.selectallowed", null, " parentClassID = '" + parentClassID.ToString() + "' AND childClassID = '" + childClassID.ToString() + "' ");

      if (ds.Tables[0].Rows.Count > 0)
      {
        return true;
      }
      else
      {
        return false;
      }
    }

    #endregion

    #region "Web Form Designer generated code"
    protected System.Web.UI.WebControls.Label lblHeader;
    protected System.Web.UI.WebControls.DataGrid DataGrid1;

    // NOTE: The following placeholder declaration is required by the Web Form Designer.
    // Do not delete or move it.
    private object designerPlaceholderDeclaration;

    /// <summary>
    /// InitializeComponent runs before base.OnInit, so the Load and Click handlers are attached
    /// before those events fire.
    /// </summary>
    protected override void OnInit(EventArgs e)
    {
      //
      // CODEGEN: This call is required by the ASP.NET Web Form Designer.
      //
      InitializeComponent();
      base.OnInit(e);
    }

    /// <summary>
    /// Wires the Start Import button to btnStartImport_Click and Load to Page_Load.
    /// </summary>
    private void InitializeComponent()
    {
      this.btnStartImport.Click += new System.EventHandler(this.btnStartImport_Click);
      this.Load += new System.EventHandler(this.Page_Load);
    }


		
    protected System.Web.UI.WebControls.Label lblSubHeader;
    protected System.Web.UI.WebControls.Label lblTitle;
    protected System.Web.UI.WebControls.Label lblTargetAliasPath;
    protected System.Web.UI.WebControls.Button btnSelectPath;
    protected System.Web.UI.WebControls.Label lblDeleteImported;
    protected System.Web.UI.WebControls.CheckBox txtDeleteImported;
    protected System.Web.UI.WebControls.Button btnStartImport;
    protected System.Web.UI.WebControls.CheckBox chkDeleteImported;
    protected System.Web.UI.WebControls.TextBox txtTargetAliasPath;
    protected System.Web.UI.WebControls.TextBox txtTargetAliasPath_name;
    protected System.Web.UI.WebControls.Label lblWereImported;
    protected System.Web.UI.WebControls.Literal ltlChoosePath;
    #endregion
    
  }	
}
