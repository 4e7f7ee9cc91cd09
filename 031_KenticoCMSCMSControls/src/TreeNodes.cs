using System;
using System.Collections;
using System.Text;
using System.Web;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Builds the HTML of the child nodes of a tree node for the tree frames (Tree control and the
	/// *TreeData pages). Each node gets the elements the tree scripts address by the node ID:
	/// nodeID_ (the node), togImg_ (expand image), nodeImg_ (icon, imgC/imgE closed and expanded
	/// icon), nodeTxt_ (text) and sub_ (container of the child nodes, filled when expanded).
	/// </summary>
	public class TreeNodes
	{
		#region "Variables"

		private ArrayList mNodes = new ArrayList();
		private string mImagePathBase = "";

		#endregion


		/// <summary>
		/// Folder of the tree line images (T.gif, L.gif, Tplus.gif, Lplus.gif, i.gif).
		/// </summary>
		public string ImagePathBase
		{
			get
			{
				return mImagePathBase;
			}
			set
			{
				mImagePathBase = value;
			}
		}


		/// <summary>
		/// Adds a node.
		/// </summary>
		/// <param name="text">Text of the node</param>
		/// <param name="value">Value kept in the node's value attribute</param>
		/// <param name="image">Icon of the closed node</param>
		/// <param name="expandedImage">Icon of the expanded node</param>
		/// <param name="title">Tooltip</param>
		/// <param name="onClick">Script run when the node is clicked (put in the attribute as it is)</param>
		/// <param name="nodeId">Node ID (e.g. ID path) the element IDs are made of</param>
		/// <param name="sample">Value kept in the node's sample attribute</param>
		/// <param name="hasChildren">Indicates whether the node can be expanded</param>
		public void NewNode(string text, string value, string image, string expandedImage, string title, string onClick, string nodeId, string sample, bool hasChildren)
		{
			mNodes.Add(new string[] { text, value, image, expandedImage, title, onClick, nodeId, sample, hasChildren ? "1" : "" });
		}


		/// <summary>
		/// Returns the HTML of the nodes. The last node gets the L lines, the others the T lines; the
		/// child nodes of the other nodes are put beside the vertical line.
		/// </summary>
		public string NodesHTML()
		{
			StringBuilder sb = new StringBuilder();
			for (int i = 0; i < mNodes.Count; i++)
			{
				string[] node = (string[])mNodes[i];
				bool last = (i == mNodes.Count - 1);
				string id = HttpUtility.HtmlAttributeEncode(node[6]);
				string jsId = node[6].Replace("\\", "\\\\").Replace("'", "\\'");
				string line = last ? "L" : "T";

				sb.Append("<div id=\"nodeID_" + id + "\"><span style=\"WHITE-SPACE: nowrap\">");
				if (node[8] != "")
				{
					sb.Append("<img src=\"" + ImagePathBase + "/" + line + "plus.gif\" align=\"top\" id=\"togImg_" + id + "\" value=\"" + HttpUtility.HtmlAttributeEncode(node[1]) + "\" sample=\"" + HttpUtility.HtmlAttributeEncode(node[7]) + "\" style=\"CURSOR:hand\" onclick=\"ExpandNode('" + jsId + "', '" + jsId + "');\" />");
				}
				else
				{
					sb.Append("<img src=\"" + ImagePathBase + "/" + line + ".gif\" align=\"top\" />");
				}
				sb.Append("<span style=\"CURSOR:hand\" onclick=\"SelectNode('" + jsId + "'); " + node[5] + "\">");
				sb.Append("<img src=\"" + node[2] + "\" id=\"nodeImg_" + id + "\" imgC=\"" + node[2] + "\" imgE=\"" + node[3] + "\" align=\"middle\" border=\"0\" />");
				sb.Append("&nbsp;<span id=\"nodeTxt_" + id + "\" class=\"TreeNodeText\" title=\"" + HttpUtility.HtmlAttributeEncode(node[4]) + "\">" + HttpUtility.HtmlEncode(node[0]) + "</span></span></span>");
				sb.Append("<div id=\"sub_" + id + "\" style=\"display:none; padding-left:16px;" + (last ? "" : " background:url(" + ImagePathBase + "/i.gif) repeat-y;") + "\"></div>");
				sb.Append("</div>");
			}
			return sb.ToString();
		}
	}
}
