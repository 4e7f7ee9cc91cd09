using System;
using System.ComponentModel;
using System.Configuration;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Image path field: text box with the path, preview, button that opens the file manager to
	/// pick the image (it writes the path and the preview back), and an optional button that
	/// clears the path.
	/// </summary>
	[ToolboxData("<{0}:CMSImageSelector runat=server></{0}:CMSImageSelector>")]
	public class CMSImageSelector : WebControl, INamingContainer
	{
		#region "Variables"

		protected TextBox mImagePathTextBox = new TextBox();
		protected Image mImagePreviewControl = new Image();
		protected HtmlInputButton mSelectImageButton = new HtmlInputButton();
		protected HtmlInputButton mClearPathButton = new HtmlInputButton();

		#endregion


		public CMSImageSelector()
		{
			mImagePathTextBox.ID = "txtImagePath";
			mImagePreviewControl.ID = "imgPreview";
			mSelectImageButton.ID = "btnSelectImage";
			mSelectImageButton.Value = "...";
			mClearPathButton.ID = "btnClearPath";
			mClearPathButton.Value = "X";
		}


		/// <param name="imagePath">Path of the image</param>
		public CMSImageSelector(string imagePath)
			: this()
		{
			ImagePath = imagePath;
		}


		#region "Properties"

		/// <summary>
		/// Path of the image, relative to the files folder.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Path of the image.")]
		public string ImagePath
		{
			get
			{
				return mImagePathTextBox.Text;
			}
			set
			{
				mImagePathTextBox.Text = value;
			}
		}


		/// <summary>
		/// Width of the preview.
		/// </summary>
		[Category("Appearance"), DefaultValue(""), Description("Width of the preview.")]
		public string ImageWidth
		{
			get
			{
				return Convert.ToString(ViewState["ImageWidth"]) + "";
			}
			set
			{
				ViewState["ImageWidth"] = value;
			}
		}


		/// <summary>
		/// Height of the preview.
		/// </summary>
		[Category("Appearance"), DefaultValue(""), Description("Height of the preview.")]
		public string ImageHeight
		{
			get
			{
				return Convert.ToString(ViewState["ImageHeight"]) + "";
			}
			set
			{
				ViewState["ImageHeight"] = value;
			}
		}


		/// <summary>
		/// Indicates whether the preview of the image is shown.
		/// </summary>
		[Category("Appearance"), DefaultValue(true), Description("Indicates whether the preview of the image is shown.")]
		public bool ShowImagePreview
		{
			get
			{
				return ViewState["ShowImagePreview"] == null ? true : Convert.ToBoolean(ViewState["ShowImagePreview"]);
			}
			set
			{
				ViewState["ShowImagePreview"] = value;
			}
		}


		/// <summary>
		/// Indicates whether the button that clears the path is shown.
		/// </summary>
		[Category("Appearance"), DefaultValue(false), Description("Indicates whether the button that clears the path is shown.")]
		public bool ShowClearButton
		{
			get
			{
				return Convert.ToBoolean(ViewState["ShowClearButton"]);
			}
			set
			{
				ViewState["ShowClearButton"] = value;
			}
		}


		/// <summary>
		/// Virtual path of the file manager folder (with FileManagerFrameset.aspx).
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Virtual path of the file manager folder.")]
		public string FileManagerVirtualPath
		{
			get
			{
				return Convert.ToString(ViewState["FileManagerVirtualPath"]) + "";
			}
			set
			{
				ViewState["FileManagerVirtualPath"] = value;
			}
		}


		[Browsable(false)]
		public TextBox ImagePathTextBox
		{
			get
			{
				return mImagePathTextBox;
			}
		}


		[Browsable(false)]
		public Image ImagePreviewControl
		{
			get
			{
				return mImagePreviewControl;
			}
		}


		[Browsable(false)]
		public HtmlInputButton SelectImageButton
		{
			get
			{
				return mSelectImageButton;
			}
		}


		[Browsable(false)]
		public HtmlInputButton ClearPathButton
		{
			get
			{
				return mClearPathButton;
			}
		}

		#endregion


		#region "Methods"

		protected override void CreateChildControls()
		{
			Controls.Add(mImagePathTextBox);
			Controls.Add(new LiteralControl(" "));
			Controls.Add(mSelectImageButton);
			Controls.Add(new LiteralControl(" "));
			Controls.Add(mClearPathButton);
			Controls.Add(new LiteralControl("<br />"));
			Controls.Add(mImagePreviewControl);
		}


		/// <summary>
		/// Returns the URL of the image path: the CMSFilesFolder setting, then the path (as the file
		/// manager makes the preview's address).
		/// </summary>
		/// <param name="imagePath">Image path</param>
		public static string GetImageUrl(string imagePath)
		{
			return (ConfigurationManager.AppSettings["CMSFilesFolder"] + "").Trim() + imagePath;
		}


		/// <summary>
		/// Sets the preview, the scripts of the buttons and the enabled state.
		/// </summary>
		protected override void OnPreRender(EventArgs e)
		{
			EnsureChildControls();
			base.OnPreRender(e);

			mImagePreviewControl.Visible = ShowImagePreview;
			if (ImagePath != "")
			{
				mImagePreviewControl.ImageUrl = GetImageUrl(ImagePath);
				mImagePreviewControl.Style.Remove("display");
			}
			else
			{
				mImagePreviewControl.Style["display"] = "none";
			}
			if (ImageWidth != "")
			{
				mImagePreviewControl.Width = Unit.Parse(ImageWidth);
			}
			if (ImageHeight != "")
			{
				mImagePreviewControl.Height = Unit.Parse(ImageHeight);
			}

			mSelectImageButton.Attributes["onclick"] = "window.open('" + ResolveUrl(FileManagerVirtualPath.TrimEnd('/') + "/FileManagerFrameset.aspx") + "?style=selectpicturepath&ftbName=" + mImagePathTextBox.ClientID + "," + mImagePreviewControl.ClientID + "', 'SelectImage', 'width=800,height=600,resizable=yes,scrollbars=yes'); return false;";
			mClearPathButton.Attributes["onclick"] = "document.getElementById('" + mImagePathTextBox.ClientID + "').value = ''; var img = document.getElementById('" + mImagePreviewControl.ClientID + "'); if (img != null) { img.style.display = 'none'; } return false;";
			mClearPathButton.Visible = ShowClearButton;

			mImagePathTextBox.Enabled = Enabled;
			mSelectImageButton.Disabled = !Enabled;
			mClearPathButton.Disabled = !Enabled;
		}

		#endregion
	}
}
