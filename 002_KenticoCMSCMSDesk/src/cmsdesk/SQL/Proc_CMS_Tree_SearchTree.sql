CREATE PROCEDURE [Proc_CMS_Tree_SearchTree] @IDPath nvarchar(450), @Expression nvarchar(450) AS
SELECT view_cms_tree_joined.*, view_cms_tree_joined.NodeName AS SearchResultName FROM view_cms_tree_joined WHERE view_cms_tree_joined.IDPath LIKE @IDPath AND view_cms_tree_joined.NodeName LIKE N'%' + @Expression + N'%'
