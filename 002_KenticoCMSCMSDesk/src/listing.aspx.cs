/*
 * Lists the child documents of one document in the content frame, driven by the idpath and culture
 * query-string values. Page_Load resolves the node and may redirect to the class's own list page
 * or to NewCultureVersion.aspx. It then checks ExploreTree and Read rights and configures
 * CMSDataGrid1 with a children path, a name filter taken from txtSearchFor, and localized headers.
 * The grid's unfold command and the up button reload listing.aspx with another idpath and the
 * current culture, and SelectNodeScript tells the header frame which node to mark.
 * ImageButton1_Click reads mParentIDPath, which Page_Load sets earlier in the same request.
 */
#region "Variables"

using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Data;
using System.Configuration;
using System.Xml.Serialization;

using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

#endregion

namespace Kentico.CMS.CMSDesk
{
    public partial class Listing : System.Web.UI.Page
  {
    #region "Controls"

    protected System.Web.UI.WebControls.Label lblHeader;
    protected System.Web.UI.WebControls.Label lblRedirect;
    protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
    protected System.Web.UI.WebControls.Label lblSearchFor;
    protected System.Web.UI.WebControls.TextBox txtSearchFor;
    protected System.Web.UI.WebControls.Button btnSearch;
    protected System.Web.UI.WebControls.ImageButton ImageButton1;
    protected System.Web.UI.WebControls.Label Label1;
    protected System.Web.UI.WebControls.Literal ltlScript;
    /// <summary>
    /// Grid of child documents; Page_Load sets its provider, path, where condition and headers, and
    /// cell 4 of each row holds the IDPath read when a row is selected.
    /// </summary>
    protected Kentico.CMS.CMSControls.CMSDataGrid CMSDataGrid1;
    private object designerPlaceholderDeclaration;

    /// <summary>
    /// Localized texts filled at the end of Page_Load; they are protected so the page markup can
    /// read them.
    /// </summary>
    protected string selectText;
    protected string unfoldText;
    /// <summary>
    /// IDPath of the requested node's parent, or "/" at the top, used by the up button.
    /// </summary>
    protected string mParentIDPath;

    #endregion

    #region "Event handlers"

    private void Page_Init(object sender, System.EventArgs e)
    {
        InitializeComponent();
    }


    private void Page_Load(object sender, System.EventArgs e)
    {
      // Get referred object info
      string idpath = null;
      TreeProvider tree = null;
      TreeNode node = null;
      string classpages = null; // List page
      string url = null;
      string culture = null;
            
      // Concatenating with "" turns a missing query value into an empty string, so the comparisons
      // below never see null.
      idpath = "" + Request.QueryString["idpath"] + "";
      culture = "" + Request.QueryString["culture"] + "";
      ltlScript.Text = "";

      // Marks the requested node in the header frame on each load; selecting a grid row later
      // replaces this script.
      this.SelectNodeScript(idpath);

      if ("" + culture + "" != "")
      {
        // The culture is kept in session as the preferred culture for later requests.
        this.Page.Session["CMSPreferredCulture"] = culture;
      }

      if (idpath == "/")
      {
        this.mParentIDPath = "/";
      }
      else
      {
        // Cuts at the last slash: "/1/5/9" gives "/1/5", while "/1" gives an empty string, which
        // the next check turns into "/".
        this.mParentIDPath = idpath.Substring(0, idpath.LastIndexOf("/"));
      }

      // If parent path is empty use root
      if (("" + this.mParentIDPath + "") == "")
      {
        this.mParentIDPath = "/";
      }

      // Add class on js function to button
      this.ImageButton1.Attributes.Add("onclick", "javascript:unfold('" + EncodeScriptString(this.mParentIDPath) + "');");

      // The node is read here only for its ClassName, whose CMSListPage setting may name a
      // separate list page.
      tree = Functions.GetTreeProvider();
      node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);

      // Get settings from class or default settings
      classpages = Microsoft.VisualBasic.Strings.Trim("" + MetadataProvider.GetSettingsValue(Convert.ToString(node.GetValue("ClassName")), "CMSListPage") + "");

