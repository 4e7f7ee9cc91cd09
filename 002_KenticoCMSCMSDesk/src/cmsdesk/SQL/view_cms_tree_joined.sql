CREATE VIEW [view_cms_tree_joined] AS
SELECT [CMS_Tree].*, [CMS_Class].[ClassName], [CMS_Class].[ClassDisplayName],
    [CheckedOutUser].[UserName] AS [CheckedOutByUserName], [CheckedOutUser].[FullName] AS [CheckedOutByFullName],
    [CreatorUser].[UserName] AS [CreatorUserName], [CreatorUser].[FullName] AS [CreatorFullName],
    [ModifiedUser].[UserName], [ModifiedUser].[FullName],
    CASE WHEN ([CMS_Tree].[PublishFrom] IS NULL OR [CMS_Tree].[PublishFrom] <= GETDATE()) AND ([CMS_Tree].[PublishTo] IS NULL OR [CMS_Tree].[PublishTo] >= GETDATE()) THEN 1 ELSE 0 END AS [Published]
FROM [CMS_Tree]
INNER JOIN [CMS_Class] ON [CMS_Class].[ClassID] = [CMS_Tree].[ClassID]
LEFT JOIN [CMS_User] [CheckedOutUser] ON [CheckedOutUser].[UserID] = [CMS_Tree].[CheckedOutByUserID]
LEFT JOIN [CMS_User] [CreatorUser] ON [CreatorUser].[UserID] = [CMS_Tree].[CreatedByUserID]
LEFT JOIN [CMS_User] [ModifiedUser] ON [ModifiedUser].[UserID] = [CMS_Tree].[ModifiedByUserID]
