using System;
using System.ComponentModel;
using System.Configuration;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// File field of a document: shows the name of the current file and takes an uploaded file.
	/// The uploaded file is saved in FolderPath; with versioning it is kept in FileBinary for the
	/// version, and written to the disk only for a new document (the published file of an existing
	/// document is replaced when the version is published).
	/// </summary>
	[ToolboxData("<{0}:CMSUploader runat=server></{0}:CMSUploader>")]
	public class CMSUploader : WebControl, INamingContainer
	{
		#region "Variables"

		protected TextBox mFileNameTextBox = new TextBox();
		protected HtmlInputFile mUploadControl = new HtmlInputFile();
		protected Label mUploadLabel = new Label();
		private byte[] mFileBinary = null;

		#endregion


		#region "Events"

		/// <summary>
		/// Handler of the OnCheckPermissions event.
		/// </summary>
		public delegate void OnCheckPermissionsEventHandler();

		/// <summary>
		/// Raised before an uploaded file is taken, so that the page can check the permissions.
		/// </summary>
		public event OnCheckPermissionsEventHandler OnCheckPermissions;

		#endregion


		public CMSUploader()
		{
			mFileNameTextBox.ID = "txtFileName";
			mFileNameTextBox.ReadOnly = true;
			mUploadControl.ID = "fileUpload";
			mUploadLabel.ID = "lblUpload";
		}


		/// <param name="fileName">Name of the current file</param>
		public CMSUploader(string fileName)
			: this()
		{
			FileName = fileName;
		}


		#region "Properties"

		/// <summary>
		/// Name of the file.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Name of the file.")]
		public string FileName
		{
			get
			{
				return Convert.ToString(ViewState["FileName"]) + "";
			}
			set
			{
				ViewState["FileName"] = value;
			}
		}


		/// <summary>
		/// Extension of the file, e.g. ".pdf".
		/// </summary>
		[Browsable(false)]
		public string FileExtension
		{
			get
			{
				return Path.GetExtension(FileName);
			}
		}


		/// <summary>
		/// MIME type of the file.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("MIME type of the file.")]
		public string FileMimeType
		{
			get
			{
				return Convert.ToString(ViewState["FileMimeType"]) + "";
			}
			set
			{
				ViewState["FileMimeType"] = value;
			}
		}


		/// <summary>
		/// Size of the file in bytes.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("Size of the file in bytes.")]
		public int FileSize
		{
			get
			{
				return Convert.ToInt32(ViewState["FileSize"]);
			}
			set
			{
				ViewState["FileSize"] = value;
			}
		}


		/// <summary>
		/// Content of the uploaded file, kept where the file is stored in the database (versioning,
		/// CMSStoreFilesInDatabase); null otherwise.
		/// </summary>
		[Browsable(false)]
		public byte[] FileBinary
		{
			get
			{
				return mFileBinary;
			}
		}


		/// <summary>
		/// Error of the last upload; empty if it succeeded.
		/// </summary>
		[Browsable(false)]
		public string ErrorMessage
		{
			get
			{
				return Convert.ToString(ViewState["ErrorMessage"]) + "";
			}
		}


		/// <summary>
		/// Physical path of the folder the file is saved in.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Physical path of the folder the file is saved in.")]
		public string FolderPath
		{
			get
			{
				return Convert.ToString(ViewState["FolderPath"]) + "";
			}
			set
			{
				ViewState["FolderPath"] = value;
			}
		}


		/// <summary>
		/// Indicates whether the document uses versioning.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates whether the document uses versioning.")]
		public bool UseVersioning
		{
			get
			{
				return Convert.ToBoolean(ViewState["UseVersioning"]);
			}
			set
			{
				ViewState["UseVersioning"] = value;
			}
		}


		/// <summary>
		/// Indicates whether the document is being created.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates whether the document is being created.")]
		public bool IsInsertMode
		{
			get
			{
				return Convert.ToBoolean(ViewState["IsInsertMode"]);
			}
			set
			{
				ViewState["IsInsertMode"] = value;
			}
		}


		[Browsable(false)]
		public TextBox FileNameTextBox
		{
			get
			{
				return mFileNameTextBox;
			}
		}


		[Browsable(false)]
		public HtmlInputFile UploadControl
		{
			get
			{
				return mUploadControl;
			}
		}


		[Browsable(false)]
		public Label UploadLabel
		{
			get
			{
				return mUploadLabel;
			}
		}

		#endregion


		#region "Methods"

		protected override void CreateChildControls()
		{
			Controls.Add(mFileNameTextBox);
			Controls.Add(new LiteralControl("<br />"));
			Controls.Add(mUploadLabel);
			Controls.Add(mUploadControl);
		}


		/// <summary>
		/// Takes the uploaded file.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			EnsureChildControls();
			ViewState["ErrorMessage"] = "";
			if ((mUploadControl.PostedFile != null) && (mUploadControl.PostedFile.ContentLength > 0))
			{
				if (OnCheckPermissions != null)
				{
					OnCheckPermissions();
				}
				try
				{
					SaveFile(mUploadControl.PostedFile);
				}
				catch (Exception ex)
				{
					ViewState["ErrorMessage"] = ex.Message;
				}
			}
		}


		/// <summary>
		/// Takes the posted file: name, type, size, content and the copy on the disk.
		/// </summary>
		/// <param name="postedFile">Posted file</param>
		protected void SaveFile(HttpPostedFile postedFile)
		{
			byte[] data = new byte[postedFile.ContentLength];
			postedFile.InputStream.Read(data, 0, data.Length);

			// The browser may send the full client path; only the name is kept.
			FileName = Path.GetFileName(postedFile.FileName.Replace("\\", "/"));
			FileMimeType = postedFile.ContentType;
			FileSize = data.Length;
			if (UseVersioning || ((ConfigurationManager.AppSettings["CMSStoreFilesInDatabase"] + "").ToLower() == "true"))
			{
				mFileBinary = data;
			}
			if (!UseVersioning || IsInsertMode)
			{
				Directory.CreateDirectory(FolderPath);
				File.WriteAllBytes(Path.Combine(FolderPath, FileName), data);
			}
		}


		/// <summary>
		/// Shows the file name and the enabled state.
		/// </summary>
		protected override void OnPreRender(EventArgs e)
		{
			EnsureChildControls();
			base.OnPreRender(e);
			mFileNameTextBox.Text = FileName;
			if (mUploadLabel.Text == "")
			{
				mUploadLabel.Text = ResMan.GetString("CMSUploader.Upload");
			}
			mUploadControl.Disabled = !Enabled;
		}

		#endregion
	}
}
