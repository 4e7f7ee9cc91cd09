using System;
using System.IO;
using System.Xml;
using System.Xml.Xsl;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.ContentEngine
{
	/// <summary>
	/// Provides the content of documents, rendered by the transformations of the metadata folder.
	/// </summary>
	public class ContentProvider
	{
		/// <summary>
		/// Returns the document that the path selects, rendered by the transformation (format
		/// 'application.class.transformation') from the XML of its data; an empty string when there
		/// is no such document.
		/// </summary>
		public virtual string GetSingleNodeContent(string path, TreePathTypeEnum pathType, string className, string transformationName)
		{
			TreeNode node = new TreeProvider().SelectSingleNode(path, pathType, className);
			if (node == null)
			{
				return "";
			}

			XslTransform transform = MetadataProvider.GetTransformation(transformationName);
			if (transform == null)
			{
				throw new Exception("Kentico.CMS.ContentEngine.ContentProvider.GetSingleNodeContent: The transformation \"" + transformationName + "\" does not exist.");
			}

			XmlDocument data = new XmlDocument();
			data.LoadXml(node.DataRow.Table.DataSet.GetXml());
			StringWriter output = new StringWriter();
			transform.Transform(data, null, output, null);
			return output.ToString();
		}
	}
}
