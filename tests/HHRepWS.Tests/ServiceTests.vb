Imports System.IO
Imports System.Net.Http
Imports Xunit

''' <summary>The service's description, its faults and its logs.</summary>
Public Class ServiceTests

    <Fact>
    Public Sub DescriptionListsEveryWebMethod()
        ' The description is fetched with a plain GET on ?WSDL. Each method must appear as a
        ' literal wsdl:operation element, quotes included.
        Dim wsdl As String = New HttpClient().GetStringAsync(Url & "?WSDL").Result
        For Each method As String In {"GetSchema", "GetSchemaTest", "GetUpdate", "GetUpdateTest", "GetFilteredUpdate", "GetFilteredUpdateTest",
                                      "UploadData", "UploadDataTest", "UploadFile", "UploadFileTest", "UploadFolder"}
            Assert.Contains("<wsdl:operation name=""" & method & """>", wsdl)
        Next
    End Sub

    <Fact>
    Public Sub EveryMethodAnswersRep000ForADisabledOrganisation()
        ' The same body serves UploadFile and UploadFolder, so both file methods are checked
        ' against organisation 3 with identical input.
        Dim file As String = "<UploadFileReqInfo><fileName>x.txt</fileName><status>complete</status><base64String>eA==</base64String><hhId>d</hhId><offset>0</offset><organisationID>3</organisationID></UploadFileReqInfo>"
        ' Organisation 3 is refused before any work is done: each method, including the filtered
        ' update and an upload to another database, answers REP000.
        AssertFault(Soap("GetSchema", "<GetSchemaReqInfo><dbVersion>1.0</dbVersion><databaseName>DemoHHReplication</databaseName><organisationID>3</organisationID></GetSchemaReqInfo>"), "Server", "REP000")
        AssertFault(GetUpdate("DemoHHReplication", "Customer", 3, 0), "Server", "REP000")
        AssertFault(GetUpdate("DemoHHReplication", "Customer", 3, 0, 1), "Server", "REP000")
        AssertFault(UploadData("SolsaVik", "TestPerson", "insert", 3, Recordset("PersonID", "PersonID", {"900"})), "Server", "REP000")
        AssertFault(Soap("UploadFile", file), "Server", "REP000")
        AssertFault(Soap("UploadFolder", file), "Server", "REP000")
        ' An organisation that is not known is not enabled either.
        AssertFault(GetUpdate("DemoHHReplication", "Customer", 999, 0), "Server", "REP000")
    End Sub

    <Fact>
    Public Sub Soap12FaultIsReceiverWithTheCodeInItsDetail()
        ' In SOAP 1.2 the code is a nested Value element and reads soap:Receiver where 1.1 says
        ' soap:Server; AssertFault accepts either form.
        Dim fault As XElement = Soap("GetSchema", "<GetSchemaReqInfo><organisationID>3</organisationID></GetSchemaReqInfo>", soap12:=True)
        AssertFault(fault, "Receiver", "REP000")
        ' The message is compared exactly, including its trailing space.
        Assert.Equal("Handheld Replication Web Services are currently Disabled ", fault.Text("ExceptionMessage"))
    End Sub

    <Fact>
    Public Sub EachCallIsLoggedToTheDatabaseAndTheDebugLog()
        ' A unique handheld ID lets the log query pick out exactly this call's row among rows from
        ' earlier runs.
        Dim device As String = "log-" & Guid.NewGuid().ToString("N")
        Soap("GetSchema", "<GetSchemaReqInfo><appVersion>1</appVersion><dbVersion>1.1</dbVersion><hhId>" & device &
             "</hhId><clientPlatform>net</clientPlatform><databaseName>DemoHHReplication</databaseName><organisationID>50</organisationID></GetSchemaReqInfo>")
        Dim logged As List(Of String()) = LogRows("HandheldID = '" & device & "'")
        Assert.Single(logged)
        ' Version 1.1 is current, so the call is logged as ok with the no-update message;
        ' XmlRowValues is left out of the comparison.
        Assert.Equal({"getschema", "ok", "No schema update available."}, logged(0).Take(3))
        ' The same call also writes a line to the text log in App_Data, giving the device and the
        ' versions it sent.
        Assert.Contains("HandheldID: " & device & ", AppVersion:1, DBVersion:1.1", File.ReadAllText(Path.Combine(AppData, "HHRepWS.log")))
    End Sub

End Class
