Imports System.IO
Imports Xunit

''' <summary>GetSchema, GetSchemaTest and the file uploads.</summary>
Public Class SchemaAndFileTests

    ''' <summary>
    ''' Builds a GetSchema request for organisation 50 where only the reported database version
    ''' varies, so the server's choice of script turns on that one value.
    ''' </summary>
    Private Shared Function GetSchema(dbVersion As String) As XElement
        Return Soap("GetSchema", "<GetSchemaReqInfo><appVersion>1.0.0</appVersion><dbVersion>" & dbVersion & "</dbVersion><hhId>dev</hhId>" &
                    "<clientPlatform>net</clientPlatform><databaseName>DemoHHReplication</databaseName><organisationID>50</organisationID></GetSchemaReqInfo>")
    End Function

    ''' <summary>
    ''' The bytes are Base64-encoded here, so callers pass raw arrays; offset is the byte position
    ''' where this block belongs in the file, and every upload uses organisation 2.
    ''' </summary>
    Private Shared Function Upload(method As String, fileName As String, hhId As String, offset As Integer, status As String, data As Byte()) As XElement
        Return Soap(method, "<UploadFileReqInfo><fileName>" & fileName & "</fileName><status>" & status & "</status><base64String>" &
                    Convert.ToBase64String(data) & "</base64String><hhId>" & hhId & "</hhId><offset>" & offset & "</offset><organisationID>2</organisationID></UploadFileReqInfo>")
    End Function

    <Fact>
    Public Sub GetSchemaReturnsTheScriptForAnOlderDatabaseAndNoneForACurrentOne()
        ' A device at 1.0 gets deviceDatabaseID 7 and the script statements as String elements, in
        ' order. The last statement records version 1.1, so the device will not ask again.
        Dim older As XElement = GetSchema("1.0")
        Assert.Equal("ok", older.Text("status"))
        Assert.Equal("7", older.Text("deviceDatabaseID"))
        Assert.Equal({"ALTER TABLE Customer ADD COLUMN Phone TEXT;", "UPDATE DatabaseVersion SET Version = '1.1';"},
                     older.Descendants().Where(Function(e) e.Name.LocalName = "String").Select(Function(e) e.Value))

        ' At 1.1 the device is current: status is still ok, but the ID comes back as 0 and no
        ' String elements are sent.
        Dim current As XElement = GetSchema("1.1")
        Assert.Equal("ok", current.Text("status"))
        Assert.Equal("0", current.Text("deviceDatabaseID"))
        Assert.Empty(current.Descendants().Where(Function(e) e.Name.LocalName = "String"))
    End Sub

    <Fact>
    Public Sub GetSchemaGivesRep001WhenTheScriptFileIsMissing()
        ' The script that upgrades to 1.1 sits in a Database folder beside App_Data; renaming it
        ' makes the server unable to read it.
        Dim script As String = Path.Combine(AppData, "..", "Database", "Schema", "DemoHHReplication_1.1.sql")
        File.Move(script, script & ".away")
        ' Finally puts the file back even when an assertion fails, because later tests run one at
        ' a time against the same folder.
        Try
            Dim fault As XElement = GetSchema("1.0")
            AssertFault(fault, "Server", "REP001")
            Assert.StartsWith("Failed to process schema file", fault.Text("ExceptionMessage"))
        Finally
            File.Move(script & ".away", script)
        End Try
    End Sub

    <Fact>
    Public Sub GetSchemaTestFormReturnsTheScript()
        ' The test form takes the version in the field str_DatabaseVersion and answers with the
        ' bare response element, not an envelope, so Text and Descendants read it directly.
        Dim res As XElement = Post("GetSchemaTest", "str_DatabaseVersion", "1.0")
        Assert.Equal("7", res.Text("deviceDatabaseID"))
        Assert.Contains(res.Descendants(), Function(e) e.Value = "UPDATE DatabaseVersion SET Version = '1.1';")
    End Sub

    <Fact>
    Public Sub UploadFileWritesBlocksAtTheirOffsetsAndMovesTheCompleteFile()
        Dim name As String = Guid.NewGuid().ToString("N") & ".bin"
        ' A partial block at offset 0 is written to the temp folder under the name sent.
        Assert.Equal("ok", Upload("UploadFile", name, "dev", 0, "partial", {1, 2, 3}).Text("ack"))
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(AppData, "temp", name)))
        ' The complete block at offset 3 goes right after the three bytes already there. The
        ' response echoes that offset, the joined five bytes move to upload, and temp no longer
        ' holds the file.
        Dim last As XElement = Upload("UploadFile", name, "dev", 3, "complete", {4, 5})
        Assert.Equal("3", last.Text("offset"))
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, File.ReadAllBytes(Path.Combine(AppData, "upload", name)))
        Assert.False(File.Exists(Path.Combine(AppData, "temp", name)))
    End Sub

    <Fact>
    Public Sub UploadFileRefusesANameOutsideItsFolder()
        ' A name with a parent-directory step would resolve outside the upload folder; the server
        ' answers REP004 and writes nothing one level up.
        AssertFault(Upload("UploadFile", "../escaped.bin", "dev", 0, "complete", {1}), "Server", "REP004")
        Assert.False(File.Exists(Path.Combine(AppData, "escaped.bin")))
    End Sub

    <Fact>
    Public Sub UploadFileTestUploadsTheConfiguredFileWhole()
        Dim target As String = Path.Combine(AppData, "upload", "testImage.jpg")
        ' Deleting first ensures the compared file comes from this call and not from an earlier
        ' run.
        File.Delete(target)
        Dim res As XElement = Post("UploadFileTest")
        Assert.Equal("ok", res.Text("ack"))
        ' The form sends the configured file in one block; the reported offset and a byte-for-byte
        ' match show the whole file arrived.
        Assert.Equal("200000", res.Text("offset"))
        Assert.Equal(File.ReadAllBytes(Path.Combine(AppData, "testImage.jpg")), File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub UploadFolderPutsTheFileInTheDevicesFolderReplacingTheOldOne()
        ' A fresh GUID as the device ID gives each run its own empty subfolder.
        Dim device As String = Guid.NewGuid().ToString("N")
        Upload("UploadFolder", "photo.jpg", device, 0, "complete", {1, 1, 1})
        ' The second upload is shorter and must replace the first entirely: one byte {2} remains,
        ' not {2,1,1} as an in-place write at offset 0 would leave.
        Assert.Equal("ok", Upload("UploadFolder", "photo.jpg", device, 0, "complete", {2}).Text("ack"))
        Assert.Equal(New Byte() {2}, File.ReadAllBytes(Path.Combine(AppData, "upload", device, "photo.jpg")))
    End Sub

End Class
