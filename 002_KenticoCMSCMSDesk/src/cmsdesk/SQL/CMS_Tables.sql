CREATE TABLE [CMS_Tree] (
    [NodeID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NodeName] nvarchar(100) NULL,
    [NodeAlias] nvarchar(50) NULL,
    [ClassID] int NULL,
    [ForeignKeyValue] int NULL,
    [IDPath] nvarchar(450) NULL,
    [AliasPath] nvarchar(450) NULL,
    [NamePath] nvarchar(1500) NULL,
    [UrlPath] nvarchar(450) NULL,
    [NodeLevel] int NULL,
    [ParentNodeID] int NULL,
    [ACLID] int NULL,
    [OwnerUserID] int NULL,
    [CreatedByUserID] int NULL,
    [CreatedWhen] datetime NULL,
    [ModifiedByUserID] int NULL,
    [ModifiedWhen] datetime NULL,
    [CheckedOutByUserID] int NULL,
    [CheckedOutWhen] datetime NULL,
    [CheckedOutVersionHistoryID] int NULL,
    [PublishedVersionHistoryID] int NULL,
    [WorkflowStepID] int NULL,
    [PublishFrom] datetime NULL,
    [PublishTo] datetime NULL,
    [ComProductID] int NULL,
    [LastAttachmentID] int NULL
);

CREATE TABLE [CMS_Class] (
    [ClassID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ClassName] nvarchar(100) NULL,
    [ClassDisplayName] nvarchar(100) NULL,
    [IsCoupledClass] bit NULL,
    [UseVersioning] bit NULL,
    [WorkflowID] int NULL,
    [ApplicationID] int NULL
);

CREATE TABLE [CMS_Application] (
    [ApplicationID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ApplicationName] nvarchar(100) NULL,
    [ApplicationDisplayName] nvarchar(100) NULL
);

CREATE TABLE [CMS_User] (
    [UserID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserName] nvarchar(100) NULL,
    [FirstName] nvarchar(100) NULL,
    [MiddleName] nvarchar(100) NULL,
    [LastName] nvarchar(100) NULL,
    [FullName] nvarchar(450) NULL,
    [Email] nvarchar(100) NULL,
    [UserPassword] nvarchar(100) NULL,
    [PreferredContentCultureCode] nvarchar(10) NULL,
    [PreferredUICultureCode] nvarchar(10) NULL,
    [StartingAliasPath] nvarchar(450) NULL
);

CREATE TABLE [CMS_Role] (
    [RoleID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RoleName] nvarchar(100) NULL,
    [RoleDisplayName] nvarchar(100) NULL
);

CREATE TABLE [CMS_Resource] (
    [ResourceID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ResourceName] nvarchar(100) NULL,
    [ResourceDisplayName] nvarchar(100) NULL,
    [ResourceURL] nvarchar(450) NULL,
    [ShowInToolsMenu] bit NULL
);

CREATE TABLE [CMS_Permission] (
    [PermissionID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PermissionName] nvarchar(100) NULL,
    [PermissionDisplayName] nvarchar(100) NULL,
    [ClassID] int NULL,
    [ResourceID] int NULL
);

CREATE TABLE [CMS_ACL] (
    [ACLID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InheritedACLs] ntext NULL,
    [OwnerNodeID] int NULL
);

CREATE TABLE [CMS_ACLItem] (
    [ACLItemID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ACLID] int NULL,
    [UserID] int NULL,
    [RoleID] int NULL,
    [Allowed] int NULL,
    [Denied] int NULL,
    [LastModified] datetime NULL,
    [LastModifiedByUserID] int NULL
);

CREATE TABLE [CMS_VersionHistory] (
    [VersionHistoryID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NodeID] int NULL,
    [NodeNamePath] nvarchar(1500) NULL,
    [NodeXML] ntext NULL,
    [ModifiedByUserID] int NULL,
    [ModifiedWhen] datetime NULL,
    [VersionNumber] nvarchar(50) NULL,
    [VersionComment] ntext NULL,
    [ToBePublished] bit NULL,
    [PublishFrom] datetime NULL,
    [PublishTo] datetime NULL,
    [WasPublishedFrom] datetime NULL,
    [WasPublishedTo] datetime NULL
);

