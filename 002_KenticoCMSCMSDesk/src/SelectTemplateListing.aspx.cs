/*
 * Lets a user pick a page template in a popup and returns the choice to the opener window.
 * Templates are read from pagetemplates.config under the metadata path, bound by name to a list
 * box, and the selected entry's name and description are shown beside it. OK writes a script that
 * sets two opener controls, whose IDs come from the query string, and closes the window; Cancel
 * only closes it.
 */
using System;
using System.Data;
using System.Xml;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;


namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Templates for page template list.
	/// </summary>
	public class SelectTemplateListing : Page
	{
		#region "Variables"

		/// <summary>
		/// Page title text, set from resources on every load.
		/// </summary>
		protected string mtitle;
		protected ListBox lstTemplates;
		protected Button btnOK;
		protected Button btnCancel;
		protected Literal ltlScript;
		protected Label lblSelectTemplate;
		protected Label lblHeader;
		protected Label lblTemplateName;
		protected Literal ltlTemplateDescription;
		private object designerPlaceholderDeclaration;

        #endregion

        #region "Web Form Designer generated code"

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(this.Page_Load);
            this.lstTemplates.SelectedIndexChanged += new EventHandler(this.lstTemplates_SelectedIndexChanged);
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
        }

        #endregion

        #region "Private methods"

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

		private void Page_Load(object sender, EventArgs e)
		{
            this.lblHeader.Text = ResMan.GetString("SelectTempalteHeader.Header");
			this.lblSelectTemplate.Text = ResMan.GetString("SelectTemplateListing.Header");
			this.btnOK.Text = ResMan.GetString("SelectTemplateListing.OK");
			this.btnCancel.Text = ResMan.GetString("SelectTemplateListing.Cancel");
			this.mtitle = ResMan.GetString("SelectTemplateListing.Title");

			// Cleared on every request so a script written by an earlier button click is not
			// rendered again.
			this.ltlScript.Text = "";
			if (!this.Page.IsPostBack)
			{
				// Load list of templates
				this.lstTemplates.DataTextField = "Name";
				this.lstTemplates.DataValueField = "FileName";
				this.lstTemplates.DataSource = GetTemplates();
				this.lstTemplates.DataBind();
				// Selecting the first item makes its details show at once; with an empty list
				// SelectedValue is empty and no details are shown.
				if (this.lstTemplates.Items.Count > 0)
				{
					this.lstTemplates.SelectedIndex = 0;
				}
				this.DisplaySelectedTemplate();
			}
		}
        #endregion
        

        /// <summary>
        /// Each template element needs a name child and a filename attribute; a missing one throws
        /// while the row is filled.
        /// </summary>
        private DataTable GetTemplates()
        {
            // Gets templates into DataTable and sort by name.
            DataView dv;
            DataTable dt = new DataTable("PageTemplates");
            dt.Columns.Add("Name", System.Type.GetType("System.String"));
            dt.Columns.Add("FileName", System.Type.GetType("System.String"));

            // Load XML config
            XmlNodeList templates = GetXML().SelectNodes(@"/templates/template");
            DataRow row;

            foreach (XmlNode t in templates)
            {
                row = dt.NewRow();
                row["Name"] = t.SelectSingleNode(@"name").InnerText;
                row["FileName"] = t.Attributes[@"filename"].Value;

                dt.Rows.Add(row);
            }

            // Sorting the DefaultView affects the list box, since binding a DataTable goes through
            // its DefaultView.
            dv = dt.DefaultView;
            dv.Sort = "Name";

            return dt;
        }

        /// <summary>
        /// The file is read from disk on each call, so edits to it show up without a restart.
        /// </summary>
        private XmlDocument GetXML()
        {
            XmlDocument _xml = new XmlDocument();
            // A null resolver stops loading of external DTDs or entities referenced by the file.
            _xml.XmlResolver = null;
            _xml.Load(Functions.GetMetadataPath() + @"\_PageTemplates\pagetemplates.config");
            return _xml;
        }

        private void lstTemplates_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            this.DisplaySelectedTemplate();
        }

        private void DisplaySelectedTemplate()
        {
            // Displays selected template
            XmlDocument _xml = GetXML();

            // The selected file name is passed through XPathLiteral to form the attribute
            // comparison; no match leaves the labels as they were.
            XmlNode node = _xml.SelectSingleNode("/templates/template[@filename=" + PageTemplateEdit.XPathLiteral(this.lstTemplates.SelectedValue) + "]");
            if (node != null)
            {
                this.lblTemplateName.Text = node.SelectSingleNode(@"name").InnerText;
                this.ltlTemplateDescription.Text = node.SelectSingleNode(@"description").InnerText;
            }
        }

        /// <summary>
        /// User is OK with selected template.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            // ControlIDHid and ControlIDTxt must both be present; the hidden control gets the file
            // name and the text control the display name.
            string script = " opener.document.getElementById('" + EncodeScriptString(Request.QueryString["ControlIDHid"].ToString()) + "').value = '" +
                            this.lstTemplates.SelectedValue.Replace("'", "\\'") +
                            "'; opener.document.getElementById('" + EncodeScriptString(Request.QueryString["ControlIDTxt"].ToString()) + "').value = '" +
                            this.lstTemplates.SelectedItem.Text.Replace("'", "\\'") +
                            "';window.close();";

            RunScript(script);
        }

        /// <summary>
        /// User cant select template and will close screen without actions.
        /// </summary>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            string script = " window.close(); ";

            RunScript(script);
        }

        private static string EncodeScriptString(string value)
        {
            // Backslashes are escaped first; angle brackets become \x3c and \x3e so a value cannot
            // close the surrounding script element. A null value throws.
            return value.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n").Replace("<", "\\x3c").Replace(">", "\\x3e");
        }

        /// <summary>
        /// Replaces the literal's content, so only the last script set during a request is
        /// rendered.
        /// </summary>
        private void RunScript(string script)
        {
            this.ltlScript.Text = "<script language=\"javascript\">";
            this.ltlScript.Text += script;
            this.ltlScript.Text += "</script>";
        }

    }
}
