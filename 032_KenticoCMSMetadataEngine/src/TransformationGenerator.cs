/*
 * Builds display templates for a form from its forms config file under the metadata path.
 * GetXSLTransformation returns an XSLT document and GetASCXTransformation returns ASCX markup
 * text. Both check for a three-part dotted form name, map it to a file path, and fall back to
 * showing only NodeName when the file is missing. Otherwise each field that has a fieldcaption
 * adds its caption, then markup chosen by its fieldtype: checkbox, imagepath (prefixed from the
 * CMSFilesFolder app setting) or a plain column value. The two methods share no state.
 */
using System;
using System.IO;
using System.Xml;

namespace Kentico.CMS.MetadataEngine
{
	/// <summary>
	///		Transformation generator class.
	/// </summary>
	public class TransformationGenerator
	{
		/// <summary>
		///  Gets XSL transformation for the specified form.
		/// </summary>
		/// <param name="formName">Form name.</param>
		public static XmlDocument GetXSLTransformation(string formName)
		{
			XmlDocument formXmlDoc = new XmlDocument();
			formXmlDoc.XmlResolver = null;
			string xmlFileName = null;

			string sAtt;

            XmlDocument xslDoc = new XmlDocument();
			string uniqueClassName = null;

			XmlNode xmlChildNode = null;

            // GetUpperBound(0) of the split array is 2 only when there are exactly three parts, so
            // both "app.class" and "app.class.form.x" throw.
            if (formName == null)
            {
                throw new Exception("FormName not defined.");
            }
			else if (formName.Split('.').GetUpperBound(0) != 2)
            {
                throw new Exception("FormName '" + formName + "' has incorrect length. Should consist of '[application name].[class name].[form name]'.");
            }

			string[] formIdentities = formName.Split('.');
			string formPath = null;
			
			uniqueClassName = formIdentities[0] + "." + formIdentities[1];

			// The template matches the lowercased "[application name].[class name]", so the data's
			// element name must be in that exact form for the template to apply.
			xmlFileName = "<xsl:stylesheet xmlns:xsl=\"http://www.w3.org/1999/XSL/Transform\" version=\"1.0\">\r\n<xsl:output method=\"html\"/>\r\n<xsl:template match=\"" + uniqueClassName.ToLower() + "\">\r\n";
			// For example, "cms.news.default" maps to <metadata
			// path>\cms\news\forms\default.config.
			formPath = Functions.GetMetadataPath() + "\\" + formIdentities[0] + "\\" + formIdentities[1] + "\\forms\\" + formIdentities[2] + ".config";
			
			if(File.Exists(formPath))
			{
				formXmlDoc.Load(formPath);
			}
			else
			{
				// With no form file, the template prints only NodeName, with escaping disabled.
				xmlFileName += "<xsl:value-of disable-output-escaping=\"yes\" select=\"NodeName\" /></xsl:template></xsl:stylesheet>";
				xslDoc.LoadXml(xmlFileName);

				return xslDoc;
			}

			// Fields without a fieldcaption are skipped; captioned fields must also have fieldtype
			// and column attributes, which are read without a null check.
			foreach (XmlNode node in formXmlDoc.SelectNodes("/form/field")) 
			{               
				xmlChildNode = node;
				if (xmlChildNode.Attributes["fieldcaption"] != null) 
				{
					xmlFileName += xmlChildNode.Attributes["fieldcaption"].Value + ": ";

					switch(xmlChildNode.Attributes["fieldtype"].Value.ToLower()) 
					{
						case "checkbox":
							// Prints Yes only when the column's text equals 'true' exactly; any
							// other value gives No.
							xmlFileName += "<xsl:choose>\r\n <xsl:when test=\"" + xmlChildNode.Attributes["column"].Value + "='true'\">Yes</xsl:when>\r\n <xsl:otherwise>No</xsl:otherwise> \r\n</xsl:choose>";
							break;

						case "imagepath":
							// The src prefix comes from CMSFilesFolder. A missing or blank value
							// gives "~". A value ending in "/files" (any case) loses that suffix
							// and then one trailing slash, so "/site/files" becomes "/site". Any
							// other value is used unchanged. The column value follows the prefix
							// directly.
							xmlFileName += "<img>\r\n<xsl:attribute name=\"src\">";
							// Fixes the text
							if (System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"] == null || (System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"].Trim() + "") == "")
							{
								xmlFileName += "~";
							}
							else if ((System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"].ToLower()).EndsWith("/files"))
							{
								sAtt = System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"].Substring(0, System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"].Length - "/files".Length);
								if (sAtt.EndsWith("/"))
								{
									sAtt = sAtt.Substring(0, sAtt.Length - 1);
								}
								xmlFileName += sAtt;
							}
							else
							{
								xmlFileName += System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"];
							}
							xmlFileName += "<xsl:value-of select=\"" + xmlChildNode.Attributes["column"].Value + "\"/></xsl:attribute></img>";
							break;
						default:
							// Output escaping is disabled, so markup stored in the column is
							// written out as is.
							xmlFileName += "<xsl:value-of disable-output-escaping=\"yes\" select=\"" + xmlChildNode.Attributes["column"].Value + "\"/>";
							break;
					}
					xmlFileName += "<BR/>";                   
				}
			}
			xmlFileName += "</xsl:template>\r\n</xsl:stylesheet>";

