CREATE TABLE [dbo].[System] ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [CompanyName] nvarchar(255) NULL, [Culture] nvarchar(10) NULL, [ProductID] int NOT NULL, [Version] nvarchar(20) NOT NULL);
INSERT INTO [dbo].[System] ([CompanyName], [Culture], [ProductID], [Version]) VALUES (@CompanyName, @Culture, @productID, @databaseVersion);
