/*
 * Receives staging synchronization tasks over SOAP and applies them to the local document tree.
 * ProcessSyncTask checks an app setting that turns the service on, requires a SOAP context, and
 * authenticates the caller either by an X.509 signing token whose key identifier must equal a
 * configured Base64 value or by a username token whose password is not plain text. It then
 * dispatches on the task type to update, move or delete a document. Each handler parses the task's
 * XML with GetDataSet, reads the first row of the first table, and returns null on success or a
 * resource error string on failure. Updates copy columns into a new or existing tree node, write
 * cms.file content to disk with SaveFile, and reconcile relationships with UpdateRelationships.
 * WebServiceAuthorization supplies the expected username-token password as a Base64 SHA1 hash of
 * the configured password.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Web;
using System.Web.Services;
using System.Xml;
using System.IO;
using System.Configuration;
using System.Text;

using Microsoft.Web.Services2;
using Microsoft.Web.Services2.Security;
using Microsoft.Web.Services2.Security.Tokens;
using Microsoft.Web.Services2.Security.X509;

using Microsoft.VisualBasic;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.DirectoryUtilities;

namespace Kentico.CMS.SyncWebService
{
	/// <summary>
	/// Summary description for SyncService.
	/// </summary>
	[WebService(Namespace="http://localhost/SyncWebService/SyncServer")]
	public class SyncServer : WebService
	{
		/// <summary>
		/// Runs the designer initialization so the components container exists before Dispose
		/// releases it.
		/// </summary>
		public SyncServer()
		{
			//CODEGEN: This call is required by the ASP.NET Web Services Designer
			InitializeComponent();
		}

		#region Component Designer generated code
		
		//Required by the Web Services Designer 
		private IContainer components = null;
		/// <summary>
		/// Backing field for the TreeProvider property, which the handlers use for node lookups,
		/// inserts and moves; UpdateDocument takes a separate provider from
		/// Functions.GetTreeProvider only for the class lookup.
		/// </summary>
		private TreeProvider mTreeProvider = null;

		/// <summary>
		/// Document tree functionality
		/// </summary>
		public TreeProvider TreeProvider
		{
			// Creates the provider on first read; later reads return the same instance until the
			// setter replaces it.
			get
			{
				if (mTreeProvider == null)
				{
					mTreeProvider = new TreeProvider();
				}
				return mTreeProvider;
			}
			// Assigning null makes the next read create a fresh provider.
			set
			{
				mTreeProvider = value;
			}
		}
				
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// The container is released only on explicit disposal, not when called from a
			// finalizer.
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);		
		}
		
		#endregion

		#region "Implementation"

		/// <summary>
		/// Process synchronization task
		/// </summary>
		/// <param name="taskTitle">Task description</param>
		/// <param name="taskType">Synchronization task type</param>
		/// <param name="taskData">Specific task's data</param>
		/// <remarks>This web service method is used to process synchronization task called from the staging service.</remarks>
		[WebMethod()]
		public string ProcessSyncTask(string taskTitle, string taskType, string taskData)
		{
			// Check if service is enabled - to enable the service, set CMSStagingServiceEnabled to 'true' in Web.config
			if ((ConfigurationSettings.AppSettings["CMSStagingServiceEnabled"] == null) || (ConfigurationSettings.AppSettings["CMSStagingServiceEnabled"].ToLower() != "true"))
			{
				// Appending an empty string turns a null resource lookup into an empty string.
				return ResMan.GetString("SyncServer.ErrorServiceNotEnabled") + "";
			}

			// A request without a SOAP context gets an exception, not an error string.
			if (RequestSoapContext.Current == null)
			{
				throw new ApplicationException("Only SOAP requests are permitted.");
			}

			// The certificate branch runs only when the setting equals "true" ignoring case; a
			// missing or other value falls through to username-token checks.
			if ((ConfigurationSettings.AppSettings["CMSStagingServiceUseX509Certificates"] != null) && (ConfigurationSettings.AppSettings["CMSStagingServiceUseX509Certificates"].ToLower() == "true"))
			{
				// Verify that the web service message had the proper
				// property fields
				Functions.VerifyMessageParts(RequestSoapContext.Current);

				// Check if the certificate is valid
				X509SecurityToken token = null;

				token = (X509SecurityToken)Functions.GetSigningX509Token(RequestSoapContext.Current);
				// Compares the token's key identifier bytes with the decoded configured Base64
				// value. A missing setting makes FromBase64String throw outside the try below, so
				// the request faults instead of returning an error string.
				if ((token== null) || (!Functions.CompareArray(token.KeyIdentifier.Value, System.Convert.FromBase64String(ConfigurationSettings.AppSettings["CMSStagingServiceX509ClientBase64KeyId"]))))
				{
					throw new Microsoft.Web.Services2.Security.SecurityFault("The security token could not be authenticated or authorized", SecurityFault.FailedAuthenticationCode);
				}
			}
			else
			{
				UsernameToken token = null;

				// Check if the username and authentication are valid
				token = (UsernameToken)Functions.GetSigningToken(RequestSoapContext.Current);
				// Only the presence of the token and its password option are checked here; the
				// username and password are not compared in this method.
				if ((token == null) || (token.PasswordOption == PasswordOption.SendPlainText))
				{
					throw new Microsoft.Web.Services2.Security.SecurityFault("The security token could not be authenticated or authorized", SecurityFault.FailedAuthenticationCode);
				}
			}

			try
			{
				string result = null;

				// A null taskType throws inside the try and comes back as an error string. An
				// unknown type leaves result null, which returns the same empty string as a
				// successful task.
				switch (taskType.ToLower())
				{
					case "updatedoc":
						result = UpdateDocument(taskData);
						break;

					case "movedoc":
						result = MoveDocument(taskData);
						break;

					case "deletedoc":
						result = DeleteDocument(taskData);
						break;
				}

				// Turns a null handler result into an empty string, so only non-empty replies
				// carry a message.
				return result + "";
			}
			catch (Exception ex)
			{
				// Exceptions are reported as "error; message" text rather than as SOAP faults.
				return ResMan.GetString("SyncServer.Error") + "; " + ex.Message;
			}
		}


		/// <summary>
		/// Update document
		/// </summary>
		/// <param name="documentData">Synchronization task data (XML representation of the DataRow)</param>
		private string UpdateDocument(string documentData)
		{
			string result = null;

			// A null payload is rejected before any parsing.
			if (documentData==null)
			{
				return ResMan.GetString("SyncServer.ErrorMissingDocumentData");
			}
						
			try
			{
				// GetDataSet returns null for unparsable XML; the next line then throws and the
				// catch below reports an update failure.
				DataSet ds = GetDataSet(documentData);
							
				// Only the first row of the first table describes the document; the
				// CMS_Relationships table is read separately at the end.
				DataRow row = ds.Tables[0].Rows[0];
				string className = Convert.ToString(row["ClassName"]);
				TreeProvider tree = Functions.GetTreeProvider();

				// Get class info
				DataRow classRow = ClassInformationProvider.GetClassRow(className, tree);
				// An unknown class aborts the update; when it is found, the row's ClassID is
				// replaced by the local class's id before any values are copied.
				if (classRow == null)
				{
					throw new Exception("[SyncServer.UpdateDocument]: Class name '" + className + "' not found.");
				}

				// Update class-id
				row["ClassID"] = classRow["ClassID"];

				// Do not return excluded elements
                string excluded = (ConfigurationSettings.AppSettings["CMSStagingExcludeFromSynchronization"]+"").ToLower();
				// Normalizes the exclusion list to ";a;b;" form so every entry can be matched
				// whole. Example: "cms.file;cms.news" becomes ";cms.file;cms.news;"; a missing
				// setting becomes ";", which matches nothing.
				if (!excluded.EndsWith(";"))
				{
					excluded += ";";
				}
				if (!excluded.StartsWith(";"))
				{
					excluded = ";"+excluded;
				}
				// InStr returns a 1-based position or 0. For class "CMS.News" it searches
				// ";cms.news;", finds it, and returns null, which the caller reports like a
				// success. Entries of the form "class.column" are used further down.
				if (Strings.InStr(excluded, ";"+className.ToLower()+";") != 0)
				{
					return result;
				}

				// Synchronize physical file content before updating the database
				if ((className.ToLower() == "cms.file") && (ds.Tables[0].Columns["filebinary"] != null))
				{
					// The file content arrives as Base64 text in the first row and is decoded
					// here.
					Byte[] bytes = Convert.FromBase64String(Convert.ToString(ds.Tables[0].Rows[0]["filebinary"]));

					// A column's type cannot change once it holds data, so the text column is
					// replaced by a byte[] column and the decoded bytes are stored back into the
					// row.
					ds.Tables[0].Columns.Remove("FileBinary");
					ds.Tables[0].Columns.Add(new DataColumn("FileBinary", System.Type.GetType("System.Byte[]")));
					ds.Tables[0].Rows[0]["FileBinary"] = bytes;						
				}

				// Store old alias path (in file approach the old aliaspath is used as a reference to a file)
				string oldAliasPath = null;
				// Uses OldAliasPath when that column exists and is non-empty, otherwise AliasPath;
				// e.g. a renamed page sends "/News/Old" as the old path and is found there.
				if ((ds.Tables[0].Columns["OldAliasPath"] != null) && (Convert.ToString(row["OldAliasPath"]) + "" != ""))
				{
					oldAliasPath = Convert.ToString(row["OldAliasPath"]);
				}
				else
				{
					oldAliasPath = Convert.ToString(row["AliasPath"]);
				}

				// Get existing document to update it
				TreeNode node = TreeProvider.SelectSingleNode(oldAliasPath, TreePathTypeEnum.DEFAULT, className);
				// No node of this class at the old path, so a new one is created under the parent
				// of the new AliasPath.
				if (node == null)
				{
					// Create document if not exists

					// Get parent node
					TreeNode parentNode = TreeProvider.SelectSingleNode(Functions.GetParentPath(Convert.ToString(row["AliasPath"])), TreePathTypeEnum.DEFAULT);
					// If parent node doesn't exists throw an error
					if (parentNode == null)
					{
						// A missing parent returns an error string without throwing.
						return ResMan.GetString("SyncServer.ErrorMissingParentNode");
					}

					// Create TreeNode based on DataRow
					bool usersPublished = false;
					// Copies every column that the incoming table also has, except the listed
					// identity, tree-position and user columns, which keep the new node's own
					// values.
					node = new TreeNode(className);
					foreach(DataColumn col in node.DataRow.Table.Columns)
					{
						// The flag skips the one column that directly follows a column named
						// "Published" in the node's table order; e.g. for columns Published, X, Y,
						// X is not copied and Y is.
						if (!usersPublished)
						{
							#region "Return TreeNode excluded columns to their original state"

							switch (col.ColumnName.ToLower())
							{
								case "nodeid":
								case "idpath":
								case "parentnodeid":
								case "nodelevel":
								case "foreignkeyvalue":
								case "checkedoutbyuserid":
								case "checkedoutversionhistoryid":
								case "publishedversionhistoryid":
								case "aclid":
								case "createdbyuserid":
								case "modifiedbyuserid":
								case "owneruserid":
									break;

								default:
									if (ds.Tables[0].Columns[col.ColumnName] != null)
									{
										node.SetValue(col.ColumnName, row[col.ColumnName]);
									}
									break;
							}
							
							#endregion
						}

						if (col.ColumnName.ToLower() == "published")
						{
							usersPublished = true;
						}
						else
						{
							usersPublished = false;
						}
					}

					// Insert new node
					node.DataRow.Table.TableName = className;
					// Inserts under the parent path the node derives from its copied values; the
					// table name must be the class name first.
					node.Insert(node.GetParentPath(TreePathTypeEnum.DEFAULT), TreePathTypeEnum.DEFAULT);

					try
					{
						// Friendly URL errors are ignored so they cannot fail an otherwise
						// completed insert.
						Functions.EnsureFriendlyURL(Convert.ToString(node.GetValue("AliasPath")));
					}
					catch (Exception)
					{
					}

					// Save file (if it is a file)
					if ((className.ToLower() == "cms.file") && (ds.Tables[0].Columns["filebinary"] != null))
					{
						// The file is written after the insert, from the FileBinary value copied
						// into the node.
						SaveFile(node);		
					}


					// For existing documents
				}
				else
				{
					bool usersPublished = false;
					// Same copy rules as for a new node, plus per-column exclusions: an entry such
					// as "cms.file.filename" keeps the local FileName.
					foreach(DataColumn col in node.DataRow.Table.Columns)
					{
						if (!usersPublished)
						{
							switch (col.ColumnName.ToLower())
							{
								case "nodeid":
								case "idpath":
								case "parentnodeid":
								case "nodelevel":
								case "foreignkeyvalue":
								case "checkedoutbyuserid":
								case "checkedoutversionhistoryid":
								case "publishedversionhistoryid":
								case "aclid":
								case "createdbyuserid":
								case "modifiedbyuserid":
								case "owneruserid":
									break;

								default:
									if (ds.Tables[0].Columns[col.ColumnName] != null)
									{
										if (Strings.InStr(excluded, ";"+className.ToLower()+"."+col.ColumnName.ToLower()+";") == 0)
										{
											node.SetValue(col.ColumnName, row[col.ColumnName]);
										}
									}
									break;
							}
						}
						if (col.ColumnName.ToLower() == "published")
						{
							usersPublished = true;
						}
						else
						{
							usersPublished = false;
						}
					}

					// Update document
                    node.DataRow.Table.TableName = className;
                    // Persists the copied values; the table name is set to the class name first,
                    // as for inserts.
                    node.Update(); 

					try
					{
						// When the alias path changed, the old path is passed along with the new
						// one.
						if (Convert.ToString(node.GetValue("AliasPath")) != oldAliasPath)
						{
							Functions.EnsureFriendlyURL(Convert.ToString(node.GetValue("AliasPath")), oldAliasPath);
						}
						else
						{
							Functions.EnsureFriendlyURL(Convert.ToString(node.GetValue("AliasPath")));
						}
					}
					catch (Exception)
					{
					}

					// Update file (if it is a file)
					if ((className.ToLower() == "cms.file") && (ds.Tables[0].Columns["filebinary"] != null))
					{
						// Rewrites the physical file after the database update.
						SaveFile(node);
					}
				}

				// Update relationships
				UpdateRelationships(node, ds.Tables["CMS_Relationships"]);
			}
			catch (Exception ex)
			{
				// Any failure, including a bad class, file or relationship step, is reported with
				// the exception message.
				result = ResMan.GetString("SyncServer.ErrorUpdateFailed") + ": " + ex.Message;
			}
			return result;
		}


		/// <summary>
		/// Save binary file to disk
		/// </summary>
		/// <param name="node">Tree node</param>
		private string SaveFile(TreeNode node)
		{
			string result = null;

			// Does nothing unless the node is a cms.file and its table has a FileBinary column.
			if ((node.ClassName.ToLower() == "cms.file") && (node.DataRow.Table.Columns["FileBinary"] != null))
			{
				string fileName = Convert.ToString(node.GetValue("fileName"));
				// Rejects names containing "\", "/" or ":" and names made only of spaces and dots,
				// such as "", "." or " .. ".
				if ((fileName.IndexOfAny(new char[] { '\\', '/', ':' }) >= 0) || (fileName.Trim(' ', '.') == ""))
				{
					throw new Exception("[SyncServer.SaveFile]: Invalid file name '" + fileName + "'.");
				}

				// The file goes into the folder that Functions maps from the alias path, joined
				// with a backslash.
				string filePath = Functions.GetFileFolderPath(Convert.ToString(node.GetValue("AliasPath"))) + @"\" + fileName;

				// Synchronize physical file
				if (File.Exists(filePath))
				{
					// Deleting first means OpenOrCreate starts from an empty file, so no bytes
					// from a longer old file remain.
					File.Delete(filePath);
				}

				// Create missing directory if necessary
				DirectoryHelper.EnsureDiskPath(filePath, null);

				// Create physical file
				FileStream fs = new FileStream(filePath, FileMode.OpenOrCreate);
				// Writes FileSize bytes from FileBinary; a FileSize larger than the array makes
				// Write throw.
				fs.Write((byte[])node.GetValue("FileBinary"), 0, Convert.ToInt32(node.GetValue("FileSize")));	

				// Close your connection to the physical file
				fs.Close();
			}

			// Always null; failures surface as exceptions to UpdateDocument.
			return result;
		}


		/// <summary>
		/// Delete document
		/// </summary>
		/// <param name="documentData">Synchronization task data (XML representation of the DataRow)</param>
		private string DeleteDocument(string documentData)
		{
			string result = null;

			if (documentData==null)
			{
				return ResMan.GetString("SyncServer.ErrorMissingDocumentData");
			}

			try
			{
				DataSet ds = GetDataSet(documentData);
							
				DataRow row = ds.Tables[0].Rows[0];
				// Looks the node up by AliasPath alone, without the class; a missing node is
				// treated as already deleted and returns null.
				TreeNode node = TreeProvider.SelectSingleNode(Convert.ToString(row["AliasPath"]), TreePathTypeEnum.DEFAULT);
				if (node != null)
				{
					node.Delete();
					try
					{
						// The alias is read from the in-memory node after deletion, and friendly
						// URL errors are ignored.
						Functions.DeleteFriendlyURL(Convert.ToString(node.GetValue("AliasPath")));
					}
					catch (Exception)
					{
					}
				}
			}
			catch (Exception ex)
			{
				result = ResMan.GetString("SyncServer.ErrorDeleteFailed") +": "+ ex.Message;
			}
			return result;
		}

		
		/// <summary>
		/// Move document
		/// </summary>
		/// <param name="documentData">Synchronization task data (XML representation of the DataRow)</param>
		private string MoveDocument(string documentData)
		{
			string result = null;

			if (documentData==null)
			{
				return ResMan.GetString("SyncServer.ErrorMissingDocumentData");
			}

			try
			{
				DataSet ds = GetDataSet(documentData);

				DataRow row = ds.Tables[0].Rows[0];
				
				// Get old document
				TreeNode node = TreeProvider.SelectSingleNode(Convert.ToString(row["OldAliasPath"]), TreePathTypeEnum.DEFAULT);
				// If the document does not exist at its old path, the task is handled as a full
				// update, which creates it under the new parent.
				if (node == null)
				{
					return UpdateDocument(documentData);
				}

				// Moves the node under the parent of the new AliasPath; other column values in the
				// task are not applied here.
				node = TreeProvider.MoveNode(Convert.ToString(row["OldAliasPath"]), Functions.GetParentPath(Convert.ToString(row["AliasPath"])), TreePathTypeEnum.DEFAULT);

				try
				{
					// Updates the friendly URL from the old path to the node's path after the
					// move; errors are ignored.
					Functions.EnsureFriendlyURL(Convert.ToString(node.GetValue("AliasPath")), Convert.ToString(row["OldAliasPath"]));
				}
				catch (Exception)
				{
				}
			}
			catch (Exception ex)
			{
				result = ResMan.GetString("SyncServer.ErrorMoveFailed") + ": " + ex.Message;
			}
			return result;
		}


        /// <summary>
        /// Updates document's relationships.
        /// </summary>
        /// <param name="node">New node</param>
        /// <param name="newRelationships">Node relationships</param>
        private string UpdateRelationships(TreeNode node, DataTable newRelationships)
        {
            // Parameter arrays hold name and value per row; the third slot is not set in this
            // file.
            GeneralConnection gc = new GeneralConnection();
            object[,] prms = new object[1, 3];
            prms[0, 0] = "@NodeID";
            prms[0, 1] = Convert.ToInt32(node.GetValue("NodeID"));

            // Loads the node's current relationships; rows are expected to carry the target's
            // AliasPath and the RelationshipName.
            DataSet ds = gc.ExecuteQuery("CMS.Relationship.SelectRelationshipsSync", prms);
            DataTable relationships = null;

            // An empty or missing result is treated as no existing relationships.
            if ((ds != null) && (ds.Tables.Count != 0) && (ds.Tables[0].Rows.Count != 0))
            {
                relationships = ds.Tables[0];
            }

            // Remove deleted relationships
            if (relationships != null)
            {
                foreach (DataRow dr in relationships.Rows)
                {


                    DataRow[] selectedRelationships = null;

                    // When no CMS_Relationships table was sent, nothing matches, so every existing
                    // relationship whose target is found locally is removed.
                    if (newRelationships != null)
                    {
                        // Matches on both target path and name; single quotes are doubled for the
                        // Select expression, e.g. O'Brien becomes 'O''Brien'.
                        selectedRelationships = newRelationships.Select("AliasPath='" + Convert.ToString(dr["AliasPath"]).Replace("'", "''") + "' AND RelationshipName='" + Convert.ToString(dr["RelationshipName"]).Replace("'", "''") + "'");
                    }

                    // Remove relationship
                    if ((selectedRelationships == null) || (selectedRelationships.Length == 0))
                    {
                        // Get node
                        TreeNode rightNode = TreeProvider.SelectSingleNode(Convert.ToString(dr["AliasPath"]), TreePathTypeEnum.DEFAULT);
                        // Relationships whose target no longer exists locally are left untouched.
                        if (rightNode != null)
                        {
                            DeleteRelationship(node, Convert.ToString(dr["RelationshipName"]), rightNode);
                        }
                    }
                }
            }

            // Add missing relationships
            if (newRelationships != null)
            {
                foreach (DataRow dr in newRelationships.Rows)
                {
                    DataRow[] selectedRelationships = null;
                    
                    if (relationships != null)
                    {
                        // The mirror check: incoming relationships not already present are added.
                        selectedRelationships = relationships.Select("AliasPath='" + Convert.ToString(dr["AliasPath"]).Replace("'", "''") + "' AND RelationshipName='" + Convert.ToString(dr["RelationshipName"]).Replace("'", "''") + "'");
                    }

                    // Add relationship
                    if ((selectedRelationships == null) || (selectedRelationships.Length == 0))
                    {
                        // Get node
                        TreeNode rightNode = TreeProvider.SelectSingleNode(Convert.ToString(dr["AliasPath"]), TreePathTypeEnum.DEFAULT);
                        // Incoming relationships to targets absent locally are skipped.
                        if (rightNode != null)
                        {
                            AddRelationship(node, Convert.ToString(dr["RelationshipName"]), rightNode);
                        }
                    }
                }
            }
            // Always null; errors surface as exceptions to UpdateDocument.
            return null;
        }
        

        /// <summary>
        /// Adds  relationship.
        /// </summary>
        /// <param name="leftNode">Left node to add the relationship from</param>
        /// <param name="relationshipName">Relationship name to add</param>
        /// <param name="rightNode">Right node to add the relationship to</param>
        private string AddRelationship(TreeNode leftNode, string relationshipName, TreeNode rightNode)
        {
            GeneralConnection gc = new GeneralConnection();
            object[,] prms = new object[1, 3];
            prms[0, 0] = "@RelationshipName";
            prms[0, 1] = relationshipName;
            // Resolves the relationship name to its id; an unknown name returns without adding
            // anything.
            DataSet ds = gc.ExecuteQuery("cms.relationshipname.selectbyrelationshipname", prms);

            int relationshipNameId = 0;

            if ((ds != null) && (ds.Tables.Count > 0) && (ds.Tables[0].Rows.Count > 0))
            {
                relationshipNameId = Convert.ToInt32(ds.Tables[0].Rows[0]["RelationshipNameID"]);
            }
            else
            {
                return null;
            }

            // The same three parameters serve both the existence check and the insert.
            prms = new object[3, 3];
            prms[0, 0] = "@LeftNodeID";
            prms[0, 1] = Convert.ToInt32(leftNode.GetValue("NodeID"));
            prms[1, 0] = "@RightNodeID";
            prms[1, 1] = Convert.ToInt32(rightNode.GetValue("NodeID"));
            prms[2, 0] = "@RelationshipNameID";
            prms[2, 1] = relationshipNameId;

            ds = gc.ExecuteQuery("cms.relationship.selectrecord", prms);
            // An existing record stops the insert, so repeated tasks do not create duplicates.
            if ((ds != null) && (ds.Tables.Count > 0) && (ds.Tables[0].Rows.Count > 0))
            {
                return null;
            }

            gc.ExecuteQuery("cms.relationship.insert", prms);
            return null;
        }


        /// <summary>
        /// Removes  relationship.
        /// </summary>
        /// <param name="leftNode">Left node to remove the relationship from</param>
        /// <param name="relationshipName">Relationship name to remove</param>
        /// <param name="rightNode">Right node to remove the relationship to</param>
        private string DeleteRelationship(TreeNode leftNode, string relationshipName, TreeNode rightNode)
        {
            GeneralConnection gc = new GeneralConnection();
            object[,] prms = new object[1, 3];
            prms[0, 0] = "@RelationshipName";
            prms[0, 1] = relationshipName;
            // Resolves the relationship name to its id; an unknown name returns without deleting
            // anything.
            DataSet ds = gc.ExecuteQuery("cms.relationshipname.selectbyrelationshipname", prms);

            int relationshipNameId = 0;

            if ((ds != null) && (ds.Tables.Count > 0) && (ds.Tables[0].Rows.Count > 0))
            {
                relationshipNameId = Convert.ToInt32(ds.Tables[0].Rows[0]["RelationshipNameID"]);
            }
            else
            {
                return null;
            }

            prms = new object[3, 3];
            prms[0, 0] = "@LeftNodeID";
            prms[0, 1] = Convert.ToInt32(leftNode.GetValue("NodeID"));
            prms[1, 0] = "@RightNodeID";
            prms[1, 1] = Convert.ToInt32(rightNode.GetValue("NodeID"));
            prms[2, 0] = "@RelationshipNameID";
            prms[2, 1] = relationshipNameId;

            // Deletes without first checking that the record exists.
            gc.ExecuteQuery("cms.relationship.delete", prms);
            return null;
        }
        

        /// <summary>
		/// Transforms XML data into System.Data.DataSet
		/// </summary>
		/// <param name="documentData">Document data</param>
		private DataSet GetDataSet(string documentData)
		{
			DataSet ds = null;
			try
			{	
				// Parse the document and create a new dataset
				XmlParserContext context = new XmlParserContext(null, null, null, XmlSpace.None);
				// Parses the string as element content, so the payload is an XML fragment rather
				// than a full document.
				XmlTextReader xmlReader = new XmlTextReader(documentData, XmlNodeType.Element, context);
				// A null resolver stops the reader from fetching external entities or DTDs.
				xmlReader.XmlResolver = null;

				ds = new DataSet();
				// ReadXml infers tables and columns from the elements, so all incoming values are
				// strings until converted.
				ds.ReadXml(xmlReader);
			}
			catch
			{
				// Any parse error yields null instead of an exception.
				return null;
			}
			return ds;
		}
		
		#endregion
	}

	/// <summary>
	/// Web service authorization class
	/// </summary>
	public class WebServiceAuthorization : UsernameTokenManager
	{
		/// <summary>
		/// Returns the password the framework compares with the token's password; a null token
		/// throws.
		/// </summary>
		protected override string AuthenticateToken(UsernameToken token) 
		{
			if(token == null) 
			{
				throw new ArgumentNullException();
			}

			string username = ConfigurationSettings.AppSettings["CMSStagingServiceUsername"];
			string password = ConfigurationSettings.AppSettings["CMSStagingServicePassword"];
			
			string result = "";
			// A mismatched username returns an empty string as the expected password.
			if(username == token.Username) 
			{
				// Get SHA1 hash of the password
				System.Security.Cryptography.SHA1CryptoServiceProvider hashAlg = new System.Security.Cryptography.SHA1CryptoServiceProvider();
				
				// The configured password is hashed as UTF-16 bytes with SHA1 and Base64-encoded,
				// so the client's password must equal that hash text. A missing password setting
				// makes GetBytes throw.
				byte[] uniBytes = System.Text.Encoding.Unicode.GetBytes(password);
				byte[] shaBytes = hashAlg.ComputeHash(uniBytes);

				// Convert the hash value to base64 string
				result = System.Convert.ToBase64String(shaBytes);
			}
			return result;
		}
	}
}
