namespace Kentico.CMS.TreeEngine
{
	/// <summary>
	/// Type of the path that selects documents. The value reaches the queries as @PathType.
	/// Names that mean the same path share one value.
	/// </summary>
	public enum TreePathTypeEnum
	{
		/// <summary>
		/// The path is built of node IDs, e.g. "/1/5/12".
		/// </summary>
		IDPath = 0,
		ID = IDPath,
		ItemID = IDPath,
		ExactPath = IDPath,
		SingleNode = IDPath,
		Desk = IDPath,

		/// <summary>
		/// The path is built of node aliases, e.g. "/en/products/nokia".
		/// </summary>
		AliasPath = 1,
		Alias = AliasPath,
		ALIAS = AliasPath,
		Implicit = AliasPath,
		Page = AliasPath,
		Wildcard = AliasPath,
		ParentPath = AliasPath,
		Parents = AliasPath,
		MultipleNodes = AliasPath,
		Culture = AliasPath,
		All = AliasPath,
		AllCultures = AliasPath,
		AllLanguages = AliasPath,
		Default = AliasPath,
		DEFAULT = AliasPath,

		/// <summary>
		/// The path is built of node names.
		/// </summary>
		NamePath = 2,
		Name = NamePath,
		NAME = NamePath,

		/// <summary>
		/// The kind of the path is read from the path itself: a path of node IDs is an ID path,
		/// any other an alias path (see TreeProvider.GetPathType); a node's parent path of this
		/// type is its alias path's parent.
		/// </summary>
		Explicit = 3,
		Single = Explicit,
		Children = Explicit
	}


	/// <summary>
	/// Document permissions; each value is the bit position of the permission in the Allowed and
	/// Denied masks of the ACL items.
	/// </summary>
	public enum NodePermissionsEnum
	{
		Read = 0,
		Modify = 1,
		Create = 2,
		Insert = Create,
		Delete = 3,
		Destroy = 4,
		ExploreTree = 5,
		ModifyPermissions = 6,
		Owner = ModifyPermissions
	}


	/// <summary>
	/// How the search expression is split into searched words.
	/// </summary>
	public enum SearchModeEnum
	{
		AnyWord = 0,
		AllWords = 1,
		ExactPhrase = 2
	}


	/// <summary>
	/// Result of the user authentication.
	/// </summary>
	public enum AuthenticationResultEnum
	{
		OK = 0,
		resOK = OK,
		WrongUserNameOrPassword = 1
	}
}
