UPDATE [dbo].[System] SET [Version] = N'1.02.006';
