-- Sample data for the service's own test methods: organisation 50 with DemoHHReplication
-- (GetSchemaTest), organisation 2 (UploadFileTest), SolsaVik (UploadDataTest) and a disabled one.
INSERT INTO [dbo].[tbl_Organisation] ([OrganisationID], [Name], [ReplicationEnabled]) VALUES (50, N'Demo', 1);
INSERT INTO [dbo].[tbl_Organisation] ([OrganisationID], [Name], [ReplicationEnabled]) VALUES (2, N'Solsa', 1);
INSERT INTO [dbo].[tbl_Organisation] ([OrganisationID], [Name], [ReplicationEnabled]) VALUES (3, N'Disabled', 0);

INSERT INTO [dbo].[tbl_DeviceDatabase] ([DeviceDatabaseID], [OrganisationID], [DatabaseName]) VALUES (7, 50, N'DemoHHReplication');
INSERT INTO [dbo].[tbl_SchemaScript] ([DeviceDatabaseID], [FromDBVersion], [ScriptPath])
    VALUES (7, N'1.0', N'Database/Schema/DemoHHReplication_1.1.sql');

INSERT INTO [dbo].[tbl_ReplicatedTable] ([OrganisationID], [DatabaseName], [TableName], [KeyColumns], [TimeStampName], [FilterColumn], [MaxRows])
    VALUES (50, N'DemoHHReplication', N'Customer', N'CustomerID', N'Version', N'RouteID', 100);
INSERT INTO [dbo].[tbl_ReplicatedTable] ([OrganisationID], [DatabaseName], [TableName], [KeyColumns], [TimeStampName], [FilterColumn], [MaxRows])
    VALUES (2, N'SolsaVik', N'TestPerson', N'PersonID', N'Version', NULL, 100);
