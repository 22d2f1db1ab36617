-- Sample device database that UploadDataTest uploads TestPerson rows into.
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
    VALUES (2, N'Sean', N'Walsh', N'Trainee', 1, '2026-01-01 09:00:00.000');
