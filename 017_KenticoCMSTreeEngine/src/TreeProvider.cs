/*
 * Reads and changes a tree of documents stored in a database: it selects single nodes or sets of
 * nodes by ID path, alias path or name path, copies and moves subtrees, and runs keyword searches
 * across document classes. Every query goes through the lazily created Connection, either as a
 * named query such as "CMS.Tree.SelectByPath" with a parameter array, or as "<class>.SelectByPath"
 * with a hand-built WHERE clause. When CombineWithDefaultCulture is on, alias path lookups are
 * retried or widened under the default culture's first path segment. FilterOutLocalizedVersions
 * then drops default-culture rows that have a counterpart in the preferred culture. CopyNode and
 * MoveNode open a connection and a transaction only when none is active, and they close or commit
 * only what they opened themselves.
 */
using System;
using System.Data;
using System.Configuration;

using Microsoft.VisualBasic;

using Kentico.CMS.DataEngine;
using Kentico.LicenseProvider;


namespace Kentico.CMS.TreeEngine {
public class TreeProvider {
	protected const int MAXNAMEALIASLENGTH = 30;
	protected GeneralConnection mConnection;
	/// <summary>
	/// Defaults to 0. InitializeMe may set it from the CMSDefaultUserID setting, and the userID
	/// constructors then overwrite that value. Search applies permission filtering only when this
	/// value is above 0.
	/// </summary>
	protected int mUserID;
	protected string mUserName;
	protected TreeSecurityProvider mSecurityProvider;

	/// <summary>
	/// Cached form of the setting: "" means the configuration has not been read yet, "true" means
	/// on, and any other text means off.
	/// </summary>
	protected string mCombineWithDefaultCulture = "";
	public virtual bool CombineWithDefaultCulture {
		get {
			// Appending "" turns a null field into "", so null also triggers a fresh read of the
			// configuration.
			if (mCombineWithDefaultCulture + "" == "") {
				//Indirect setting
				if ((ConfigurationManager.AppSettings["CMSCombineWithDefaultCulture"] != null) && (ConfigurationManager.AppSettings["CMSCombineWithDefaultCulture"] + "" != "")) {
					// Lower-cased before caching, so "True" or "TRUE" in the configuration count
					// as on. Any other text, such as "yes", is cached as it is and reads as off.
					mCombineWithDefaultCulture = ConfigurationManager.AppSettings["CMSCombineWithDefaultCulture"].ToLower();
				} else {
					// Caching "false" means that a missing or empty setting is looked up only once
					// per instance.
					mCombineWithDefaultCulture = "false";
				}
			}
			if (mCombineWithDefaultCulture == "true") {
				return true;
			} else {
				return false;
			}
		}
		set {
			// Once set, the field is never empty again, so the configuration value is ignored for
			// the rest of this instance's life.
			if (value) {
				mCombineWithDefaultCulture = "true";
			} else {
				mCombineWithDefaultCulture = "false";
			}
		}
	}

	protected string mPreferredCultureCode = "";
	protected string mUseMultilingualSupport = "";

	public virtual GeneralConnection Connection {
		get {
			// Created on first use. The constructor that takes a connection fills the field
			// directly, so no default connection is made in that case. Assigning null makes the
			// next read create a fresh connection.
			if (mConnection == null) {
				mConnection = new GeneralConnection();
			}
			return mConnection;
		}
		set {
			mConnection = value;
		}
	}
        
	public virtual int UserID {
		get {
			return mUserID;
		}
		set {
			mUserID = value;
		}
	}

	public virtual TreeSecurityProvider SecurityProvider {
		get {
			// Created on first use and bound to this provider. Search uses it to filter results by
			// read permission.
			if (mSecurityProvider == null) {
				mSecurityProvider = new TreeSecurityProvider(this);
			}
			return mSecurityProvider;
		}
		set {
			mSecurityProvider = value;
		}
	}
		
	/// <summary>
	/// Entries are delimited by semicolons, with one at each end, so a lookup of ";name;" matches
	/// whole entries only. For example, ";cms.news;" does not match inside ";cms.newsletter;". The
	/// entries are lower case, so callers must lower-case the name before the lookup.
	/// </summary>
	private string cEXPRESSEDITIONCLASSNAMES = @";cms.article;cms.culture;cms.folder;cms.jobopening;cms.news;cms.menuitem;cms.product;cms.root;mobilestore.phone;cms.file;cms.newsletter;cms.newslettercontainer;cms.newsletterissue;";
		
	public TreeProvider() {
		InitializeMe();
	}
		
	public TreeProvider(int userID) {
		// InitializeMe runs first, so the explicit userID wins over the configured default.
		InitializeMe();
		mUserID = userID;
	}
		
	public TreeProvider(int userID, GeneralConnection connection) {
		InitializeMe();
		mUserID = userID;
		mConnection = connection;
	}
		
	/// <summary>
	/// Works in two steps. "cms.tree.select" finds the IDPath for the ID, and the path overload
	/// then loads the node. Returns null when no row matches; only the first row is used.
	/// </summary>
	public virtual TreeNode SelectSingleNode(int nodeId) {
		DataSet ds = null;
		object[,] paramsIdent = new object[1,3];

		TreeNode result = null;

		//get the IDPath for the given node Id
		paramsIdent[0,0] = "@ID";
		paramsIdent[0,1] = nodeId;

		ds = Connection.ExecuteQuery("cms.tree.select", paramsIdent);
		if (ds.Tables[0].Rows.Count > 0) {
			result = SelectSingleNode(Convert.ToString(ds.Tables[0].Rows[0]["IDPath"]), TreePathTypeEnum.IDPath);
		}
		return result;
	}
		
	/// <summary>
	/// First finds the node's ClassName through "CMS.Tree.SelectByPath". It then calls the
	/// class-specific overload, which loads the node with its class columns. Returns null when
	/// neither the path nor its default-culture variant exists.
	/// </summary>
	public virtual TreeNode SelectSingleNode(string path, TreePathTypeEnum pathType) {
		pathType = GetPathType(path, pathType);
		DataSet ds = null;

		string className = null;

		TreeNode result = null;

		object[,] paramsIdent = new object[2,3];

		paramsIdent[0,0] = "@Path";
		paramsIdent[0,1] = path;
		paramsIdent[1,0] = "@PathType";
		paramsIdent[1,1] = pathType;

		ds = Connection.ExecuteQuery("CMS.Tree.SelectByPath", paramsIdent);

		// Because | binds tighter than && in C#, this reads as (no table or no rows) AND culture
		// combining is on AND the path is an alias path.
		if (ds.Tables.Count == 0 | (ds.Tables.Count > 0 && ds.Tables[0].Rows.Count == 0) && CombineWithDefaultCulture && pathType == TreePathTypeEnum.AliasPath) {
			if (path == null || "" + path == "") {
				paramsIdent[0, 1] = "/" + GetDefaultCultureCode();
			} else {
				// Swaps the first segment for the default culture. Example: "/de-de/news/a" gives
				// Split('/')[1] = "de-de" (length 5), so Substring(6) is "/news/a", and the result
				// is "/en-us/news/a" when the default code is "en-us". An empty path becomes just
				// "/en-us".
				paramsIdent[0,1] = "/" + GetDefaultCultureCode() + path.Substring(path.Split('/')[1].Length + 1);
			}
			ds = Connection.ExecuteQuery("CMS.Tree.SelectByPath", paramsIdent);
		}

		if (ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0) {
			className = Convert.ToString(ds.Tables[0].Rows[0]["ClassName"]);

			// Passes the original path, not the rewritten one. The class overload repeats the same
			// default-culture fallback by itself.
			result = SelectSingleNode(path, pathType, className);
		}

		return result;
	}
		
	public virtual TreeNode SelectSingleNode(string path, TreePathTypeEnum pathType, string className) {
		return SelectSingleNode(path, pathType, className, false);
	}

