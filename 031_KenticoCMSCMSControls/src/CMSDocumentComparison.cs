using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Comparison of documents: the user picks documents of one class from a drop-down list and
	/// they are shown side by side in a BasicMultiColumnTable (rows given by TableParams).
	/// </summary>
	[ToolboxData("<{0}:CMSDocumentComparison runat=server></{0}:CMSDocumentComparison>")]
	public class CMSDocumentComparison : WebControl, INamingContainer
	{
		#region "Variables"

		private TreeProvider mTreeProvider;
		protected DropDownList mDocumentList = new DropDownList();
		protected Button mAddButton = new Button();
		protected Button mClearButton = new Button();
		protected BasicMultiColumnTable mTable = new BasicMultiColumnTable();
		private DataSet mDocuments = null;

		#endregion


		#region "Properties"

		/// <summary>
		/// Path of the documents offered for comparison.
		/// </summary>
		[Category("Behavior"), DefaultValue("/%"), Description("Path of the documents offered for comparison.")]
		public string SelectNodesPath
		{
			get
			{
				return Convert.ToString(ViewState["SelectNodesPath"]) + "" == "" ? "/%" : Convert.ToString(ViewState["SelectNodesPath"]);
			}
			set
			{
				ViewState["SelectNodesPath"] = value;
			}
		}


		/// <summary>
		/// Class of the compared documents in format application.class.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Class of the compared documents in format application.class.")]
		public string SelectNodesClassName
		{
			get
			{
				return Convert.ToString(ViewState["SelectNodesClassName"]) + "";
			}
			set
			{
				ViewState["SelectNodesClassName"] = value;
			}
		}


		/// <summary>
		/// Column shown in the drop-down list.
		/// </summary>
		[Category("Behavior"), DefaultValue("NodeName"), Description("Column shown in the drop-down list.")]
		public string DropDownListColumn
		{
			get
			{
				return Convert.ToString(ViewState["DropDownListColumn"]) + "" == "" ? "NodeName" : Convert.ToString(ViewState["DropDownListColumn"]);
			}
			set
			{
				ViewState["DropDownListColumn"] = value;
			}
		}


		/// <summary>
		/// Table rows, see BasicMultiColumnTable.TableParams.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string[,] TableParams
		{
			get
			{
				return mTable.TableParams;
			}
			set
			{
				mTable.TableParams = value;
			}
		}


		/// <summary>
		/// Table that shows the compared documents.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public BasicMultiColumnTable BasicMultiColumnTable
		{
			get
			{
				return mTable;
			}
		}


		/// <summary>
		/// Node IDs of the compared documents.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ArrayList ComparedNodeIDs
		{
			get
			{
				if (ViewState["ComparedNodeIDs"] == null)
				{
					ViewState["ComparedNodeIDs"] = new ArrayList();
				}
				return (ArrayList)ViewState["ComparedNodeIDs"];
			}
		}


		/// <summary>
		/// Code of the preferred culture.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Code of the preferred culture (en-us, fr-fr, etc.).")]
		public string PreferredCultureCode
		{
			get
			{
				return CommonControlFunctions.GetPreferredCultureCode(ViewState);
			}
			set
			{
				ViewState["PreferredCultureCode"] = value;
			}
		}


		/// <summary>
		/// Tree provider instance.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public TreeProvider TreeProvider
		{
			get
			{
				if (mTreeProvider == null)
				{
					mTreeProvider = new TreeProvider();
				}
				return mTreeProvider;
			}
			set
			{
				mTreeProvider = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Creates the list, the buttons and the table.
		/// </summary>
		protected override void CreateChildControls()
		{
			mDocumentList.ID = "drpDocuments";
			mDocumentList.CssClass = "CMSDocumentComparisonDropDownList";
			mAddButton.ID = "btnAdd";
			mAddButton.Text = ResMan.GetString("CMSDocumentComparison.Add");
			mAddButton.CssClass = "CMSDocumentComparisonButton";
			mAddButton.Click += new EventHandler(AddButton_Click);
			mClearButton.ID = "btnClear";
			mClearButton.Text = ResMan.GetString("CMSDocumentComparison.Clear");
			mClearButton.CssClass = "CMSDocumentComparisonButton";
			mClearButton.Click += new EventHandler(ClearButton_Click);
			mTable.ID = "tblComparison";
			Controls.Add(mDocumentList);
			Controls.Add(new LiteralControl(" "));
			Controls.Add(mAddButton);
			Controls.Add(new LiteralControl(" "));
			Controls.Add(mClearButton);
			Controls.Add(new LiteralControl("<br />"));
			Controls.Add(mTable);
		}


		/// <summary>
		/// Fills the list on the first request.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			EnsureChildControls();
			if (!Page.IsPostBack)
			{
				foreach (DataRow dr in GetDocuments().Tables[0].Rows)
				{
					mDocumentList.Items.Add(new ListItem(Convert.ToString(dr[DropDownListColumn]), Convert.ToString(dr["NodeID"])));
				}
			}
		}


		private void AddButton_Click(object sender, EventArgs e)
		{
			int nodeId = Convert.ToInt32(mDocumentList.SelectedValue);
			if (!ComparedNodeIDs.Contains(nodeId))
			{
				ComparedNodeIDs.Add(nodeId);
			}
		}


		private void ClearButton_Click(object sender, EventArgs e)
		{
			ComparedNodeIDs.Clear();
		}


		/// <summary>
		/// Shows the compared documents in the table, in the order they were added.
		/// </summary>
		protected override void OnPreRender(EventArgs e)
		{
			DataTable compared = GetDocuments().Tables[0].Clone();
			DataTable documents = GetDocuments().Tables[0];
			foreach (int nodeId in ComparedNodeIDs)
			{
				foreach (DataRow dr in documents.Select("NodeID = " + nodeId))
				{
					compared.ImportRow(dr);
				}
			}
			mTable.DataSource = compared;
			base.OnPreRender(e);
		}


		/// <summary>
		/// Selects the published documents offered for comparison (once per request).
		/// </summary>
		protected DataSet GetDocuments()
		{
			if (mDocuments == null)
			{
				mDocuments = CommonControlFunctions.SelectDocuments(TreeProvider, SelectNodesPath, TreePathTypeEnum.AliasPath, PreferredCultureCode, SelectNodesClassName, "", DropDownListColumn, -1, true, 0);
			}
			return mDocuments;
		}

		#endregion
	}
}
