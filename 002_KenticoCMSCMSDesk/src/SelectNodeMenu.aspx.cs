/*
 * Emits the client script and the culture list for the node selector's menu frame. ltlScript
 * points the tree frame at tree.aspx when the script runs. ltlScript2 defines SelectNode(idpath),
 * which loads the chosen node into the details frame with the culture picked in lstCultures and
 * stores the idpath on the page. For file selection the details go to SelectNodeView.aspx in
 * details2; otherwise they go to SelectNodeDialog.aspx in details, and the tree gets a node count
 * cap.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class SelectNodeMenu : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Literal ltlScript2;
		protected System.Web.UI.WebControls.Label lblCulture;
		protected System.Web.UI.WebControls.DropDownList lstCultures;
		private object designerPlaceholderDeclaration;

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		#region "Page events"

		private void Page_Load(object sender, System.EventArgs e)
		{
            ltlScript.Text = "<script language=\"JavaScript\">\r\n";
            ltlScript2.Text = "<script language=\"JavaScript\">\r\n";
            ltlScript2.Text += "    function SelectNode(idpath)\r\n";
            ltlScript2.Text += "    {\r\n";
            
            if ("" + Request.QueryString["selectiontype"] != null && ("" + Request.QueryString["selectiontype"]).Trim(' ').ToLower() == "file")
            {
                // Server values are escaped into the script text, while culture and idpath are
                // read on the client when SelectNode is called.
                ltlScript2.Text += "        parent.frames['details2'].location.href=\"SelectNodeView.aspx?ftbname=" + EscapeScriptString(Request.QueryString["ftbname"]) + "&style=" + EscapeScriptString(Request.QueryString["style"]) + "&culture=\" + document.getElementById('lstCultures').value + \"&idpath=\" + idpath;\r\n";
                ltlScript.Text += " parent.frames['tree'].location.href='tree.aspx?ExpandIDPath=" + EscapeScriptString(Request.QueryString["ExpandIDPath"]) + "'; \r\n";
           
            }
            else
            {
                ltlScript.Text += " parent.frames['tree'].location.href='tree.aspx?maxnodecount=10000&ExpandIDPath=" + EscapeScriptString(Request.QueryString["ExpandIDPath"]) + "'; \r\n";
                // targetID comes from an element with that ID on this page, and pathtype comes
                // from this page's own query string.
                ltlScript2.Text += "        parent.frames['details'].location.href=\"SelectNodeDialog.aspx?idpath=\" + idpath + '&culture=' + document.getElementById('lstCultures').value + '&targetID=' + document.getElementById('targetID').value + '&pathtype=' + '" + EscapeScriptString(Request.QueryString["pathtype"]) + "';\r\n";
            }
		    // Keeps the last chosen idpath in the page's idpath element.
		    ltlScript2.Text += "        document.getElementById('idpath').value = idpath\r\n";
		    ltlScript2.Text += "    }\r\n";
			ltlScript2.Text += "</script>\r\n";

			ltlScript.Text += "</script>\r\n";

            lblHeader.Text = ResMan.GetString("SelectNodeMenu.Header");

            if(Functions.UseMultilingualSupport())
			{
 
                System.Data.DataSet ds = null;
                GeneralConnection cn = Functions.GetTreeProvider().Connection;
    			string culture = Functions.GetPreferredContentCultureCode();
                System.Web.UI.WebControls.ListItem item = null;

				// Cultures are listed in CultureDisplayName order.
				ds = cn.ExecuteQuery("cms.culture.selectbypath", null, "", " CultureDisplayName ");
				
				
				this.lstCultures.DataSource = ds.Tables[0];
				this.lstCultures.DataValueField = "CultureCode";
				this.lstCultures.DataTextField = "CultureDisplayName";
				this.lstCultures.DataBind();
				this.lstCultures.Attributes.Add("onchange", "javascript:ChangeCulture();");

				// The default culture is selected first as a fallback.
				foreach(ListItem itm in lstCultures.Items)
				{
					item = itm;
					if(item.Value.ToLower().Trim() == Functions.GetDefaultCulture().ToLower().Trim())
					{
						this.lstCultures.SelectedValue = item.Value;
					}
				}


				this.lblCulture.Text = ResMan.GetString("ContentMenu.CultureLabel");
				this.lblCulture.Visible = true;
                
                try
                {
				    // The preferred content culture then takes over; if it is not in the list,
				    // setting SelectedValue throws and the catch leaves the default culture
				    // selected.
				    this.lstCultures.SelectedValue = culture;
				
				}catch(System.Exception){}
			}
			else
			{            
				// The list is hidden with a style rather than Visible = false, so it is still
				// rendered and SelectNode can read its value.
				this.lstCultures.Attributes.Add("style", "display:none");
				this.lblCulture.Visible = false;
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
