-- The station database tables that this library reads, in their plainest form.
-- SQL Server takes these statements as they are, and so does SQLite (used by stubs/SqlServer).
CREATE TABLE [Media] ([MediaId] int NOT NULL PRIMARY KEY, [ItemType] int NOT NULL, [ItemStatus] int NOT NULL, [LastModifiedDateUtc] datetime NOT NULL);
CREATE TABLE [DeletedMedia] ([MediaId] int NOT NULL, [DeleteDateUtc] datetime NOT NULL);
CREATE TABLE [NotificationSubscriptions] ([NotificationType] int NOT NULL, [NotificationReference] nvarchar(255) NULL, [ChannelReference] int NOT NULL);
