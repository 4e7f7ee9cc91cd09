/*
 * Form field control that chooses how a menu item behaves: by page template ("1"), by URL ("2") or
 * by JavaScript ("3"). On the first load, SetValues fills the inputs from the data row DataDR,
 * looks up the template's display name in pagetemplates.config, infers the type from which of URL
 * or JavaScript is non-empty, and sets a ViewState flag so later postbacks keep what the user
 * typed. Value returns the chosen type. GetOtherValues returns the six related columns, with
 * values only for the chosen type. IsValid checks only the field that type requires. Changing the
 * dropdown swaps which of the three panels is visible.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using Kentico.CMS.Form;

namespace Kentico.CMS.CMSDesk
{
    public class CMS_MenuItemType : SeldaTiaUserControl
    {
        protected DropDownList drpMenuItemType;
        protected Label lblPageTemplate;
        protected TextBox txtPageTemplate;
        protected Literal ltlSelectTemplate;
        protected Label lblPageTitle;
        protected TextBox txtPageTitle;
        protected Label lblPageDescription;
        protected TextBox txtPageDescription;
        protected Label lblPageKeywords;
        protected TextBox txtPageKeywords;
        protected Panel pnlPageTemplate;
        protected Label lblMenuItemURL;
        protected TextBox txtMenuItemURL;
        protected Panel pnlPageURL;
        protected Label lblMenuItemJavaScript;
        protected TextBox txtMenuItemJavaScript;
        protected Panel pnlJavaScript;
        protected Label lblError;
        protected HtmlInputHidden hidPageTemplateAspx;

        #region "ISeldaTiaUserControl Members"

        #region "ISeldaTiaControl Members"

        public override Object Value
        {
            get
            {
                return drpMenuItemType.SelectedValue;
            }
            // Assignments are ignored; the type is inferred from the data row in SetValues
            // instead.
            set { ;}
        }

        #endregion


        public override Object[,] GetOtherValues()
        {
            // The array always has six rows, with the column name in [i,0] and the value in [i,1].
            // If SelectedValue is not "1", "2" or "3" (for example "" when the list has no items),
            // no case matches and every cell, names included, stays null.
            Object[,] newData = new Object[6, 2];

            switch (drpMenuItemType.SelectedValue)
            {
                case "1":
                    newData[0, 0] = "MenuItemJavaScript";
                    newData[0, 1] = null;
                    newData[1, 0] = "MenuItemURL";
                    newData[1, 1] = null;
                    newData[2, 0] = "MenuItemPageTemplate";
                    // The template is taken from the hidden field, which holds the template file
                    // name. txtPageTemplate only shows the display name looked up in SetValues.
                    newData[2, 1] = hidPageTemplateAspx.Value;
                    newData[3, 0] = "MenuItemPageTitle";
                    newData[3, 1] = txtPageTitle.Text;
                    newData[4, 0] = "MenuItemPageKeyWords";
                    newData[4, 1] = txtPageKeywords.Text;
                    newData[5, 0] = "MenuItemPageDescription";
                    newData[5, 1] = txtPageDescription.Text;
                    break;
                case "2":
                    newData[0, 0] = "MenuItemJavaScript";
                    // Columns that belong to the other two types are returned as null, so saving
                    // one type clears any values left over from another.
                    newData[0, 1] = null;
                    newData[1, 0] = "MenuItemURL";
                    newData[1, 1] = txtMenuItemURL.Text;
                    newData[2, 0] = "MenuItemPageTemplate";
                    newData[2, 1] = null;
                    newData[3, 0] = "MenuItemPageTitle";
                    newData[3, 1] = null;
                    newData[4, 0] = "MenuItemPageKeyWords";
                    newData[4, 1] = null;
                    newData[5, 0] = "MenuItemPageDescription";
                    newData[5, 1] = null;
                    break;
                case "3":
                    newData[0, 0] = "MenuItemJavaScript";
                    newData[0, 1] = txtMenuItemJavaScript.Text;
                    newData[1, 0] = "MenuItemURL";
                    newData[1, 1] = null;
                    newData[2, 0] = "MenuItemPageTemplate";
                    newData[2, 1] = null;
                    newData[3, 0] = "MenuItemPageTitle";
                    newData[3, 1] = null;
                    newData[4, 0] = "MenuItemPageKeyWords";
                    newData[4, 1] = null;
                    newData[5, 0] = "MenuItemPageDescription";
                    newData[5, 1] = null;
                    break;
            }

            return newData;
        }


        public override Boolean IsValid()
        {
            // At most one case can add a message, so newText is either empty or one localized
            // error.
            String newText = "";

            switch (drpMenuItemType.SelectedValue)
            {
                case "1":
                    // Trim never returns null, so the check is true for empty or whitespace-only
                    // input; for example, a URL of "   " under type "2" fails.
                    if (hidPageTemplateAspx.Value.Trim() + "" == "")
                    {
                        newText = newText + ResMan.GetString("MenuItem_Edit.ErrorPageTemplateEmpty");
                    }
                    break;
                case "2":
                    if (txtMenuItemURL.Text.Trim() + "" == "")
                    {
                        newText = newText + ResMan.GetString("MenuItem_Edit.ErrorPageURLEmpty");
                    }
                    break;
                case "3":
                    if ((txtMenuItemJavaScript.Text.Trim() + "") == "")
                    {
                        newText = newText + ResMan.GetString("MenuItem_Edit.ErrorJavaScriptEmpty");
                    }
                    break;
            }

            // lblError is always assigned, including with an empty string, so an earlier error
            // disappears once the input becomes valid.
            lblError.Text = newText;

            if (newText + "" == "")
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        #endregion
        #region "Events"

        private void drpMenuItemType_SelectedIndexChanged(object sender, EventArgs e)
        {
            // All panels are hidden first, so exactly one panel stays visible for the new
            // selection. This handler runs after Page_Load on the postback and overrides the panel
            // SetValues chose.
            HideAllPanels();

            // ToLower has no effect on the digit values used here.
            switch (drpMenuItemType.SelectedValue.ToLower())
            {
                case "1":
                    pnlPageTemplate.Visible = true;
                    break;
                case "2":
                    pnlPageURL.Visible = true;
                    break;
                case "3":
                    pnlJavaScript.Visible = true;
                    break;
            }
        }

        #endregion
        #region "Private & Protected Methods"

        private void Page_Load(object sender, EventArgs e)
        {
            // Localization support

            this.lblMenuItemURL.Text = (ResMan.GetString("MenuItem_Edit.MenuItemURL"));
            this.lblMenuItemJavaScript.Text = (ResMan.GetString("MenuItem_Edit.MenuItemJavaScript"));
            // Items are added only when the list is empty. On postbacks they come back from view
            // state, so they are not duplicated.
            if (drpMenuItemType.Items.Count == 0)
            {
                drpMenuItemType.Items.Add(new ListItem(ResMan.GetString("MenuItem_Edit.UsePageTemplate"), "1"));
                drpMenuItemType.Items.Add(new ListItem(ResMan.GetString("MenuItem_Edit.UsePageURL"), "2"));
                drpMenuItemType.Items.Add(new ListItem(ResMan.GetString("MenuItem_Edit.UseJavaScript"), "3"));
            }

            this.lblPageTemplate.Text = ResMan.GetString("MenuItem_Edit.PageTemplate");
            this.lblPageTitle.Text = ResMan.GetString("MenuItem_Edit.PageTitle");
            this.lblPageKeywords.Text = ResMan.GetString("MenuItem_Edit.PageKeywords");
            this.lblPageDescription.Text = ResMan.GetString("MenuItem_Edit.PageDescription");

            // The button opens SelectTemplateListing.aspx in a popup and passes the client IDs of
            // the hidden field and the text box as ControlIDHid and ControlIDTxt.
            ltlSelectTemplate.Text = "<input type=\"button\" class=\"FormButton\" onclick=\"window.open('SelectTemplateListing.aspx?ControlIDHid=" +
                                        hidPageTemplateAspx.ClientID + "&ControlIDTxt=" + txtPageTemplate.ClientID +
                                        "', '_blank', 'height=400,width=600,left=50,top=50,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');\" value=\"" +
                                        ResMan.GetString("MenuItem_Edit.SelectTemplate") +
                                        "\">";

            // Only the dropdown is disabled; the text boxes in the panels stay editable.
            if (!Enabled)
            {
                drpMenuItemType.Enabled = false;
            }

            // HideAllPanels must run before SetValues, because SetValues only turns one panel on
            // and never hides the others.
            HideAllPanels();
            SetValues();

        }

        #region "XML Methods"

        private XmlDocument GetXML()
        {
            XmlDocument xmlDoc = new XmlDocument();
            // With no resolver, no external resources such as DTDs are fetched while the file
            // loads. Load throws if the config file is missing or is not well-formed XML.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(Functions.GetMetadataPath() + "\\_PageTemplates\\pagetemplates.config");
            return xmlDoc;
        }


        #endregion

        #region "Control methods"

        private void HideAllPanels()
        {
            pnlJavaScript.Visible = false;
            pnlPageTemplate.Visible = false;
            pnlPageURL.Visible = false;
        }

        private void SetValues()
        {
            XmlNode oNode = null;

            // After the first population the flag is in ViewState, so postbacks only restore the
            // panel for the current selection and leave the user's edits alone. Any value other
            // than "2" or "3" falls back to the template panel.
            if (ViewState["ValuesSet"] != null)
            {
                switch (drpMenuItemType.SelectedValue)
                {
                    case "2":
                        pnlPageURL.Visible = true;
                        break;
                    case "3":
                        pnlJavaScript.Visible = true;
                        break;
                    default:
                        pnlPageTemplate.Visible = true;
                        break;
                }
            }
            else
            {
                txtMenuItemURL.Text = GetDRValue("MenuItemURL");
                txtMenuItemJavaScript.Text = GetDRValue("MenuItemJavaScript");
                txtPageTitle.Text = GetDRValue("MenuItemPageTitle");
                hidPageTemplateAspx.Value = GetDRValue("MenuItemPageTemplate");

                // XPathLiteral wraps the stored file name as an XPath string literal. The template
                // whose filename attribute matches supplies the display name from its name child;
                // otherwise the raw file name is shown.
                oNode = GetXML().SelectSingleNode("/templates/template[@filename=" + PageTemplateEdit.XPathLiteral(GetDRValue("MenuItemPageTemplate")) + "]");
                if ((oNode != null) && (oNode.SelectSingleNode("name") != null))
                {
                    txtPageTemplate.Text = oNode.SelectSingleNode("name").InnerText;
                }
                else
                {
                    txtPageTemplate.Text = hidPageTemplateAspx.Value;
                }

                txtPageKeywords.Text = GetDRValue("MenuItemPageKeyWords");
                txtPageDescription.Text = GetDRValue("MenuItemPageDescription");

                // Picks the appropration panel type
                if ((DataDR["MenuItemURL"] != DBNull.Value) && ((Microsoft.VisualBasic.Strings.Trim(GetDRValue("MenuItemURL"))) + "" != ""))
                {
                    drpMenuItemType.SelectedValue = "2";
                    pnlPageURL.Visible = true;
                }
                else if ((DataDR["MenuItemJavaScript"] != DBNull.Value) && ((Microsoft.VisualBasic.Strings.Trim(GetDRValue("MenuItemJavaScript"))) + "" != ""))
                {
                    drpMenuItemType.SelectedValue = "3";
                    pnlJavaScript.Visible = true;
                }
                else
                {
                    drpMenuItemType.SelectedValue = "1";
                    pnlPageTemplate.Visible = true;
                }

                // From now on the row is never copied into the inputs again for this control's
                // view state.
                ViewState["ValuesSet"] = true;
            }
        }

        /// <summary>
        /// Maps DBNull to "" and converts every other value with Convert.ToString, so callers can
        /// trim and compare the result without null checks.
        /// </summary>
        private string GetDRValue(string columnName)
        {
            if (DataDR[columnName] == DBNull.Value)
            {
                return "";
            }
            else
            {
                return Convert.ToString(DataDR[columnName]);
            }
        }


        #endregion

        #endregion

        #region "Web Form Designer generated code"

        private System.Object designerPlaceholderDeclaration;

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Load and SelectedIndexChanged are wired here, before base.OnInit runs.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(Page_Load);
            this.drpMenuItemType.SelectedIndexChanged += new EventHandler(drpMenuItemType_SelectedIndexChanged);
        }

        #endregion
    }
}