CREATE TABLE [CMS_Workflow] (
    [WorkflowID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WorkflowName] nvarchar(100) NULL,
    [WorkflowDisplayName] nvarchar(100) NULL
);

CREATE TABLE [CMS_WorkflowStep] (
    [StepID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StepName] nvarchar(100) NULL,
    [StepDisplayName] nvarchar(100) NULL,
    [StepOrder] int NULL,
    [WorkflowID] int NULL
);

CREATE TABLE [CMS_WorkflowHistory] (
    [WorkflowHistoryID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [VersionHistoryID] int NULL,
    [StepID] int NULL,
    [StepDisplayName] nvarchar(100) NULL,
    [ApprovedByUserID] int NULL,
    [ApprovedWhen] datetime NULL,
    [Comment] ntext NULL,
    [WasRejected] bit NULL
);

CREATE TABLE [CMS_EventLog] (
    [EventID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EventType] nvarchar(5) NULL,
    [EventTime] datetime NULL,
    [Source] nvarchar(100) NULL,
    [EventCode] nvarchar(100) NULL,
    [UserID] int NULL,
    [UserName] nvarchar(100) NULL,
    [NodeID] int NULL,
    [NodeNamePath] nvarchar(1500) NULL,
    [IPAddress] nvarchar(100) NULL,
    [EventDescription] ntext NULL
);

CREATE TABLE [CMS_RelationshipName] (
    [RelationshipNameID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RelationshipName] nvarchar(100) NULL,
    [RelationshipDisplayName] nvarchar(100) NULL
);

CREATE TABLE [CMS_Relationship] (
    [RelationshipID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LeftNodeID] int NULL,
    [RightNodeID] int NULL,
    [RelationshipNameID] int NULL
);

CREATE TABLE [CMS_Culture] (
    [CultureID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CultureDisplayName] nvarchar(100) NULL,
    [CultureCode] nvarchar(10) NULL
);

CREATE TABLE [CMS_Article] (
    [ArticleID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ArticleName] nvarchar(450) NULL,
    [ArticleText] ntext NULL
);

CREATE TABLE [CMS_News] (
    [NewsID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NewsTitle] nvarchar(450) NULL,
    [NewsReleaseDate] datetime NULL,
    [NewsSummary] ntext NULL,
    [NewsText] ntext NULL
);

CREATE TABLE [CMS_MenuItem] (
    [MenuItemID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MenuItemCaption] nvarchar(200) NULL,
    [MenuItemOrder] int NULL,
    [MenuItemURL] nvarchar(450) NULL,
    [MenuItemJavaScript] nvarchar(450) NULL,
    [MenuItemPageTemplate] nvarchar(450) NULL,
    [MenuItemPageTitle] nvarchar(200) NULL,
    [MenuItemPageKeyWords] nvarchar(450) NULL,
    [MenuItemPageDescription] nvarchar(450) NULL,
    [MenuItemPageContent] ntext NULL,
    [MenuItemShowInSiteMap] bit NULL,
    [MenuItemHideInNavigation] bit NOT NULL DEFAULT 0
);

CREATE TABLE [CMS_Product] (
    [ProductID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductName] nvarchar(450) NULL,
    [ProductDescription] ntext NULL,
    [ProductPrice] float NULL
);

CREATE TABLE [MobileStore_Phone] (
    [PhoneID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PhoneName] nvarchar(200) NULL,
    [PhoneDescription] ntext NULL,
    [PhoneMainPoints] ntext NULL,
    [PhonePhotoPath] nvarchar(450) NULL,
    [PhonePrice] float NULL,
    [PhoneWeight] float NULL,
    [PhoneStandByHours] int NULL,
    [PhoneTalkTimeHours] int NULL,
    [PhoneHasCamera] bit NULL,
    [PhoneHasBluetooth] bit NULL,
    [PhoneHasGPRS] bit NULL
);

CREATE TABLE [CMS_File] (
    [FileID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FileName] nvarchar(450) NULL,
    [FileDescription] ntext NULL,
    [FileBinary] image NULL,
    [FileSize] int NULL,
    [FileExtension] nvarchar(50) NULL,
    [FileMimeType] nvarchar(100) NULL
);

CREATE TABLE [CMS_SyncTask] (
    [TaskID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TaskTitle] nvarchar(450) NULL,
    [TaskData] ntext NULL,
    [TaskTimeStamp] datetime NULL,
    [TaskType] nvarchar(50) NULL,
    [TaskPkValue] int NULL
);

CREATE TABLE [CMS_SyncServer] (
    [ServerID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ServerName] nvarchar(100) NULL,
    [ServerURL] nvarchar(450) NULL
);

CREATE TABLE [CMS_Synchronization] (
    [SynchronizationID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TaskID] int NULL,
    [ServerID] int NULL,
    [SyncStatus] nvarchar(20) NULL
);

CREATE TABLE [CMS_SyncLog] (
    [SyncLogID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SyncTaskID] int NULL,
    [SyncServerID] int NULL,
    [SyncTimeStamp] datetime NULL,
    [SyncErrorMessage] ntext NULL
);

CREATE TABLE [CMS_BizForm] (
    [FormID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormName] nvarchar(100) NULL,
    [FormDisplayName] nvarchar(100) NULL,
    [FormTableName] nvarchar(100) NULL,
    [FormItems] int NULL,
    [FormDisplayText] ntext NULL,
    [FormClearAfterSave] bit NULL,
    [FormRedirectToUrl] nvarchar(450) NULL,
    [FormSendToEmail] nvarchar(450) NULL,
    [FormSendFromEmail] nvarchar(450) NULL,
    [FormReportFields] ntext NULL
);

CREATE TABLE [Form_ContactUs] (
    [ItemID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FirstName] nvarchar(100) NULL,
    [Email] nvarchar(100) NULL,
    [Message] ntext NULL
);

CREATE TABLE [CMS_Subscriber] (
    [SubscriberID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubscriberEmail] nvarchar(100) NULL,
    [SubscriberFirstName] nvarchar(100) NULL,
    [SubscriberLastName] nvarchar(100) NULL,
    [SubscriberFullName] nvarchar(300) NULL
);

CREATE TABLE [CMS_NewsletterEmail] (
    [NewsletterEmailID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubscriberID] int NULL,
    [IssueNodeID] int NULL,
    [NewsletterIssueID] int NULL,
    [NewsletterReleaseDate] datetime NULL,
    [NewsletterTimeReleased] datetime NULL,
    [NewsletterLastResult] ntext NULL
);

CREATE TABLE [COM_Country] (
    [CountryID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CountryName] nvarchar(200) NULL,
    [CountryIsEuMember] bit NULL
);

CREATE TABLE [COM_State] (
    [StateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StateName] nvarchar(200) NULL,
    [CountryID] int NULL
);

CREATE TABLE [COM_OrderStatus] (
    [StatusOrderID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StatusOrderCodeName] nvarchar(100) NULL,
    [StatusOrderDisplayName] nvarchar(200) NULL,
    [StatusOrderIsClosed] bit NULL,
    [StatusOrderIsNew] bit NULL
);

CREATE TABLE [COM_Customer] (
    [CustomerID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerUserID] int NULL,
    [CustomerFirstName] nvarchar(100) NULL,
    [CustomerLastName] nvarchar(100) NULL,
    [CustomerEmail] nvarchar(100) NULL,
    [CustomerCompany] nvarchar(200) NULL
);

CREATE TABLE [COM_Address] (
    [AddressID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerID] int NULL,
    [AddressName] nvarchar(200) NULL,
    [AddressLine1] nvarchar(200) NULL,
    [AddressLine2] nvarchar(200) NULL,
    [AddressCity] nvarchar(100) NULL,
    [AddressZip] nvarchar(20) NULL,
    [AddressCountryID] int NULL,
    [AddressStateID] int NULL,
    [DeliveryPhone] nvarchar(50) NULL
);

CREATE TABLE [COM_Order] (
    [OrderID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerID] int NULL,
    [OrderCustomerAddressID] int NULL,
    [OrderShippingAddressID] int NULL,
    [OrderStatusID] int NULL,
    [OrderDate] datetime NULL,
    [TotalPrice] float NULL,
    [TotalVat] float NULL,
    [TotalShipping] float NULL,
    [TotalAmount] float NULL,
    [RoundDifference] float NULL,
    [CompletedByUserID] int NULL,
    [CompletionDate] datetime NULL
);

CREATE TABLE [COM_OrderItem] (
    [OrderItemID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderID] int NULL,
    [ProductID] int NULL,
    [Units] int NULL,
    [UnitPrice] float NULL,
    [VatRate] float NULL
);

CREATE TABLE [COM_Product] (
    [ProductID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductName] nvarchar(450) NULL,
    [ProductDescription] ntext NULL,
    [ProductPrice] float NULL,
    [ProductVatRate] float NULL,
    [ProductCode] nvarchar(200) NULL,
    [ProductIsActive] bit NULL
);

CREATE TABLE [CMS_Newsletter] (
    [NewsletterID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NewsletterName] nvarchar(200) NULL,
    [NewsletterConfirmationText] ntext NULL,
    [NewsletterUnsubscriptionText] nvarchar(450) NULL
);

CREATE TABLE [CMS_NewsletterIssue] (
    [NewsletterIssueID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NewsletterSubject] nvarchar(450) NULL,
    [NewsletterBody] ntext NULL,
    [NewsletterReleaseDate] datetime NULL,
    [NewsletterTimeReleased] datetime NULL,
    [NewsletterSentEmails] int NULL,
    [NewsletterUnsubscriptions] int NULL,
    [NewsletterLastResult] ntext NULL
);

CREATE TABLE [CMSForums_ForumGroup] (
    [GroupID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupCodeName] nvarchar(100) NULL,
    [GroupDisplayName] nvarchar(200) NULL,
    [GroupDescription] ntext NULL
);

CREATE TABLE [CMSForums_Forum] (
    [ForumID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ForumGroupID] int NULL,
    [ForumCodeName] nvarchar(100) NULL,
    [ForumDisplayName] nvarchar(200) NULL,
    [ForumDescription] ntext NULL,
    [ForumOpen] bit NULL,
    [ForumModerated] bit NULL,
    [ForumSendEmailsTo] nvarchar(450) NULL,
    [ForumDisplayEmails] bit NULL,
    [ForumRequireEmail] bit NULL,
    [ForumThreads] int NULL,
    [ForumPosts] int NULL,
    [ForumLastPostTime] datetime NULL,
    [ForumLastPostUserName] nvarchar(200) NULL
);

CREATE TABLE [CMSForums_ForumPost] (
    [PostID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PostForumID] int NULL,
    [ParentPostID] int NULL,
    [PostIDPath] nvarchar(450) NULL,
    [PostSubject] nvarchar(450) NULL,
    [PostText] ntext NULL,
    [PostUserName] nvarchar(200) NULL,
    [PostUserEmail] nvarchar(100) NULL,
    [PostTime] datetime NULL,
    [PostApprovedByUserID] int NULL
);

CREATE TABLE [CMS_UserRole] (
    [UserID] int NOT NULL,
    [RoleID] int NOT NULL
);

CREATE TABLE [CMS_RolePermission] (
    [RoleID] int NOT NULL,
    [PermissionID] int NOT NULL
);

CREATE TABLE [CMS_AllowedChildClasses] (
    [ParentClassID] int NOT NULL,
    [ChildClassID] int NOT NULL
);

CREATE TABLE [CMS_NewsletterSubscriber] (
    [NewsletterID] int NOT NULL,
    [SubscriberID] int NOT NULL
);

CREATE TABLE [CMS_WorkflowStepRoles] (
    [StepID] int NOT NULL,
    [RoleID] int NOT NULL
);