      // If special list page is required then use it
      if ("" + classpages + "" != "")
      {
        // Close connection
        tree.Connection.DataConnection.Close();

        // Response.Redirect ends the request, so the connection is closed and the grid hidden
        // before it, and nothing after this branch runs.
        this.CMSDataGrid1.Visible = false;
        this.lblRedirect.Visible = true;
        this.lblRedirect.Text = ResMan.GetString("ContentListing.Redirect");

        // Redirect to custom page
        Response.Redirect(classpages + "?idpath=" + idpath);
      }

      // Get treenode
      TreeNode mNode = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);      
      // With multilingual support, a culture and a non-root node, the alias path is rebuilt as "/"
      // plus the culture followed by the result of RemoveCultureFromAliasPath.
      string aliaspath = Convert.ToString(mNode.GetValue("AliasPath"));

      if (Functions.UseMultilingualSupport() & ("" + culture + "" != "") & (idpath != "/"))
      {
          aliaspath = "/" + culture + Functions.RemoveCultureFromAliasPath(aliaspath);

          var treeNode = tree.SelectSingleNode(aliaspath, TreePathTypeEnum.Children);

          // No document at the culture-specific alias path sends the user to create that culture
          // version, passing the original idpath, the alias path and the culture.
          if (treeNode == null)
          {
              Response.Redirect("NewCultureVersion.aspx?idpath=" + idpath + "&aliaspath=" + aliaspath + "&culture=" + culture);
              return;
          }

          // From here idpath names the culture version's node, so the permission checks below test
          // that node.
          idpath = Convert.ToString(treeNode.GetValue("IDPath"));
      }

      // A trailing "/%" turns the alias path into a pattern for the documents below it; the root
      // becomes "/%" rather than "//%".
      if (aliaspath == "/")
      {
          aliaspath = "/%";
      }
      else
      {
          aliaspath += "/%";
      }


