/*
 * Serves a page that edits one transformation of a class, stored as a file in that class's
 * Transformations folder under the metadata path. An XSLT transformation is kept as a .config XML
 * file and an ASCX transformation as an .ascx file. Page_Load reads the mode from the query
 * string: a transformation parameter means modify and a classid parameter means create. It
 * rebuilds className and classID on every request, because they are plain fields and the button
 * handlers depend on them. The mode and the name the file had when loaded are kept in ViewState.
 * btnOK_Click validates, writes or renames the file, then clears cached metadata.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Xml;
    using System.Text;
    using System.Data;
    using System.IO;
    using System.Web;
    using System.Web.UI.WebControls;
    using System.Web.UI.HtmlControls;
    using Kentico.CMS.MetadataEngine;
    using Kentico.CMS.TreeEngine;
    using Kentico.CMS.CMSControls;
    using Kentico.CMS.DataEngine;

    public class TransformationEdit : System.Web.UI.Page {
        /// <summary>
        /// These four fields are not persisted; Page_Load recomputes them on each request, and
        /// ASP.NET runs Load before the click handlers that read them.
        /// </summary>
        private string transformationName;
        private string transformationPath;
        private string className;
        private int classID;

        protected System.Web.UI.WebControls.Button btnUseDefault;
        protected System.Web.UI.WebControls.Label lblTransformationType;
        protected System.Web.UI.WebControls.RadioButton radioXSLTTransformation;
        protected System.Web.UI.WebControls.RadioButton radioASCXTransformation;
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.Literal ltlScript;
        protected System.Web.UI.WebControls.Label lblTransformationName;
        protected System.Web.UI.WebControls.TextBox txtTransformationName;
        protected System.Web.UI.WebControls.Label lblTransformationText;
        protected System.Web.UI.WebControls.TextBox txtTransformation;
        private object designerPlaceholderDeclaration;

        #region "Page events"

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent() {
            this.Load += new System.EventHandler(Page_Load);
            this.btnOK.Click += new System.EventHandler(btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(btnCancel_Click);
            this.btnUseDefault.Click += new System.EventHandler(btnUseDefault_Click);
        }
        protected override void OnInit(System.EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }
        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }
        private void Page_Load(object sender, System.EventArgs e) {
            // Read permission is checked before anything is read from disk or from the class
            // tables.
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read")) {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }
            // Retrieve the page parameters
            if (("" + Request.QueryString["transformation"] + "") != "") {
                // The transformation parameter must have three dotted parts: cms.news.default
                // gives the name default and the path metadata\cms\news\Transformations\default,
                // still without an extension.
                transformationName = "" + Request.QueryString["transformation"].Split('.')[2];
                transformationPath = Functions.GetMetadataPath() + "\\" + Request.QueryString["transformation"].Split('.')[0] + "\\" + Request.QueryString["transformation"].Split('.')[1] + "\\Transformations\\" + Request.QueryString["transformation"].Split('.')[2];

                // An .ascx file wins when both extensions exist; otherwise the .config path is
                // assumed even if that file is missing, and the load further down opens it.
                if (File.Exists(transformationPath + ".ascx")) {
                    transformationPath = transformationPath + ".ascx";
                    radioASCXTransformation.Checked = true;
                } else {
                    transformationPath = transformationPath + ".config";
                    radioXSLTTransformation.Checked = true;
                }
                ViewState["mode"] = "modify";
                className = "" + Request.QueryString["transformation"].Split('.')[0] + "." + Request.QueryString["transformation"].Split('.')[1];
                // The class is looked up by the first two dotted parts, and its ClassID column is
                // converted through a string to an int.
                classID = int.Parse(System.Convert.ToString(Kentico.CMS.TreeEngine.ClassInformationProvider.GetClassRow(className, Functions.GetTreeProvider())["ClassID"]));
            } else if (("" + Request.QueryString["classid"] + "") != "") {
                // Create is set only when no mode is stored yet, so after a save has switched the
                // mode to modify, later postbacks with the same classid keep editing the saved
                // file.
                if (System.Convert.ToString(ViewState["mode"]) + "" == "") {
                    ViewState["mode"] = "create";
                }
                transformationName = "";
                transformationPath = "";
                classID = int.Parse("" + Request.QueryString["classid"]);
                className = System.Convert.ToString(Kentico.CMS.TreeEngine.ClassInformationProvider.GetClassRow(classID, Functions.GetTreeProvider())["ClassName"]);
            }
            if (!Page.IsPostBack) {
                // The name as loaded is remembered once; btnOK_Click compares against it to detect
                // a rename, and updates it after each create or rename.
                ViewState["originalTransformationName"] = transformationName;
            }
            lblError.Text = "";
            lblInfo.Text = "";
            lblHeader.Text = ResMan.GetString("TransformationEdit.Header");
            lblTransformationName.Text = ResMan.GetString("TransformationEdit.TransformationName");
            lblTransformationText.Text = ResMan.GetString("TransformationEdit.TransformationText");
            lblTransformationType.Text = ResMan.GetString("TransformationEdit.TransformationType");
            radioXSLTTransformation.Text = ResMan.GetString("TransformationEdit.XSLTTransformation");
            radioASCXTransformation.Text = ResMan.GetString("TransformationEdit.ASCXTransformation");
            btnUseDefault.Text = ResMan.GetString("TransformationEdit.UseDefault");
            btnOK.Text = ResMan.GetString("TransformationEdit.OK");
            btnCancel.Text = ResMan.GetString("TransformationEdit.Cancel");
            // The type choice is locked by default and unlocked only in create mode below, because
            // in modify mode the type follows from the existing file's extension.
            radioXSLTTransformation.Enabled = false;
            radioASCXTransformation.Enabled = false;
            // Contents are read only on the first request, so text typed before a postback is not
            // overwritten. An XSLT file is loaded as XML, which fails on malformed content; an
            // ASCX file is read as plain text.
            if (!Page.IsPostBack & System.Convert.ToString(ViewState["mode"]) == "modify") {
                if (radioXSLTTransformation.Checked) {
                    // Open the config file
                    XmlDocument ods = new XmlDocument();
                    ods.Load(transformationPath);
                    txtTransformation.Text = ods.OuterXml.ToString();
                    txtTransformationName.Text = transformationName;
                } else {
                    // Open the .ascx file
                    StreamReader myread = new StreamReader(transformationPath);
                    txtTransformation.Text = myread.ReadToEnd();
                    myread.Close();
                    txtTransformationName.Text = transformationName;
                }
            }
            if (System.Convert.ToString(ViewState["mode"]) == "create") {
                radioXSLTTransformation.Enabled = true;
                radioASCXTransformation.Enabled = true;
                if (!Page.IsPostBack) {
                    if (radioXSLTTransformation.Checked) {
                        // New transformations start from the generated default for the class,
                        // addressed as className.default, in whichever format is checked.
                        txtTransformation.Text = Kentico.CMS.MetadataEngine.TransformationGenerator.GetXSLTransformation(className + ".default").OuterXml;
                    } else {
                        txtTransformation.Text = Kentico.CMS.MetadataEngine.TransformationGenerator.GetASCXTransformation(className + ".default");
                    }
                }
            }
        }
        private void btnOK_Click(object sender, System.EventArgs e) {
            // Creating needs the Create permission; any other mode needs Modify.
            if (System.Convert.ToString(ViewState["mode"]) == "create") {
                if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create")) {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
                    return;
                }
            } else if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify")) {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            // Validate the textfields
            string errorMessage = "";
            XmlDocument doc = null;
            TextWriter cwrite = null;

            if ((txtTransformationName.Text.Trim() + "" == "")) {
                errorMessage = errorMessage + ResMan.GetString("TransformationEdit.ErrorEmptyTransformationName") + " ";
            }
            // Only XSLT text is parsed, and the parsed doc is what gets saved later, so the file
            // holds XmlDocument's serialization rather than the raw text. doc is non-null exactly
            // when XSLT is checked and the text is non-empty.
            if ((txtTransformation.Text.Trim() + "" == "")) {
                errorMessage = errorMessage + ResMan.GetString("TransformationEdit.ErrorEmptyTransformation") + " ";
            } else if (radioXSLTTransformation.Checked) {
                // Check if the document is a valid XML
                doc = new XmlDocument();
                try {
                    doc.LoadXml(txtTransformation.Text);
                } catch (System.Exception) {
                    errorMessage = errorMessage + ResMan.GetString("TransformationEdit.ErrorDocumentNotValid");
                }
            }
            if (errorMessage + "" != "") {
                lblError.Text = errorMessage;
            }
            // Reached only with no errors, which for XSLT means doc holds the parsed text.
            if (errorMessage + "" == "") {
                string path = Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\Transformations";
                // Both the trimmed and the untrimmed name must resolve to a file directly inside
                // the Transformations folder; a name such as ..\x or sub\x fails, and the request
                // ends with an HTTP 400 error.
                if (!IsFileInFolder(path, txtTransformationName.Text.Trim()) || !IsFileInFolder(path, txtTransformationName.Text)) {
                    throw new HttpException(400, "Invalid transformation name.");
                }
                if (System.Convert.ToString(ViewState["mode"]) == "create") {
                    // A name counts as taken if a file with either extension exists, so an XSLT
                    // and an ASCX transformation never share a name.
                    if (File.Exists(path + "\\" + txtTransformationName.Text.Trim() + ".ascx") || File.Exists(path + "\\" + txtTransformationName.Text.Trim() + ".config")) {
                        lblError.Text = ResMan.GetString("TransformationEdit.ErrorTransformationNameExists");
                        return;
                    }
                    if (!Directory.Exists(path)) {
                        Kentico.DirectoryUtilities.DirectoryHelper.CreateDirectory(path);
                    }
                    if (radioXSLTTransformation.Checked) {
                        doc.Save(path + "\\" + txtTransformationName.Text.Trim() + ".config");
                        ViewState["originalTransformationName"] = txtTransformationName.Text.Trim();
                        // After a create the page switches to modify, so a second click on OK
                        // saves over this file instead of reporting the name as taken.
                        ViewState["mode"] = "modify";
                    } else {
                        // ASCX text is written as UTF-16 (Encoding.Unicode), replacing any
                        // existing file content.
                        cwrite = new StreamWriter(path + "\\" + txtTransformationName.Text.Trim() + ".ascx", false, Encoding.Unicode);
                        cwrite.Write(txtTransformation.Text);
                        cwrite.Close();
                        ViewState["originalTransformationName"] = txtTransformationName.Text.Trim();
                        ViewState["mode"] = "modify";
                    }
                } else {
                    // Rename case: the old file is moved to the new name first and then
                    // overwritten with the current text below. Example: renaming default to
                    // preview moves default.config to preview.config, then saves doc there.
                    if (System.Convert.ToString(ViewState["originalTransformationName"]) != txtTransformationName.Text) {
                        if (File.Exists(path + "\\" + txtTransformationName.Text.Trim() + ".ascx") || File.Exists(path + "\\" + txtTransformationName.Text.Trim() + ".config")) {
                            lblError.Text = ResMan.GetString("TransformationEdit.ErrorTransformationNameExists");
                            return;
                        }
                        if (radioXSLTTransformation.Checked) {
                            File.Move(path + "\\" + System.Convert.ToString(ViewState["originalTransformationName"]) + ".config", path + "\\" + txtTransformationName.Text + ".config");
                        } else {
                            File.Move(path + "\\" + System.Convert.ToString(ViewState["originalTransformationName"]) + ".ascx", path + "\\" + txtTransformationName.Text + ".ascx");
                        }
                        ViewState["originalTransformationName"] = txtTransformationName.Text;
                    }
                    if (radioXSLTTransformation.Checked) {
                        doc.Save(path + "\\" + txtTransformationName.Text + ".config");
                    } else {
                        cwrite = new StreamWriter(path + "\\" + txtTransformationName.Text + ".ascx", false, Encoding.Unicode);
                        cwrite.Write(txtTransformation.Text);
                        cwrite.Close();
                    }
                }
                // Cached metadata is cleared so the new or changed file is picked up; the type
                // radios are locked again because the file now exists.
                Kentico.CMS.MetadataEngine.MetadataProvider.ClearMetadata();
                radioXSLTTransformation.Enabled = false;
                radioASCXTransformation.Enabled = false;
                lblInfo.Text = ResMan.GetString("TransformationEdit.ChangesSaved");
            }
        }
        /// <summary>
        /// Resolves both paths fully and compares the directory of folder\fileName.ascx with the
        /// folder, ignoring case. Example: under C:\m\cms\news\Transformations, the name a passes,
        /// while ..\a resolves to C:\m\cms\news and fails.
        /// </summary>
        private static bool IsFileInFolder(string folder, string fileName) {
            // The trailing separator is trimmed because GetDirectoryName returns a path without
            // one, and the two strings must match exactly.
            string folderPath = Path.GetFullPath(folder).TrimEnd('\\');
            string filePath = Path.GetFullPath(folder + "\\" + fileName + ".ascx");
            return string.Equals(Path.GetDirectoryName(filePath), folderPath, StringComparison.OrdinalIgnoreCase);
        }
        private void btnCancel_Click(object sender, System.EventArgs e) {
            // Close the modal dialog + fire the UpdatePanel update
            ltlScript.Text = "<script language=\"javascript\">";
            // classID was set by Page_Load on this same request and is passed to the client-side
            // Cancel function.
            ltlScript.Text = ltlScript.Text + " Cancel('" + classID + "'); ";
            ltlScript.Text = ltlScript.Text + "</script>";
        }
        /// <summary>
        /// Replaces the text with the generated default for the checked type; nothing is written to
        /// disk until OK is clicked.
        /// </summary>
        private void btnUseDefault_Click(object sender, System.EventArgs e) {
            if (radioXSLTTransformation.Checked) {
                txtTransformation.Text = Kentico.CMS.MetadataEngine.TransformationGenerator.GetXSLTransformation(className + ".default").OuterXml;
            } else {
                txtTransformation.Text = Kentico.CMS.MetadataEngine.TransformationGenerator.GetASCXTransformation(className + ".default");
            }
        }
        #endregion
    }
}
