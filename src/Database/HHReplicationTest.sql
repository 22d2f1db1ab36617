-- Sample database that UploadDataTest reads its TestPerson row from.
CREATE TABLE [dbo].[TestPerson] (
    [PersonID] INT NOT NULL PRIMARY KEY,
    [FirstName] NVARCHAR(50) NULL,
    [LastName] NVARCHAR(50) NULL,
    [JobTitle] NVARCHAR(50) NULL,
    [Is_Active] BIT NULL,
    [DateModified] DATETIME NULL,
    [Version] timestamp
);
INSERT INTO [dbo].[TestPerson] ([PersonID], [FirstName], [LastName], [JobTitle], [Is_Active], [DateModified])
    VALUES (1, N'Mary', N'Byrne', N'Driver', 1, '2026-06-01 09:00:00.000');
INSERT INTO [dbo].[TestPerson] ([PersonID], [FirstName], [LastName], [JobTitle], [Is_Active], [DateModified])
    VALUES (2, N'Sean', N'Walsh', N'Engineer', 0, '2026-06-01 09:00:00.000');
