UPDATE [dbo].[System] SET [Version] = N'1.00.003';
