/*
 * Shows the name of a document picked in the node selector and renders a button that hands the
 * choice back to the page that asked for it. For the FCKEditorLinkDialog target, the button passes
 * a GetFile.aspx URL to the opener window's SetUrl and closes the window. Otherwise it calls
 * selectNode with the target ID, the node ID and either the alias path or the name path. Text
 * values placed in selectNode calls go through EscapeScriptString.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;


namespace Kentico.CMS.CMSDesk
{
	public class SelectNodeDialog : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblNodeName;
		protected System.Web.UI.WebControls.Label lblNodeNameValue;
		protected System.Web.UI.WebControls.Literal ltlButton;
		private object designerPlaceholderDeclaration;

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{
            string idpath = "" + Request.QueryString["idpath"];
		
            // Without an idpath nothing is looked up and the labels stay empty.
            if("" + idpath == "") return;
           
			string culture = "" + Request.QueryString["culture"];
            
			TreeProvider tree = Functions.GetTreeProvider();										
			TreeNode node = null;
			
			node = Functions.GetNodeByIDPathAndCulture(idpath, culture);

            if (node != null)
            {
                lblNodeName.Text = ResMan.GetString("SelectNodeDialog.NodeName");
                // The node name is HTML-encoded before display.
                lblNodeNameValue.Text = HttpUtility.HtmlEncode(System.Convert.ToString(node.GetValue("NodeName")));

                if ("" + Request.QueryString["targetID"] == "FCKEditorLinkDialog")
                {
                    string url = "";
                    // When the CMSUseNodeIDForURLs setting is "true", in any letter case, the URL
                    // uses the node ID; for example, node 42 gives the application path plus
                    // /GetFile.aspx?nodeid=42. Otherwise the URL uses the alias path.
                    if (System.Configuration.ConfigurationSettings.AppSettings["CMSUseNodeIDForURLs"] != null && System.Configuration.ConfigurationSettings.AppSettings["CMSUseNodeIDForURLs"].ToLower() == "true")
                    {
                        url = Functions.AddWebApplicationPath("/GetFile.aspx?nodeid=") + System.Convert.ToString(node.GetValue("NodeID"));
                    }
                    else
                    {
                        // AliasPath
                        string aliasPath = null;
                        aliasPath = Convert.ToString(node.GetValue("AliasPath"));

                        if ((Functions.UseMultilingualSupport()))
                        {
                            aliasPath = Functions.RemoveCultureFromAliasPath(aliasPath);
                        }
                        // The culture part is removed only with multilingual support on; the base
                        // alias path is removed in every case.
                        aliasPath = Functions.RemoveBaseAliasPath(aliasPath);
                        
                        // AliasPath
                        url = Functions.AddWebApplicationPath("/GetFile.aspx?aliaspath=") + HttpUtility.UrlEncode(aliasPath).Replace("'", "%27"); 
                    }

                    this.ltlButton.Text = "<input onclick=\"window.top.opener.SetUrl('" + url + "');window.top.opener.focus();window.top.close();\" type=\"button\" value=\"" + ResMan.GetString("SelectNodeDialog.SelectNode") + "\" class=\"FormButton\">";	
                }
                else
                {
			        // A pathtype of "aliaspath" sends the alias path as the third argument; any
			        // other value sends the name path.
			        if ("" + Request.QueryString["pathtype"] == "aliaspath")
                    {
	                    this.ltlButton.Text = "<input onclick=\"selectNode('" + EscapeScriptString(Request.QueryString["targetID"]) + "', '" + Convert.ToInt32(node.GetValue("NodeID")).ToString() + "', '" + EscapeScriptString(Convert.ToString(node.GetValue("AliasPath"))) + "');\" type=\"button\" value=\"" + ResMan.GetString("SelectNodeDialog.SelectNode") + "\" class=\"FormButton\">";	
			        }
			        else
                    {
				        this.ltlButton.Text = "<input onclick=\"selectNode('" + EscapeScriptString(Request.QueryString["targetID"]) + "', '" + Convert.ToInt32(node.GetValue("NodeID")).ToString() + "', '" + EscapeScriptString(Convert.ToString(node.GetValue("NamePath"))) + "');\" type=\"button\" value=\"" + ResMan.GetString("SelectNodeDialog.SelectNode") + "\" class=\"FormButton\">";	
			        }
                }
            }
            else
            {
                lblNodeName.Text = ResMan.GetString("SelectNodeDialog.NodeDoesNotExist");
            }
		}

		private static string EscapeScriptString(string value)
		{
			if (value == null) return "";
			System.Text.StringBuilder sb = new System.Text.StringBuilder(value.Length);
			foreach (char c in value)
			{
				if (c == '\\' || c == '\'' || c == '"' || c == '<' || c == '>' || c == '&' || c < ' ')
					sb.Append("\\u").Append(((int)c).ToString("x4"));
				else
					sb.Append(c);
			}
			return sb.ToString();
		}

		#endregion

		#region Web Form Designer generated code

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}

		#endregion
	}
}
