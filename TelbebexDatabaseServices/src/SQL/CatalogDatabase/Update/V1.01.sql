CREATE TABLE [dbo].[CatalogInfo] ([CatalogVersion] nvarchar(10) NOT NULL);
INSERT INTO [dbo].[CatalogInfo] ([CatalogVersion]) VALUES (N'1.01');
