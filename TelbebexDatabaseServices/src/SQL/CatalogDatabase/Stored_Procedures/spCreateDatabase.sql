IF OBJECT_ID(N'[dbo].[spCreateDatabase]') IS NOT NULL
    DROP PROCEDURE [dbo].[spCreateDatabase];
GO
CREATE PROCEDURE [dbo].[spCreateDatabase] @DatabaseName nvarchar(128), @CompanyName nvarchar(255), @ProductID int, @ProductVersion nvarchar(20)
AS
BEGIN
    IF EXISTS (SELECT [name] FROM master.dbo.sysdatabases WHERE [name] = @DatabaseName)
    BEGIN
        RAISERROR(N'Database %s already exists.', 16, 1, @DatabaseName);
        RETURN;
    END
    EXEC(N'CREATE DATABASE [' + @DatabaseName + N']');
    INSERT INTO [dbo].[TelbebexDatabases] ([Name], [CompanyName], [ProductID], [Version]) VALUES (@DatabaseName, @CompanyName, @ProductID, @ProductVersion);
END
