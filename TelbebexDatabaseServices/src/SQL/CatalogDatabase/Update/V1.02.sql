UPDATE [dbo].[CatalogInfo] SET [CatalogVersion] = N'1.02';
