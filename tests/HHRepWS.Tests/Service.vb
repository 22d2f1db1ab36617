Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports Xunit

' The service keeps state (files, databases), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Calls the running service (started by `bash start.sh test`) as a device does, with SOAP 1.1 or
''' 1.2 envelopes, or as its test page does, with HTTP POST forms.
''' </summary>
Public Module Service

    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("HHREPWS_URL"), "http://127.0.0.1:8080/HHRepWS.asmx")
    Public Const Ns As String = "http://gticket.welsanex.ie/"
    Private ReadOnly Client As New HttpClient()

    ''' <summary>The service's folder for its files: uploads, temp, logs, the stand-in's databases.</summary>
    Public ReadOnly Property AppData As String
        Get
            Dim dir As New DirectoryInfo(AppContext.BaseDirectory)
            While Not File.Exists(Path.Combine(dir.FullName, "start.sh"))
                dir = dir.Parent
            End While
            Return Path.Combine(dir.FullName, "src", "App_Data")
        End Get
    End Property

    ''' <summary>Sends method(body) and returns the Body's content: the response element or the Fault.</summary>
    Public Function Soap(method As String, body As String, Optional soap12 As Boolean = False) As XElement
        Dim envelopeNs As String = If(soap12, "http://www.w3.org/2003/05/soap-envelope", "http://schemas.xmlsoap.org/soap/envelope/")
        Dim xml As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & envelopeNs &
            """ xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""><soap:Body><" & method & " xmlns=""" & Ns & """>" &
            body & "</" & method & "></soap:Body></soap:Envelope>"
        Dim content As New StringContent(xml, Encoding.UTF8, If(soap12, "application/soap+xml", "text/xml"))
        If Not soap12 Then content.Headers.Add("SOAPAction", """" & Ns & method & """")
        Dim response As HttpResponseMessage = Client.PostAsync(Url, content).Result
        Return XDocument.Parse(response.Content.ReadAsStringAsync().Result).Root.Elements().First().Elements().First()
    End Function

    ''' <summary>An HTTP POST form to a *Test method, as the test page sends it.</summary>
    Public Function Post(method As String, ParamArray fields As String()) As XElement
        Dim form As New Dictionary(Of String, String)
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Dim response As HttpResponseMessage = Client.PostAsync(Url & "/" & method, New FormUrlEncodedContent(form)).Result
        Assert.True(response.IsSuccessStatusCode, response.Content.ReadAsStringAsync().Result)
        Return XElement.Parse(response.Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>The text of the first descendant with that local name.</summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function Text(e As XElement, name As String) As String
        Return e.DescendantsAndSelf().First(Function(d) d.Name.LocalName = name).Value
    End Function

    ''' <summary>Asserts a fault with the SOAP 1.1 or 1.2 code and the ExceptionCode in its detail.</summary>
    Public Sub AssertFault(fault As XElement, code As String, exceptionCode As String)
        Assert.Equal("Fault", fault.Name.LocalName)
        Assert.Equal("soap:" & code, If(fault.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "faultcode"), fault.Descendants().First(Function(e) e.Name.LocalName = "Value")).Value)
        Assert.Equal(exceptionCode, fault.Text("ExceptionCode"))
    End Sub

    ''' <summary>A recordset element; Nothing in a row becomes a NULL value.</summary>
    Public Function Recordset(columns As String, keys As String, ParamArray rows As String()()) As String
        Return "<recordset><columns>" & String.Concat(columns.Split(","c).Select(Function(c) "<column>" & c & "</column>")) &
            "</columns><keys>" & keys & "</keys><rows>" &
            String.Concat(rows.Select(Function(r) "<row><values>" &
                String.Concat(r.Select(Function(v) If(v Is Nothing, "<value xsi:nil=""true"" />", "<value>" & v & "</value>"))) & "</values></row>")) &
            "</rows></recordset>"
    End Function

    Public Function UploadData(database As String, table As String, operation As String, organisation As Integer, recordset As String) As XElement
        Return Soap("UploadData", "<UploadTicketReqInfo><status>ok</status>" & recordset & "<databaseName>" & database &
            "</databaseName><tableName>" & table & "</tableName><hhId>test</hhId><organisationID>" & organisation &
            "</organisationID><operation>" & operation & "</operation></UploadTicketReqInfo>")
    End Function

    Public Function GetUpdate(database As String, table As String, organisation As Integer, timestamp As ULong,
                              Optional filterId As Long? = Nothing) As XElement
        Dim request As String = "<tableName>" & table & "</tableName><operation>getupdate</operation><clientPlatform>android</clientPlatform>" &
            "<databaseName>" & database & "</databaseName><hhId>test</hhId><timestamp>" & timestamp & "</timestamp>" &
            "<tableVersion>1.0</tableVersion><organisationID>" & organisation & "</organisationID>"
        If filterId.HasValue Then Return Soap("GetFilteredUpdate", "<GetFilteredUpdateReqInfo>" & request & "<filterID>" & filterId & "</filterID></GetFilteredUpdateReqInfo>")
        Return Soap("GetUpdate", "<GetUpdateReqInfo>" & request & "</GetUpdateReqInfo>")
    End Function

    ''' <summary>The rows of a GetUpdate response, each as its values.</summary>
    Public Function Rows(response As XElement) As List(Of List(Of String))
        Return response.Descendants().Where(Function(e) e.Name.LocalName = "row").
            Select(Function(r) r.Descendants().Where(Function(v) v.Name.LocalName = "value").Select(Function(v) If(v.IsEmpty AndAlso v.HasAttributes, Nothing, v.Value)).ToList()).ToList()
    End Function

    ''' <summary>The newest timestamp among the rows a device holds: where its next GetUpdate starts.</summary>
    Public Function NewestTimestamp(database As String, table As String, organisation As Integer) As ULong
        Dim newest As ULong = 0
        Do
            Dim res As XElement = GetUpdate(database, table, organisation, newest)
            newest = Rows(res).Select(Function(r) ULong.Parse(r.Last())).DefaultIfEmpty(newest).Max()
            If res.Text("status") = "complete" Then Return newest
        Loop
    End Function

    ''' <summary>Rows of the replication database's log, read from the stand-in's file.</summary>
    Public Function LogRows(where As String) As List(Of String())
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(AppData, "db", "HHReplication.sqlite") & ";Mode=ReadOnly")
            connection.Open()
            Dim cmd As SqliteCommand = connection.CreateCommand()
            cmd.CommandText = "SELECT Operation, ResponseStatus, Message, XmlRowValues FROM tbl_ReplicationLog WHERE " & where & " ORDER BY LogID"
            Dim result As New List(Of String())
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(Enumerable.Range(0, 4).Select(Function(i) If(reader.IsDBNull(i), Nothing, reader.GetString(i))).ToArray())
                End While
            End Using
            Return result
        End Using
    End Function

End Module
