-- Sample device database for organisation 50: Customer is replicated, filtered by RouteID.
CREATE TABLE [dbo].[Customer] (
    [CustomerID] INT NOT NULL PRIMARY KEY,
    [Name] NVARCHAR(100) NULL,
    [RouteID] BIGINT NULL,
    [Version] timestamp
);
INSERT INTO [dbo].[Customer] ([CustomerID], [Name], [RouteID]) VALUES (1, N'Corner Shop', 1);
INSERT INTO [dbo].[Customer] ([CustomerID], [Name], [RouteID]) VALUES (2, N'Garage', 2);
