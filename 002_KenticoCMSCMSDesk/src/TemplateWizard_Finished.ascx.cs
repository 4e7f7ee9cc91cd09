/*
 * Last wizard step: it completes the setup of a new class when FinishWizard is called, then
 * reports what was done. FinishWizard reads ClassID and ClassName, which the page must assign
 * first, and looks up whether the class is coupled. That flag chooses between writing a default
 * ASCX transformation and registering tree queries, and it also chooses the icon set. The method
 * then adds six permission records, copies the icons, emits a script that reloads the tree in the
 * header frame, and builds the list of finished steps.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.IO;

using Microsoft.VisualBasic;
using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class TemplateWizard_Finished : System.Web.UI.UserControl, ITemplateWizardStep
	{
		#region "Controls"

		protected Label lblIntro;
		protected Label lblNextSteps;
		protected Literal ltlScript;
		protected Literal ltlSteps;

		#endregion


		#region "Properties"

		public string ClassName
		{
			get
			{
				return Convert.ToString(ViewState["ClassName"]);
			}
			set
			{
				ViewState["ClassName"] = value;
			}
		}


		public int ClassID
		{
			get
			{
				return Convert.ToInt32(ViewState["ClassID"]);
			}
			set
			{
				ViewState["ClassID"] = value;
			}
		}
                
		#endregion


		#region "Page events"

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}


		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
                
		private void Page_Load(object sender, EventArgs e)
		{
			// Initialize labels
			lblIntro.Text = ResMan.GetString("TemplateWizard_Finished.Intro");
			// Labels are set on every load, not only the first.
			lblNextSteps.Text = ResMan.GetString("TemplateWizard_Finished.NextSteps");
		}
		
		#endregion


		#region "Wizard methods"

		public bool IsValid()
		{
			return true;
		}

		bool ITemplateWizardStep.IsValid()
		{
			return this.IsValid();
		}


		public string GetStepHeader()
		{
			return ResMan.GetString("TemplateWizard_Finished.StepHeader");
		}

		string ITemplateWizardStep.GetStepHeader()
		{
			return this.GetStepHeader();
		}


		public string GetStepDescription()
		{
			return ResMan.GetString("TemplateWizard_Finished.StepDescription");
		}

		string ITemplateWizardStep.GetStepDescription()
		{
			return this.GetStepDescription();
		}

		#endregion


		#region "Methods"

		public void FinishWizard()
		{
			bool isCoupledClass = false;
			// The class row is looked up by ClassID through the tree provider; its IsCoupledClass
			// value drives both branches below, the icon choice and the summary list.
			isCoupledClass = Convert.ToBoolean(ClassInformationProvider.GetClassRow(ClassID, Functions.GetTreeProvider())["IsCoupledClass"]);

			// Create default.ascx
			if (isCoupledClass)
			{
				string asCXText = TransformationGenerator.GetASCXTransformation(ClassName + ".default");
				// The path comes from the two parts of ClassName split on '.': CMS.Article writes
				// <metadata path>\CMS\Article\Transformations\default.ascx. A StreamWriter built
				// from a path creates or overwrites that file.
				StreamWriter sw = new StreamWriter(Functions.GetMetadataPath() + @"\" + ClassName.Split('.')[0] + @"\" + ClassName.Split('.')[1] + @"\Transformations\default.ascx");
				sw.Write(asCXText);
				sw.Close();
			}

			// Extended queries definition
			if (!isCoupledClass)
			{
				// One MetadataQuery object is filled in again before each SetQuery call. The six
				// keys are ClassName plus .select, .insert, .update, .delete, .selectbypath and
				// .searchtree.
				MetadataQuery query = new MetadataQuery();
				query.RequiresTransaction = false;

				query.QueryText = "Proc_CMS_Tree_Select";
				query.QueryType = MetadataQueryTypeEnum.StoredProcedure;
				MetadataProvider.SetQuery(ClassName + ".select", query);

				query.QueryText = "Proc_CMS_Tree_Insert";
				query.QueryType = MetadataQueryTypeEnum.StoredProcedure;
				MetadataProvider.SetQuery(ClassName + ".insert", query);

				query.QueryText = "Proc_CMS_Tree_Update";
				query.QueryType = MetadataQueryTypeEnum.StoredProcedure;
				MetadataProvider.SetQuery(ClassName + ".update", query);

				query.QueryText = "Proc_CMS_Tree_Delete";
				query.QueryType = MetadataQueryTypeEnum.StoredProcedure;
				MetadataProvider.SetQuery(ClassName + ".delete", query);

				// Single quotes in the class name are doubled so the SQL string literal stays
				// intact (a'b becomes a''b). The ##WHERE## and ##orderby## markers are left in the
				// text as placeholders.
				query.QueryText = "select view_cms_tree_joined.* from view_cms_tree_joined where (##WHERE##) and classname = '" + ClassName.Replace("'", "''") + "' order by ##orderby##";
				query.QueryType = MetadataQueryTypeEnum.SQLQuery;
				MetadataProvider.SetQuery(ClassName + ".selectbypath", query);

				query.QueryText = "Proc_CMS_Tree_SearchTree";
				query.QueryType = MetadataQueryTypeEnum.StoredProcedure;
				MetadataProvider.SetQuery(ClassName + ".searchtree", query);
			}

			// Create permission names
			CreatePermissionName(ClassID, "Read", ResMan.GetString("PermissionNames.Read"));
			CreatePermissionName(ClassID, "Create", ResMan.GetString("PermissionNames.Create"));
			CreatePermissionName(ClassID, "Modify", ResMan.GetString("PermissionNames.Modify"));
			CreatePermissionName(ClassID, "Delete", ResMan.GetString("PermissionNames.Delete"));
			CreatePermissionName(ClassID, "Destroy", ResMan.GetString("PermissionNames.Destroy"));
			CreatePermissionName(ClassID, "ModifyPermissions", ResMan.GetString("PermissionNames.ModifyPermissions"));

			// Create default icon
			try
			{
				// Any exception from the copies is swallowed, so a missing source icon or an
				// existing target (File.Copy does not overwrite) still lets the wizard finish.
				// Coupled classes get the document icon under both names; others get the folder
				// and open-folder icons.
				if (isCoupledClass)
				{
					File.Copy(Server.MapPath("../design/icons/default/document.gif"), Server.MapPath("../design/icons/" + ClassName + ".gif"));
					File.Copy(Server.MapPath("../design/icons/default/document.gif"), Server.MapPath("../design/icons/" + ClassName + "_open.gif"));
				}
				else
				{
					File.Copy(Server.MapPath("../design/icons/default/folder.gif"), Server.MapPath("../design/icons/" + ClassName + ".gif"));
					File.Copy(Server.MapPath("../design/icons/default/folder_open.gif"), Server.MapPath("../design/icons/" + ClassName + "_open.gif"));
				}
			}
			catch (Exception)
			{
			}

			// Reload tree
			ltlScript.Text = "<script language=\"javascript\"> parent.frames['header'].ReloadSelectedNodeChildren(); </script>";

			// The summary is HTML built into a Literal. The table line is added only for coupled
			// classes, the same condition that chose the transformation branch above.
			ltlSteps.Text = "<ul>";
			ltlSteps.Text += "<li>" + ResMan.GetString("TemplateWizard_Finished.ClassCreated") + "</li>";
			if (isCoupledClass)
			{
				ltlSteps.Text += "<li>" + ResMan.GetString("TemplateWizard_Finished.TableCreated") + "</li>";
			}
			ltlSteps.Text += "<li>" + ResMan.GetString("TemplateWizard_Finished.FormCreated") + "</li>";
			ltlSteps.Text += "<li>" + ResMan.GetString("TemplateWizard_Finished.ParentTemplatesAdded") + "</li>";
			ltlSteps.Text += "<li>" + ResMan.GetString("TemplateWizard_Finished.Transformation") + "</li>";
			ltlSteps.Text += "<li>" + ResMan.GetString("TemplateWizard_Finished.PermissionNames") + "</li>";
			ltlSteps.Text += "<li>" + ResMan.GetString("TemplateWizard_Finished.DefaultIcon") + "</li>";
			ltlSteps.Text += "</ul>";
		}


		/// <summary>
		/// Creates new record in database for permission name.
		/// </summary>
		/// <param name="classID">Class ID</param>
		/// <param name="permissionName">Permission name (code name of permission)</param>
		/// <param name="permissionDisplayName">Display name of permission</param>
		private void CreatePermissionName(int classID, string permissionName, string permissionDisplayName)
		{
			// Each call opens its own GeneralConnection and inserts one CMS.Permission row that
			// links the permission code name and display name to classID.
			DataClass dataClass = null;
			GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());

			dataClass = new DataClass("CMS.Permission", gc);
			dataClass.SetValue("PermissionName", permissionName);
			dataClass.SetValue("PermissionDisplayName", permissionDisplayName);
			dataClass.SetValue("ClassID", classID);
			dataClass.Insert();
		}

		#endregion
	}
}
