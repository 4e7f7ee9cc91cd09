/*
 * Lets the user pick a control listed in usercontrols.config under the metadata path and sends an
 * insertion token to the opener's script. On first load the list is filled from /controls/control
 * elements, using the name text as label and the filename attribute as value. The first entry is
 * selected and its details shown. A selection change re-reads the file and refreshes the name,
 * description and optional parameter box. OK builds a "%%control:...%%" token and emits
 * insertUserControl, or calls window.parent.Cancel when the list is empty.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml;

namespace Kentico.CMS.CMSDesk {
    /// <summary>
    /// Summary description for fck_InsertUserControls.
    /// </summary>
    public partial class fck_InsertUserControls : System.Web.UI.Page {


        #region " Base methods"

        /// <summary>
        /// OnInit base function.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(EventArgs e) {

            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }


        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.Load += new System.EventHandler(this.Page_Load);
            this.lstUserControls.SelectedIndexChanged += new System.EventHandler(this.lstTemplates_SelectedIndexChanged);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
        }


        /// <summary>
        /// Init event handler.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Page_Init(object sender, System.EventArgs e) {

            // Initialize the control
            InitializeComponent();
        }


        /// <summary>
        /// PageLoad event handler.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Page_Load(object sender, System.EventArgs e) {

            XmlDocument XmlDoc = null;
            XmlNode nd = null;

            lblSelectUserControl.Text = ResMan.GetString("SelectUserControlListing.Header");
            btnOK.Text = ResMan.GetString("SelectUserControlListing.OK");

            // Cleared on every request because a Literal keeps its Text in view state; without
            // this, a script from an earlier OK click would render again on the next postback.
            ltlScript.Text = "";

            // CREATE USERCONROLLISTING IN LISTBOX
            if (!this.Page.IsPostBack) {
                XmlDoc = GetXML();

                foreach (XmlNode nd_n in XmlDoc.SelectNodes("/controls/control")) {
                    nd = nd_n;
                    // Each control element needs a name child and a filename attribute; if either
                    // is missing, SelectSingleNode or Attributes returns null and this line
                    // throws.
                    this.lstUserControls.Items.Add(new ListItem(nd.SelectSingleNode("name").InnerText, nd.Attributes["filename"].Value));
                }

                if (this.lstUserControls.Items.Count > 0) {
                    this.lstUserControls.SelectedIndex = 0;
                }

                DisplaySelectedTemplate();
            }

        }


        /// <summary>
        /// Reads the file anew on each call, both on load and on each selection change. A null
        /// XmlResolver stops external DTDs or entities from being fetched.
        /// </summary>
        XmlDocument GetXML() {

            XmlDocument d = new XmlDocument();
            d.XmlResolver = null;
            d.Load(Functions.GetMetadataPath() + "\\_UserControls\\usercontrols.config");

            return d;
        }


        /// <summary>
        /// DisplaySelectedTemplate.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void lstTemplates_SelectedIndexChanged(object sender, System.EventArgs e) { DisplaySelectedTemplate(); }


        private void DisplaySelectedTemplate() {

            XmlDocument DOC = null;
            XmlNode selectedNode = null;

            // SELECT SPECIFIC TEMPLATE
            DOC = GetXML();
            // Matches on the filename attribute equal to the selected value; with no match the
            // labels keep their previous text.
            selectedNode = DOC.SelectSingleNode("/controls/control[@filename='" + this.lstUserControls.SelectedValue + "']");
            if (selectedNode != null) {
                lblUserControlName.Text = selectedNode.SelectSingleNode("name").InnerText;
                ltlUserControlDescription.Text = selectedNode.SelectSingleNode("description").InnerText;

                // A blank or space-only parametername hides the parameter box, and btnOK then
                // leaves the "?" part out of the token.
                if ((selectedNode.SelectSingleNode("parametername").InnerText).Trim(' ') != "") {
                    lblUserControlParametrName.Text = selectedNode.SelectSingleNode("parametername").InnerText + " :";
                    hidUserControlParametrName.Value = selectedNode.SelectSingleNode("parametername").InnerText;
                    lblUserControlParametrName.Visible = true;
                    txtUserControlParametr.Visible = true;
                }
                else {
                    lblUserControlParametrName.Visible = false;
                    txtUserControlParametr.Visible = false;
                }
            }
        }


        /// <summary>
        /// Save changes.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOK_Click(object sender, System.EventArgs e) {

            if (this.lstUserControls.Items.Count > 0) {

                // For example filename poll.ascx with parameter text id=5 gives
                // %%control:poll.ascx?id=5%%; the parameter is added only while the text box is
                // visible.
                string parameter = "%%control:" + this.lstUserControls.SelectedValue;
                if (this.txtUserControlParametr.Visible) {
                    parameter += "?" + this.txtUserControlParametr.Text;
                }
                parameter += "%%";

                RunScript("insertUserControl(\"" + EncodeScriptString(parameter) + "\");");

            }
            else {
                RunScript("window.parent.Cancel();");
            }
        }


        private static string EncodeScriptString(string value) {

            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            foreach (char c in value) {
                if (char.IsLetterOrDigit(c)) {
                    sb.Append(c);
                }
                else {
                    sb.Append("\\u" + ((int)c).ToString("x4"));
                }
            }
            return sb.ToString();
        }


        /// <summary>
        /// Replaces rather than appends, so only the last script set during a request is rendered.
        /// </summary>
        private void RunScript(string script) {

            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text += script;
            ltlScript.Text += "</script>";
        }

        #endregion

    }
}
