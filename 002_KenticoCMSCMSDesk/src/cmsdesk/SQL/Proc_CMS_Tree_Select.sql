CREATE PROCEDURE [Proc_CMS_Tree_Select] @ID int AS
SELECT * FROM view_cms_tree_joined WHERE NodeID = @ID