      // Check modify permission for ViewMenu
      if (!(Functions.IsAuthorizedPerResource("CMS.Content", "ExploreTree") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.ExploreTree)) 
                | ("" + ConfigurationSettings.AppSettings["CMSAllowUnfoldingOfAnyDocument"] + "").ToLower().Trim() == "false" 
                    & !Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Read))
      {
        // Since & binds tighter than |, access is denied when the user has neither the
        // resource-wide nor the node's ExploreTree right, or when CMSAllowUnfoldingOfAnyDocument
        // is "false" and the node lacks Read. The non-short-circuit operators evaluate every
        // permission call.
        Functions.RedirectToAccessDenied("CMS.Content", "ExploreTree (listing.aspx)");
        return;
      }

      string where = null; // Used for large dbs
      string path = null;
      CMSDataGrid1.TreeProvider = tree;
            
      // Puts the culture prefix back in front of the culture-free path in the same case as above;
      // a culture-free "/" becomes just "/" plus the culture.
      if (Functions.UseMultilingualSupport() & ("" + culture + "" != "") & (idpath != "/"))
      {
          if (Functions.RemoveCultureFromAliasPath(aliaspath) == "/")
          {
              path = "/" + culture;
          }
          else
          {
              path = "/" + culture + Functions.RemoveCultureFromAliasPath(aliaspath);
          }
      }
      else
      {          
          path = aliaspath;
      }

      // Explicit where condition - using only root nodes
      where = " NodeLevel <> 0 AND NodeName LIKE N'%" + this.txtSearchFor.Text.Replace("'", "''") + "%' ";

      // Set preferred culture code
      if ("" + culture + "" != "")
      {
        CMSDataGrid1.PreferredCultureCode = culture;
      }
      
      // The grid gets the culture-free path with the Children type and a maximum relative level of
      // 1. The where text skips NodeLevel 0 and keeps names containing the search text, with each
      // single quote doubled inside the SQL literal.
      CMSDataGrid1.SelectNodesPath = Functions.RemoveCultureFromAliasPath(path);
      CMSDataGrid1.SelectNodesPathType = TreePathTypeEnum.Children;
      CMSDataGrid1.SelectNodesWhere = where;
      CMSDataGrid1.SelectNodesMaxRelativeLevel = 1;

      // Set headers
      CMSDataGrid1.Columns[0].HeaderText = ResMan.GetString("ContentListing.HeaderNodeName");
      CMSDataGrid1.Columns[1].HeaderText = ResMan.GetString("ContentListing.HeaderType");
      CMSDataGrid1.Columns[2].HeaderText = ResMan.GetString("ContentListing.HeaderModified");

      // Strips the "%" and then a trailing "/" to get an alias path that can be looked up:
      // "/news/%" becomes "/news/" and then "/news", while "/%" becomes "/" and stays.
      string aliaspathtemp = path;
      if (aliaspathtemp.EndsWith("%"))
      {
        aliaspathtemp = aliaspathtemp.Substring(0, aliaspathtemp.Length - 1);
      }
      if (aliaspathtemp.EndsWith("/") && (aliaspathtemp != "/"))
      {
        aliaspathtemp = aliaspathtemp.Substring(0, aliaspathtemp.Length - 1);
      }
      
      // Get current name path
      TreeNode currentNode = Functions.GetTreeProvider().SelectSingleNode(aliaspathtemp, TreePathTypeEnum.Children);
      // The NamePaths of the shown folder and of the user's starting alias path decide the header
      // text and whether the up button appears.
      string namepath = Convert.ToString(currentNode.GetValue("NamePath"));
      string startednamepath = Convert.ToString(Functions.GetTreeProvider().SelectSingleNode(Functions.GetUsersStartingAliasPath(), TreePathTypeEnum.Children).GetValue("NamePath"));

      // Label for ".." (upper folder)
      bool isRoot = false;

      // Remove expanded culture
      namepath = Functions.RemoveCultureFromAliasPath(namepath);
      // A path that is empty after culture removal is treated as the root.
      if ("" + namepath + "" == "")
      {
        namepath = "/";
      }

      // Remove expanded culture
      startednamepath = Functions.RemoveCultureFromAliasPath(startednamepath);
      if ("" + startednamepath + "" == "")
      {
        startednamepath = "/";
      }

      string[] nppath = namepath.Split('/');
      string[] snppath = startednamepath.Split('/');
      // isRoot is set when both name paths have the same segment count and the start is not "/",
      // or when both are "/". For example, start "/Company" and current "/Company" each split into
      // two parts, upper bound 1.
      if (((nppath.GetUpperBound(0) == snppath.GetUpperBound(0)) & (startednamepath != "/")) | (startednamepath == "/" & namepath == "/"))
      {
        isRoot = true;
      }

      // If current name path is longer than root (and current name path is not root path), remove start from path while getting parent location
      if (startednamepath != "/")
      {
        int i = 0;
        string relativeLocation = "";
        // Makes the header path start at the starting folder's last segment. Start "/Company"
        // (upper bound 1) and current "/Company/News" (["", "Company", "News"]) loop over i=1..2
        // and give "/Company/News". A shallower current path skips the loop and leaves namepath
        // empty.
        for (i = snppath.GetUpperBound(0); i <= nppath.GetUpperBound(0); i++)
        {
          if ("" + nppath[i] + "" != "")
          {
            relativeLocation = relativeLocation + "/" + nppath[i];
          }
        }
        namepath = relativeLocation;
      }


      // Disable buttons
      if (isRoot)
      {
        // At the user's starting level the up button and its label are hidden.
        ImageButton1.Visible = false;
        Label1.Visible = false;
      }
      else
      {
        ImageButton1.Visible = true;
        Label1.Visible = true;
      }

      lblHeader.Text = ResMan.GetString("ContentListing.Header") + " " + namepath;
      lblSearchFor.Text = ResMan.GetString("ContentListing.SearchFor");
      btnSearch.Text = ResMan.GetString("ContentListing.SearchButton");
      selectText = ResMan.GetString("ContentListing.SelectText");
      unfoldText = ResMan.GetString("ContentListing.UnfoldText");

      // Remove selected item after refresh within page
      if (Page.IsPostBack)
      {
        // On postback the selection is cleared, so the refreshed grid shows no highlighted row.
        CMSDataGrid1.SelectedIndex = -1;
      }
    }


    private void btnSearch_Click(object sender, System.EventArgs e)
    {
        // Page_Load has already put the new search text into the where condition; going back to
        // page 0 keeps the old page index from pointing past the filtered result.
        CMSDataGrid1.CurrentPageIndex = 0;
    }

    #endregion

    #region "CMSDataGrid handlers"

    private void CMSDataGrid1_SelectedIndexChanged(object sender, System.EventArgs e)
    {
      // Get idpath from hidden field
      string idpath = CMSDataGrid1.SelectedItem.Cells[4].Text;
      // Replaces the script set in Page_Load with one that marks the chosen row's node, read from
      // the hidden cell at index 4.
      this.SelectNodeScript(idpath);
    }
    

    private void CMSDataGrid1_ItemCommand(object sender, DataGridCommandEventArgs e)
    {
      if (e.CommandName == "Unfold")
      {
        string idpath = Convert.ToString(e.CommandArgument);
        // Unfold reloads this page for the row's IDPath and keeps the current culture query value.
        Response.Redirect("listing.aspx?idpath=" + idpath + "&culture=" + Request.QueryString["culture"]);
      }
    }


    private void CMSDataGrid1_ItemDataBound(object sender, DataGridItemEventArgs e)
    {
      LinkButton button = null;

      // Do only for standard and alternating items
      if ((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem) | (e.Item.ItemType == ListItemType.SelectedItem))
      {
        // Each data row's UnfoldButton carries the row's IDPath both as the server command
        // argument and in a client-side unfold() call; header and footer rows have no data item
        // and are skipped.
        button = (LinkButton)(e.Item.Cells[0].FindControl("UnfoldButton"));
        button.CommandArgument = Convert.ToString(((DataRowView)(e.Item.DataItem)).Row["IDPath"]);

        // Add class on js function to button
        button.Attributes.Add("onclick", "javascript:unfold('" + EncodeScriptString(Convert.ToString(((DataRowView)(e.Item.DataItem)).Row["IDPath"])) + "');");
      }
    }


    private void ImageButton1_Click(object sender, System.Web.UI.ImageClickEventArgs e)
    {
        string culture = null;

        culture = "" + Request.QueryString["culture"] + "";

      // mParentIDPath was set by Page_Load earlier in this postback, so the up button opens the
      // parent of the current node.
      Response.Redirect("listing.aspx?idpath=" + this.mParentIDPath + "&culture=" + culture); 
    }

    #endregion

    #region "Functions"


    /// <summary>
    /// Selects new node in content tree.
    /// </summary>
    /// <param name="idpath">Id path of node that should be selected</param>
    private void SelectNodeScript(string idpath)
    {
      // The try/catch keeps the page working when there is no header frame or it lacks the
      // function; each call overwrites the previous script.
      this.ltlScript.Text = "<script language=\"JavaScript\">\r\n";
      this.ltlScript.Text += " try { \r\n";
      this.ltlScript.Text += " parent.frames['header'].SelectNodeWithoutSelectingMode('" + EncodeScriptString(idpath) + "'); \r\n";
      this.ltlScript.Text += " } catch (e) {} \r\n";
      this.ltlScript.Text += "</script>";
    }


    /// <summary>
    /// Encodes a value for use inside a single-quoted JavaScript string literal.
    /// </summary>
    /// <param name="value">Value to encode</param>
    private static string EncodeScriptString(string value)
    {
      System.Text.StringBuilder sb = new System.Text.StringBuilder();
      foreach (char c in "" + value)
      {
        if ((c < 128 && char.IsLetterOrDigit(c)) || c == '/')
        {
          sb.Append(c);
        }
        else
        {
          sb.Append("\\u").Append(((int)c).ToString("x4"));
        }
      }
      return sb.ToString();
    }

    #endregion

        /// <summary>
        /// Handlers are attached before base.OnInit, so Load and the control events are wired for
        /// this request.
        /// </summary>
        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnSearch.Click += new System.EventHandler(this.btnSearch_Click);
            this.ImageButton1.Click += new System.Web.UI.ImageClickEventHandler(this.ImageButton1_Click);
            this.CMSDataGrid1.SelectedIndexChanged += new System.EventHandler(this.CMSDataGrid1_SelectedIndexChanged);
            this.CMSDataGrid1.ItemCommand += new DataGridCommandEventHandler(this.CMSDataGrid1_ItemCommand);
            this.CMSDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.CMSDataGrid1_ItemDataBound);
        }
  }
}