			// The captions and column names were added as raw text, so they become part of the
			// stylesheet markup that is parsed here.
			xslDoc.LoadXml(xmlFileName);


			return xslDoc;
		}

		
		/// <summary>
		/// Gets ASCX transformation for the specified form.
		/// </summary>
		/// <param name="formName">Form name.</param>
		public static String GetASCXTransformation(string formName)
		{
			XmlDocument formXml = new XmlDocument();
			formXml.XmlResolver = null;
			String result = null;

			XmlDocument xslDoc = new XmlDocument();

			XmlNode xmlChildNode = null;

            if (formName == null)
            {
                throw new Exception("FormName not defined.");
            }
			else if (formName.Split('.').GetUpperBound(0) != 2)
            {
                throw new Exception("FormName '" + formName + "' has incorrect length. Should consist of '[application name].[class name].[form name]'.");
            }

			string[] formIdentities = formName.Split('.');
			string formPath = null;
			
			string uniqueClassName = formIdentities[0] + "." + formIdentities[1];
			
			formPath = Functions.GetMetadataPath() + "\\" + formIdentities[0] + "\\" + formIdentities[1] + "\\forms\\" + formIdentities[2] + ".config";
			
			if(File.Exists(formPath))
			{
				formXml.Load(formPath);
			}
			else
			{
                // This fallback binds only NodeName, into a TextBox.
                result = "<asp:TextBox id=\"TextBox1\" runat=\"server\" Text='<%# DataBinder.Eval(Container, \"DataItem.NodeName\") %>'></asp:TextBox>";
				return result;
			}

			// Counts captioned fields, not just checkboxes, so a checkbox that is the third
			// captioned field gets ID CheckBox3.
			int checkBoxIndex = 1;
			foreach (XmlNode node in formXml.SelectNodes("/form/field")) 
			{               
				xmlChildNode = node;
				if (xmlChildNode.Attributes["fieldcaption"] != null) 
				{
					result += xmlChildNode.Attributes["fieldcaption"].Value + ": ";

					switch(xmlChildNode.Attributes["fieldtype"].Value.ToLower()) 
					{
						case "checkbox":
							// The caption is written twice: once before the control and again as
							// its Text.
							result += "<asp:CheckBox ID=\"CheckBox" + checkBoxIndex + "\" Runat=\"server\" Checked='<%# DataBinder.Eval(Container, \"DataItem." + xmlChildNode.Attributes["column"].Value + "\") %>' Text=\"" + xmlChildNode.Attributes["fieldcaption"].Value + "\"></asp:CheckBox>";
							break;
						case "imagepath":
							// The src prefix follows the same CMSFilesFolder rules as the XSL
							// version.
							result += "<img align=\"left\" src=\"";
							// Fixes the text
							if (System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"] == null || (System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"].Trim() + "") == "")
							{
								result += "~";
							}
							else if ((System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"].ToLower()).EndsWith("/files"))
							{
								string sValue = System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"].Substring(0, System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"].Length - "/files".Length);
								if (sValue.EndsWith("/"))
								{
									sValue = sValue.Substring(0, sValue.Length - 1);
								}
								result += sValue;
							}
							else
							{
								result += System.Configuration.ConfigurationManager.AppSettings["CMSFilesFolder"];
							}
							result += "<%# DataBinder.Eval(Container, \"DataItem." + xmlChildNode.Attributes["column"].Value + "\") %>\"/>";
							break;
						default:
							result += "<%# DataBinder.Eval(Container, \"DataItem." + xmlChildNode.Attributes["column"].Value + "\") %>";
							break;
					}
					result += "<br/>\r\n";
					checkBoxIndex++;
				}
			}

			// Stays null when the form file has no captioned fields.
			return result;
		}
	}
}
