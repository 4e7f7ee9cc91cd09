/*
 * Edits or adds one key/value entry in a settings.config XML file under the metadata folder, in a
 * folder pair taken from a class name. Page_Load works out the mode: modify from a three-part key
 * query value, or create from a classid value. It also finds the file path and class ID, and keeps
 * the mode and original key in ViewState between postbacks. btnOK_Click checks rights for the mode
 * and validates that the key is filled and unused. It then writes the add element, saves the file
 * and clears cached metadata; after a create, the page switches to modify mode.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Data;
using System.IO;
using System.Xml;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class SettingsEdit : Page
    {
        #region "Variables"


        /// <summary>
        /// key is the setting name, className the two-part class name, classID the ID passed to the
        /// Cancel script, and path the settings.config file; all are recomputed on every request.
        /// </summary>
        private String key;
        private String className;
        private int classID;

        protected Label lblKey;
        protected System.Web.UI.WebControls.TextBox txtKey;
        protected Label lblValue;
        protected System.Web.UI.WebControls.TextBox txtValue;

        private String path;

        protected Label lblHeader;
        protected Label lblError;
        protected Label lblInfo;
        protected Button btnOK;
        protected Button btnCancel;
        protected Literal ltlScript;

        #endregion

        #region "Page events"

        private void Page_Init(object sender, EventArgs e)
        {
            this.InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }
            // Determine the display mode
            if (Convert.ToString(this.Request.QueryString["action"]) != "insert") // action = modify, key is input in url
            {
                // The key query value needs at least three dot-separated parts: for a.b.c the
                // setting key is c, the file is under folder a and subfolder b, and the class name
                // is a.b; fewer parts make the index throw.
                key = this.Request.QueryString["key"].Split('.')[2];
                path = GetSettingsPath(this.Request.QueryString["key"].Split('.')[0], this.Request.QueryString["key"].Split('.')[1]);
                this.ViewState["mode"] = "modify";
                className = (this.Request.QueryString["key"].Split('.')[0] + "." + this.Request.QueryString["key"].Split('.')[1]);
                // The class ID is looked up by class name so btnCancel_Click can pass it to the
                // client Cancel function.
                classID = Convert.ToInt32(ClassInformationProvider.GetClassRow(className, Functions.GetTreeProvider())["ClassID"]);
            }
            else 
            {
                if (Convert.ToString(this.Request.QueryString["classid"]) + "" != "") // action = insert
                {
                    // Mode becomes create only when ViewState holds none, so a page that switched
                    // to modify after saving a new key stays in modify on later postbacks.
                    if (Convert.ToString(this.ViewState["mode"]) + "" == "")
                    {
                        this.ViewState["mode"] = "create";
                    }
                    key = "";
                    classID = int.Parse(Convert.ToString(this.Request.QueryString["classid"]));

                    className = Convert.ToString(ClassInformationProvider.GetClassRow(classID, Functions.GetTreeProvider())["ClassName"]);
                    // The class name must contain a dot; for a.b the file is under folder a and
                    // subfolder b.
                    path = GetSettingsPath(className.Split('.')[0], className.Split('.')[1]);
                }
            }

            // originalKey is stored only on the first request; later postbacks keep the ViewState
            // value, which btnOK_Click replaces after each save.
            if (!Page.IsPostBack)
            {
                // If key is empty - insert, otherwise modify
                this.ViewState["originalKey"] = key;
            }

            this.lblError.Text = "";
            this.lblInfo.Text = "";
            this.lblHeader.Text = ResMan.GetString("SettingsEdit.Header");
            this.lblKey.Text = ResMan.GetString("SettingsEdit.Key");
            this.lblValue.Text = ResMan.GetString("SettingsEdit.Value");
            this.btnOK.Text = ResMan.GetString("SettingsEdit.OK");
            this.btnCancel.Text = ResMan.GetString("SettingsEdit.Cancel");


            // Fields are filled from the file only on the first request, so posted edits are not
            // overwritten; the non-short-circuit & still evaluates both sides.
            if (!Page.IsPostBack & Convert.ToString(this.ViewState["mode"]) == "modify") // Modify row - fill fields
            {
                XmlDocument doc = new XmlDocument();
                // With XmlResolver set to null, external resources referenced by the file, such as
                // a DTD, are not fetched while loading.
                doc.XmlResolver = null;
                doc.Load(path);
                XmlNode node = FindSettingNode(doc, key);

                txtKey.Text = key;
                // The value box takes the value attribute of the matched add element; the key box
                // shows the key from the query string.
                txtValue.Text = node.Attributes["value"].Value;
            }
        }

        #endregion
        
        #region "Event handling"
        
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Create mode needs Create rights and every other mode needs Modify rights; the method
            // returns after the redirect call, so the file is not touched.
            if (Convert.ToString(this.ViewState["mode"]) == "create")
            {
                if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create"))
                {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
                    return;
                }
            }
            else
            {
                if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
                {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                    return;
                }
            }
            String errorMessage = "";
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(path);
            XmlNode node = null;
            
            // Validation - key
            // key should not be empty
            if (Convert.ToString(txtKey.Text.Trim()) + "" == "")
            {
                errorMessage += ResMan.GetString("SettingsEdit.ErrorEmptyKey") + " ";
            }
            // Key should be unique
            else if (txtKey.Text.Trim().ToLower() != Convert.ToString(this.ViewState["originalKey"]).Trim().ToLower() && FindSettingNode(doc, txtKey.Text.Trim().ToLower()) != null)
            {            
                // The duplicate check runs only when the key differs from the original, compared
                // case-insensitively, so saving an entry under its own key passes.
                errorMessage += ResMan.GetString("SettingsEdit.ErrorExistingKey");
            }

            // Apply changes
            if (Convert.ToString(errorMessage) + "" != "")
            {
                this.lblError.Text = errorMessage;
            }
            // Nothing is written when validation produced any message.
            if (Convert.ToString(errorMessage) + "" == "")
            {
                // Keys are stored trimmed and lower-cased.
                txtKey.Text = txtKey.Text.ToLower().Trim();
                if (Convert.ToString(this.ViewState["mode"]) == "create")
                {
                    // A new add element gets empty key and value attributes so the shared
                    // assignments below can fill both.
                    node = doc.CreateNode(XmlNodeType.Element, "", "add", "");
                    node.Attributes.Append(doc.CreateAttribute("", "key", ""));
                    node.Attributes.Append(doc.CreateAttribute("", "value", ""));
                }
                else
                {
                    // In modify mode the element is found by the original key, so renaming a key
                    // rewrites that same element.
                    node = FindSettingNode(doc, Convert.ToString(this.ViewState["originalKey"]));
                }

                node.Attributes["key"].Value = txtKey.Text.Trim().ToLower();
                node.Attributes["value"].Value = txtValue.Text;

                if (Convert.ToString(this.ViewState["mode"]) == "create")
                {
                    // New elements go under the /settings root; after saving, the mode becomes
                    // modify so another click updates this element instead of appending a second
                    // one.
                    doc.SelectSingleNode("/settings").AppendChild(node);
                    doc.Save(path);
                    this.ViewState["mode"] = "modify";
                }
                else
                {
                    doc.Save(path);
                }
                // Storing the saved key as originalKey keeps the next duplicate check from
                // matching the entry itself.
                this.ViewState["originalKey"] = txtKey.Text;
                
                // Cached metadata is cleared after each save, as ReloadMetadata does.
                MetadataProvider.ClearMetadata();
                
                this.lblInfo.Text = ResMan.GetString("SettingsEdit.ChangesSaved");
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.ltlScript.Text = "<script language=\"javascript\">";
            // classID stays 0 when the request carried neither a key nor a classid.
            this.ltlScript.Text += " Cancel('" + classID + "'); ";
            this.ltlScript.Text += "</script>";
        }
        #endregion

        #region "Helpers"

        /// <summary>
        /// Builds metadata path\folder\subfolder\settings.config and throws HttpException 400 when
        /// the resolved full path lies outside the metadata folder; for example, a folder of ..
        /// resolves above it.
        /// </summary>
        private static string GetSettingsPath(string folder, string subfolder)
        {
            string basePath = Functions.GetMetadataPath() + "";
            string settingsPath = basePath + "\\" + folder + "\\" + subfolder + "\\settings.config";
            // One trailing separator is appended, so a sibling such as meta2 does not pass a
            // prefix check against meta; an empty metadata path is resolved as the drive root.
            string fullBase = Path.GetFullPath(basePath.Length == 0 ? "\\" : basePath).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
            if (!Path.GetFullPath(settingsPath).StartsWith(fullBase, StringComparison.OrdinalIgnoreCase))
            {
                throw new HttpException(400, "Invalid settings key.");
            }
            return settingsPath;
        }

        /// <summary>
        /// Scans /settings/add elements in document order and returns the first whose key attribute
        /// equals settingKey exactly, case-sensitively; elements without a key are skipped, and
        /// null means no match.
        /// </summary>
        private static XmlNode FindSettingNode(XmlDocument doc, string settingKey)
        {
            foreach (XmlNode settingNode in doc.SelectNodes("/settings/add"))
            {
                XmlAttribute keyAttribute = settingNode.Attributes["key"];
                if (keyAttribute != null && keyAttribute.Value == settingKey)
                {
                    return settingNode;
                }
            }
            return null;
        }

        #endregion

        #region "Web Form Designer generated code"

        /// <summary>
        /// InitializeComponent runs before base.OnInit, so the Load and Click handlers are attached
        /// before the page raises them.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            this.InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(this.Page_Load);
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
        }

        #endregion
    }
}
