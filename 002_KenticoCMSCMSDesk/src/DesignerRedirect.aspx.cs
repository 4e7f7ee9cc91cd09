/*
 * Turns a selection in the designer tree into a redirect to the matching list, edit or insert
 * page. Page_Load reads the "action" and "idpath" query values. For "select" it maps the id path
 * to a list or edit page, and for "new" to an insert page, taking numeric ids out of path segments
 * such as "/apps/app_12/class_7". The id paths are the ones the tree data page writes into each
 * node's click script, so the two pages must agree on spelling and case. A path that matches no
 * branch, or an unknown action, leaves the page to render without redirecting.
 */
namespace Kentico.CMS.CMSDesk
{
	public class DesignerRedirect: System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblInfo;
		private object designerPlaceholderDeclaration;
		private void InitializeComponent()
		{
			Load += new System.EventHandler(Page_Load);
		}
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		/// <summary>
		/// Branches are tried in order, so a path that several tests accept goes to the first one.
		/// Every substring test uses binary comparison and is case sensitive. Response.Redirect
		/// with one argument ends the response, so at most one redirect happens.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			// Concatenating with "" turns a missing query value into an empty string, so the
			// switch and the comparisons never see null.
			string strAction = string.Concat("", (Request.QueryString["action"]));
			string strPath = string.Concat("", (Request.QueryString["idpath"]));
			switch (strAction) {
				case "select":
					// The root path has no page of its own and falls through to normal rendering.
					if (strPath == "/") {
					} else if (strPath == "/apps") {
						Response.Redirect("ApplicationList.aspx");
					} else if (strPath == "/resources") {
						Response.Redirect("ResourceList.aspx");
					} else if (strPath == "/pagetemplates") {
						Response.Redirect("PageTemplateList.aspx");
					} else if (strPath == "/usercontrols") {
						Response.Redirect("UserControlList.aspx");
					} else if (strPath == "/workflow") {
						Response.Redirect("WorkflowList.aspx");
					} else if (strPath == "/relationshipnames") {
						Response.Redirect("RelationshipNamesList.aspx");
					} else if (strPath == "/cssstyles") {
						Response.Redirect("CSSStylesEdit.aspx");
					} else if (strPath == "/systemtables/user") {
						Response.Redirect("EditClassFields.aspx?class=cms.user");
					} else if (Microsoft.VisualBasic.Strings.Left(strPath + "1234567890", 10) == "/apps/app_" && Microsoft.VisualBasic.Information.IsNumeric(Microsoft.VisualBasic.Strings.Replace(strPath, "/apps/app_", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary))) {
						Response.Redirect("ClassList.aspx?applicationid=" + Microsoft.VisualBasic.Strings.Replace(strPath, "/apps/app_", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary));
					} else if ((Microsoft.VisualBasic.Strings.InStr(strPath, "/class_", Microsoft.VisualBasic.CompareMethod.Binary) > 0) & (strPath.Split('/').GetUpperBound(0) == 3)) {
						Response.Redirect("ClassEdit.aspx?id=" + strPath.Split('_')[2] + "&applicationid=" + strPath.Split('_')[1].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "/res_", Microsoft.VisualBasic.CompareMethod.Binary) > 0 & Microsoft.VisualBasic.Strings.InStr(strPath, "permissionnames", Microsoft.VisualBasic.CompareMethod.Binary) == 0) {
						Response.Redirect("ResourceEdit.aspx?id=" + Microsoft.VisualBasic.Strings.Replace(strPath, "/resources/res_", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary));
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "permissionnames", Microsoft.VisualBasic.CompareMethod.Binary) > 0 & Microsoft.VisualBasic.Strings.InStr(strPath, "/resources", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("PermissionNameList.aspx?resourceid=" + strPath.Split('_')[1].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "permissionnames", Microsoft.VisualBasic.CompareMethod.Binary) > 0 & Microsoft.VisualBasic.Strings.InStr(strPath, "/apps", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("PermissionNameList.aspx?classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "allowedchildclasses", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("AllowedList.aspx?classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "EditTemplateFields", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("EditTemplateFields.aspx?classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "Transformations", Microsoft.VisualBasic.CompareMethod.Binary) > 0 & Microsoft.VisualBasic.Strings.InStr(strPath, "Transformation_", Microsoft.VisualBasic.CompareMethod.Binary) == 0) {
						Response.Redirect("TransformationList.aspx?classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "Transformation_", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						// Item 3 of a four-part '_' split is everything after the third underscore, so a
						// transformation name that itself contains '_' arrives whole.
						Response.Redirect("TransformationEdit.aspx?transformationname=" + strPath.Split(new char[] {'_'}, 4)[3]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "Queries", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("QueryList.aspx?classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "Settings", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("SettingsList.aspx?classid=" + strPath.Split('_')[2].Split('/')[0]);
					}
					break;
				// These are insert pages for the same tree positions, using the same path parsing
				// as the select branch.
				case "new":
					if (strPath == "/apps") {
						Response.Redirect("ApplicationEdit.aspx?action=insert");
					} else if (Microsoft.VisualBasic.Strings.Left(strPath + "1234567890", 10) == "/apps/app_" && Microsoft.VisualBasic.Information.IsNumeric(Microsoft.VisualBasic.Strings.Replace(strPath, "/apps/app_", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary))) {
						if (strPath.Split('/').GetUpperBound(0) == 2) {
							Response.Redirect("TemplateWizard.aspx?applicationid=" + Microsoft.VisualBasic.Strings.Replace(strPath, "/apps/app_", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "&action=insert");
						}
					} else if ((strPath == "/resources") | (Microsoft.VisualBasic.Strings.InStr(strPath, "/res_", Microsoft.VisualBasic.CompareMethod.Binary) > 0) & (Microsoft.VisualBasic.Strings.InStr(strPath, "/permissionnames", Microsoft.VisualBasic.CompareMethod.Binary) == 0)) {
						Response.Redirect("ResourceEdit.aspx?action=insert");
					} else if (strPath == "/pagetemplates") {
						Response.Redirect("PageTemplateEdit.aspx?action=insert");
					} else if (strPath == "/usercontrols") {
						Response.Redirect("UserControlEdit.aspx?action=insert");
					} else if (strPath == "/workflow") {
						Response.Redirect("WorkflowEdit.aspx?action=insert");
					} else if (strPath == "/relationshipnames") {
						Response.Redirect("RelationshipNameEdit.aspx?action=insert");
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "/res_", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("PermissionNameEdit.aspx?action=insert&resourceid=" + strPath.Split('_')[1].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "/class_", Microsoft.VisualBasic.CompareMethod.Binary) > 0 & Microsoft.VisualBasic.Strings.InStr(strPath, "permissionnames", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("PermissionNameEdit.aspx?action=insert&classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "/class_", Microsoft.VisualBasic.CompareMethod.Binary) > 0 & Microsoft.VisualBasic.Strings.InStr(strPath, "allowedchildclasses", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("AllowedAdd.aspx?classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "Transformations", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("TransformationEdit.aspx?classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "Queries", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("QueryEdit.aspx?action=insert&classid=" + strPath.Split('_')[2].Split('/')[0]);
					} else if (Microsoft.VisualBasic.Strings.InStr(strPath, "Settings", Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
						Response.Redirect("SettingsEdit.aspx?action=insert&classid=" + strPath.Split('_')[2].Split('/')[0]);
					}
					break;
			}
		}
		/// <summary>
		/// Wires the load handler before base.OnInit raises Init, so Page_Load is attached by the
		/// time the page loads.
		/// </summary>
		protected override void OnInit(System.EventArgs e)
		{
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
