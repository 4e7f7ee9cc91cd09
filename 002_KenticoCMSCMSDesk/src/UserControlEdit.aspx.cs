using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;
using System.Configuration;

using Kentico.FCKeditorV2;

using Kentico.CMS;

namespace Kentico.CMS.CMSDesk
{
    public class UserControlEdit : Page
    {
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.Literal ltlScript;
        protected System.Web.UI.WebControls.Label lblUserControlName;
        protected System.Web.UI.WebControls.TextBox txtUserControlName;
        protected System.Web.UI.WebControls.TextBox txtUserControlFileName;
        protected System.Web.UI.WebControls.Label lblUserControlDescription;
        protected Kentico.FCKeditorV2.FCKeditor txtUserControlDescription;
        protected System.Web.UI.WebControls.Label lblUserControlFileName;
        protected System.Web.UI.WebControls.Label lblUserControlParameterName;
        protected System.Web.UI.WebControls.TextBox txtUserControlParameterName;
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// File name of the control being edited, matched against each control element's filename
        /// attribute; empty means a new control is being created.
        /// </summary>
        protected string filename;

        #region "Page events"
        private void Page_Init(object sender, EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            // check user permissions
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            // Prepending "" turns a missing query value into "", so absent and empty are treated
            // alike.
            if( ""+Request.QueryString["filename"]!="" )
            {
                // The query string is copied into ViewState only once, because after a save with a
                // renamed file ViewState holds the new name. For example, editing a.ascx and
                // saving it as b.ascx makes the next postback use b.ascx, not the query's a.ascx.
                if( ViewState["filename"]==null )
                {
                    filename=""+Request.QueryString["filename"];
                    ViewState["filename"]=filename;
                }
                else
                {
                    filename=Convert.ToString(ViewState["filename"]);
                }
            }
            else
            {
                // Without a query value this is a new control; after its first save ViewState
                // holds its file name, so pressing OK again updates that entry instead of creating
                // a duplicate.
                filename=""+Convert.ToString(ViewState["filename"]);
            }

            lblError.Text="";
            lblError.Visible=false;
            lblInfo.Text="";
            lblInfo.Visible=false;

            lblHeader.Text = ResMan.GetString("UserControlEdit.Header");
            lblUserControlDescription.Text = ResMan.GetString("UserControlEdit.ControlDescription");
            lblUserControlFileName.Text = ResMan.GetString("UserControlEdit.ControlFileName");
            lblUserControlName.Text = ResMan.GetString("UserControlEdit.ControlName");
            lblUserControlParameterName.Text = ResMan.GetString("UserControlEdit.ControlParameterName");

            btnOK.Text = ResMan.GetString("UserControlEdit.OK");
            btnCancel.Text = ResMan.GetString("UserControlEdit.Cancel");

            string basePath = System.Configuration.ConfigurationSettings.AppSettings["CMSDeskVirtualPath"];

            basePath = System.Configuration.ConfigurationSettings.AppSettings["CMSDeskVirtualPath"];

            // A missing setting is also caught here, since "" + null is "".
            if (("" + basePath) == "")
            {
                basePath = "~/cmsdesk";
            }
            
            // ResolveUrl turns the "~" form into an application-rooted path; the trailing slash is
            // enforced so the editor and browser URLs below can be appended directly.
            basePath = ResolveUrl(basePath);
            if (!basePath.EndsWith("/"))
            {
                basePath += "/";
            }

            this.txtUserControlDescription.BasePath = basePath + "aspnet_client/FCKEditor/";

            // FileManager or simple image browser
            if ((System.Configuration.ConfigurationSettings.AppSettings["CMSUseFileManagerForImages"] != null) && (System.Configuration.ConfigurationSettings.AppSettings["CMSUseFileManagerForImages"] == "true"))
            {
                this.txtUserControlDescription.Config["ImageBrowserURL"] = basePath + "FileManager/FileManagerFrameset.aspx?style=selectimage";
            }
            else
            {
                this.txtUserControlDescription.Config["ImageBrowserURL"] = basePath + "Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=file&style=selectimage";
                this.txtUserControlDescription.Config["ImageBrowserWindowWidth"] = "1000";
            }

            // Content tree link browser
            this.txtUserControlDescription.Config["LinkBrowserURL"] = basePath + "Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=link";
            // Content tree flash (media) browser
            this.txtUserControlDescription.Config["FlashBrowserURL"] = basePath + "/Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=file&style=selectimage";


            // Fields are loaded only on the first request so that postbacks keep what the user
            // typed; if no element matches, the fields stay empty.
            if( (!this.Page.IsPostBack) & ""+filename!="" )
            {
                XmlDocument xml=GetXML();
                XmlNode control=SelectControl(xml, filename);

                if( control!=null )
                {
                    txtUserControlName.Text=control.SelectSingleNode("name").InnerText;
                    txtUserControlParameterName.Text=control.SelectSingleNode("parametername").InnerText;
                    txtUserControlFileName.Text=control.Attributes["filename"].Value;
                    txtUserControlDescription.Value=control.SelectSingleNode("description").InnerText;
                }
            }
        }
        #endregion

