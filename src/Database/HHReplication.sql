-- The replication database: which organisations replicate, the schema scripts and replicated
-- tables of each device database, and the log of every call.

CREATE TABLE [dbo].[tbl_Organisation] (
    [OrganisationID] INT NOT NULL PRIMARY KEY,
    [Name] NVARCHAR(100) NOT NULL,
    [ReplicationEnabled] BIT NOT NULL
);

CREATE TABLE [dbo].[tbl_DeviceDatabase] (
    [DeviceDatabaseID] INT NOT NULL PRIMARY KEY,
    [OrganisationID] INT NOT NULL,
    [DatabaseName] NVARCHAR(100) NOT NULL
);

-- The script that brings a device database up from FromDBVersion.
CREATE TABLE [dbo].[tbl_SchemaScript] (
    [DeviceDatabaseID] INT NOT NULL,
    [FromDBVersion] NVARCHAR(50) NOT NULL,
    [ScriptPath] NVARCHAR(400) NOT NULL
);

-- The tables that each organisation's device database replicates. A call returns at most
-- MaxRows rows; the device asks again for the rest.
CREATE TABLE [dbo].[tbl_ReplicatedTable] (
    [OrganisationID] INT NOT NULL,
    [DatabaseName] NVARCHAR(100) NOT NULL,
    [TableName] NVARCHAR(100) NOT NULL,
    [KeyColumns] NVARCHAR(400) NOT NULL,
    [TimeStampName] NVARCHAR(100) NOT NULL,
    [FilterColumn] NVARCHAR(100) NULL,
    [MaxRows] INT NOT NULL
);

CREATE TABLE [dbo].[tbl_ReplicationLog] (
    [LogID] INT IDENTITY(1,1) PRIMARY KEY,
    [InsertDateTime] DATETIME NOT NULL,
    [HandheldID] NVARCHAR(1000) NULL,
    [TableName] NVARCHAR(1000) NULL,
    [DatabaseName] NVARCHAR(1000) NULL,
    [Operation] NVARCHAR(1000) NULL,
    [ClientPlatform] NVARCHAR(1000) NULL,
    [Timestamp] VARBINARY(8) NULL,
    [TableVersion] NVARCHAR(1000) NULL,
    [OrganisationID] INT NULL,
    [ResponseStatus] NVARCHAR(1000) NULL,
    [MillisecondsElapsed] INT NULL,
    [Message] NVARCHAR(1000) NULL,
    [XmlRowValues] NVARCHAR(MAX) NULL
);
GO

CREATE PROCEDURE [dbo].[SP_IsRepEnabled] @OrgID INT
AS
BEGIN
    SELECT [ReplicationEnabled] FROM [dbo].[tbl_Organisation] WHERE [OrganisationID] = @OrgID;
END
GO

CREATE PROCEDURE [dbo].[SP_GetSchema] @AppVersion NVARCHAR(1000), @DBVersion NVARCHAR(1000), @HHId NVARCHAR(1000),
    @ClientPlatform NVARCHAR(1000), @DatabaseName NVARCHAR(1000), @OrgID INT
AS
BEGIN
    SELECT s.[ScriptPath] FROM [dbo].[tbl_SchemaScript] s
        JOIN [dbo].[tbl_DeviceDatabase] d ON d.[DeviceDatabaseID] = s.[DeviceDatabaseID]
        WHERE d.[OrganisationID] = @OrgID AND d.[DatabaseName] = @DatabaseName AND s.[FromDBVersion] = @DBVersion;
    SELECT [DeviceDatabaseID] FROM [dbo].[tbl_DeviceDatabase] WHERE [OrganisationID] = @OrgID AND [DatabaseName] = @DatabaseName;
END
GO

CREATE PROCEDURE [dbo].[SP_SaveToLog] @TableName NVARCHAR(1000), @Operation NVARCHAR(1000), @ClientPlatform NVARCHAR(1000),
    @DatabaseName NVARCHAR(1000), @HHId NVARCHAR(1000), @Timestamp VARBINARY(8), @TableVersion NVARCHAR(1000), @OrgID INT,
    @ResponseStatus NVARCHAR(50), @MillisecondsElapsed INT, @Message NVARCHAR(1000)
AS
BEGIN
    INSERT INTO [dbo].[tbl_ReplicationLog] ([InsertDateTime], [HandheldID], [TableName], [DatabaseName], [Operation],
        [ClientPlatform], [Timestamp], [TableVersion], [OrganisationID], [ResponseStatus], [MillisecondsElapsed], [Message])
    VALUES (GETDATE(), @HHId, @TableName, @DatabaseName, @Operation,
        @ClientPlatform, @Timestamp, @TableVersion, @OrgID, @ResponseStatus, @MillisecondsElapsed, @Message);