	/// <summary>
	/// Loads one node with all columns of the given class, optionally only when it is published.
	/// Returns a TreeNode built from the first matching row, or null.
	/// </summary>
	public virtual TreeNode SelectSingleNode(string path, TreePathTypeEnum pathType, string className, bool selectOnlyPublished) {
		pathType = GetPathType(path, pathType);
		DataSet ds = null;

		TreeNode result = null;

		string where = null;

		// An empty or whitespace class name sends the call to the two-argument overload, which
		// looks up the class name and comes back here with it.
		if (("" + Strings.Trim(className + "")) == "") {
			return SelectSingleNode(path, pathType);
		}

		//Get into the proper environment
		if ((Strings.InStr(this.cEXPRESSEDITIONCLASSNAMES, ";" + className.ToLower() + ";", Microsoft.VisualBasic.CompareMethod.Binary) == 0) & (LicenseManager.GetProductCode() == "CX")) {
			throw new Exception("Kentico.CMS.TreeProvider.SelectSingleNode: You cannot use class name \"" + className + "\" with Kentico CMS Express Edition.");
		}

		// Doubling single quotes keeps the path inside the SQL string literal. Alias and name
		// paths are compared as N'' Unicode literals, while ID paths use a plain literal.
		switch (pathType) {
			case TreePathTypeEnum.IDPath:
				where = " IDPath = '" + path.Replace("'", "''") + "'";
				break;
			case TreePathTypeEnum.AliasPath:
				where = " AliasPath = N'" + path.Replace("'", "''") + "'";
				break;
			case TreePathTypeEnum.NamePath:
				where = " NamePath = N'" + path.Replace("'", "''") + "'";
				break;
		}

		// Wrapping the path clause in parentheses keeps the AND applied to the whole condition.
		if (selectOnlyPublished) {
			where = " ( " + where + " ) AND published = 1 ";
		}

		// The class-specific "<class>.SelectByPath" query receives no parameters, the WHERE
		// clause, and "1" as its last argument.
		ds = Connection.ExecuteQuery(className + ".SelectByPath", null, where, "1");

		// Same precedence reading as in the two-argument overload: retry only for an empty result,
		// with culture combining on, for an alias path.
		if (ds.Tables.Count == 0 | (ds.Tables.Count > 0 && ds.Tables[0].Rows.Count == 0) && CombineWithDefaultCulture && pathType == TreePathTypeEnum.AliasPath) {
			if (path == null || "" + path == "") {
				where = " AliasPath = N'/" + GetDefaultCultureCode().Replace("'", "''") + "'";
			} else {
				where = " AliasPath = N'/" + GetDefaultCultureCode().Replace("'", "''") + path.Substring(path.Split('/')[1].Length + 1).Replace("'", "''") + "'";
			}

			if (selectOnlyPublished) {
				where = " ( " + where + " ) AND published = 1 ";
			}
			ds = Connection.ExecuteQuery(className + ".SelectByPath", null, where, "1");
		}

		if (ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0) {
			// The result table is renamed to the lower-case class name before the TreeNode is
			// built from its first row.
			ds.Tables[0].TableName = (className + "").ToLower();
			result = new TreeNode(ds.Tables[0].Rows[0], className, this);
		}
		return result;
	}
		
