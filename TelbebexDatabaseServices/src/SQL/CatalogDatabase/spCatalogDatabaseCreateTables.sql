CREATE DATABASE [TelbebexDatabasesCatalog];
GO
USE [TelbebexDatabasesCatalog];
CREATE TABLE [dbo].[TelbebexDatabases] ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] nvarchar(128) NOT NULL, [Code] nvarchar(50) NULL DEFAULT NULL, [CompanyName] nvarchar(255) NULL, [ProductID] int NOT NULL, [Version] nvarchar(20) NOT NULL);
CREATE TABLE [dbo].[CatalogInfo] ([CatalogVersion] nvarchar(10) NOT NULL);
INSERT INTO [dbo].[CatalogInfo] ([CatalogVersion]) VALUES (N'1.02');