        #region "Controls events"
        /// <summary>
        /// Page_Load has already run by the time this handler fires, so filename reflects
        /// ViewState. An empty filename means create, and anything else means modify the element
        /// with that file name.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            // get metadata XML
            XmlDocument xml=null;
            xml=GetXML();
            
            XmlNode control=null;

            // check user permissions
            if( ""+filename=="" )
            {
                if( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create") )
                {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
                    return;
                }
            }
            else
            {
                if( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify") )
                {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                    return;
                }
            }

            string errorMessage="";
            string infoMessage=null;

            // Both checks run, so a form with neither name nor file name shows both messages
            // joined by spaces.
            if( txtUserControlName.Text.Trim()=="" )
            {
                errorMessage+=ResMan.GetString("UserControlEdit.ErrorEmptyUserControlName") + " ";
            }

            if( txtUserControlFileName.Text.Trim()=="" )
            {
                errorMessage+=ResMan.GetString("UserControlEdit.ErrorEmptyUserControlFileName") + " ";
            }

            // check file name already exists
            if( ""+errorMessage=="" )
            {
                // & binds tighter than |, so the duplicate check applies when creating, or when
                // editing and the file name has changed. Editing a.ascx and keeping a.ascx skips
                // it, since its own entry would match. Renaming it to b.ascx when b.ascx already
                // exists gives the error.
                if( (""+filename=="" | ""+filename!="" & filename!=txtUserControlFileName.Text) && SelectControl(xml, txtUserControlFileName.Text)!=null )
                {
                    errorMessage+=ResMan.GetString("UserControlEdit.ErrorExistingUserControlFileName") + " ";
                }
            
                if( ""+errorMessage=="" )
                {
                    // create new control
                    if( ""+filename=="" )
                    {
                        // A new element is appended under the root /controls with an empty
                        // filename attribute and empty name, parametername and description
                        // children, so the shared update code below can fill it exactly as it
                        // fills an existing one.
                        control=xml.CreateElement("control");
                        xml.SelectSingleNode("/controls").AppendChild(control);

                        control.Attributes.Append(xml.CreateAttribute("filename"));

                        control.AppendChild(xml.CreateElement("name"));
                        control.AppendChild(xml.CreateElement("parametername"));
                        control.AppendChild(xml.CreateElement("description"));
                    }
                    // update existing control
                    else
                    {
                        control=SelectControl(xml, filename);
                    }

                    control.Attributes["filename"].Value=txtUserControlFileName.Text;
                    control.SelectSingleNode("name").InnerText=txtUserControlName.Text;
                    control.SelectSingleNode("parametername").InnerText=txtUserControlParameterName.Text;
                    control.SelectSingleNode("description").InnerText=txtUserControlDescription.Value;
                
                    // The whole in-memory document loaded by GetXML at the start of this handler
                    // is written back, replacing the file.
                    xml.Save(Functions.GetMetadataPath() + "\\_UserControls\\usercontrols.config");

                    // update saved filename
                    ViewState["filename"]=txtUserControlFileName.Text;

                    infoMessage=ResMan.GetString("UserControlEdit.ChangesSaved");
                }
            }       

            if( ""+errorMessage!="" )
            {
                lblError.Text=errorMessage;
                lblError.Visible=true;
            }

            // A null infoMessage becomes "" here, so the info label stays hidden when nothing was
            // saved.
            if( ""+infoMessage!="" )
            {
                lblInfo.Text=infoMessage;
                lblInfo.Visible=true;
            }
        }

        /// <summary>
        /// Emits a script block calling the client-side Cancel function; it runs when the returned
        /// page is rendered in the browser.
        /// </summary>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            ltlScript.Text="<script language=\"javascript\">";
            ltlScript.Text+=" Cancel(); ";
            ltlScript.Text+="</script>";
        }
        #endregion

        #region "Private methods"
        /// <summary>
        /// Reads the config file fresh on each call, so every request works on its current contents
        /// rather than a cached copy.
        /// </summary>
        private XmlDocument GetXML()
        {
            XmlDocument xml=new XmlDocument();
            xml.Load(Functions.GetMetadataPath() + "\\_UserControls\\usercontrols.config");
            return(xml);
        }

        /// <summary>
        /// Scans control elements in document order and returns the first whose filename attribute
        /// equals controlFileName by exact, case-sensitive comparison. Elements without the
        /// attribute are skipped, and null is returned when nothing matches.
        /// </summary>
        private XmlNode SelectControl(XmlDocument xml, string controlFileName)
        {
            foreach( XmlNode control in xml.SelectNodes("/controls/control") )
            {
                XmlAttribute attribute=control.Attributes["filename"];
                if( attribute!=null && attribute.Value==controlFileName )
                {
                    return(control);
                }
            }
            return(null);
        }
        #endregion

        /// <summary>
        /// Attaching the handlers before base.OnInit ensures the Load and button handlers are
        /// registered before those events are raised.
        /// </summary>
        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
        
        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {    
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
        }
    }
}