	/// <summary>
	/// Tree-only columns, no class data. With culture combining on an alias path, it matches the
	/// pattern both as given and under the default culture, orders by AliasPath, and lets
	/// FilterOutLocalizedVersions keep the preferred-culture rows. Otherwise it runs the
	/// parameterized path query.
	/// </summary>
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType) {
		pathType = GetPathType(path, pathType);
		DataSet ds = null;

		object[,] paramsIdent = new object[2,3];
		string where = null;

		// The non-short-circuit & reads CombineWithDefaultCulture even for ID and name paths.
		if ((pathType == TreePathTypeEnum.AliasPath) & CombineWithDefaultCulture) {
			where = " (AliasPath LIKE N'" + path.Replace("'", "''") + "') or (AliasPath LIKE N'/" + GetDefaultCultureCode().Replace("'", "''") + path.Substring(path.Split('/')[1].Length + 1).Replace("'", "''") + "') ";

			ds = Connection.ExecuteQuery("CMS.Tree.selecttreebypath", null, where, " AliasPath ");

			// The preferred culture is the first path segment, for example "de-de" from
			// "/de-de/news/%".
			ds = FilterOutLocalizedVersions(ds, path.Split('/')[1]);
		} else {
			paramsIdent[0,0] = "@Path";
			paramsIdent[0,1] = path;
			paramsIdent[1,0] = "@PathType";
			paramsIdent[1,1] = pathType;

			ds = Connection.ExecuteQuery("CMS.Tree.SelectByPath", paramsIdent);
		}

		// Both branches assume at least one table comes back; the table is always named
		// "cms.tree".
		ds.Tables[0].TableName = "cms.tree";
		return ds;
	}
		
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string className) {
		// Empty where and orderBy fall back to the defaults in the main overload, and -1 means no
		// level limit.
		return SelectNodes(path, pathType, className, "", "", -1);
	}
		
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string[] classNames) {
		return SelectNodes(path, pathType, classNames, "", "", -1);
	}
		
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string className, string where) {
		return SelectNodes(path, pathType, className, where, "", -1);
	}
		
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string[] classNames, string where) {
		return SelectNodes(path, pathType, classNames, where, "", -1);
	}
		
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string className, string where, string orderBy) {
		return SelectNodes(path, pathType, className, where, orderBy, -1);
	}
		
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string[] classNames, string where, string orderBy) {
		return SelectNodes(path, pathType, classNames, where, orderBy, -1);
	}
		
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string className, string where, string orderBy, int maxRelativeLevel) {
		return SelectNodes(path, pathType, className, where, orderBy, maxRelativeLevel, false);
	}
		
	/// <summary>
	/// The main single-class selection. The path is used as a LIKE pattern, so "/news/%" selects
	/// the descendants of /news. It returns one table named after the lower-case class, or
	/// "cms.tree" when no class is given.
	/// </summary>
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string className, string where, string orderBy, int maxRelativeLevel, bool selectOnlyPublished) {
		pathType = GetPathType(path, pathType);
		DataSet ds = null;
		string pathWhere = null;
		string nameOfDataSource = null;

		int maxLevel = 0;
		int relativeLevel = 0;

		//Check the property values and whether they exist		 
		if (("" + Strings.Trim(className + "")) == "") {
			// No class name means tree-only columns through "cms.tree.SelectTreeByPath".
			nameOfDataSource = "cms.tree";
		} else {
			nameOfDataSource = className + "";
		}
		if (("" + orderBy) == "") {
			// Results are ordered by NodeName unless the caller gives an order.
			orderBy = "NodeName";
		}

		switch (pathType) {
			case TreePathTypeEnum.IDPath:
				if ("" + where == "") {
					// With start 1 and count -1, Strings.Replace doubles every single quote, not
					// just the first.
					pathWhere = " IDPath LIKE '" + Strings.Replace(path, "'", "''", 1, -1, CompareMethod.Binary) + "'";
				} else {
					pathWhere = " (IDPath LIKE '" + Strings.Replace(path, "'", "''", 1, -1, CompareMethod.Binary) + "') AND (" + where + ") ";
				}
				break;
			case TreePathTypeEnum.AliasPath:
				if (CombineWithDefaultCulture) {
					// Same first-segment rewrite as in SelectSingleNode, OR-ed with the path as
					// given, so nodes from both cultures are fetched and filtered after the query.
					pathWhere = " (AliasPath LIKE N'" + path.Replace("'", "''") + "') or (AliasPath LIKE N'/" + GetDefaultCultureCode().Replace("'", "''") + path.Substring(path.Split('/')[1].Length + 1).Replace("'", "''") + "') ";
				} else {
					pathWhere = " (AliasPath LIKE N'" + path.Replace("'", "''") + "') ";
				}
				if ("" + where != "") {
					// The caller's condition is AND-ed in parentheses, so an OR inside either part
					// keeps its grouping.
					pathWhere = " (" + pathWhere + ") AND (" + where + ") ";
				}
				break;
			case TreePathTypeEnum.NamePath:
				if ("" + where == "") {
					pathWhere = " NamePath LIKE N'" + Strings.Replace(path, "'", "''", 1, -1, CompareMethod.Binary) + "'";
				} else {
					pathWhere = " (NamePath LIKE N'" + Strings.Replace(path, "'", "''", 1, -1, CompareMethod.Binary) + "') AND (" + where + ") ";
				}
				break;
		}

		//Get relative Level
		maxLevel = path.Split('/').GetUpperBound(0);

		if (maxRelativeLevel >= 0) {
			//Get maximum level for database
			relativeLevel = maxLevel + maxRelativeLevel - 1;

			//build WHERE
			pathWhere = " ( " + pathWhere + " )  AND (NodeLevel <= '" + relativeLevel + "') ";
		}
		if (selectOnlyPublished) {
			// Applied after the level limit, so the published condition wraps the whole clause.
			pathWhere = " ( " + pathWhere + " ) AND ( published = 1) ";
		}
		//build WHERE
		if ((Strings.Trim(Strings.LCase(nameOfDataSource)) == "cms.tree")) {
			ds = Connection.ExecuteQuery(nameOfDataSource + ".SelectTreeByPath", null, pathWhere, orderBy);
		} else {
			ds = Connection.ExecuteQuery(nameOfDataSource + ".SelectByPath", null, pathWhere, orderBy);
		}

		if (pathType == TreePathTypeEnum.AliasPath && CombineWithDefaultCulture) {
			// Runs after the query because it must see the rows of both cultures together.
			ds = FilterOutLocalizedVersions(ds, path.Split('/')[1]);
		}
		// Each class gets a distinct table name, which the multi-class overload needs when it adds
		// the tables to one DataSet.
		ds.Tables[0].TableName = Strings.LCase(nameOfDataSource);
		return ds;
	}
		
	/// <summary>
	/// Limits the selection to nodes linked with relationshipWithNodeId through the named
	/// relationship. When the given node is on the left side, the right-side node IDs are returned;
	/// otherwise the left-side ones are.
	/// </summary>
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string className, string where, string orderBy, int maxRelativeLevel, bool selectOnlyPublished, int relationshipWithNodeId, string relationshipName, bool relatedNodeIsOnTheLeftSide) {
		// supplementary where condition - returns only nodes which are related with the given node via the given relationship
		string relationShipWhere = null;
			
		if (relatedNodeIsOnTheLeftSide) {
			relationShipWhere = " nodeid in (select rightnodeid from cms_relationship left join cms_relationshipname on cms_relationshipname.relationshipnameid = cms_relationship.relationshipnameid where cms_relationshipname.relationshipname = '" + relationshipName.Replace("'", "''") + "' AND leftnodeid = " + relationshipWithNodeId + ") ";
		} else {
			relationShipWhere = " nodeid in (select leftnodeid from cms_relationship left join cms_relationshipname on cms_relationshipname.relationshipnameid = cms_relationship.relationshipnameid where cms_relationshipname.relationshipname = '" + relationshipName.Replace("'", "''") + "' AND rightnodeid = " + relationshipWithNodeId + ") ";
		}

		// An existing condition is kept and AND-ed with the relationship subquery; an empty one is
		// replaced by it.
		if (where != null && "" + where != "") {
			where = "( " + where + " ) AND ( " + relationShipWhere + " )";
		} else {
			where = relationShipWhere;
		}

		return SelectNodes(path, pathType, className, where, orderBy, maxRelativeLevel, selectOnlyPublished);
	}
		
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string[] classNames, string where, string orderBy, int maxRelativeLevel) {
		return SelectNodes(path, pathType, classNames, where, orderBy, maxRelativeLevel, false);
	}
		
	/// <summary>
	/// Null classNames gives one tree-only table. Otherwise each class adds one table, named after
	/// its lower-case class. An empty array returns a DataSet with no tables.
	/// </summary>
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string[] classNames, string where, string orderBy, int maxRelativeLevel, bool selectOnlyPublished) {
		DataSet ds = new DataSet();

		int cnt = 0;

		if (classNames == null) {
			ds = SelectNodes(path, pathType, "", where, orderBy, maxRelativeLevel, selectOnlyPublished);
		} else {
			//loop trough all classnames
			for (cnt = classNames.GetLowerBound(0); cnt <= classNames.GetUpperBound(0); cnt++) {
				// A DataTable can belong to only one DataSet, so each result is copied before it
				// is added. Table names must be distinct, so each class name should appear once.
				ds.Tables.Add(SelectNodes(path, pathType, classNames[cnt], where, orderBy, maxRelativeLevel, selectOnlyPublished).Tables[0].Copy());
			}
		}
		return ds;
	}
		
	/// <summary>
	/// Builds the same relationship subquery as the single-class version, then queries each class
	/// with it.
	/// </summary>
	public virtual DataSet SelectNodes(string path, TreePathTypeEnum pathType, string[] classNames, string where, string orderBy, int maxRelativeLevel, bool selectOnlyPublished, int relationshipWithNodeId, string relationshipName, bool relatedNodeIsOnTheLeftSide) {
		// supplementary where condition - returns only nodes which are related with the given node via the given relationship
		string relationShipWhere = null;
			
		if (relatedNodeIsOnTheLeftSide) {
			relationShipWhere = " nodeid in (select rightnodeid from cms_relationship left join cms_relationshipname on cms_relationshipname.relationshipnameid = cms_relationship.relationshipnameid where cms_relationshipname.relationshipname = '" + relationshipName.Replace("'", "''") + "' AND leftnodeid = " + relationshipWithNodeId + ") ";
		} else {
			relationShipWhere = " nodeid in (select leftnodeid from cms_relationship left join cms_relationshipname on cms_relationshipname.relationshipnameid = cms_relationship.relationshipnameid where cms_relationshipname.relationshipname = '" + relationshipName.Replace("'", "''") + "' AND rightnodeid = " + relationshipWithNodeId + ") ";
		}

		if (where != null && "" + where != "") {
			where = "( " + where + " ) AND ( " + relationShipWhere + " )";
		} else {
			where = relationShipWhere;
		}

		return SelectNodes(path, pathType, classNames, where, orderBy, maxRelativeLevel, selectOnlyPublished);
	}
		
	public virtual TreeNode CopyNode(string sourcePath, string targetPath, TreePathTypeEnum pathType) {
		// Copies the whole subtree by default.
		return CopyNode(sourcePath, targetPath, pathType, true);
	}
		
	/// <summary>
	/// Copies the source node, and optionally its descendants, under the target node inside one
	/// transaction. It duplicates each class data row and inserts new tree rows with rewritten
	/// paths, levels, parents and ACLID. Returns the new top node, or null when the paths are equal
	/// or either node is missing.
	/// </summary>
	public virtual TreeNode CopyNode(string sourcePath, string targetPath, TreePathTypeEnum pathType, bool includeChildNodes) {
		bool hasConnection = false;
		bool hasTransaction = false;

		DataSet ds = null;
		DataSet ds2 = null;

		DataRow dr = null;

		object[,] paramsIdent = new object[1,3];

		int cnt = 0;

		string sourceIDPath = null;
		string sourceAliasPath = null;
		string sourceNamePath = null;

		string targetIDPath = null;
		string targetAliasPath = null;
		string targetNamePath = null;

		TreeNode sourceNode = null;
		TreeNode targetNode = null;
		// newNode - the real copy of documents with actual version-info
		TreeNode newNode = null;

		object[,] paramsMyNodeColumns = null;
		object[,] paramsKeys = null;
		object[,] paramsTree = null;
		object myObject = null;

		DataSet dsTree = null;
		object[,] paramsTreeIdent = new object[1,3];

		string currentAliasPath = null;
		string currentNamePath = null;
		string sourceCompleteID = null;
		string sourceCompleteAlias = null;
		string sourceCompleteName = null;

		int newNodeID = 0;

		//Get the values
		string[,] path = null;

		int topNodeId = 0;
		int aclIdOfNewSubStart = 0;

		//Test the values of given paths
		if (Strings.LCase(Strings.Trim((sourcePath + ""))) == Strings.LCase(Strings.Trim((targetPath + "")))) {
			//Cancel copying
			return null;
		}

		//Test the connection
		if (Connection.DataConnection.IsOpen()) {
			hasConnection = false;
		} else {
			Connection.DataConnection.Open();
			hasConnection = true;
		}

		//Test the transaction
		if (Connection.DataConnection.IsTransaction()) {
			// An existing transaction is joined as it is, and its commit or rollback is left to
			// its owner.
			hasTransaction = false;
		} else {
			Connection.DataConnection.BeginTransaction();
			hasTransaction = true;
		}


		try {
			//Test the source path
			sourceNode = SelectSingleNode(sourcePath, pathType);
			// A missing source undoes only what this method started before returning null.
			if (sourceNode == null) {
				if (hasTransaction) {
					Connection.DataConnection.RollbackTransaction();
				}
				if (hasConnection) {
					Connection.DataConnection.Close();
				}
				return null;
			}

			sourceIDPath = Convert.ToString(sourceNode.GetValue("IDPath"));
			sourceAliasPath = Convert.ToString(sourceNode.GetValue("AliasPath"));
			sourceNamePath = Convert.ToString(sourceNode.GetValue("NamePath"));

			//Test the target path
			targetNode = SelectSingleNode(targetPath, pathType);
			if (targetNode == null) {
				if (hasTransaction) {
					Connection.DataConnection.RollbackTransaction();
				}
				if (hasConnection) {
					Connection.DataConnection.Close();
				}
				return null;
			}

			targetIDPath = Convert.ToString(targetNode.GetValue("IDPath"));
			targetAliasPath = Convert.ToString(targetNode.GetValue("AliasPath"));
			targetNamePath = Convert.ToString(targetNode.GetValue("NamePath"));

			// Every copied row gets the target's ACLID, so the copies take the target's
			// permissions.
			aclIdOfNewSubStart = Convert.ToInt32(targetNode.GetValue("ACLID"));

			//Get the sourceNode and it's child nodes
			paramsIdent[0,0] = "@IDPath";
			paramsIdent[0,1] = sourceIDPath;

			// The loop below walks the rows from last to first. It treats the first row it handles
			// as the copied top node and needs each parent inserted before its children. This
			// relies on the query returning the source node last and ancestors after descendants.
			ds = Connection.ExecuteQuery("CMS.Tree.SelectNodeAndChildNodes", paramsIdent);

			//Copy only if the path is valid
			if ((ds.Tables.Count > 0)) {
				//Prepare ResultPaths array
				path = new string[ds.Tables[0].Rows.Count, 2];
				// Each helper returns "" when the source's alias or name is free under the target.
				// Otherwise it returns a suffixed variant such as "about (2)".
				currentAliasPath = GetUniqueAlias(sourceNode, targetNode);
				currentNamePath = GetUniqueName(sourceNode, targetNode);

				//Copying with version info
				for (cnt = ds.Tables[0].Rows.Count - 1; cnt >= 0; cnt += -1) {
					dr = ds.Tables[0].Rows[cnt];

					//Get original columns -> script is not able to do this
					paramsTreeIdent[0,0] = "@ID";
					paramsTreeIdent[0,1] = dr["ForeignKeyValue"];

					// The class data row is found through ForeignKeyValue and inserted again. The
					// first cell of the insert's result becomes the new ForeignKeyValue, so the
					// copied tree row points at the copied data.
					dsTree = Connection.ExecuteQuery(Convert.ToString(dr["ClassName"]) + ".select", paramsTreeIdent);

					if (dsTree.Tables[0].Rows.Count > 0) {
						paramsMyNodeColumns = SpecialFunctions.ConvertDataRowToParams(dsTree.Tables[0].Rows[0], Connection.DataConnection);

						myObject = Connection.ExecuteQuery(Convert.ToString(dr["ClassName"]) + ".insert", paramsMyNodeColumns).Tables[0].Rows[0][0];
						dr["ForeignKeyValue"] = myObject;
					}

					//Prepare CopyedIDPath (preventing cycling)
					sourceCompleteID = sourceIDPath.Split('/')[sourceIDPath.Split('/').GetUpperBound(0)];

					if ((currentNamePath + "") != "") {
						sourceCompleteName = currentNamePath;
						// Only the first row handled, the top node, is renamed. Descendants keep
						// their names but get the new name inside their paths.
						if (topNodeId == 0) {
							dr["NodeName"] = currentNamePath;
						}
					} else {
						sourceCompleteName = sourceNamePath.Split('/')[sourceNamePath.Split('/').GetUpperBound(0)];
					}

					if ((currentAliasPath + "") != "") {
						sourceCompleteAlias = currentAliasPath;
						if (topNodeId == 0) {
							dr["NodeAlias"] = currentAliasPath;
						}
					} else {
						sourceCompleteAlias = sourceAliasPath.Split('/')[sourceAliasPath.Split('/').GetUpperBound(0)];
					}

					// A root target "/" already ends with a slash, so no second one is added.
					// Target "/" with "8" gives "/8", while target "/5" gives "/5/8".
					if (targetIDPath != "/") {
						sourceCompleteID = "/" + sourceCompleteID;
						sourceCompleteName = "/" + sourceCompleteName;
						sourceCompleteAlias = "/" + sourceCompleteAlias;
					}

					// Example: source "/3/8", row "/3/8/11", target "/5" gives "/5" + "/8" + "/11"
					// + "TMP", which is "/5/8/11TMP". Only the first occurrence of the source path
					// is removed. The last segment, with the TMP suffix, is replaced by the new
					// node ID after the insert.
					dr["IDPath"] = targetIDPath + sourceCompleteID + Strings.Replace(Convert.ToString(dr["IDPath"]), sourceIDPath, "", 1, 1, CompareMethod.Binary) + "TMP";
					dr["NamePath"] = targetNamePath + sourceCompleteName + Strings.Replace(Convert.ToString(dr["NamePath"]), sourceNamePath, "", 1, 1, CompareMethod.Binary);
					dr["AliasPath"] = targetAliasPath + sourceCompleteAlias + Strings.Replace(Convert.ToString(dr["AliasPath"]), sourceAliasPath, "", 1, 1, CompareMethod.Binary);

					// NodeLevel is the number of separators, so "/5/8/11TMP" gets level 3.
					dr["NodeLevel"] = Strings.Split(Convert.ToString(dr["IDPath"]), "/", -1, CompareMethod.Binary).GetUpperBound(0);

					//Save the OldPath
					path[cnt, 0] = Strings.Replace(Convert.ToString(dr["IDPath"]), "TMP", "", 1, -1, CompareMethod.Binary) + "/";

					//Fix all possible paths
					for (int i = path.GetLowerBound(0); i <= path.GetUpperBound(0); i++) {
						// Only ancestors that are already inserted have a new prefix. For example,
						// if the copy of node 8 got ID 42, "/5/8/11TMP" becomes "/5/42/11TMP".
						if (("" + path[i, 1]) != "") {
							dr["IDPath"] = Strings.Replace(Convert.ToString(dr["IDPath"]), "" + path[i, 0], "" + path[i, 1], 1, -1, CompareMethod.Binary);
						}
					}

					// The parent is the second-to-last segment of the fixed path, so "/5/42/11TMP"
					// gives 42.
					dr["ParentNodeID"] = GetParentNodeID(Convert.ToString(dr["IDPath"]));

					//Copy ACLID
					dr["ACLID"] = aclIdOfNewSubStart;

					//Save the node
					paramsKeys = SpecialFunctions.ConvertDataRowToParams(dr, Connection.DataConnection);

					// GetTreeTableParameters cuts the row's parameters down to the cms.tree
					// columns. The first cell of the insert's result is the new NodeID.
					ds2 = Connection.ExecuteQuery("cms.tree.insert", GetTreeTableParameters(paramsKeys));

					newNodeID = Convert.ToInt32(ds2.Tables[0].Rows[0][0]);

					dr["NodeID"] = newNodeID;
					// Replaces the last segment with the new ID, so "/5/42/11TMP" becomes
					// "/5/42/77". The update then stores the final IDPath and NodeID, and
					// path[cnt, 1] records "/5/42/77/" for the descendants.
					dr["IDPath"] = Strings.Left(Convert.ToString(dr["IDPath"]), ("" + dr["IDPath"]).LastIndexOf("/") + 1) + newNodeID;
					path[cnt, 1] = dr["IDPath"] + "/";

					paramsTree = SpecialFunctions.ConvertDataRowToParams(dr, Connection.DataConnection);

					Connection.ExecuteQuery("cms.tree.update", GetTreeTableParameters(paramsTree));

					if (topNodeId == 0) {
						topNodeId = newNodeID;
					}
					if (!includeChildNodes) {
						// Stops after the top node when descendants are not wanted.
						break;
					}
				}

				//Select the new node and apply name and alias
				newNode = SelectSingleNode(topNodeId);
				if ((currentAliasPath + "") != "") {
					newNode.SetValue("NodeAlias", currentAliasPath);
				}
				if ((currentNamePath + "") != "") {
					newNode.SetValue("NodeName", currentNamePath);
				}
				newNode.SetValue("CheckedOutByUserID", null);
				newNode.SetValue("CheckedOutWhen", null);
				newNode.SetValue("CheckedOutVersionHistoryID", null);
				newNode.SetValue("PublishedVersionHistoryID", null);
				newNode.SetValue("WorkflowStepID", null);
				newNode.Update();
			}

			// Resetting the flag keeps the catch block from rolling back a committed transaction
			// if the staging log below fails.
			if (hasTransaction) {
				Connection.DataConnection.CommitTransaction();
				hasTransaction = false;
			}

			// Log synchronization if copied document is on the chain
			if (newNode != null && ConfigurationManager.AppSettings["CMSStagingLogChanges"] != null && ConfigurationManager.AppSettings["CMSStagingLogChanges"].ToLower() == "true") {
				SyncTaskManager stm = new SyncTaskManager(new TreeProvider());
				stm.PrepareCompleteSync(Convert.ToString(newNode.GetValue("AliasPath")));
			}
		} catch (Exception ex) {
			// Undoes only what this method started, then rethrows.
			if (hasTransaction) {
				Connection.DataConnection.RollbackTransaction();
			}
			if (hasConnection) {
				Connection.DataConnection.Close();
			}

			throw ex;
		}

		if (hasConnection) {
			Connection.DataConnection.Close();
			hasConnection = false;
		}

		return newNode;
	}
		
	/// <summary>
	/// Moves a subtree under the target node with one "CMS.Tree.MoveNodes" query. Before the query
	/// it makes the source's alias and name unique among the target's children; after it, it gives
	/// the moved node the target's ACLID and clears cached permissions below it. Returns the moved
	/// node, or null when the move is refused.
	/// </summary>
	public virtual TreeNode MoveNode(string sourcePath, string targetPath, TreePathTypeEnum pathType) {
		bool hasConnection = false;
		bool hasTransaction = false;

		TreeNode sourceNode = null;
		TreeNode newNode = null;
		TreeNode targetNode = null;

		string sourceAlias = null;
		// The trailing slash keeps "/news" from counting as an ancestor of "/newsletter".
		string sourceCheck = sourcePath + "/";
		string targetCheck = targetPath + "/";

		//Test the values of given paths
		if (Strings.LCase(Strings.Trim((sourcePath + ""))) == Strings.LCase(Strings.Trim((targetPath + "")))) {
			//Cancel moving
			return null;
		}
		//Test if we are trying to move root
		else if (sourcePath == "/") {
			return null;
			//Test the target path if in source path
		} else if (Strings.LCase(Strings.Trim(("" + Strings.Left(targetCheck, Strings.Len(sourceCheck))))) == Strings.LCase(Strings.Trim((sourceCheck + "")))) {
			return null;
		}


		//Test the connection
		if (Connection.DataConnection.IsOpen()) {
			hasConnection = false;
		} else {
			Connection.DataConnection.Open();
			hasConnection = true;
		}


		//Test the transaction
		if (Connection.DataConnection.IsTransaction()) {
			hasTransaction = false;
		} else {
			Connection.DataConnection.BeginTransaction();
			hasTransaction = true;
		}

		try {
			//Get the source and target nodes
			sourceNode = SelectSingleNode(sourcePath, pathType);
			targetNode = SelectSingleNode(targetPath, pathType);

			//ensure unique alias paths in the new position:
			sourceAlias = Convert.ToString(sourceNode.GetValue("AliasPath"));

			// Both helpers may rename and save the source node. They run before the parameters are
			// read, so the paths passed below already carry the new name.
			EnsureUniqueAlias(sourceNode, targetNode);
			EnsureUniqueName(sourceNode, targetNode);

			object[,] paramsIdent = new object[10,3];

			paramsIdent[0,0] = "@SourceIDPath";
			paramsIdent[0,1] = sourceNode.GetValue("IDPath");
			paramsIdent[1,0] = "@TargetIDPath";
			paramsIdent[1,1] = targetNode.GetValue("IDPath");

			paramsIdent[2,0] = "@SourceAliasPath";
			paramsIdent[2,1] = sourceNode.GetValue("AliasPath");
			paramsIdent[3,0] = "@TargetAliasPath";
			paramsIdent[3,1] = targetNode.GetValue("AliasPath");

			paramsIdent[4,0] = "@SourceNamePath";
			paramsIdent[4,1] = sourceNode.GetValue("NamePath");
			paramsIdent[5,0] = "@TargetNamePath";
			paramsIdent[5,1] = targetNode.GetValue("NamePath");

			paramsIdent[6,0] = "@LevelDiff";
			// Example: source at level 3 and target at level 1 give 1 - 3 + 1 = -1, so the node
			// moves from level 3 to level 2, directly under the target.
			paramsIdent[6,1] = ((int)(Convert.ToInt32(targetNode.GetValue("NodeLevel")) - Convert.ToInt32(sourceNode.GetValue("NodeLevel")) + 1));
			paramsIdent[7,0] = "@LeftTrimIDPath";
			if (targetPath == "/") {
				// The length of the parent prefix of the source IDPath. For "/3/8" with node ID 8
				// this is 4 - 1 - 1 = 2, the length of "/3". For a root target the trailing slash
				// is kept, which gives 3. The root case is decided by the targetPath argument, not
				// by the target's IDPath.
				paramsIdent[7,1] = ((int)(Convert.ToString(sourceNode.GetValue("IDPath")).Length - Convert.ToInt32(sourceNode.GetValue("NodeID")).ToString().Length));
			} else {
				paramsIdent[7,1] = ((int)(Convert.ToString(sourceNode.GetValue("IDPath")).Length - Convert.ToInt32(sourceNode.GetValue("NodeID")).ToString().Length - 1));
			}
			paramsIdent[8,0] = "@LeftTrimAliasPath";
			if (targetPath == "/") {
				paramsIdent[8,1] = ((int)(Convert.ToString(sourceNode.GetValue("AliasPath")).Length - Convert.ToString(sourceNode.GetValue("NodeAlias")).Length));
			} else {
				paramsIdent[8,1] = ((int)(Convert.ToString(sourceNode.GetValue("AliasPath")).Length - Convert.ToString(sourceNode.GetValue("NodeAlias")).Length - 1));
			}
			paramsIdent[9,0] = "@LeftTrimNamePath";
			if (targetPath == "/") {
				paramsIdent[9,1] = ((int)(Convert.ToString(sourceNode.GetValue("NamePath")).Length - Convert.ToString(sourceNode.GetValue("NodeName")).Length));
			} else {
				paramsIdent[9,1] = ((int)(Convert.ToString(sourceNode.GetValue("NamePath")).Length - Convert.ToString(sourceNode.GetValue("NodeName")).Length - 1));
			}

			Connection.ExecuteQuery("CMS.Tree.MoveNodes", paramsIdent);

			//set the proper ACL for this node
			string targetNodeAlias = null;
			// A root target avoids a doubled slash: it gives "/about" rather than "//about".
			if (Convert.ToString(targetNode.GetValue("AliasPath")) == "/") {
				targetNodeAlias = "/" + Convert.ToString(sourceNode.GetValue("NodeAlias"));
			} else {
				targetNodeAlias = Convert.ToString(targetNode.GetValue("AliasPath")) + "/" + Convert.ToString(sourceNode.GetValue("NodeAlias"));
			}

			newNode = SelectSingleNode(targetNodeAlias, TreePathTypeEnum.AliasPath);
			newNode.SetValue("ACLID", Convert.ToInt32(targetNode.GetValue("ACLID")));

			// The commit comes before the synchronization log, the Update and the clearing of
			// cached permissions, so those steps run after this method's transaction has ended.
			if (hasTransaction) {
				Connection.DataConnection.CommitTransaction();
				hasTransaction = false;
			}

			CommonMethods.LogSynchronization(null, newNode, "MOVEDOC", sourceAlias);

			newNode.Update();

			// if ACLID of the new parent node is different for the moved document, clear the ACL cache for all its new children
			AclProvider ap = new AclProvider(this);
			// Example: IDPath "/5/42" gives the pattern "/5/42/%", which covers the node's
			// descendants.
			string wherePath = Convert.ToString(newNode.GetValue("IDPath"));
			if (!wherePath.EndsWith("/")) {
				wherePath += "/";
			}
			wherePath += "%";

			ap.ClearPermissions(wherePath, TreePathTypeEnum.IDPath, Convert.ToInt32(targetNode.GetValue("ACLID")));
		} catch (Exception ex) {
			if (hasTransaction) {
				Connection.DataConnection.RollbackTransaction();
			}
			if (hasConnection) {
				Connection.DataConnection.Close();
			}

			throw ex;
		}

		if (hasConnection) {
			Connection.DataConnection.Close();
		}

		return newNode;
	}

	public virtual DataSet Search(string searchNodePath, TreePathTypeEnum pathType, string searchExpression, SearchModeEnum searchMode) {
		// The chain of overloads defaults to searching descendants in all classes found under the
		// node, with no permission filter and published and unpublished documents alike.
		return Search(searchNodePath, pathType, searchExpression, searchMode, true);
	}
		
	public virtual DataSet Search(string searchNodePath, TreePathTypeEnum pathType, string searchExpression, SearchModeEnum searchMode, bool searchChildNodes) {
		return Search(searchNodePath, pathType, searchExpression, searchMode, searchChildNodes, null);
	}
		
	public virtual DataSet Search(string searchNodePath, TreePathTypeEnum pathType, string searchExpression, SearchModeEnum searchMode, bool searchChildNodes, string[] classNames) {
		return Search(searchNodePath, pathType, searchExpression, searchMode, searchChildNodes, classNames, false);
	}
		
	public virtual DataSet Search(string searchNodePath, TreePathTypeEnum pathType, string searchExpression, SearchModeEnum searchMode, bool searchChildNodes, string[] classNames, bool filterResultsByReadPermission) {
		return Search(searchNodePath, pathType, searchExpression, searchMode, searchChildNodes, classNames, filterResultsByReadPermission, false);
	}
		
	/// <summary>
	/// Resolves the start node, builds an ID path pattern, and collects the classes to search. It
	/// queries "&lt;class&gt;.SearchTree" once per word, intersects or unites the per-word results
	/// by NodeID, and merges the classes. Then it applies the permission, culture, published and
	/// excluded-path filters. Returns null when no class under the node returns any row.
	/// </summary>
	public virtual DataSet Search(string searchNodePath, TreePathTypeEnum pathType, string searchExpression, SearchModeEnum searchMode, bool searchChildNodes, string[] classNames, bool filterResultsByReadPermission, bool searchOnlyPublished) {
		pathType = GetPathType(searchNodePath, pathType);
		DataRow dr = null;

		// The tree itself heads the class list, so "CMS.Tree.SearchTree" also runs when classes
		// are discovered from the database.
		string searchAll = "CMS.Tree";
		string[] mySearchClasses = {""};
		object[,] paramsIdent = new object[1,3];

		int cnt = 0;

		object[,] paramsMyClass = new object[2,3];

		string idPath = null;

		DataSet dsMyClassSearch = null;
		DataSet allMyClassSearch = null;

		string[] mySearchWords = null;
		int pos = 0;
		DataColumn[] columnArray = new DataColumn[1];
		DataSet myClassSearch = null;
		DataSet allMyClassSearch2 = null;
		int cnt2 = 0;
		string myClass = null;
		DataRow[] array = null;
		DataSet dsMyClassNames = null;

		string tmpAliasPath = "";
		TreeNode tmpNode;

		int mySearchCnt;
		string[] myExcClasses;

		// With culture combining, the search starts from the root so that both cultures are
		// covered. The first segment, for example "de-de" from "/de-de/news", is kept for
		// filtering afterwards.
		if (pathType == TreePathTypeEnum.AliasPath && CombineWithDefaultCulture && searchNodePath != "/" ) {
			tmpAliasPath = searchNodePath.Split('/')[1];
			searchNodePath = "/";
		}

		// "/news/%" becomes "/news/" and then "/news". The root "/" is kept as it is.
		if (searchNodePath.EndsWith("%")) {
			searchNodePath = searchNodePath.Substring(0, searchNodePath.Length - 1);
		}
		if (searchNodePath.EndsWith("/") & searchNodePath != "/") {
			searchNodePath = searchNodePath.Substring(0, searchNodePath.Length - 1);
		}

		//Get the starting node ID PATH
		tmpNode = SelectSingleNode(searchNodePath, pathType);
		if (tmpNode == null) {
			throw new Exception("TreeEngine.TreeProvider.Search: The specified starting node \"" + searchNodePath + "\" does not exist.");
		}
		idPath = Convert.ToString(tmpNode.GetValue("IDPath"));

		//Build search ID PATH
		if (searchChildNodes) {
			if (idPath == "/") {
				idPath += "%";
			} else {
				idPath += "/%";
			}
		}

		if (classNames == null) {
			paramsIdent[0,0] = "@IDPath";
			paramsIdent[0,1] = idPath;

			dsMyClassNames = Connection.ExecuteQuery("CMS.Tree.SelectDistinctClassNames", paramsIdent);

			// Returns null when no class is found under the pattern.
			if (dsMyClassNames.Tables.Count == 0) {
				return null;
			} else if (dsMyClassNames.Tables[0].Rows.Count == 0) {
				return null;
			}

			foreach (DataRow dr2 in dsMyClassNames.Tables[0].Rows) {
				dr = dr2;
				// Get the name of the table to search in.
				searchAll = searchAll + ";" + dr[0];
			}


			// Splitting gives "CMS.Tree" followed by each distinct class name.
			mySearchClasses = searchAll.Split(';');
		} else {
			mySearchClasses = classNames;
		}

		// Check if some document types are excluded
		if ((ConfigurationManager.AppSettings["CMSExcludeDocumentTypesFromSearch"] != null) && ("" + ConfigurationManager.AppSettings["CMSExcludeDocumentTypesFromSearch"] != "")) {
			// To lower for all
			for (cnt = mySearchClasses.GetLowerBound(0); cnt <= mySearchClasses.GetUpperBound(0); cnt++) {
				mySearchClasses[cnt] = mySearchClasses[cnt].ToLower();
			}

			myExcClasses = ConfigurationManager.AppSettings["CMSExcludeDocumentTypesFromSearch"].Split(';');
			// Remove all from search classes which are excluded
			foreach (string item in myExcClasses) {
				mySearchCnt = Array.IndexOf(mySearchClasses, item.ToLower());
				if (mySearchCnt >= 0) {
					Array.Clear(mySearchClasses, mySearchCnt, 1);
				}
			}
		}

		//divide searchExpression into parsed searchWords
		mySearchWords = GetSearchWords(searchExpression, searchMode);

		// Distinct Classes for searching
		for (cnt = mySearchClasses.GetLowerBound(0); cnt <= mySearchClasses.GetUpperBound(0); cnt++) {
			dsMyClassSearch = null;
			myClass = mySearchClasses[cnt];

			// Skips cleared entries and "cms.root".
			if (("" + myClass != "") && (Strings.Trim(Strings.LCase((myClass + ""))) != "cms.root")) {
				//search for each searchWord
				for (pos = mySearchWords.GetLowerBound(0); pos <= mySearchWords.GetUpperBound(0); pos++) {
					try {
						if (("" + Strings.Trim(("" + mySearchWords[pos]))) != "") {
							paramsMyClass[0,0] = "@IDPath";
							paramsMyClass[0,1] = idPath;

							paramsMyClass[1,0] = "@Expression";
							paramsMyClass[1,1] = mySearchWords[pos];

							//Search the one class only
							try {
								allMyClassSearch = Connection.ExecuteQuery(myClass + ".SearchTree", paramsMyClass);

								// The first word's result starts the class result.
								if (dsMyClassSearch == null) {
									dsMyClassSearch = allMyClassSearch;
								} else {
									// AllWords keeps only the nodes present in every word's
									// result. Example: {4, 7, 9} followed by {7, 9, 12} leaves {7,
									// 9}. Rows are deleted from a copy while the original is read,
									// so the rows being looped over never change.
									if (searchMode == SearchModeEnum.AllWords) {
										// All of the results must be in both results -> multiple word search
										myClassSearch = dsMyClassSearch.Copy();

										for (cnt2 = 0; cnt2 <= dsMyClassSearch.Tables[0].Rows.Count - 1; cnt2++) {
											if (allMyClassSearch.Tables[0].Select("NodeID = " + Convert.ToString(dsMyClassSearch.Tables[0].Rows[cnt2]["NodeID"])).GetUpperBound(0) < 0) {
												array = myClassSearch.Tables[0].Select("NodeID = " + Convert.ToString(dsMyClassSearch.Tables[0].Rows[cnt2]["NodeID"]));
												if (array.GetUpperBound(0) > -1) {
													array[0].Delete();
												}
												myClassSearch.AcceptChanges();
											}
										}

										dsMyClassSearch = myClassSearch;
									} else {
										//One of the results must be in one of the results
										columnArray[0] = dsMyClassSearch.Tables[0].Columns["NodeID"];

										//Set PrimaryKey from NodeID
										dsMyClassSearch.Tables[0].PrimaryKey = columnArray;

										//Merge the new search results if the two searches aren't same
										//Which has to be measured as searching for nodeid's in one searching result -> there is no same record before it
										dsMyClassSearch.Merge(allMyClassSearch);
									}
								}
							} catch {
							}
						}
					} catch (Exception ex) {
						// Errors outside the inner try are rethrown, except for the "cms.file"
						// class.
						if (Strings.LCase(Strings.Trim((myClass + ""))) != "cms.file") {
							throw ex;
						}
					}
				}

				//initial processing for allMyClassSearch
				if (allMyClassSearch2 == null) {
					allMyClassSearch2 = dsMyClassSearch;
					//Merge with previous results
				} else if (dsMyClassSearch != null) {
					columnArray[0] = allMyClassSearch2.Tables[0].Columns["NodeID"];

					//Set PrimaryKey from NodeID
					allMyClassSearch2.Tables[0].PrimaryKey = columnArray;

					allMyClassSearch2.Merge(dsMyClassSearch);
				}
			}
		}

		//Filter Results
		if (filterResultsByReadPermission && (UserID > 0)) {
			allMyClassSearch2 = SecurityProvider.FilterDataSetByPermissions(allMyClassSearch2, NodePermissionsEnum.Read);
		}

		// Filter out localized versions records, which are different from preferred version
		if (CombineWithDefaultCulture && pathType == TreePathTypeEnum.AliasPath && ("" + tmpAliasPath != "")) {
			allMyClassSearch2 = FilterOutLocalizedVersions(allMyClassSearch2, tmpAliasPath);
		}

		// Filter only published documents
		if (searchOnlyPublished) {
			// GetOnlyPublishedDocs returns null for a null or table-less result.
			allMyClassSearch2 = GetOnlyPublishedDocs(allMyClassSearch2);
		}

		if ((ConfigurationManager.AppSettings["CMSExcludeDocumentsFromSearch"] != null) && ("" + ConfigurationManager.AppSettings["CMSExcludeDocumentsFromSearch"] != "")) {
			// The DataSet is passed by reference and its first table is changed in place.
			RemoveCMSExcludeDocumentsFromSearch(ref allMyClassSearch2);
		}

		return allMyClassSearch2;
	}
		
	/// <summary>
	/// Splits the expression into search terms. The result always starts with a null entry, and
	/// each unquoted segment adds one more null after its words; Search skips blank entries.
	/// Example: news "big day" x gives null, "news", null, "big day", "x", null.
	/// </summary>
	protected virtual string[] GetSearchWords(string searchExpression, SearchModeEnum searchMode) {
		string[] result = new string[1];

		int uBoundSearchWords = 0;
		string[] searchExpressionQuotedParts = null;//Splitted with double-quote
		string[] searchExpressionWords = null;//Splitted with space

		int cntQuoted = 0;
		int cntWords = 0;

		switch (searchMode) {
			case SearchModeEnum.AnyWord:
			case SearchModeEnum.AllWords:
				searchExpressionQuotedParts = searchExpression.Split('"');

				uBoundSearchWords = searchExpressionQuotedParts.GetUpperBound(0);

				// An even upper bound means an even count of double quotes. Odd-numbered parts are
				// then the quoted phrases, which are kept whole.
				if ((uBoundSearchWords % 2) == 0) {
					//Check for quoted text
					for (cntQuoted = searchExpressionQuotedParts.GetLowerBound(0); cntQuoted <= searchExpressionQuotedParts.GetUpperBound(0); cntQuoted++) {
						if (cntQuoted % 2 == 0) {
							searchExpressionWords = searchExpressionQuotedParts[cntQuoted].Split(' ');

							for (cntWords = searchExpressionWords.GetLowerBound(0); cntWords <= searchExpressionWords.GetUpperBound(0); cntWords++) {
								//Test if it is not blank
								if (("" + Strings.Trim((searchExpressionWords[cntWords] + ""))) != "") {
									string[] _searchWords = new string[result.Length + 1];
									Array.Copy(result, _searchWords, Math.Min(result.Length, _searchWords.Length));
									result = _searchWords;

									result[result.GetUpperBound(0)] = searchExpressionWords[cntWords];
								}
							}

							string[] __searchWords = new string[result.Length + 1];
							Array.Copy(result, __searchWords, Math.Min(result.Length, __searchWords.Length));
							result = __searchWords;
						} else {
							string[] ___searchWords = new string[result.Length + 1];
							Array.Copy(result, ___searchWords, Math.Min(result.Length, ___searchWords.Length));
							result = ___searchWords;

							result[result.GetUpperBound(0)] = searchExpressionQuotedParts[cntQuoted];
						}
					}
				} else {
					//invalid ending of the search expression -> use some forward compatible mode
					result = Strings.Split(Strings.Replace(searchExpression, "\"", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary), " ", -1, Microsoft.VisualBasic.CompareMethod.Binary);
				}
				break;
			case SearchModeEnum.ExactPhrase:
				//Select the whole searchExpression
				result = new string[1];
				// Any search mode other than the three handled here returns the initial single
				// null entry.
				result[0] = searchExpression;
				break;
		}

		return result;
	}
		
	/// <summary>
	/// Derives the parent from the segment before the last one. "/5/42/11" gives 42. A single
	/// segment such as "/8" falls to the root, whose ID is looked up through the ID path "/". A
	/// non-numeric parent segment makes int.Parse throw.
	/// </summary>
	protected virtual int GetParentNodeID(string nodeIDPath) {
		int parentNodeId = 0;

		string pathToParent = null;
		//Get substring from given nodeIDPath to the last '/'
		if (nodeIDPath.LastIndexOf("/") > 0) {
			pathToParent = Strings.Left(nodeIDPath, nodeIDPath.LastIndexOf("/"));
		} else {
			pathToParent = "/";
		}

		//Get the parent node and its ID (must be cast to an integer)
		if (pathToParent == "/") {
			parentNodeId = Convert.ToInt32(SelectSingleNode("/", TreePathTypeEnum.IDPath).GetValue("NodeID"));
		} else {
			parentNodeId = int.Parse(pathToParent.Split('/')[pathToParent.Split('/').GetUpperBound(0)]);
		}
		return parentNodeId;
	}
		
	/// <summary>
	/// Copies the first N rows of the parameter array, where N is the number of cms.tree columns.
	/// The input must therefore have at least that many rows, with the tree columns first and in
	/// the tree table's order.
	/// </summary>
	protected virtual object[,] GetTreeTableParameters(object[,] paramsIdent) {
		DataClass tmpDataClass = new DataClass("cms.tree", Connection);

		// get DataClasss columns
		object[,] paramsTreeTable = new object[tmpDataClass.DataRow.Table.Columns.Count - 1 + 1,3];

		int cnt = 0;

		for (cnt = 0; cnt <= paramsTreeTable.GetUpperBound(0); cnt++) {
			paramsTreeTable[cnt,0] = paramsIdent[cnt,0];
			paramsTreeTable[cnt,1] = paramsIdent[cnt,1];
			paramsTreeTable[cnt,2] = paramsIdent[cnt,2];
		}

		tmpDataClass = null;
		return paramsTreeTable;
	}
		
	/// <summary>
	/// Only a numeric CMSDefaultUserID is applied; otherwise mUserID stays as it is.
	/// </summary>
	protected virtual void InitializeMe() {
		string myID = null;
		myID = "" + ConfigurationManager.AppSettings["CMSDefaultUserID"];

		if ((("" + myID) != "") && (Information.IsNumeric(myID))) {
			mUserID = int.Parse(myID);
		}
	}
		
	/// <summary>
	/// Renames the source so that no other child of the target shares its alias, and saves it.
	/// Candidates are built from the original alias: " (1)" is 4 characters, so the base is cut to
	/// 26 and the total stays within 30. After a rename, the recursive call checks again and stops
	/// because the new alias is free.
	/// </summary>
	protected virtual void EnsureUniqueAlias(TreeNode sourceNode, TreeNode targetNode) {
		string testAlias = null;
		int cnt = 1;
		int len = 0;
		
		testAlias = Convert.ToString(sourceNode.GetValue("NodeAlias"));
		// "NodeID<>" excludes the source itself, so a node that is already a child of the target
		// does not clash with its own alias.
		while (targetNode.GetChildNodes("NodeAlias = '" + Strings.Replace("" + testAlias, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "' AND NodeID<>" + sourceNode.GetValue("NodeID")).Tables[0].Rows.Count > 0) {
			len = Strings.Len(" (" + cnt + ")");
			testAlias = Strings.Left(Convert.ToString(sourceNode.GetValue("NodeAlias")), (30 - len)) + " (" + cnt + ")";
			cnt++;
		}
		if (testAlias != Convert.ToString(sourceNode.GetValue("NodeAlias"))) {
			sourceNode.SetValue("NodeAlias", testAlias);
			sourceNode.Update();

			EnsureUniqueAlias(sourceNode, targetNode);
		}
	}
		
	/// <summary>
	/// Works like EnsureUniqueAlias, but for NodeName: a suffixed, 30-character-limited name is
	/// saved on the source, then checked again.
	/// </summary>
	protected virtual void EnsureUniqueName(TreeNode sourceNode, TreeNode targetNode) {
		string testName = null;
		int cnt = 1;
		int len = 0;

		testName = Convert.ToString(sourceNode.GetValue("NodeName"));
		while (targetNode.GetChildNodes("NodeName = '" + Strings.Replace("" + testName, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "' AND NodeID<>" + sourceNode.GetValue("NodeID")).Tables[0].Rows.Count > 0) {
			len = Strings.Len(" (" + cnt + ")");
			testName = Strings.Left(Convert.ToString(sourceNode.GetValue("NodeName")), (30 - len)) + " (" + cnt + ")";
			cnt++;
		}
		if (testName != Convert.ToString(sourceNode.GetValue("NodeName"))) {
			sourceNode.SetValue("NodeName", testName);
			sourceNode.Update();

			EnsureUniqueName(sourceNode, targetNode);
		}
	}
		
	/// <summary>
	/// Builds the alias for a copy without changing the source. Unlike EnsureUniqueAlias, the
	/// source's own row counts as a clash. Example: with "about" and "about (1)" taken, it returns
	/// "about (2)". Returns "" when the original alias is free.
	/// </summary>
	protected virtual string GetUniqueAlias(TreeNode sourceNode, TreeNode targetNode) {
		string myNewAlias = null;
		int cnt = 1;
		int len = 0;

		myNewAlias = Convert.ToString(sourceNode.GetValue("NodeAlias"));
		while (targetNode.GetChildNodes("NodeAlias = '" + Strings.Replace("" + myNewAlias, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "'").Tables[0].Rows.Count > 0) {
			len = Strings.Len(" (" + cnt + ")");
			myNewAlias = Strings.Left(Convert.ToString(sourceNode.GetValue("NodeAlias")), (30 - len)) + " (" + cnt + ")";
			cnt++;
		}
		if (myNewAlias != Convert.ToString(sourceNode.GetValue("NodeAlias"))) {
			return myNewAlias;
		}
		return "";
	}
		
	/// <summary>
	/// Works like GetUniqueAlias, but for NodeName. Returns "" when the name is free.
	/// </summary>
	protected virtual string GetUniqueName(TreeNode sourceNode, TreeNode targetNode) {
		string myNewName = null;
		int cnt = 1;
		int len = 0;

		myNewName = Convert.ToString(sourceNode.GetValue("NodeName"));
		while (targetNode.GetChildNodes("NodeName = '" + Strings.Replace("" + myNewName, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "'").Tables[0].Rows.Count > 0) {
			len = Strings.Len(" (" + cnt + ")");
			myNewName = Strings.Left(Convert.ToString(sourceNode.GetValue("NodeName")), (30 - len)) + " (" + cnt + ")";
			cnt++;
		}
		if (myNewName != Convert.ToString(sourceNode.GetValue("NodeName"))) {
			return myNewName;
		}
		return "";
	}
	
	///<summary>
	/// Returns the default culture code (AppSettings "CMSDefaultCultureCode") in lower case.
	/// </summary>
	public virtual string GetDefaultCultureCode() {
		// Appending "" turns a missing setting into "", so ToLower never runs on null.
		return ((ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "").ToLower());
	}

	/// <summary>
	/// Returns the type of the given path: for TreePathTypeEnum.Explicit (Single, Children), which
	/// callers pass with either kind of path, a path of node IDs ("/", "/5/12", "/5/%") is an ID
	/// path and any other an alias path; other types are returned as they are.
	/// </summary>
	public static TreePathTypeEnum GetPathType(string path, TreePathTypeEnum pathType) {
		if (pathType != TreePathTypeEnum.Explicit) {
			return pathType;
		}
		// The pattern also matches an empty string, so an empty or null path counts as an ID path.
		return System.Text.RegularExpressions.Regex.IsMatch(path + "", "^[/%0-9]*$") ? TreePathTypeEnum.IDPath : TreePathTypeEnum.AliasPath;
	}
	
	///<summary>
	/// Filters inDS - responds with shortened dataset where are no localized version which are not the same as preferred localized version.
	/// </summary>
	/// <param name="inDS">DataSet to filter.</param>
	/// <param name="preferredCulture">Preferred culture code.</param>
	public virtual DataSet FilterOutLocalizedVersions(DataSet inDS, string preferredCulture) {
		DataSet outDS = null;
		DataRow dr = null;

		string test = null;
		DataRow[] drPreviousParent = null;

		// When the preferred culture is the default one, the input instance itself is returned,
		// unchanged.
		if (GetDefaultCultureCode() == preferredCulture.ToLower()) {
			return inDS;
		}

		// Deletions are marked on a copy while the input rows are read, so the rows being looped
		// over never change.
		outDS = inDS.Copy();

		//Get href to culture, which needs to be preffered instead of current
		foreach (DataRow dr2 in inDS.Tables[0].Rows) {
			dr = dr2;
			//Calculate the tested border
			if ((Convert.ToString(dr["AliasPath"]).ToLower().StartsWith("/" + GetDefaultCultureCode()))) {
				// Builds the preferred-culture twin: "/en-us/news/a" with "de-de" becomes
				// "/de-de/news/a". The default row is dropped only when that twin is in the input.
				test = "/" + preferredCulture + Convert.ToString(dr["AliasPath"]).Substring(GetDefaultCultureCode().Length + 1);

				//Check if exists AliasPath from parameter
				if (inDS.Tables[0].Select(" aliaspath = '" + test.Replace("'", "''") + "' ").Length > 0) {
					drPreviousParent = outDS.Tables[0].Select(" aliaspath = '" + Convert.ToString(dr["AliasPath"]).Replace( "'", "''") + "' ");
					drPreviousParent[0].Delete();
				}
			}
		}//foreach row in input dataset

		//Accept all changes - the rows are marked as Deleted in the previous step
		outDS.AcceptChanges();

		//Update ParentNodeID in output dataset
		//get list of nodeids which needs update
		string updateNodeIds = "";
		foreach (DataRow dr3 in outDS.Tables[0].Rows) {
			dr = dr3;
			// Collects the default-culture rows whose parent was just dropped, as a
			// semicolon-separated list of node IDs.
			if ((Convert.ToString(dr["AliasPath"]).ToLower().StartsWith("/" + GetDefaultCultureCode()) && outDS.Tables[0].Select(" nodeid = " + Convert.ToString(dr["ParentNodeID"])).GetUpperBound(0) < 0)) {
				if (("" + updateNodeIds) != "") {
					updateNodeIds += ";";
				}
				updateNodeIds += Convert.ToString(dr["NodeID"]);
			}
		}//foreach row in input dataset

		if (("" + updateNodeIds) != "") {
			int cnt = 0;
			string[] needsUpdateParentNodeIDs = updateNodeIds.Split(';');

			string AliasUncultured = null;
			string fixedAliasPath = null;
			DataRow drCulterParent = null;
			DataRow[] dsCulterParent = null;

			//update rows in output dataset
			for (cnt = 0; cnt <= needsUpdateParentNodeIDs.GetUpperBound(0); cnt++) {
				dr = outDS.Tables[0].Select("nodeid = " + needsUpdateParentNodeIDs[cnt])[0];

				//get parent path
				AliasUncultured = Strings.Right(Convert.ToString(dr["AliasPath"]), Convert.ToString(dr["AliasPath"]).Length - Convert.ToString(dr["AliasPath"]).Split('/')[1].Length - 1);
				if (("" + AliasUncultured) == "") {//root
					fixedAliasPath = "/" + preferredCulture;
				} else {
					fixedAliasPath = "/" + preferredCulture + AliasUncultured.Substring(0, AliasUncultured.LastIndexOf('/'));
				}

				dsCulterParent = outDS.Tables[0].Select("aliaspath = '" + fixedAliasPath.Replace("'", "''") + "'");

				if (dsCulterParent.Length > 0) {
					drCulterParent = dsCulterParent[0];
					// Reattaches the row to the parent's preferred-culture twin. When no twin
					// exists, the next step resets the parent.
					dr["ParentNodeID"] = drCulterParent["NodeID"];
				}
			}
		}

		//Resolve not existed parents
		foreach (DataRow dr4 in outDS.Tables[0].Rows) {
			dr = dr4;
			// Any row whose parent is not in the output gets ParentNodeID 0, so the result never
			// refers to a node outside itself.
			if (outDS.Tables[0].Select(" nodeid = " + Convert.ToString(dr["ParentNodeID"])).GetUpperBound(0) < 0) {
				dr["ParentNodeID"] = 0;
			}
		}//foreach row in input dataset

		return outDS;
	}
	
	///<summary>
	/// Removes unpublished items from dataset (Only if the dataset contains Published and NodeID column).
	/// </summary>
	protected virtual DataSet GetOnlyPublishedDocs(DataSet ds) {
		DataSet _finalDS = null;
		DataRow _dr = null;

		if ((ds == null) || (ds.Tables.Count == 0)) {
			return null;
		}

		// Rows are removed from a copy while the original is read. Each unpublished row removes
		// the first row in the copy with the same NodeID.
		_finalDS = ds.Copy();

		//Remove unpublished node
		foreach (DataRow dr2 in ds.Tables[0].Rows) {
			_dr = dr2;
			// Both the Published and NodeID columns are read by name for every row.
			if (Convert.ToInt32(_dr["Published"]) == 0) {
				_finalDS.Tables[0].Rows.Remove(_finalDS.Tables[0].Select(" NodeID = " + Convert.ToInt32(_dr["NodeID"]).ToString())[0]);
			}
		}

		_finalDS.AcceptChanges();
		return _finalDS;
	}
	
	///<summary>
	/// Removes records from dataset which has aliaspath in appvairable "CMSExcludeDocumentsFromSearch".
	/// </summary>
	/// <param name="searchResultDS">Dataset to process.</param>
	protected virtual void RemoveCMSExcludeDocumentsFromSearch(ref DataSet searchResultDS) {
		// Each semicolon-separated entry becomes a lower-case pattern made of the culture prefix,
		// the CMSWebSiteBaseAliasPath value and the path. Example with no base path: "/news/%"
		// drops its last character and matches "/news/a/" by prefix, while "/about" matches only
		// "/about/". Any '%' in an entry selects prefix mode, but only the last character is
		// dropped.
		string dataExcluded = ConfigurationManager.AppSettings["CMSExcludeDocumentsFromSearch"];
		string[] _pagesExcList = dataExcluded.Split(';');
		string _tmpAliasPath = null;
		System.Collections.ArrayList _results = new System.Collections.ArrayList();

		string aliasPathCulture = "";
		string aliasPathWeb = "";
		if (ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] != null && "" + ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] != "") {
			aliasPathWeb = ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"];
		}
				
		foreach (DataRow dr in searchResultDS.Tables[0].Rows) {
			_tmpAliasPath = Convert.ToString(dr["AliasPath"]).ToLower();
			// Adding a trailing slash keeps "/about" from matching "/aboutus" and makes exact
			// comparison uniform.
			if (!_tmpAliasPath.EndsWith("/")) {
				_tmpAliasPath += "/";
			}

			string _aliasPathExc = null;

			foreach( string aliasPathString in _pagesExcList ) {
				_aliasPathExc = aliasPathString;

				//Create the final alias path of the excluded node
				if (Functions.UseMultilingualSupport()) {
					// The prefix is the entry's first segment with its leading slash, for example
					// "/en-us" from "/en-us/news". It stays set for the following entries.
					aliasPathCulture = _aliasPathExc.Substring(0, _aliasPathExc.Split('/')[1].Length + 1);
					_aliasPathExc = Functions.RemoveCultureFromAliasPath(_aliasPathExc);
				}
				_aliasPathExc = (aliasPathCulture + aliasPathWeb + _aliasPathExc).ToLower();
				if (_aliasPathExc.IndexOf('%') >= 0) {//use LIKE
					_aliasPathExc = _aliasPathExc.Substring(0, _aliasPathExc.Length - 1).ToLower();
					if (_tmpAliasPath.StartsWith(_aliasPathExc)) {
						_results.Add(dr);
					}
				} else {//use exact equals
					if (!_aliasPathExc.EndsWith("/")) {
						_aliasPathExc = _aliasPathExc+"/";
					}

					if (_tmpAliasPath == _aliasPathExc) {
						_results.Add(dr);
					}
				}
			}
		}
		// Rows are removed after the loop because removing them during the foreach would break
		// enumeration. A row that matches several entries is listed several times, and the
		// Detached check skips it after its first removal.
		foreach (DataRow dr3 in _results) {
			if (dr3.RowState != DataRowState.Detached) {
				searchResultDS.Tables[0].Rows.Remove(dr3);
			}
		}

		searchResultDS.Tables[0].AcceptChanges();
	}

} //End of TreeProvider class
} //End of Namespace Kentico.CMS.TreeEngine