END
GO

-- First the rows changed since @Timestamp, oldest change first, then one row with the key
-- column(s), the timestamp column and whether those were all the changed rows.
CREATE PROCEDURE [dbo].[SP_GetUpdate] @TableName NVARCHAR(1000), @Operation NVARCHAR(1000), @ClientPlatform NVARCHAR(1000),
    @DatabaseName NVARCHAR(1000), @HHId NVARCHAR(1000), @Timestamp BINARY(8), @TableVersion NVARCHAR(1000), @OrgID INT
AS
BEGIN
    DECLARE @Keys NVARCHAR(400);
    DECLARE @TimeStampName NVARCHAR(100);
    DECLARE @MaxRows INT;
    DECLARE @sql NVARCHAR(MAX);
    SELECT @Keys = [KeyColumns], @TimeStampName = [TimeStampName], @MaxRows = [MaxRows] FROM [dbo].[tbl_ReplicatedTable]
        WHERE [OrganisationID] = @OrgID AND [DatabaseName] = @DatabaseName AND [TableName] = @TableName;
    SET @sql = CONCAT(N'SELECT TOP (', @MaxRows, N') * FROM [', @DatabaseName, N'].[dbo].[', @TableName,
        N'] WHERE [', @TimeStampName, N'] > @Timestamp ORDER BY [', @TimeStampName, N']');
    EXEC sp_executesql @sql, N'@Timestamp BINARY(8)', @Timestamp = @Timestamp;
    SET @sql = CONCAT(N'SELECT @Keys AS keys, @TimeStampName AS TimeStampName, CASE WHEN COUNT(*) > @MaxRows THEN ''False'' ELSE ''True'' END AS Complete FROM [',
        @DatabaseName, N'].[dbo].[', @TableName, N'] WHERE [', @TimeStampName, N'] > @Timestamp');
    EXEC sp_executesql @sql, N'@Keys NVARCHAR(400), @TimeStampName NVARCHAR(100), @MaxRows INT, @Timestamp BINARY(8)',
        @Keys = @Keys, @TimeStampName = @TimeStampName, @MaxRows = @MaxRows, @Timestamp = @Timestamp;
END
GO

-- SP_GetUpdate for the rows whose filter column equals @FilterID.
CREATE PROCEDURE [dbo].[SP_GetUpdate_Filtered] @TableName NVARCHAR(1000), @Operation NVARCHAR(1000), @ClientPlatform NVARCHAR(1000),
    @DatabaseName NVARCHAR(1000), @HHId NVARCHAR(1000), @Timestamp BINARY(8), @TableVersion NVARCHAR(1000), @OrgID INT, @FilterID BIGINT
AS
BEGIN
    DECLARE @Keys NVARCHAR(400);
    DECLARE @TimeStampName NVARCHAR(100);
    DECLARE @FilterColumn NVARCHAR(100);
    DECLARE @MaxRows INT;
    DECLARE @sql NVARCHAR(MAX);
    SELECT @Keys = [KeyColumns], @TimeStampName = [TimeStampName], @FilterColumn = [FilterColumn], @MaxRows = [MaxRows]
        FROM [dbo].[tbl_ReplicatedTable]
        WHERE [OrganisationID] = @OrgID AND [DatabaseName] = @DatabaseName AND [TableName] = @TableName;
    SET @sql = CONCAT(N'SELECT TOP (', @MaxRows, N') * FROM [', @DatabaseName, N'].[dbo].[', @TableName,
        N'] WHERE [', @TimeStampName, N'] > @Timestamp AND [', @FilterColumn, N'] = @FilterID ORDER BY [', @TimeStampName, N']');
    EXEC sp_executesql @sql, N'@Timestamp BINARY(8), @FilterID BIGINT', @Timestamp = @Timestamp, @FilterID = @FilterID;
    SET @sql = CONCAT(N'SELECT @Keys AS keys, @TimeStampName AS TimeStampName, CASE WHEN COUNT(*) > @MaxRows THEN ''False'' ELSE ''True'' END AS Complete FROM [',
        @DatabaseName, N'].[dbo].[', @TableName, N'] WHERE [', @TimeStampName, N'] > @Timestamp AND [', @FilterColumn, N'] = @FilterID');
    EXEC sp_executesql @sql, N'@Keys NVARCHAR(400), @TimeStampName NVARCHAR(100), @MaxRows INT, @Timestamp BINARY(8), @FilterID BIGINT',
        @Keys = @Keys, @TimeStampName = @TimeStampName, @MaxRows = @MaxRows, @Timestamp = @Timestamp, @FilterID = @FilterID;
END
GO
