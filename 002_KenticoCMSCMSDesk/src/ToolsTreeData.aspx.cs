using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Renders the tools tree data.
	/// </summary>
	public class ToolsTreeData : Page
	{
		#region "Variables"

		// *** Images directory virtual path ***
		private const string cImageBasePath = "../Design/Tree"; 
		// *** Icons directory virtual path
		private const string cIconsBasePath = "../Design/Icons/";

		private TreeProvider tree;

		#endregion

		protected System.Web.UI.WebControls.Literal ltlRender;

		#region "Web form designer generated code"

		#pragma warning disable 169

		//This call is required by the ASP.NET Web Form Designer.
		private object designerPlaceholderDeclaration;		
		
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}

		/// <summary>
		/// InitializeComponent runs before base.OnInit, so the Load handler is attached before the
		/// page's load stage.
		/// </summary>
		override protected void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		#region " Method handlers "

		private void Page_Init(System.Object sender, System.EventArgs e)
		{
			//This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
		}

		
		#endregion

		#endregion

		#region "Base page events"
		
		#region "Methods handling"

		private void Page_Load(System.Object sender, System.EventArgs e) 
		{
			string action = null;

			// Get the request parameters
			action = Strings.LCase(Strings.Trim(String.Concat(Request.QueryString["action"], "")));

			// Get the treeprovider object
            tree = Functions.GetTreeProvider();

			// *** Render html code ***
			ltlRender.Text = "<script language=\"javascript\">\r\n";
            switch (action)
			{
				case "expandnode":

					// nodeid, sample, value
                    if (!Functions.IsAuthorizedPerResource("CMS.Tools", "Read"))
					{
						ShowErrorMessage(ResMan.GetString("AccessDenied.NotAllowedToRead"));
					}
					else
					{
						// The nodeid value serves both as the listing key and as the target
						// element suffix. Only "/" returns nodes; any other id renders an empty
						// list and hides the target.
						this.AddRenderScript(GetChildNodes(String.Concat(Request.QueryString["nodeid"]), String.Concat(Request.QueryString["sample"]), String.Concat(Request.QueryString["value"])), String.Concat(Request.QueryString["nodeid"]));
					}
						
					break;
			}
			ltlRender.Text += "</script>";
		}
		
		#endregion

		#endregion

		#region "Tree script functions"

		/// <summary>
        /// Add remove node HTML to render.
		/// </summary>
		/// <param name="nodeIDPath">ID path of the node to remove</param>
		public void AddRemoveNodeScript(string nodeIDPath)
		{            
			// The element id is "nodeID_" plus the escaped path. Clearing innerHTML empties the
			// node but leaves the element in place.
			ltlRender.Text += " parent.frames['tree'].document.getElementById('nodeID_" + EncodeScriptString(nodeIDPath) + "').innerHTML = '';";
		}

		/// <summary>
		/// Reload selected node
		/// </summary>
		public void AddReloadSelectedNodeScript()
		{
            ltlRender.Text += " parent.frames['tree'].ReloadSelectedNode();\r\n";
		}

		/// <summary>
		/// Render select node 
		/// </summary>
		/// <param name="selectIDPath">ID path of the node to select</param>
		public void AddSelectNodeScript(string selectIDPath)
		{
			// The select call is wrapped in try/catch, so a tree frame without selectNode fails
			// silently.
			ltlRender.Text += " SelectNode('" + EncodeScriptString(selectIDPath) + "'); \r\n function SelectNode(selectID) {\r\n  try {\r\n  parent.frames['tree'].selectNode(selectID);\r\n  } catch(e) { } \r\n } \r\n";
		}

		/// <summary>
		/// Encodes the value for use inside a single or double quoted JavaScript string literal.
		/// </summary>
		/// <param name="value">Value to encode</param>
		private static string EncodeScriptString(string value)
		{
			// String.Concat turns a null value into an empty string, so callers may pass a missing
			// query value.
			string result = String.Concat(value, "");
			// Backslashes must be doubled first. Otherwise the backslashes added by the quote
			// escapes would be doubled again. For example, a'b becomes a\'b, not a\\'b.
			result = result.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"");
			result = result.Replace("\r", "\\r").Replace("\n", "\\n");
			// Escaping angle brackets means a "</script>" inside the value cannot end the
			// surrounding script block early.
			result = result.Replace("<", "\\x3C").Replace(">", "\\x3E");
			return result;
		}

		/// <summary>
		/// Add child nodes HTML to render
		/// </summary>
		/// <param name="content">Content to render</param>
		/// <param name="targetNodeIDPath">ID path of node where children will be rendered</param>
		public void AddRenderScript(string content, string targetNodeIDPath)
		{
			string newContent = null;

			// Both quote kinds are escaped and CRLF pairs become spaces, so the HTML fits inside
			// the single-quoted JavaScript literal below.
			newContent = Strings.Replace(String.Concat(content, ""), "'", "\\'", 1, -1, CompareMethod.Binary);
			newContent = Strings.Replace(newContent, "\"", "\\\"", 1, -1, CompareMethod.Binary);
			newContent = Strings.Replace(newContent, "\r\n", " ", 1, -1, CompareMethod.Binary);
			targetNodeIDPath = EncodeScriptString(targetNodeIDPath);

            // The target element id is "sub_" plus the escaped node path, so the tree frame must
            // contain that element.
            this.ltlRender.Text += " RenderData(); \r\n function RenderData() {\r\n  // try {\r\n  parent.frames['tree'].document.getElementById('sub_" + targetNodeIDPath + "').innerHTML = '" + newContent + "'; \r\n";
            // An empty newContent means no child nodes were produced.
            if (String.Concat(newContent, "") == "")
            {
                // No subnodes exist - hide the control
                this.ltlRender.Text += " parent.frames['tree'].document.getElementById('sub_" + targetNodeIDPath + "').style.display = 'none'; \r\n";
            }
            this.ltlRender.Text += "  // } catch(e) { } \r\n } \r\n";
        }
        #endregion


        #region "Navigation"

		/// <summary>
		/// Returns HTML with child nodes ready to render
		/// </summary>
		public string GetChildNodes(string NodeID, string Sample, string Value)
		{
            // prepare nodes and connection
            TreeNodes tn = new TreeNodes();

            DataRow dr = null;
			GeneralConnection conn = new GeneralConnection();
			conn.ConnectionString = Functions.GetConnectionString();

			// Set the images path base
			tn.ImagePathBase = cImageBasePath;

			// GET ROOT NODES
			if(NodeID == "/")
			{	
				// Only modules flagged ShowInToolsMenu with a non-empty URL are listed, ordered by
				// display name.
				foreach (DataRow dr_loopVariable in conn.ExecuteQuery("CMS.Resource.SelectList", null, "ShowInToolsMenu=1 AND ResourceURL!=''", "ResourceDisplayName").Tables[0].Rows)
				{
					dr = dr_loopVariable;

					string url = null;
					string defaultUrl = "notool.aspx";

					// A null or empty URL falls back to notool.aspx, so every listed node opens
					// some page in the details frame.
					if(dr["ResourceURL"] != DBNull.Value)
					{
						url = Convert.ToString(dr["ResourceURL"]);
						if (url == "")
						{
							url = defaultUrl;
						}
					}
					else
					{
						url = defaultUrl;
					}

                    // Each node key is "/res_" plus the resource ID, which keeps keys unique even
                    // when display names repeat.
                    tn.NewNode(Convert.ToString(dr["ResourceDisplayName"]), "/", cIconsBasePath + "resource.gif", cIconsBasePath + "resource.gif", Convert.ToString(dr["ResourceDisplayName"]), "parent.frames['details'].location.href = '" + this.ResolveUrl(url) + "'", "/res_" + Convert.ToString(dr["ResourceID"]), "", false);
				}
			}

			// Return HTML
            return tn.NodesHTML();
		}
        #endregion

        #region "Public methods"

        /// <summary>
        /// Adds script that shows an alert with the given message.
        /// </summary>
        /// <param name="message">Message to show</param>
        public void ShowErrorMessage(string message)
        {
            // Only single quotes are escaped, because the message sits inside a single-quoted
            // alert argument.
            ltlRender.Text += " alert('" + Strings.Replace(String.Concat(message, ""), "'", "\\'", 1, -1, CompareMethod.Binary) + "');";
        }

        #endregion
    }
}
