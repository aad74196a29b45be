UPDATE [dbo].[System] SET [Version] = N'1.01.004';
