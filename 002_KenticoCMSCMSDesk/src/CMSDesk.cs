/*
 * Four ASP.NET pages for a CMS desk. ViewHeader runs in a header frame and decides what a sibling
 * frame named 'viewer' loads, by writing JavaScript into a Literal. For document classes with a
 * configured view page it offers the checked-out and published versions; for the others it offers
 * edit and browse modes, stored in Session["CMSBrowseMode"]. FileManagerEdit renames a file or
 * folder, or overwrites a file, under the files root, and keeps the paths it works on in ViewState
 * between postbacks. FileManagerListing lists the files of a folder in a grid, or redirects to a
 * file viewer when the path names a file.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;

	using Kentico.CMS.TreeEngine;
	using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
	using Kentico.CMS.CMSControls;

	using Microsoft.VisualBasic;

	using Kentico.CMS.MetadataEngine;

	/// <summary>
	///		Summary description for ViewHeader.
	/// </summary>
	public class ViewHeader : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.RadioButton radShowLastVersion;
		protected System.Web.UI.WebControls.RadioButton radShowPublishedVersion;
		protected System.Web.UI.WebControls.RadioButton radEdit;
		/// <summary>
		/// Every client-side action of this page is sent as a script block through this literal,
		/// which targets the parent's 'viewer' frame.
		/// </summary>
		protected System.Web.UI.WebControls.Literal ltlScript;


		/// <summary>
		/// Runs on every request, postbacks included. On a postback, the radios' CheckedChanged
		/// handlers run after this method and may replace ltlScript.Text with their own reload
		/// script.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			// Put user code to initialize the page here
			lblHeader.Text = ResMan.GetString("ContentView.Header");

			// The texts are set on every request, not only on the first one.
			radShowLastVersion.Text = ResMan.GetString("ViewHeader.radShowLastVersion");
			radShowPublishedVersion.Text = ResMan.GetString("ViewHeader.radShowPublishedVersion");
			radEdit.Text = ResMan.GetString("ViewHeader.radEdit");


			// Prefixing "" turns a missing query value (null) into an empty string, so the later
			// checks compare against "" and never meet null.
			string idpath = "" + Request.QueryString["idpath"];
			string culture = "" + Request.QueryString["culture"] + "";

			TreeProvider tree = Functions.GetTreeProvider();

			TreeNode node = null;
			string aliaspath = null;

			// Obtain value of aliaspath from the design version
			node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Explicit);
			// If the explicit id path matches no node, aliaspath stays null and the culture lookup
			// below is skipped by its node != null test.
			if (node != null)
			{
				aliaspath = Convert.ToString(node.GetValue("AliasPath"));
			}

			// If culture specified get fields from appropriate web version
			if (Functions.UseMultilingualSupport() & (culture + "" != "") & (node != null))
			{
				// The node is replaced by the culture's own version, or by null if none exists.
				// For example, culture "en-us" and a stripped alias path "/news" give
				// "/en-us/news".
				node = tree.SelectSingleNode("/" + culture + Functions.RemoveCultureFromAliasPath(aliaspath), TreePathTypeEnum.Single);
			}

			// Check permissions
			if (Functions.IsAuthorizedPerResource("CMS.Content", "Read") | ((node != null) && Functions.IsAuthorizedPerNode(Convert.ToString(node.GetValue("idpath")), TreePathTypeEnum.Explicit, NodePermissionsEnum.Read)))
			{
				// pageURL is only built and used inside the node != null branch.
				string pageURL = null;
				if (node != null)
				{
					pageURL = Functions.GetUrl(node.GetValue("AliasPath"));

					if (culture + "" != "")
					{
						// The culture is script-encoded because this URL is later placed inside a
						// single-quoted JavaScript string.
						pageURL = pageURL + "?lang=" + EncodeForScript(culture);
					}


					string scriptLastVersion = "";
					string scriptPublishedVersion = "";

					// A per-class setting, looked up by lower-cased class name. A non-empty value
					// selects the version-switching branch, and an empty one selects the
					// edit/browse branch below.
					String cmsViewPageValue = MetadataProvider.GetSettingsValue(Convert.ToString(node.GetValue("className")).ToLower(), "cmsviewpage");
					if (cmsViewPageValue + "" != "")
					{
						// In this branch no initial script exists yet and edit mode is not offered
						// at all.
						ltlScript.Text = "";
						radEdit.Visible = false;
						radEdit.Checked = false;

						// On first load the published version is the default. AutoPostBack is
						// switched off, so the two version radios act only through the client
						// OnClick scripts added below.
						if (!IsPostBack)
						{
							radShowLastVersion.AutoPostBack = false;
							radShowPublishedVersion.AutoPostBack = false;

							radShowPublishedVersion.Checked = true;
							radShowLastVersion.Checked = false;
						}

						// Prepare script for checked out version
						scriptLastVersion = "";
						// The last-version option exists only when the node has a checked-out
						// version history ID and its class has UseVersioning enabled.
						if ((node.GetValue("CheckedOutVersionHistoryID") != null) && (Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(node.GetValue("ClassID")), "UseVersioning"))))
						{
							// The script points the viewer at the configured view page and passes
							// the version history ID as an integer. The other query values are
							// JS-encoded before they go into the single-quoted literal.
							scriptLastVersion =
							"parent.frames['viewer'].location.href = '" + ResolveUrl(cmsViewPageValue) + "?idpath=" +
							EncodeForScript(idpath) + "&culture=" +
							EncodeForScript(Request.QueryString["culture"]) + "&versionhistoryid=" +
							Convert.ToInt32(node.GetValue("CheckedOutVersionHistoryID")).ToString() + "&style=" +
							EncodeForScript(Request.QueryString["style"]) + "&ftbname=" +
							EncodeForScript(Request.QueryString["ftbName"]) + "';";

							radShowLastVersion.Visible = true;
							radShowLastVersion.Attributes.Add("OnClick", "javascript:" + scriptLastVersion);
						}
						// If no checkout -> No version other than published
						else
						{
							radShowLastVersion.Visible = false;
						}

						// Prepare script for published version
						TreeNode publishedVersion = tree.SelectSingleNode(Convert.ToString(node.GetValue("AliasPath")), TreePathTypeEnum.Single, Convert.ToString(node.GetValue("ClassName")), true);
						if (publishedVersion != null)
						{
							scriptPublishedVersion =
							"parent.frames['viewer'].location.href = '" + ResolveUrl(cmsViewPageValue) + "?idpath=" +
							Convert.ToString(publishedVersion.GetValue("IDPath")) + "&culture=" +
							EncodeForScript(Request.QueryString["culture"]) + "&style=" +
							EncodeForScript(Request.QueryString["style"]) + "&ftbname=" +
							EncodeForScript(Request.QueryString["ftbName"]) + "';";

							// Clicking the radio runs this navigation in the browser without a
							// postback.
							radShowPublishedVersion.Attributes.Add("OnClick", "javascript:" + scriptPublishedVersion);
						}
						else
						{
							radShowPublishedVersion.Visible = false;
							// If there is neither a checkout nor a published version,
							// scriptLastVersion is still "", so the emitted script block below is
							// empty.
							radShowLastVersion.Checked = true;
						}

						// Execute script only for not postback
						if (!IsPostBack)
						{
							// Only the first request navigates the viewer. On postbacks ltlScript
							// was cleared above, so nothing is emitted here.
							ltlScript.Text = "<script language='javascript'>\r\n";

							// Execute one of scripts
							if (radShowLastVersion.Checked)
							{
								ltlScript.Text += scriptLastVersion;
							}
							else if (radShowPublishedVersion.Checked)
							{
								ltlScript.Text += scriptPublishedVersion;
							}

							ltlScript.Text += "</script>\r\n";
						}
					}
					else
					{
						// In this branch the viewer shows the live page URL, and the radios choose
						// between edit and browse mode through postbacks handled by SwitchMode.
						radEdit.Visible = true;

						// If checked out -> Load working version
						string editPageURL = null;
						// This is the same checkout-and-versioning condition used in the view-page
						// branch.
						if ((node.GetValue("CheckedOutVersionHistoryID") != null) && (Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(node.GetValue("ClassID")), "UseVersioning"))))
						{
							VersionManager verManager = new VersionManager(tree);
							TreeNode tmpNode = verManager.GetVersion(Convert.ToInt32(node.GetValue("CheckedOutVersionHistoryID")));

							if (tmpNode == null)
							{
								tmpNode = node;
							}

							// Prepare URL
							editPageURL = Functions.GetUrl(node.GetValue("AliasPath"));

							if (culture + "" != "")
							{
								editPageURL = editPageURL + "?lang=" + EncodeForScript(culture);
							}

							radShowLastVersion.Visible = true;
							radShowLastVersion.Visible = false;
						}
						// If no checkout -> No version other than published
						else
						{
							radShowLastVersion.Visible = false;
						}


						// Execute script only for not postback
						if (!IsPostBack)
						{
							// On first load, whichever radio is already checked sets the session
							// mode. Edit mode opens editPageURL when a checkout produced one and
							// pageURL otherwise. Both version radios mean "browse" and open
							// pageURL.
							ltlScript.Text = "<script language='javascript'>\r\n";

							// Execute of scripts
							if (radEdit.Checked)
							{
								Session["CMSBrowseMode"] = "edit";

								if (editPageURL != null)
								{
									ltlScript.Text += "parent.frames['viewer'].location.href = '" + editPageURL + "';";
								}
								else
								{
									ltlScript.Text += "parent.frames['viewer'].location.href = '" + pageURL + "';";
								}
							}
							else if (radShowLastVersion.Checked)
							{
								Session["CMSBrowseMode"] = "browse";

								ltlScript.Text += "parent.frames['viewer'].location.href = '" + pageURL + "';";
							}
							else if (radShowPublishedVersion.Checked)
							{
                                Session["CMSBrowseMode"] = "browse";

                                ltlScript.Text += "parent.frames['viewer'].location.href = '" + pageURL + "';";
							}

							ltlScript.Text += "</script>\r\n";
						}
					}
				}
				else
				{
					// When no node was found, the page shows no choices and emits no script.
					radShowLastVersion.Visible = false;
					radEdit.Visible = false;
					radShowPublishedVersion.Visible = false;
				}
			}
			// Access denied
			else
			{
				// The denied id path and a label naming the permission are passed to the
				// access-denied redirect.
				Functions.RedirectToAccessDenied(idpath, "Read (view.aspx)");
			}
		}

        
		/// <summary>
		/// Prefixing "" maps null to an empty string. JavaScriptStringEncode escapes quotes,
		/// backslashes and control characters so the value cannot end the surrounding single-quoted
		/// JavaScript literal.
		/// </summary>
		private string EncodeForScript(string value)
		{
			return HttpUtility.JavaScriptStringEncode("" + value);
		}

		/// <summary>
		/// Called only from the CheckedChanged handlers, which ASP.NET raises during a postback
		/// after Page_Load. It records the chosen mode in the session and then makes the viewer
		/// reload its current address, so the viewer is requested again after the session value has
		/// changed.
		/// </summary>
		private void SwitchMode()
		{
			// If postback execute script to refresh with new mode
			if (this.IsPostBack)
			{
				// The first checked radio wins, and both version radios map to the same "browse"
				// mode.
				if (radEdit.Checked)
				{
					Session["CMSBrowseMode"] = "edit";
				}
				else if (radShowLastVersion.Checked)
				{
					Session["CMSBrowseMode"] = "browse";
				}
				else if (radShowPublishedVersion.Checked)
				{
					Session["CMSBrowseMode"] = "browse";
				}

				ltlScript.Text = "<script language='javascript'>\r\n";
				ltlScript.Text += "  parent.frames['viewer'].location.href = parent.frames['viewer'].location.href;";
				ltlScript.Text += "</script>\r\n";
			}
		}

		#region "Event handlers"

		/// <summary>
		/// All three radio handlers just delegate to SwitchMode. In the view-page branch, Page_Load
		/// turns AutoPostBack off for the version radios, so those two radios act through their
		/// client scripts there instead.
		/// </summary>
		private void radEdit_CheckedChanged(object sender, System.EventArgs e)
		{
			SwitchMode();
		}

		private void radShowLastVersion_CheckedChanged(object sender, System.EventArgs e)
		{
			SwitchMode();
		}

		private void radShowPublishedVersion_CheckedChanged(object sender, System.EventArgs e)
		{
			SwitchMode();
		}

		#endregion




		#region "Web Form Designer generated code"

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			// InitializeComponent wires Load and the CheckedChanged handlers before base.OnInit
			// raises the Init event.
			base.OnInit(e);
		}

		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.radEdit.CheckedChanged += new System.EventHandler(this.radEdit_CheckedChanged);
			this.radShowLastVersion.CheckedChanged += new System.EventHandler(this.radShowLastVersion_CheckedChanged);
			this.radShowPublishedVersion.CheckedChanged += new System.EventHandler(this.radShowPublishedVersion_CheckedChanged);

		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		#endregion
	}
}

namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;

	using Microsoft.VisualBasic;

	/// <summary>
	///		Summary description for FileManagerEdit.
	/// </summary>
	public class FileManagerEdit : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Label lblError;
		protected System.Web.UI.WebControls.Panel pnlFile;
		protected System.Web.UI.WebControls.Panel pnlFolder;
		protected System.Web.UI.WebControls.Button btnFileOK;
		protected System.Web.UI.WebControls.Button btnFolderOK;
		protected System.Web.UI.WebControls.Button btnFolderCancel;
		protected System.Web.UI.WebControls.RadioButton radFileRename;
		protected System.Web.UI.WebControls.RadioButton radFileUpdate;
		protected System.Web.UI.WebControls.Label lblFolderName;
		protected System.Web.UI.WebControls.TextBox txtFolderName;
		protected System.Web.UI.WebControls.Label lblFileUpdate;
		protected System.Web.UI.WebControls.TextBox txtFileName;
		protected System.Web.UI.WebControls.Button btnFileCancel;
		/// <summary>
		/// In update mode, the uploaded file is saved over the selected file's disk path.
		/// </summary>
		protected System.Web.UI.HtmlControls.HtmlInputFile upload;
		protected System.Web.UI.WebControls.Label lblFileName;
		/// <summary>
		/// This literal receives the calls to the client-side Cancel and Refresh functions.
		/// </summary>
		protected System.Web.UI.WebControls.Literal ltlScript;


		#region "Page events"

		/// <summary>
		/// The authorization and path checks run on every request and stop processing after a
		/// redirect. Only the first request builds the ViewState values (DiskParentPath, IsFile,
		/// parentidpath, LastSavedName) that the click handlers rely on.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!Functions.IsAuthorizedPerResource("CMS.Files", "Modify"))
			{
				Functions.RedirectToAccessDenied("CMS.Files", "Modify");
				return;
			}

			// The id path is turned into a disk path below the files root before the check. For
			// example, "/images/logo.gif" becomes "\images\logo.gif" appended to GetFilesPath().
			if (!Functions.IsInFilesPath(Functions.GetFilesPath() + Strings.Replace("" + Request.QueryString["idpath"], "/", "\\", 1, -1, 0)))
			{
				Functions.RedirectToAccessDenied("CMS.Files", "Modify");
				return;
			}

			// Check to see if this is the root folder.
			if ("" + Request.QueryString["idpath"] == "/")
			{
				pnlFile.Visible = false;
				pnlFolder.Visible = false;
				lblError.Text = ResMan.GetString("FileManagerEdit.ErrorRootPath");
				lblHeader.Text = ResMan.GetString("FileManagerEdit.Header.Edit");
				return;
			}

			if (!this.Page.IsPostBack)
			{
				// The order matters here. SetIsFile must run before SetLastSavedName, which reads
				// IsFile, and the name textboxes must be filled before SetLastSavedName copies
				// them.
				SetDiskParentPath();
				SetIsFile();
				SetParentIDPath();

				// Set up the name
				txtFolderName.Text = Strings.Split("" + Request.QueryString["idpath"] + "", "/", -1, 0)[Strings.Split("" + Request.QueryString["idpath"] + "", "/", -1, 0).GetUpperBound(0)];
				txtFileName.Text = txtFolderName.Text;

				SetLastSavedName();
			}

			// The panel is chosen on every request from the IsFile flag kept in ViewState.
			if (IsFile())
			{
				pnlFile.Visible = true;
				pnlFolder.Visible = false;

				// Default
				if (!this.Page.IsPostBack)
				{
					// On first load a file starts in rename mode, with the upload control
					// disabled.
					radFileRename.Checked = true;
					EnableFileRename();
				}
			}
			else
			{
				pnlFile.Visible = false;
				pnlFolder.Visible = true;
			}

			// Texts are set only on the first request, and the controls keep them across postbacks
			// through ViewState.
			if (!this.Page.IsPostBack)
			{
				lblFileName.Text = ResMan.GetString("FileManagerEdit.FileName");
				lblFileUpdate.Text = ResMan.GetString("FileManagerEdit.FileUpdate");

				lblFolderName.Text = ResMan.GetString("FileManagerEdit.FolderName");

				radFileRename.Text = ResMan.GetString("FileManagerEdit.RenameFile");
				radFileUpdate.Text = ResMan.GetString("FileManagerEdit.UpdateFile");

				if (IsFile())
				{
					lblHeader.Text = ResMan.GetString("FileManagerEdit.Header.File");
				}
				else
				{
					lblHeader.Text = ResMan.GetString("FileManagerEdit.Header.Folder");
				}

				btnFileOK.Text = ResMan.GetString("FileManagerEdit.OK");
				btnFileCancel.Text = ResMan.GetString("FileManagerEdit.Cancel");

				btnFolderOK.Text = ResMan.GetString("FileManagerEdit.OK");
				btnFolderCancel.Text = ResMan.GetString("FileManagerEdit.Cancel");
			}

			// Clear the messages
			lblError.Text = "";
			lblInfo.Text = "";
		}

		/// <summary>
		/// In rename mode this moves the file within its folder. In update mode it overwrites the
		/// file's content with the upload. Errors are shown in lblError instead of being thrown.
		/// </summary>
		private void btnFileOK_Click(object sender, System.EventArgs e)
		{
			string newFilePath = null;

			if (radFileRename.Checked)
			{
				// The parent disk path already ends with a backslash, so for example
				// "<root>\images\" + "new.gif" is the target.
				newFilePath = GetDiskParentPath() + txtFileName.Text.Trim();

				// An existing target blocks the rename unless it is the same file ignoring case,
				// so a change that differs only in letter case is allowed.
				if ((System.IO.File.Exists(GetDiskParentPath() + txtFileName.Text.Trim())) & !(Strings.LCase(GetDiskParentPath() + txtFileName.Text.Trim()) == Strings.LCase(GetDiskPath())))
				{
					lblError.Text = ResMan.GetString("FileManagerEdit.ErrorExistingFile");
					return;
				}

				// Check to see if the current name is not equal to the new name.  If so, perform the move
				if (GetDiskPath() != newFilePath)
				{
					try
					{
						if (!Functions.IsInFilesPath(newFilePath))
						{
							lblError.Text = ResMan.GetString("FileManager.WriteError");
							return;
						}
						if (Functions.IsServerCodeFile(newFilePath))
						{
							lblError.Text = ResMan.GetString("FileManager.ErrorExtensionNotAllowed");
							return;
						}
						// After the move, LastSavedName takes the textbox value so that later
						// postbacks address the renamed file. Refresh then reports the new path to
						// the client.
						System.IO.File.Move(GetDiskPath(), newFilePath);
						SetLastSavedName();
						lblInfo.Text = ResMan.GetString("FileManagerEdit.FileRenamed");
						Refresh();
					}
					catch (Exception ex)
					{
						lblError.Text = ResMan.GetString("FileManager.WriteError") + "<br>&nbsp;<br>" + ex.Message;
					}
				}
			}
			else
			{
				try
				{
					// The posted file is written over the current disk path, which is the parent
					// path plus LastSavedName.
					upload.PostedFile.SaveAs(GetDiskPath());
					lblInfo.Text = ResMan.GetString("FileManagerEdit.FileUpdated");
				}
				catch (Exception ex)
				{
					lblError.Text = ResMan.GetString("FileManager.WriteError") + "<br>&nbsp;<br>" + ex.Message;
				}
			}
		}

		#endregion


		#region "Event handlers"

		private void radFileRename_CheckedChanged(object sender, System.EventArgs e)
		{
			EnableFileRename();
		}

		private void radFileUpdate_CheckedChanged(object sender, System.EventArgs e)
		{
			EnableFileUpdate();
		}

		private void btnFileCancel_Click(object sender, System.EventArgs e)
		{
			Cancel();
		}

		#endregion


		#region "Private and helper methods"

		/// <summary>
		/// Calls the client Cancel function with the parent id path. Single quotes become
		/// &amp;apos; so the value cannot close the JavaScript literal.
		/// </summary>
		private void Cancel()
		{
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " Cancel('" + Strings.Replace(Convert.ToString(this.ViewState["parentidpath"]), "'", "&apos;", 1, -1, 0) + "') ";
			ltlScript.Text += "</script>";
		}

		/// <summary>
		/// Rename and update are mutually exclusive. Each mode enables its own inputs and disables
		/// the other's.
		/// </summary>
		private void EnableFileRename()
		{
			lblFileName.Enabled = true;
			txtFileName.Enabled = true;

			lblFileUpdate.Enabled = false;
			upload.Disabled = true;
		}

		private void EnableFileUpdate()
		{
			lblFileName.Enabled = false;
			txtFileName.Enabled = false;

			lblFileUpdate.Enabled = true;
			upload.Disabled = false;
		}

		/// <summary>
		/// Strips the last segment but keeps the trailing slash. For "/images/logo.gif" (16
		/// characters) with last segment "logo.gif" (8 characters), Left(…, 8) gives "/images/".
		/// The root stays "/".
		/// </summary>
		private void SetParentIDPath()
		{
			string tempIDPath = "" + Request.QueryString["idpath"];

			if (tempIDPath == "/")
			{
				this.ViewState["parentidpath"] = "/";
			}
			else
			{
				this.ViewState["parentidpath"] = Strings.Left(tempIDPath, Strings.Len(tempIDPath) - Strings.Len(Strings.Split(tempIDPath, "/", -1, 0)[Strings.Split(tempIDPath, "/", -1, 0).GetUpperBound(0)]));
			}
		}

		/// <summary>
		/// Returns an empty string when ViewState has no value, since Convert.ToString of null
		/// yields "".
		/// </summary>
		private string GetDiskParentPath()
		{
			return Convert.ToString(this.ViewState["DiskParentPath"]);
		}

		/// <summary>
		/// Adds a backslash only when the parent path lacks one, so "&lt;root&gt;\images\" and
		/// "&lt;root&gt;\images" both become "&lt;root&gt;\images\logo.gif".
		/// </summary>
		private string GetDiskPath()
		{
			if (Strings.Right(GetDiskParentPath(), 1) == "\\")
			{
				return GetDiskParentPath() + Convert.ToString(this.ViewState["LastSavedName"]);
			}
			else
			{
				return GetDiskParentPath() + "\\" + Convert.ToString(this.ViewState["LastSavedName"]);
			}
		}

		/// <summary>
		/// Uses the same segment stripping as SetParentIDPath, then turns slashes into backslashes
		/// under the files root. For any non-root id path the result ends in a backslash.
		/// </summary>
		private void SetDiskParentPath()
		{
			string tempIDPath = null;

			tempIDPath = Strings.Left("" + Request.QueryString["idpath"] + "", Strings.Len("" + Request.QueryString["idpath"] + "") - Strings.Len(Strings.Split("" + Request.QueryString["idpath"] + "", "/", -1, 0)[Strings.Split("" + Request.QueryString["idpath"] + "", "/", -1, 0).GetUpperBound(0)]));

			this.ViewState["DiskParentPath"] = Functions.GetFilesPath() + Strings.Replace(tempIDPath, "/", "\\", 1, -1, 0);
		}

		/// <summary>
		/// Records the item's name as it currently is on disk. The rename handlers compare against
		/// it and build the old path from it.
		/// </summary>
		private void SetLastSavedName()
		{
			if (IsFile())
			{
				this.ViewState["LastSavedName"] = txtFileName.Text;
			}
			else
			{
				this.ViewState["LastSavedName"] = txtFolderName.Text;
			}
		}

		/// <summary>
		/// Reads the Directory attribute of the disk path. The flag is stored as 1 or 0 in
		/// ViewState and read back by IsFile.
		/// </summary>
		private void SetIsFile()
		{
			string idpath = null;
			System.IO.FileInfo myFile = null;

			idpath = "" + Request.QueryString["idpath"];
			myFile = new System.IO.FileInfo(Functions.GetFilesPath() + Strings.Replace(idpath, "/", "\\", 1, -1, 0));

			if ((myFile.Attributes & System.IO.FileAttributes.Directory) != System.IO.FileAttributes.Directory)
			{
				this.ViewState["IsFile"] = 1;

			}
			else
			{
				this.ViewState["IsFile"] = 0;
			}
		}

		protected bool IsFile()
		{
			// A missing ViewState value converts to 0, so the page then treats the item as a
			// folder.
			if (Convert.ToInt32(this.ViewState["IsFile"]) == 1)
			{
				return true;
			}
			return false;
		}

		protected void Refresh()
		{
			string tempParentID = null;

			if (Convert.ToString(this.ViewState["parentidpath"]) == "/")
			{
				tempParentID = "/";
			}
			else
			{
				// Drops the parent's trailing slash, so "/images/" becomes "/images", while the
				// root stays "/". The client receives both the new item path ("/images/" plus the
				// new name) and this parent path.
				tempParentID = Strings.Left(Convert.ToString(this.ViewState["parentidpath"]), Strings.Len(this.ViewState["parentidpath"]) - 1);
			}

			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " Refresh('" + Strings.Replace(Convert.ToString(this.ViewState["parentidpath"]) + Convert.ToString(this.ViewState["LastSavedName"]), "'", "&apos;", 1, -1, 0) + "', '" + tempParentID.Replace("'", "&apos;") + "'); ";
			ltlScript.Text += "</script>";
		}

		#endregion

		#region "Folders"

		private void btnFolderCancel_Click(object sender, System.EventArgs e)
		{
			Cancel();
		}

		/// <summary>
		/// Renames the folder only when the name differs, case-sensitively, from LastSavedName.
		/// Both paths rely on the parent disk path ending in a backslash.
		/// </summary>
		private void btnFolderOK_Click(object sender, System.EventArgs e)
		{
			string oldPath = null;
			string newPath = null;

			oldPath = GetDiskParentPath() + Convert.ToString(this.ViewState["LastSavedName"]);
			newPath = GetDiskParentPath() + txtFolderName.Text;

			// Check for changes, If changed move folder to new location
			if (Convert.ToString(this.ViewState["LastSavedName"]) != txtFolderName.Text)
			{
				// Check to see if it already exists
				if (System.IO.Directory.Exists(newPath))
				{
					lblError.Text = ResMan.GetString("FileManagerEdit.ErrorExistingFolder");
					return;
				}

				if (!Functions.IsInFilesPath(newPath))
				{
					lblError.Text = ResMan.GetString("FileManager.WriteError");
					return;
				}

				// After the move, LastSavedName follows the new name and Refresh tells the client
				// about the new path.
				Kentico.DirectoryUtilities.DirectoryHelper.MoveDirectory(oldPath, newPath);
				SetLastSavedName();
				lblInfo.Text = ResMan.GetString("FileManagerEdit.FolderRenamed");

				Refresh();
			}
		}

		#endregion

		#region "Web Form Designer generated code"

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnFileOK.Click += new System.EventHandler(this.btnFileOK_Click);
			this.radFileRename.CheckedChanged += new System.EventHandler(this.radFileRename_CheckedChanged);
			this.radFileUpdate.CheckedChanged += new System.EventHandler(this.radFileUpdate_CheckedChanged);
			this.btnFileCancel.Click += new System.EventHandler(this.btnFileCancel_Click);
			this.btnFolderCancel.Click += new System.EventHandler(this.btnFolderCancel_Click);
			this.btnFolderOK.Click += new System.EventHandler(this.btnFolderOK_Click);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		#endregion
	}
}

namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;

	using Kentico.CMS.CMSControls;

	using Microsoft.VisualBasic;


	/// <summary>
	///		Summary description for FileManagerFrameset.
	/// </summary>
	public class FileManagerFrameset : System.Web.UI.Page
	{






		#region "Web Form Designer generated code"

		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		#endregion

		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}

		/// <summary>
		/// Wires the empty Page_Load before base.OnInit. The class adds no behaviour of its own.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		private void Page_Load(object sender, System.EventArgs e)
		{

		}

	}
}

namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;

	using Kentico.CMS.CMSControls;

	using Microsoft.VisualBasic;

	/// <summary>
	///		Summary description for FileManager.
	/// </summary>
	public class FileManagerListing : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblRedirect;
		/// <summary>
		/// Receives the DataSet from GetFoldersAndFiles, and its first two columns get localized
		/// headers.
		/// </summary>
		protected Kentico.CMS.CMSControls.BasicDataGrid BasicDataGrid1;

		#region "Web Form Designer generated code"

		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		#endregion

		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// After the Read permission check and the files-root check, a path naming a file is
		/// redirected to the viewer frameset and a folder path gets the listing.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			string idpath = null;
			System.IO.FileInfo myFile = null;

			if (!Functions.IsAuthorizedPerResource("CMS.Files", "Read"))
			{
				Functions.RedirectToAccessDenied("CMS.Files", "Read");
				return;
			}

			idpath = "" + Request.QueryString["idpath"];

			if (!Functions.IsInFilesPath(Functions.GetFilesPath() + Strings.Replace("" + idpath + "", "/", "\\", 1, -1, 0)))
			{
				Functions.RedirectToAccessDenied("CMS.Files", "Read");
				return;
			}

			myFile = new System.IO.FileInfo(Functions.GetFilesPath() + Strings.Replace("" + idpath + "", "/", "\\", 1, -1, 0));
			if ((myFile.Attributes & System.IO.FileAttributes.Directory) != System.IO.FileAttributes.Directory)
			{
				// Is file, redirect to viewer
				lblRedirect.Text = ResMan.GetString("FileManagerListing.Redirect");
				// The id path, style and ftbName query values are forwarded unchanged to the file
				// viewer.
				Response.Redirect("FileViewFrameset.aspx?idpath=" + idpath + "&style=" + Request.QueryString["style"] + "&ftbName=" + Request.QueryString["ftbName"]);
			}
			else
			{
				// Is folder, show listing
				lblHeader.Text = ResMan.GetString("FileManagerListing.Header");

				BasicDataGrid1.DataSource = GetFoldersAndFiles(idpath);

				BasicDataGrid1.Columns[0].HeaderText = ResMan.GetString("FileManagerListing.FileName");
				BasicDataGrid1.Columns[1].HeaderText = ResMan.GetString("FileManagerListing.FileLastModified");
			}
		}

		/// <summary>
		/// Despite its name, this lists only files: subdirectories are skipped. The two columns
		/// have no explicit type, so they hold strings, and the last-write time is stored as text.
		/// An empty folder gives a table with no rows.
		/// </summary>
		protected DataSet GetFoldersAndFiles(string relativePath)
		{
			System.IO.FileSystemInfo[] folders = null;
			DataSet getFiles = new DataSet();
			DataRow nextRow = null;
			int i = 0;

			folders = GetFileSystemInfos(relativePath);

			// Create and add columns
			getFiles.Tables.Add(new DataTable());
			getFiles.Tables[0].Columns.Add(new DataColumn("FileName"));
			getFiles.Tables[0].Columns.Add(new DataColumn("FileLastModified"));

			// Load FileNames and LastModified data
			for (i = folders.GetLowerBound(0); i <= folders.GetUpperBound(0); i++)
			{
				// Only display if object is not a directory
				if ((folders[i].Attributes & System.IO.FileAttributes.Directory) != System.IO.FileAttributes.Directory)
				{
					nextRow = getFiles.Tables[0].NewRow();
					nextRow["FileName"] = folders[i].Name;
					nextRow["FileLastModified"] = folders[i].LastWriteTime;
					getFiles.Tables[0].Rows.Add(nextRow);
				}
			}

			return getFiles;
		}

		/// <summary>
		/// Maps the relative path under the files root and returns the folder's direct entries,
		/// both files and subfolders, without recursing. A missing directory makes
		/// GetFileSystemInfos throw DirectoryNotFoundException.
		/// </summary>
		protected System.IO.FileSystemInfo[] GetFileSystemInfos(string relativePath)
		{
			string absolutePath = null;
			System.IO.DirectoryInfo Folders = null;

			absolutePath = Functions.GetFilesPath() + Strings.Replace("" + relativePath + "", "/", "\\", 1, -1, 0);
			Folders = new System.IO.DirectoryInfo(absolutePath);
			return Folders.GetFileSystemInfos();
		}
	}
}
