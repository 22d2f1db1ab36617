Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
Imports gTicket.DAL
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports gtRecordsetProcessor



''' <summary>
''' Each real web method follows the same sequence: IsRepEnabled, then request fields buffered
''' through BuildLogString, then the database or file work, then WriteLogString, then a
''' LogToDatabase entry. Failures become SOAP faults with REP codes through BO_WebServiceException.
''' ASP.NET creates a new instance of an ASMX service class for each request, so the instance
''' fields, including logString and repEnabled, hold state for a single call only. The *Test methods
''' build a fixed request and pass it through the matching real method.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://gticket.welsanex.ie/")> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class HHRepWS
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Used for the replication stored procedures and for every LogToDatabase call, including
    ''' logging for uploads that write to another database.
    ''' </summary>
    Public connString As String
    Public HHRepWSlogFileName As String
    Public writeTimeStamp As Boolean
    Public serviceRevisionNumber As String
    Public debugOn As Boolean
    ''' <summary>
    ''' LogToDatabase(request, statusList) reads this flag. When it is True, the XmlRowValues column
    ''' gets the row values for successful rows as well; otherwise only rows flagged IsError get
    ''' them.
    ''' </summary>
    Public recordAllUploadRecords As Boolean  'To record every row uploaded
    ''' <summary>
    ''' This is a template. In UploadData, any "{DatabaseName}" inside its Initial Catalog is
    ''' replaced with the request's DatabaseName before connecting.
    ''' </summary>
    Public uploadDataConnString As String

    Public recordsetRowCount As Integer
    ''' <summary>
    ''' Uploaded files are built up in tempFilePath and moved here only when a block arrives with
    ''' Status "complete". UploadFolder uses a subfolder per handheld under each of the two paths.
    ''' </summary>
    Public uploadFilePath As String
    Public tempFilePath As String

    ''' <summary>
    ''' This is the request's debug log buffer. BuildLogString appends to it and WriteLogString
    ''' flushes it. It is not reset after a flush, so each WriteLogString writes everything buffered
    ''' so far in the request.
    ''' </summary>
    Private logString As String = Nothing
    ''' <summary>
    ''' Only set inside WriteLogString's locked block and cleared again right after the write.
    ''' </summary>
    Private tw As TextWriter
    ''' <summary>
    ''' Declared Shared so that every request in the process locks on the same object before
    ''' appending to the one log file.
    ''' </summary>
    Private Shared ReadOnly logLock As New Object

    ''' <summary>
    ''' Set by IsRepEnabled. The methods never read it after that call, because a disabled service
    ''' has already thrown.
    ''' </summary>
    Public repEnabled As Boolean

    ''' <summary>
    ''' Copies configuration out of Application state once for each request. A missing key gives
    ''' Nothing for strings, False for the CBool flags and 0 for the CInt count. With debugOn
    ''' missing, file logging is therefore switched off.
    ''' </summary>
    Sub New()
        connString = CStr(Application("connString"))
        HHRepWSlogFileName = CStr(Application("HHRepWSlogFileName"))
        serviceRevisionNumber = CStr(Application("serviceRevisionNumber"))
        writeTimeStamp = CBool(Application("writeTimeStamp"))
        debugOn = CBool(Application("debugOn"))
        uploadDataConnString = CStr(Application("uploadDataConnString"))
        recordsetRowCount = CInt(Application("recordsetRowCount"))
        uploadFilePath = CStr(Application("uploadFilePath"))
        tempFilePath = CStr(Application("tempFilePath"))
        recordAllUploadRecords = CBool(Application("recordAllUploadData"))


    End Sub

    ''' <summary>
    ''' Runs SP_GetSchema, which yields two result sets: a schema script path, then the device
    ''' database ID. It reads that file line by line into res.Schema. An empty or missing path is
    ''' not an error: the method returns "ok" with DeviceDatabaseID 0 and no script lines. Procedure
    ''' or file failures are logged and turned into an REP001 fault.
    ''' </summary>
    <WebMethod(Description:="Returns a database schema script")> _
    Public Function GetSchema(ByVal objRequest As GetSchemaReqInfo) As GetSchemaResInfo

        'Call the sub that checks if the Replication Service is enabled
        IsRepEnabled(objRequest.OrganisationID)

        'Create response object
        Dim res As New GetSchemaResInfo
        ' Stays Nothing when the procedure returns no first row, which sends control to the "no
        ' script available" branch below.
        Dim schemaFile As String = Nothing
        Dim databaseId As Integer = 0

        'Create the data reader 
        Dim reader As SqlClient.SqlDataReader
        ' Create parameters for SP
        Dim parameters() As SqlClient.SqlParameter
        Dim startTime As DateTime = System.DateTime.Now

        BuildLogString("Web Method: GetSchema() ", writeTimeStamp)
        BuildLogString("HandheldID: " & objRequest.HhId & ", AppVersion:" & objRequest.AppVersion & _
                       ", DBVersion:" & objRequest.DbVersion & ", ClientPlatform:" & objRequest.ClientPlatform & _
                        ", DatabaseName:" & objRequest.DatabaseName & _
                       ", OrganisationID:" & objRequest.OrganisationID, writeTimeStamp)


        ' VB array bounds are inclusive, so ReDim parameters(5) gives the six slots 0 to 5 filled
        ' below.
        ReDim parameters(5)

        parameters(0) = New SqlClient.SqlParameter("@AppVersion", SqlDbType.NVarChar, 1000)
        parameters(0).Value = objRequest.AppVersion
        parameters(1) = New SqlClient.SqlParameter("@DBVersion", SqlDbType.NVarChar, 1000)
        parameters(1).Value = objRequest.DbVersion
        parameters(2) = New SqlClient.SqlParameter("@HHId", SqlDbType.NVarChar, 1000)
        parameters(2).Value = objRequest.HhId
        parameters(3) = New SqlClient.SqlParameter("@ClientPlatform", SqlDbType.NVarChar, 1000)
        parameters(3).Value = objRequest.ClientPlatform
        parameters(4) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
        parameters(4).Value = objRequest.DatabaseName
        parameters(5) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
        parameters(5).Value = objRequest.OrganisationID

        Try
            ' Execute the SP_GetSchema stored procedure 
            reader = SqlHelper.ExecuteReader(connString, CommandType.StoredProcedure, _
                                             "[dbo].[SP_GetSchema]", parameters)

            ' The first result set holds the schema file path
            If reader.HasRows Then
                If reader.Read Then
                    schemaFile = reader.GetString(0)
                End If

                ' If the procedure sent only one result set, NextResult returns False, the Read
                ' below finds no row, and databaseId stays 0.
                reader.NextResult()
                ' The second result set holds the device database ID
                If reader.Read Then
                    databaseId = reader.GetInt32(0)
                End If
            End If

        Catch soapEx As SoapException
            ' SOAP faults are rethrown unchanged so that only other exceptions are wrapped as
            ' REP001.
            Throw soapEx
        Catch ex As Exception
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server

            BuildLogString("REP001 - Failed to get a schema file for database: " & objRequest.DatabaseName, False)
            BuildLogString("GetSchema web method: Failed to get schema file path. Exception: " & ex.ToString, writeTimeStamp)
            WriteLogString()

            ' TotalMilliseconds is a Double, but LogToDatabase takes an Integer, so VB converts it
            ' implicitly with banker's rounding: 12.5 ms is logged as 12 and 13.5 ms as 14.
            Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
            ' If the procedure call failed, schemaFile is still Nothing here, and VB concatenation
            ' treats it as an empty string.
            LogToDatabase(objRequest, "Failed to find Schema File " & schemaFile, _
                          "Exception: " & ex.Message, elapsedTime.TotalMilliseconds)

            Throw webEx.GetException("REP001", "Failed to get a schema file for database: " & objRequest.DatabaseName, Nothing)

        Finally
            ' 1.1Added cleaning up the input parameter objects

            parameters = Nothing
            ' reader remains Nothing when ExecuteReader itself threw, hence the check before
            ' Close.
            If reader IsNot Nothing Then reader.Close()

        End Try

        ' Only a Nothing or empty path skips the file. Any other text is opened as a path, and a
        ' relative path resolves against the process's current directory.
        If Not String.IsNullOrEmpty(schemaFile) Then

            Try
                ' A missing or unreadable file throws here and is reported as REP001 with the path
                ' in the fault message.
                Dim readFile As New IO.StreamReader(schemaFile)
                Dim eachScriptLine As String
                Do
                    ' ReadLine returns Nothing only at end of file. Each line is added without its
                    ' line terminator, and blank lines are kept as empty strings. An empty file
                    ' leaves Schema empty but still ends with status "ok".
                    eachScriptLine = readFile.ReadLine
                    If eachScriptLine IsNot Nothing Then res.Schema.Add(eachScriptLine)
                Loop Until eachScriptLine Is Nothing
                readFile.Close()
            Catch soapEx As SoapException
                Throw soapEx
            Catch ex As Exception
                Dim webEx As New BO_WebServiceException(Me)
                webEx.FaultCode = SOAP_Code.Server

                BuildLogString("REP001 - Failed to get a schema file for database: " & objRequest.DatabaseName, False)
                BuildLogString("GetSchema web method: Schema file found but processing of schema file failed. Exception: " & ex.ToString, writeTimeStamp)
                WriteLogString()

                Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
                LogToDatabase(objRequest, "Failed Processing Schema File " & schemaFile, _
                      "Exception: " & ex.Message, elapsedTime.TotalMilliseconds)

                Throw webEx.GetException("REP001", "Failed to process schema file " & schemaFile & " for database: " & objRequest.DatabaseName, Nothing)

            End Try

            ' Both branches report "ok". A client can tell them apart by whether Schema has lines
            ' and by DeviceDatabaseID, which is 0 in the branch with no script.
            res.Status = "ok"
            res.DeviceDatabaseID = databaseId

            BuildLogString("Status: " & res.Status, writeTimeStamp)
            BuildLogString("Script returned successfully to requester", writeTimeStamp)

            Dim elapsedTime2 As TimeSpan = System.DateTime.Now - startTime
            LogToDatabase(objRequest, "ok", _
                  "Returned schema: " & schemaFile, elapsedTime2.TotalMilliseconds)

        Else

            res.Status = "ok"
            res.DeviceDatabaseID = 0

            BuildLogString("Status: " & res.Status, writeTimeStamp)
            BuildLogString(" No Script is currently available relating to the details provided ", writeTimeStamp)

            Dim elapsedTime2 As TimeSpan = System.DateTime.Now - startTime
            LogToDatabase(objRequest, "ok", _
                  "No schema update available.", elapsedTime2.TotalMilliseconds)

        End If

        ' One flush covers both success branches. The failure paths flush for themselves before
        ' throwing.
        WriteLogString()

        Return res

    End Function


    'Test for GetSchema web method

    <System.Web.Services.WebMethod(Description:="")> _
    Public Function GetSchemaTest(ByVal str_DatabaseVersion As String) As GetSchemaResInfo

        ' Builds a fixed request in which only DbVersion comes from the caller, then runs it
        ' through the real GetSchema, enablement check included.
        Dim req As New GetSchemaReqInfo
        req.AppVersion = "1.0.0"
        req.DbVersion = str_DatabaseVersion
        req.HhId = "359040057199575"
        req.ClientPlatform = "net"
        req.DatabaseName = "DemoHHReplication"
        req.OrganisationID = 50

        Return GetSchema(req)

    End Function

    ''' <summary>
    ''' Runs SP_GetUpdate and expects two tables back. Table 0 holds the changed rows. Table 1 holds
    ''' one metadata row with "keys", "TimeStampName" and "Complete". RecordsetProcessor turns table
    ''' 0 into the response recordset. Status is "partial" when Complete is false and "complete"
    ''' otherwise, including when fewer than two tables come back, in which case Recordset is
    ''' Nothing. Failures in either stage become REP002 faults.
    ''' </summary>
    <WebMethod(Description:="Returns table updates")> _
    Public Function GetUpdate(ByVal objRequest As GetUpdateReqInfo) As GetUpdateResInfo

        'Call the sub that checks if the Replication Service is enabled
        IsRepEnabled(objRequest.OrganisationID)

        'Create response object
        Dim res As New GetUpdateResInfo
        ' No connection is passed here, because only CreateRecordset is used, and it works from a
        ' DataTable that is already loaded.
        Dim rsProcessor As New RecordsetProcessor(Nothing)

        Dim keyValue As String
        Dim tableUpdate As DataTable
        Dim recordsetComplete As Boolean
        Dim timeStampName As String
        Dim startTime As DateTime = System.DateTime.Now


        BuildLogString("Web Method: GetUpdate() ", writeTimeStamp)
        BuildLogString("HandheldID: " & objRequest.HhId & ", TableName:" & objRequest.TableName & _
                ", Operation:" & objRequest.Operation & ", ClientPlatform:" & objRequest.ClientPlatform & _
                ", DatabaseName:" & objRequest.DatabaseName & _
                ", Timestamp:" & objRequest.Timestamp & _
                ", TableVersion:" & objRequest.TableVersion & ", OrganisationID:" & objRequest.OrganisationID, writeTimeStamp)


        'Create parameters for SP
        Dim parameters(7) As SqlClient.SqlParameter
        ' parameters(7) gives eight slots, 0 to 7, in the order below.
        parameters(0) = New SqlClient.SqlParameter("@TableName", SqlDbType.NVarChar, 1000)
        parameters(0).Value = objRequest.TableName
        parameters(1) = New SqlClient.SqlParameter("@Operation", SqlDbType.NVarChar, 1000)
        parameters(1).Value = objRequest.Operation
        parameters(2) = New SqlClient.SqlParameter("@ClientPlatform", SqlDbType.NVarChar, 1000)
        parameters(2).Value = objRequest.ClientPlatform
        parameters(3) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
        parameters(3).Value = objRequest.DatabaseName
        parameters(4) = New SqlClient.SqlParameter("@HHId", SqlDbType.NVarChar, 1000)
        parameters(4).Value = objRequest.HhId
        parameters(5) = New SqlClient.SqlParameter("@Timestamp", SqlDbType.Timestamp)
        '
        ' Note - DO NOT CHANGE!!!
        '
        ' In .Net and SQL Server the timestamp data type is treated differently
        ' from other number data types. The byte order of the .Net long integer
        ' differs from the byte order SQL Server uses for timestamp values.
        '
        ' The row with the greatest timestamp value is the most recent row that has
        ' been updated/modified.
        '
        ' It is simply the byte order that is important here so we reverse the order
        ' of the bytes before sending.
        '
        Dim int64TimeStamp As Byte() = System.BitConverter.GetBytes(objRequest.Timestamp)
        ' Worked example: Timestamp 1 gives the bytes 01 00 00 00 00 00 00 00 from BitConverter on
        ' a little-endian machine. After the reverse they are 00 00 00 00 00 00 00 01, with the
        ' most significant byte first, as the 8-byte timestamp comparison expects.
        Array.Reverse(int64TimeStamp)
        parameters(5).Value = int64TimeStamp
        parameters(6) = New SqlClient.SqlParameter("@TableVersion", SqlDbType.NVarChar, 1000)
        parameters(6).Value = objRequest.TableVersion
        parameters(7) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
        parameters(7).Value = objRequest.OrganisationID

        Dim ds As DataSet = New DataSet("tableUpdates")

        Try

            ' The result replaces the empty DataSet created above. When fewer than two tables come
            ' back, the request is treated as having no changes.
            ds = SqlHelper.ExecuteDataset(connString, "SP_GetUpdate", parameters)

            If ds.Tables.Count > 1 Then

                tableUpdate = ds.Tables(0)

                Dim rowData As DataTable = ds.Tables(1)
                ' This assumes the metadata table has at least one row. If it has none, Rows(0)
                ' throws, and the exception is reported as REP002.
                Dim row As DataRow = rowData.Rows(0)
                keyValue = CStr(row.Item("keys"))
                timeStampName = CStr(row.Item("TimeStampName"))
                ' Boolean.Parse accepts only "True" or "False", in any case. CStr of a bit column
                ' yields "True" or "False", but a value such as "1" or "yes" throws
                ' FormatException, which becomes REP002.
                recordsetComplete = Boolean.Parse(CStr(row.Item("Complete")))
            End If
        Catch soapEx As SoapException
            Throw soapEx
        Catch ex As Exception
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server

            'REP002 - Failed to create dataSet
            BuildLogString("REP002 - Failed to get update for table: " & objRequest.TableName, False)

            Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
            BuildLogString("Elapsed Time: " & elapsedTime.TotalMilliseconds.ToString, False)
            BuildLogString("GetUpdate web method: Failed to generate dataset using SP_GetUpdate. Exception: " & ex.ToString, writeTimeStamp)
            WriteLogString()
            ' LogToDatabase for this request type has no Try of its own. If this logging call
            ' throws, that exception propagates in place of the REP002 fault.
            LogToDatabase(objRequest, res.Status, "Recordset returned successfully", _
                     elapsedTime.TotalMilliseconds)

            Throw webEx.GetException("REP002", "Failed to get update for table: " & objRequest.TableName, Nothing)

        Finally
            ' 1.1Added cleaning up the input parameter objects

            'Using the SqlHelper class
            parameters = Nothing

        End Try

        ' The same check as inside the Try, so tableUpdate, keyValue and timeStampName are used
        ' only when they were assigned.
        If ds.Tables.Count > 1 Then

            Try
                ' keyValue and timeStampName come from the metadata row and tell CreateRecordset
                ' which columns are the key and which is the row timestamp.
                res.Recordset = rsProcessor.CreateRecordset(tableUpdate, keyValue, timeStampName)
            Catch soapEx As SoapException
                Throw soapEx
            Catch ex As Exception
                Dim webEx As New BO_WebServiceException(Me)
                webEx.FaultCode = SOAP_Code.Server
                'REP002 - Failed to create recordset
                BuildLogString("REP002 - Failed to get update for table: " & objRequest.TableName, False)

                Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
                BuildLogString("Elapsed Time: " & elapsedTime.TotalMilliseconds.ToString, False)
                BuildLogString("GetUpdate web method: Failed to generate recordset from datatable. Exception: " & ex.ToString, writeTimeStamp)
                WriteLogString()
                LogToDatabase(objRequest, res.Status, "Recordset returned successfully", _
                         elapsedTime.TotalMilliseconds)

                Throw webEx.GetException("REP002", "Failed to get update for table: " & objRequest.TableName, Nothing)

            End Try

            ' "partial" tells the client that the procedure reported the result as not complete
            ' for this call.
            If recordsetComplete = True Then
                res.Status = "complete"
            Else
                res.Status = "partial"
            End If

        Else

            ' No update tables means there is nothing to send, so an empty result is marked
            ' "complete".
            res.Recordset = Nothing
            res.Status = "complete"

        End If

        BuildLogString("Status: " & res.Status, writeTimeStamp)

        Dim elapsedTime2 As TimeSpan = System.DateTime.Now - startTime

        ' The elapsed time is measured from the start of the method, so it includes the enablement
        ' check, the procedure call and the recordset conversion.
        BuildLogString("Elapsed Time: " & elapsedTime2.TotalMilliseconds.ToString, False)
        BuildLogString("Recordset returned successfully to requester", writeTimeStamp)
        WriteLogString()
        LogToDatabase(objRequest, res.Status, "Recordset returned successfully", _
                 elapsedTime2.TotalMilliseconds)

        Return res

    End Function

    <WebMethod(Description:="Returns filtered table updates")> _
    Public Function GetFilteredUpdate(ByVal objRequest As GetFilteredUpdateReqInfo) As GetUpdateResInfo

        'Call the sub that checks if the Replication Service is enabled
        IsRepEnabled(objRequest.OrganisationID)

        'Create response object
        Dim res As New GetUpdateResInfo
        Dim rsProcessor As New RecordsetProcessor(Nothing)

        Dim keyValue As String
        Dim tableUpdate As DataTable
        Dim recordsetComplete As Boolean
        Dim timeStampName As String
        Dim startTime As DateTime = System.DateTime.Now


        BuildLogString("Web Method: GetFilteredUpdate() ", writeTimeStamp)
        BuildLogString("HandheldID: " & objRequest.HhId & ", TableName:" & objRequest.TableName & _
                ", Operation:" & objRequest.Operation & ", ClientPlatform:" & objRequest.ClientPlatform & _
                ", DatabaseName:" & objRequest.DatabaseName & _
                ", Timestamp:" & objRequest.Timestamp & _
                ", TableVersion:" & objRequest.TableVersion & ", OrganisationID:" & objRequest.OrganisationID & _
                ", FilterID:" & objRequest.FilterID, writeTimeStamp)


        'Create parameters for SP
        Dim parameters(8) As SqlClient.SqlParameter
        parameters(0) = New SqlClient.SqlParameter("@TableName", SqlDbType.NVarChar, 1000)
        parameters(0).Value = objRequest.TableName
        parameters(1) = New SqlClient.SqlParameter("@Operation", SqlDbType.NVarChar, 1000)
        parameters(1).Value = objRequest.Operation
        parameters(2) = New SqlClient.SqlParameter("@ClientPlatform", SqlDbType.NVarChar, 1000)
        parameters(2).Value = objRequest.ClientPlatform
        parameters(3) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
        parameters(3).Value = objRequest.DatabaseName
        parameters(4) = New SqlClient.SqlParameter("@HHId", SqlDbType.NVarChar, 1000)
        parameters(4).Value = objRequest.HhId
        parameters(5) = New SqlClient.SqlParameter("@Timestamp", SqlDbType.Timestamp)
        '
        ' Note - DO NOT CHANGE!!!
        '
        ' In .Net and SQL Server the timestamp data type is treated differently
        ' from other number data types. The byte order of the .Net long integer
        ' differs from the byte order SQL Server uses for timestamp values.
        '
        ' The row with the greatest timestamp value is the most recent row that has
        ' been updated/modified.
        '
        ' It is simply the byte order that is important here so we reverse the order
        ' of the bytes before sending.
        '
        Dim int64TimeStamp As Byte() = System.BitConverter.GetBytes(objRequest.Timestamp)
        ' The same byte reversal as in GetUpdate, for the same reason. A Timestamp of 1 goes to
        ' the procedure as 00 00 00 00 00 00 00 01.
        Array.Reverse(int64TimeStamp)
        parameters(5).Value = int64TimeStamp
        parameters(6) = New SqlClient.SqlParameter("@TableVersion", SqlDbType.NVarChar, 1000)
        parameters(6).Value = objRequest.TableVersion
        parameters(7) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
        parameters(7).Value = objRequest.OrganisationID
        parameters(8) = New SqlClient.SqlParameter("@FilterID", SqlDbType.BigInt)
        parameters(8).Value = objRequest.FilterID

        Dim ds As DataSet = New DataSet("tableUpdates")

        Try

            ds = SqlHelper.ExecuteDataset(connString, "SP_GetUpdate_Filtered", parameters)

            If ds.Tables.Count > 1 Then

                tableUpdate = ds.Tables(0)

                Dim rowData As DataTable = ds.Tables(1)
                Dim row As DataRow = rowData.Rows(0)
                keyValue = CStr(row.Item("keys"))
                timeStampName = CStr(row.Item("TimeStampName"))
                ' The same rules as in GetUpdate: a missing metadata row or a Complete value other
                ' than True/False ends in REP002.
                recordsetComplete = Boolean.Parse(CStr(row.Item("Complete")))
            End If
        Catch soapEx As SoapException
            Throw soapEx
        Catch ex As Exception
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server

            'REP002 - Failed to create dataSet
            BuildLogString("REP002 - Failed to get update for table: " & objRequest.TableName, False)

            Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
            BuildLogString("Elapsed Time: " & elapsedTime.TotalMilliseconds.ToString, False)
            BuildLogString("GetUpdate web method: Failed to generate dataset using SP_GetUpdate. Exception: " & ex.ToString, writeTimeStamp)
            WriteLogString()

            LogToDatabase(objRequest, res.Status, "Recordset returned successfully", _
                     elapsedTime.TotalMilliseconds)

            Throw webEx.GetException("REP002", "Failed to get update for table: " & objRequest.TableName, Nothing)

        Finally
            ' 1.1Added cleaning up the input parameter objects

            'Using the SqlHelper class
            parameters = Nothing

        End Try

        If ds.Tables.Count > 1 Then

            Try
                res.Recordset = rsProcessor.CreateRecordset(tableUpdate, keyValue, timeStampName)
            Catch soapEx As SoapException
                Throw soapEx
            Catch ex As Exception
                Dim webEx As New BO_WebServiceException(Me)
                webEx.FaultCode = SOAP_Code.Server
                'REP002 - Failed to create recordset
                BuildLogString("REP002 - Failed to get update for table: " & objRequest.TableName, False)

                Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
                BuildLogString("Elapsed Time: " & elapsedTime.TotalMilliseconds.ToString, False)
                BuildLogString("GetUpdate web method: Failed to generate recordset from datatable. Exception: " & ex.ToString, writeTimeStamp)
                WriteLogString()

                LogToDatabase(objRequest, res.Status, "Recordset returned successfully", _
                         elapsedTime.TotalMilliseconds)

                Throw webEx.GetException("REP002", "Failed to get update for table: " & objRequest.TableName, Nothing)

            End Try

            If recordsetComplete = True Then
                res.Status = "complete"
            Else
                res.Status = "partial"
            End If

        Else

            res.Recordset = Nothing
            res.Status = "complete"

        End If

        BuildLogString("Status: " & res.Status, writeTimeStamp)
        Dim elapsedTime2 As TimeSpan = System.DateTime.Now - startTime
        BuildLogString("Elapsed Time: " & elapsedTime2.TotalMilliseconds.ToString, False)

        BuildLogString("Recordset returned successfully to requester", writeTimeStamp)
        WriteLogString()

        LogToDatabase(objRequest, res.Status, "Recordset returned successfully", _
                 elapsedTime2.TotalMilliseconds)

        Return res

    End Function

    ' Test for GetUpdate web method
    <System.Web.Services.WebMethod()> _
    Public Function GetUpdateTest(ByVal str_Operation As String, _
                       ByVal str_DatabaseName As String, _
                       ByVal str_TableName As String, _
                       ByVal str_TableVersion As String, _
                       ByVal int_OrganisationID As Integer _
                      ) As GetUpdateResInfo

        ' Fixes ClientPlatform and HhId, and sends Timestamp 0, so the change window is decided
        ' only by how the procedure treats that value.
        Dim req As New GetUpdateReqInfo
        req.TableName = str_TableName
        req.Operation = str_Operation
        req.ClientPlatform = "android"
        req.DatabaseName = str_DatabaseName
        req.HhId = "EMULATOR"
        req.Timestamp = 0
        req.TableVersion = str_TableVersion
        req.OrganisationID = int_OrganisationID

        Return GetUpdate(req)

    End Function

    ''' <summary>
    ''' OrganisationID is taken as a Short here and widened to the Integer field. FilterID is passed
    ''' through unchanged.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetFilteredUpdateTest(ByVal str_Operation As String, _
                      ByVal str_DatabaseName As String, _
                      ByVal str_TableName As String, _
                      ByVal str_TableVersion As String, _
                      ByVal int_OrganisationID As Short, _
                      ByVal filterId As Long _
                     ) As GetUpdateResInfo

        Dim req As New GetFilteredUpdateReqInfo
        req.TableName = str_TableName
        req.Operation = str_Operation
        req.ClientPlatform = "android"
        req.DatabaseName = str_DatabaseName
        req.HhId = "EMULATOR"
        req.Timestamp = 0
        req.TableVersion = str_TableVersion
        req.OrganisationID = int_OrganisationID
        req.FilterID = filterId

        Return GetFilteredUpdate(req)

    End Function

    ''' <summary>
    ''' Opens a connection to the database named in the request and applies the uploaded recordset
    ''' to one table with RecordsetProcessor. The operation is chosen from Operation, ignoring case.
    ''' Per-row results are written with the statusList overload of LogToDatabase, and a summary
    ''' entry follows. Connection failures and processor exceptions become REP003. An empty row list
    ''' returns "no rows to upload" without touching the table.
    ''' </summary>
    <WebMethod(Description:="Uploads data to specified table")> _
    Public Function UploadData(ByVal objRequest As UploadTicketReqInfo) As UploadTicketResInfo

        'Call the sub that checks if the Replication Service is enabled
        IsRepEnabled(objRequest.OrganisationID)

        BuildLogString("Web Method: UploadData() ", writeTimeStamp)
        ' This line calls Recordset.ToString before any Try, so a request whose Recordset is
        ' Nothing fails here, before any fault wrapping.
        BuildLogString("HandheldID: " & objRequest.HhId & ", Recordset:" & objRequest.Recordset.ToString & _
                        ", Status:" & objRequest.Status & ", DatabaseName:" & objRequest.DatabaseName & _
                        ", TableName:" & objRequest.TableName & ", OrganisationID:" & objRequest.OrganisationID & _
                        ", Operation:" & objRequest.Operation, writeTimeStamp)


        ' startTime is taken after the request has been buffered, so the logged elapsed times
        ' exclude that step but include the connection open.
        Dim startTime As System.DateTime = System.DateTime.Now

        ' Need to replace Tag {DatabaseName} with actual database name
        Dim connS As String
        Dim c As SqlClient.SqlConnection
        Try
            Dim builder As New SqlClient.SqlConnectionStringBuilder(uploadDataConnString)
            ' Worked example: with an Initial Catalog of "Rep_{DatabaseName}" and DatabaseName
            ' "Sales", the catalog becomes "Rep_Sales". Without the placeholder the catalog is
            ' left unchanged. If DatabaseName is Nothing, String.Replace removes the placeholder.
            builder.InitialCatalog = builder.InitialCatalog.Replace("{DatabaseName}", objRequest.DatabaseName)
            connS = builder.ConnectionString
            c = New SqlClient.SqlConnection(connS)
            ' A bad server, bad login or unknown catalog fails here, and the exception is reported
            ' as REP003.
            c.Open()
        Catch soapEx As SoapException
            Throw soapEx
        Catch ex As Exception
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server

            BuildLogString("REP003 - Unable to connect to database: " & objRequest.DatabaseName, False)

            Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
            BuildLogString("Elapsed Time: " & elapsedTime.TotalMilliseconds.ToString, False)

            BuildLogString("UploadData web method: An exception was thrown when creating the database connection. Exception: " & ex.ToString, writeTimeStamp)
            WriteLogString()
            ' This overload swallows its own exceptions, so a logging failure cannot replace the
            ' REP003 fault.
            LogToDatabase(objRequest, "fail", "Upload failed when creating the database connection.", _
                     elapsedTime.TotalMilliseconds)
            Throw webEx.GetException("REP003", "Failed to upload data to database: " & objRequest.DatabaseName, Nothing)
        End Try

        'Create response object
        Dim res As New UploadTicketResInfo
        ' The processor shares the open connection. Each path below closes c itself: the empty-row
        ' branch directly, the others in the Finally.
        Dim rsProcessor As New RecordsetProcessor(Nothing, c)

        ' With no rows, the table is never touched, and the Try/Finally that would otherwise close
        ' the connection is skipped.
        If objRequest.Recordset.RowList.Count = 0 Then

            res.Ack = "no rows to upload"
            c.Close()

        Else

            Try

                ' Matching uses ToLower, so "Insert" and "INSERT" take the insert path. Any
                ' unmatched operation falls through to ModifyTable. If Operation is Nothing,
                ' ToLower throws inside the Try and the result is REP003.
                Select Case objRequest.Operation.ToLower
                    Case Is = "insert"
                        rsProcessor.InsertIntoTable(objRequest.TableName, objRequest.Recordset)

                    Case Is = "checkedmodify"
                        ' VersionName names the column that VersionCheckedModifyTable uses to
                        ' check each row's version. Rows that fail the check are collected in
                        ' FailedUpdatesList instead of throwing, so they reach only the file log
                        ' here and the per-row log below.
                        rsProcessor.VersionName = "Version"
                        rsProcessor.VersionCheckedModifyTable(objRequest.TableName, objRequest.Recordset)
                        If rsProcessor.FailedUpdatesList.Count > 0 Then
                            BuildLogString(rsProcessor.FailedUpdatesList.ErrorMessage, False)
                        End If

                    Case Is = "datedmodify"
                        ' This is the same checked update as "checkedmodify", but it compares
                        ' DateModified instead of Version.
                        rsProcessor.VersionName = "DateModified"
                        rsProcessor.VersionCheckedModifyTable(objRequest.TableName, objRequest.Recordset)
                        If rsProcessor.FailedUpdatesList.Count > 0 Then
                            BuildLogString(rsProcessor.FailedUpdatesList.ErrorMessage, False)
                        End If

                    Case Else
                        ' Cleared explicitly so that ModifyTable runs with no version column.
                        rsProcessor.VersionName = Nothing
                        rsProcessor.ModifyTable(objRequest.TableName, objRequest.Recordset)

                End Select

            Catch soapEx As SoapException
                Throw soapEx
            Catch ex As Exception
                Dim webEx As New BO_WebServiceException(Me)
                webEx.FaultCode = SOAP_Code.Server

                Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
                BuildLogString("Elapsed Time: " & elapsedTime.TotalMilliseconds.ToString, False)

                BuildLogString("UploadData web method: An exception was thrown when invoking a RecordsetProcessor function. Exception: " & ex.ToString, writeTimeStamp)
                WriteLogString()
                ' Here "REP003" goes into the ResponseStatus column, not a status word such as
                ' "ok".
                LogToDatabase(objRequest, "REP003", "An exception was thrown when invoking a RecordsetProcessor function.", _
                         elapsedTime.TotalMilliseconds)
                Throw webEx.GetException("REP003", "Failed to upload data to database: " & objRequest.DatabaseName, Nothing)
            Finally
                ' Close the SQL connection
                c.Close()
            End Try

            ' This holds the status recorded for each processed row. It is logged through
            ' connString after the upload connection has been closed.
            Dim stat As gtRecordsetProcessor.RecordsetStatusList = rsProcessor.RecordsetValuesList
            LogToDatabase(objRequest, stat)

            ' The Ack is "ok" even when some rows failed their version check. Those failures are
            ' visible only in the per-row log entries and the debug log.
            res.Ack = "ok"

        End If

        BuildLogString("Ack: " & res.Ack, writeTimeStamp)
        WriteLogString()

        ' This elapsed time covers the connection, the table operation and the per-row logging
        ' inserts.
        Dim elapsedTimeOuter As TimeSpan = System.DateTime.Now - startTime
        LogToDatabase(objRequest, res.Ack, "Recordset uploaded successfully", _
                 elapsedTimeOuter.TotalMilliseconds)

        ' Return response object
        Return res

    End Function

    ' Test routine for Upload Data webmethod
    <System.Web.Services.WebMethod()> _
    Public Function UploadDataTest(ByVal str_Operation As String, ByVal int_OrganisationID As Integer, ByVal PersonID As Long) As UploadTicketResInfo

        'Call the UploadData web method     
        Dim req As New UploadTicketReqInfo()
        ' Reads one TestPerson row by PersonID from the database in
        ' Application("testDataConnString") and sends it back through UploadData with the
        ' requested operation.
        req.DatabaseName = "SolsaVik"
        req.TableName = "TestPerson"
        Dim rset As New gtRecordsetProcessor.gtRecordSet
        Dim c As New SqlConnection(CStr(Application("testDataConnString")))
        c.Open()
        Dim rp As New RecordsetProcessor(Nothing, c)

        Try

            Dim sql As String
            ' Only "checkedmodify" selects the Version column, which VersionCheckedModifyTable
            ' needs when VersionName is "Version". "datedmodify" relies on DateModified, which
            ' both queries include.
            If str_Operation = "checkedmodify" Then
                sql = "SELECT [PersonID],[FirstName],[LastName],[JobTitle],[Is_Active],[DateModified],[Version] " & _
                      "FROM [dbo].[TestPerson] WHERE PersonID = " & PersonID
            Else
                sql = "SELECT [PersonID],[FirstName],[LastName],[JobTitle],[Is_Active],[DateModified] " & _
                      "FROM [dbo].[TestPerson] WHERE PersonID = " & PersonID
            End If

            ' "PersonID" is named as the key column of the recordset that is built.
            rset = rp.CreateRecordset(sql, "PersonID")
        Catch ex As Exception
            c.Close()
            ' A bare Throw rethrows with the original stack trace after the connection has been
            ' closed.
            Throw
        End Try

        c.Close()
        req.Recordset = rset
        req.HhId = "TestPage"
        req.OrganisationID = int_OrganisationID
        req.Operation = str_Operation

        Return UploadData(req)

    End Function

    ''' <summary>
    ''' Takes a file in base64 blocks, one per call. A block with Offset 0 recreates the temp file,
    ''' and every block is written at its Offset. When Status is exactly "complete", the file moves
    ''' from tempFilePath to uploadFilePath. Because Offset 0 truncates the file, it must be the
    ''' first block sent. The response echoes the block's Offset with Ack "ok", even when the final
    ''' move fails.
    ''' </summary>
    <WebMethod(Description:="Uploads a file to the server")> _
    Public Function UploadFile(ByVal objRequest As UploadFileReqInfo) As UploadFileResInfo

        'Call the sub that checks if the Replication Service is enabled
        IsRepEnabled(objRequest.OrganisationID)

        BuildLogString("Web Method: UploadFile() ", writeTimeStamp)
        BuildLogString("HandheldID: " & objRequest.HhId & ", Filename:" & objRequest.FileName & _
                       ", Offset:" & objRequest.Offset & ", Base64String:" & objRequest.Base64String & _
                       ", OrganisationID:" & objRequest.OrganisationID, writeTimeStamp)


        'Create response object
        Dim res As New UploadFileResInfo
        Dim data As Byte()
        Dim startTime As DateTime = System.DateTime.Now
        Dim fs As FileStream
        Dim completeFileName As String

        Try
            ' CombineWithinFolder throws for names that resolve outside tempFilePath, such as
            ' "..\x.jpg", and the exception is reported as REP004.
            completeFileName = CombineWithinFolder(tempFilePath, objRequest.FileName)

            'Delete file if already exists
            If objRequest.Offset = 0 Then
                If File.Exists(completeFileName) Then
                    File.Delete(completeFileName)
                End If
                File.Create(completeFileName).Close()
            End If

            ' FileMode.Open requires the file to exist. A nonzero offset for a name whose Offset 0
            ' block never arrived throws FileNotFoundException, which becomes REP004.
            fs = New FileStream(completeFileName, FileMode.Open, FileAccess.ReadWrite)

        Catch soapEx As SoapException
            Throw soapEx
        Catch ex As Exception
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server

            BuildLogString("REP004 - Failed to upload file: " & objRequest.FileName, False)
            BuildLogString("UploadFile web method: Failed to create/open filestream. Exception: " & ex.ToString, _
                           writeTimeStamp)
            WriteLogString()
            Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
            LogToDatabase(objRequest, "uploadfile", objRequest.Status, "Failed to create/open filestream for: " _
                    & objRequest.FileName, elapsedTime.TotalMilliseconds)
            Throw webEx.GetException("REP004", "Failed to upload file: " & objRequest.FileName, Nothing)

        End Try

        Try
            Using fs
                ' Writing at an absolute offset overwrites what is already there, so a block
                ' resent with the same offset replaces its earlier copy instead of appending a
                ' duplicate. An invalid base64 string throws before the write, and Using still
                ' closes fs.
                fs.Seek(objRequest.Offset, SeekOrigin.Begin)

                'Convert base64 string to byte array          
                data = Convert.FromBase64String(objRequest.Base64String)

                'Append block of bytes to temp file
                fs.Write(data, 0, data.Length)
            End Using

        Catch soapEx As SoapException
            Throw soapEx
        Catch ex As Exception
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server

            BuildLogString("REP004 - Failed to upload file: " & objRequest.FileName, False)
            BuildLogString("UploadFile web method: Failed to decode/write block of bytes. Exception: " & ex.ToString, _
                           writeTimeStamp)
            WriteLogString()
            Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
            LogToDatabase(objRequest, "uploadfile", objRequest.Status, _
                    "Failed to decode/write block of bytes for " & objRequest.FileName & _
                    " Exception: " & ex.Message, elapsedTime.TotalMilliseconds)

            Throw webEx.GetException("REP004", "Failed to upload file: " & objRequest.FileName, Nothing)
        End Try

        ' The comparison is case-sensitive, so "Complete" leaves the file in the temp folder. A
        ' Nothing Status throws here, outside any Try.
        If objRequest.Status.Equals("complete") Then

            'file = the temporary file
            Try
                'Move the file from temp folder to upload folder
                Dim uploadFilePathComplete As String = CombineWithinFolder(uploadFilePath, objRequest.FileName)
                ' File.Move throws if the destination already exists. That case, like any other
                ' move failure, is only logged as REP005, and the method still returns "ok".
                File.Move(completeFileName, uploadFilePathComplete)
            Catch ex As Exception
                BuildLogString("REP005 - Error duplicate attempt to upload file: " & objRequest.FileName, False)
                BuildLogString("UploadFile web method: Failed to move file to upload folder. " & ex.ToString, writeTimeStamp)
                WriteLogString()
                Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
                LogToDatabase(objRequest, "uploadfile", objRequest.Status, _
                "Failed to move file " & objRequest.FileName & _
                " Exception: " & ex.Message, elapsedTime.TotalMilliseconds)
            End Try

        End If

        Dim elapsedTime2 As TimeSpan = System.DateTime.Now - startTime
        ' This overload has no Try, so a logging failure here makes the request fail even though
        ' the block has already been written.
        LogToDatabase(objRequest, "uploadfile", objRequest.Status, "File uploaded " & objRequest.FileName, elapsedTime2.TotalMilliseconds)

        res.Offset = objRequest.Offset
        res.Ack = "ok"

        Return res

    End Function

    ''' <summary>
    ''' Sends the file named in Application("uploadFileTestPath") through UploadFile in 100000-byte
    ''' blocks and returns the last response. Worked example: a 250000-byte file goes as offset 0
    ''' ("partial"), offset 100000 ("partial"), and offset 200000 with 50000 bytes, which is
    ''' "complete" because 200000 + 50000 &gt;= 250000.
    ''' </summary>
    <WebMethod()> _
    Public Function UploadFileTest() As UploadFileResInfo
        'Declare and define variables used in test routine
        Dim req As New UploadFileReqInfo()
        Dim res As New UploadFileResInfo()

        Dim fileName As String = CStr(Application("uploadFileTestPath"))
        Dim dataIndex As Integer = 0

        'Set block size to be sent each time
        '************************************ 
        Dim blockSize As Integer = 100000
        '************************************
        Dim info As New FileInfo(fileName)
        Dim fileSize As Long = info.Length
        'Define array that holds block of bytes 
        Dim s As String
        ' Dim data(blockSize) allocates blockSize + 1 bytes. Read asks for at most blockSize, so
        ' the last element is never filled.
        Dim data(blockSize) As Byte

        Dim fs As FileStream
        Try
            fs = New FileStream(fileName, FileMode.Open,
            FileAccess.Read)
        Catch ex As Exception
            Throw
        End Try

        ' ******** Upload file in blocks ********
        Dim bytesRead As Integer = 0
        fs.Position = dataIndex
        Try
            ' An empty file never enters the loop, so no request is sent and the new, unfilled
            ' response is returned.
            Do Until dataIndex >= fileSize
                'Read a block of bytes into the data variable
                bytesRead = fs.Read(data, 0, blockSize)

                'Convert the bytes just read to a base64 string 
                s = Convert.ToBase64String(data, 0, bytesRead)

                'Assign values to request object
                req.Base64String = s
                req.FileName = "testImage.jpg"
                req.HhId = "12345"
                req.Offset = dataIndex
                req.OrganisationID = 2

                ' The block that reaches or passes the file's end is the only one marked
                ' "complete", which triggers the server-side move.
                If dataIndex + bytesRead >= fileSize Then
                    req.Status = "complete"
                Else
                    req.Status = "partial"
                End If

                res = UploadFile(req)

                ' The offset advances by the bytes actually read, since Read may return fewer than
                ' requested.
                dataIndex += bytesRead

                'Clear array
                Array.Clear(data, 0, data.Length - 1)
            Loop
        Catch ex As Exception
            Throw ex
        End Try

        fs.Close()
        Return res

    End Function

    ''' <summary>
    ''' Works like UploadFile, except that files are kept in a subfolder named by HhId under both
    ''' the temp and upload paths. An existing destination is deleted before the move, so a repeated
    ''' upload replaces the earlier file. Example: HhId "dev1" with FileName "a.jpg" is assembled as
    ''' tempFilePath\dev1\a.jpg and ends as uploadFilePath\dev1\a.jpg.
    ''' </summary>
    <WebMethod(Description:="Uploads a file (from a folder) to the server")> _
    Public Function UploadFolder(ByVal objRequest As UploadFileReqInfo) As UploadFileResInfo

        'Call the sub that checks if the Replication Service is enabled
        IsRepEnabled(objRequest.OrganisationID)

        BuildLogString("Web Method: UploadFolder() ", writeTimeStamp)
        BuildLogString("HandheldID: " & objRequest.HhId & ", Filename:" & objRequest.FileName & _
                       ", Offset:" & objRequest.Offset & ", Base64String:" & objRequest.Base64String & _
                       ", OrganisationID:" & objRequest.OrganisationID, writeTimeStamp)


        'Create response object
        Dim res As New UploadFileResInfo
        Dim data As Byte()
        Dim startTime As DateTime = System.DateTime.Now
        Dim fs As FileStream
        Dim completeFileName As String

        Try
            'Create directory ("device_id") under temp folder
            Dim tempFolderPath As String = CombineWithinFolder(tempFilePath, objRequest.HhId)

            ' CreateDirectory does nothing when the folder already exists, so every block can call
            ' it.
            Directory.CreateDirectory(tempFolderPath)

            completeFileName = CombineWithinFolder(tempFolderPath, objRequest.FileName)

            'Delete file if already exists
            If objRequest.Offset = 0 Then
                If File.Exists(completeFileName) Then
                    File.Delete(completeFileName)
                End If
                File.Create(completeFileName).Close()
            End If

            ' As in UploadFile, a nonzero offset for a file that was never started fails here with
            ' REP004.
            fs = New FileStream(completeFileName, FileMode.Open, FileAccess.ReadWrite)

        Catch soapEx As SoapException
            Throw soapEx
        Catch ex As Exception
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server

            BuildLogString("REP004 - Failed to upload file: " & objRequest.FileName, False)
            BuildLogString("UploadFolder web method: Failed to create/open filestream. Exception: " & ex.ToString, _
                           writeTimeStamp)
            WriteLogString()
            Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
            LogToDatabase(objRequest, "uploadfolder", objRequest.Status, "Failed to create/open filestream for " & _
                    objRequest.FileName & " Exception: " & ex.Message, elapsedTime.TotalMilliseconds)
            Throw webEx.GetException("REP004", "Failed to upload file: " & objRequest.FileName, Nothing)

        End Try

        Try

            Using fs

                ' A block resent at the same offset overwrites its earlier bytes. Malformed base64
                ' fails before anything is written.
                fs.Seek(objRequest.Offset, SeekOrigin.Begin)

                'Convert base64 string to byte array          
                data = Convert.FromBase64String(objRequest.Base64String)

                'Append block of bytes to temp file
                fs.Write(data, 0, data.Length)
            End Using

        Catch soapEx As SoapException
            Throw soapEx
        Catch ex As Exception
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server

            BuildLogString("REP004 - Failed to upload file: " & objRequest.FileName, False)
            BuildLogString("UploadFolder web method: Failed to decode/write block of bytes. Exception: " & ex.ToString, _
                           writeTimeStamp)
            WriteLogString()
            Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
            LogToDatabase(objRequest, "uploadfolder", objRequest.Status, "Failed to decode/write " & _
                    objRequest.FileName & " Exception: " & ex.Message, elapsedTime.TotalMilliseconds)
            Throw webEx.GetException("REP004", "Failed to upload file: " & objRequest.FileName, Nothing)

        End Try
        'if failed to upload file with temp path, then code would end here


        If objRequest.Status.Equals("complete") Then

            'file = the temporary file
            Try
                ' HhId goes through CombineWithinFolder again here, so a handheld ID that resolves
                ' outside uploadFilePath throws. The exception is caught and logged as REP005.
                Dim uploadFolderPath As String = CombineWithinFolder(uploadFilePath, objRequest.HhId)
                Directory.CreateDirectory(uploadFolderPath)

                Dim uploadFilePathComplete As String = CombineWithinFolder(uploadFolderPath, objRequest.FileName)

                'Delete if file with the same file name already exists in uploadFilePath directory
                If File.Exists(uploadFilePathComplete) Then
                    ' This deletion is what lets a second "complete" upload of the same name
                    ' succeed, where UploadFile's move would fail.
                    File.Delete(uploadFilePathComplete)
                End If

                'Move the file from temp folder to upload folder
                File.Move(completeFileName, uploadFilePathComplete)

            Catch ex As Exception
                BuildLogString("REP005 - Failed to upload file: " & objRequest.FileName, False)
                BuildLogString("UploadFolder web method: Failed to move file to upload folder. " & ex.ToString, writeTimeStamp)
                WriteLogString()
                Dim elapsedTime As TimeSpan = System.DateTime.Now - startTime
                LogToDatabase(objRequest, "uploadfolder", objRequest.Status, "Failed to move " & _
                        objRequest.FileName & " Exception: " & ex.Message, elapsedTime.TotalMilliseconds)
            End Try

        End If

        ' Ack stays "ok" even when the move above failed. The failure is only visible in the logs.
        res.Offset = objRequest.Offset
        res.Ack = "ok"

        Dim elapsedTime2 As TimeSpan = System.DateTime.Now - startTime
        LogToDatabase(objRequest, "uploadfolder", objRequest.Status, "Upload complete for " & _
                objRequest.FileName, elapsedTime2.TotalMilliseconds)

        Return res

    End Function

    ' Combines a folder and a name, ensuring the result stays inside that folder
    Private Shared Function CombineWithinFolder(ByVal basePath As String, ByVal name As String) As String
        Dim combined As String = Path.Combine(basePath, name)
        Dim sep As String = Path.DirectorySeparatorChar.ToString()
        Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(basePath), ".", basePath))
        If Not root.EndsWith(sep) Then
            root &= sep
        End If
        Dim full As String = Path.GetFullPath(combined)
        If Not (full & sep).StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("Path is outside the target folder: " & name)
        End If
        ' The path returned is the combined path, not the normalised full path, so callers use it
        ' in the form it was built.
        Return combined
    End Function

    ' Checks if the Replication Web Services are enabled
    Private Sub IsRepEnabled(ByVal OrgId As Integer)

        ' Calls SP_IsRepEnabled for the organisation and converts the scalar with CBool. A Nothing
        ' result (no row) becomes False and raises REP000. A DBNull result makes CBool throw an
        ' InvalidCastException, which is not caught here. Every web method calls this before its
        ' first log line, so a refusal leaves no log entry.
        Dim parameters(0) As SqlClient.SqlParameter

        parameters(0) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
        parameters(0).Value = OrgId

        repEnabled = CBool(SqlHelper.ExecuteScalar(connString, CommandType.StoredProcedure, _
                                             "[dbo].[SP_IsRepEnabled]", parameters))

        If Not repEnabled Then
            Dim webEx As New BO_WebServiceException(Me)
            webEx.FaultCode = SOAP_Code.Server
            ' REP000 is thrown straight to the SOAP caller. The methods call this outside their
            ' Try blocks, so it is never rewrapped.
            Throw webEx.GetException("REP000", "Handheld Replication Web Services are currently Disabled ", Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Appends only when debugOn is set, so with debugging off the buffer stays Nothing and
    ''' WriteLogString never runs its body. The parameter writeTimeStamp shadows the field of the
    ''' same name, so each call decides for itself. Passing False omits the time even when the
    ''' configured field is True.
    ''' </summary>
    Private Sub BuildLogString(ByVal STR As String, Optional ByVal writeTimeStamp As Boolean = False)

        If debugOn Then

            Try
                If writeTimeStamp = True Then
                    ' Example of the line format: "<revision> : <short date> <short time>   text",
                    ' followed by CR LF. The date and time follow the current culture's short
                    ' formats.
                    logString = logString & serviceRevisionNumber & " : " & System.DateTime.Now.ToShortDateString & _
                                " " & System.DateTime.Now.ToShortTimeString & "   " & STR & Chr(13) & Chr(10)
                Else
                    logString = logString & serviceRevisionNumber & " : " & STR & Chr(13) & Chr(10)
                End If

            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Adds a separator line, then appends the whole buffer to HHRepWSlogFileName under the shared
    ''' lock. StreamWriter with append True creates the file if it is missing. The buffer already
    ''' ends in CR LF and WriteLine adds another, so a blank line separates the flushes.
    ''' </summary>
    Private Sub WriteLogString()

        If debugOn Then
            Call BuildLogString("---------------------", writeTimeStamp)

            ' The lock covers only threads in this process. Using disposes the writer, which
            ' releases the file before the lock is released.
            SyncLock logLock
                tw = New StreamWriter(HHRepWSlogFileName, True)
                tw = TextWriter.Synchronized(tw)
                Using tw
                    tw.WriteLine(logString)
                End Using
                tw = Nothing
            End SyncLock
        End If

    End Sub

    'Logs to the database
    Private Sub LogToDatabase(ByVal request As GetUpdateReqInfo, ByVal status As String, ByVal message As String, _
                                 ByVal elapsedTime As Integer)

        ' Writes one SP_SaveToLog row from a GetUpdate request, using the same eight request
        ' fields as the update call plus status, elapsed milliseconds and message. There is no Try
        ' here, so a logging failure propagates to the web method.
        Dim parameters(10) As SqlClient.SqlParameter
        parameters(0) = New SqlClient.SqlParameter("@TableName", SqlDbType.NVarChar, 1000)
        parameters(0).Value = request.TableName
        parameters(1) = New SqlClient.SqlParameter("@Operation", SqlDbType.NVarChar, 1000)
        parameters(1).Value = request.Operation
        parameters(2) = New SqlClient.SqlParameter("@ClientPlatform", SqlDbType.NVarChar, 1000)
        parameters(2).Value = request.ClientPlatform
        parameters(3) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
        parameters(3).Value = request.DatabaseName
        parameters(4) = New SqlClient.SqlParameter("@HHId", SqlDbType.NVarChar, 1000)
        parameters(4).Value = request.HhId
        parameters(5) = New SqlClient.SqlParameter("@Timestamp", SqlDbType.Timestamp)
        Dim int64TimeStamp As Byte() = System.BitConverter.GetBytes(request.Timestamp)
        parameters(5).Value = int64TimeStamp
        parameters(6) = New SqlClient.SqlParameter("@TableVersion", SqlDbType.NVarChar, 1000)
        parameters(6).Value = request.TableVersion
        parameters(7) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
        parameters(7).Value = request.OrganisationID

        parameters(8) = New SqlClient.SqlParameter("@ResponseStatus", SqlDbType.NVarChar, 50)
        parameters(8).Value = status
        parameters(9) = New SqlClient.SqlParameter("@MillisecondsElapsed", SqlDbType.Int)
        parameters(9).Value = elapsedTime
        parameters(10) = New SqlClient.SqlParameter("@Message", SqlDbType.NVarChar, 1000)
        parameters(10).Value = message

        SqlHelper.ExecuteNonQuery(connString, "SP_SaveToLog", parameters)

    End Sub

    'Logs to the database
    Private Sub LogToDatabase(ByVal request As GetFilteredUpdateReqInfo, ByVal status As String, ByVal message As String, _
                                 ByVal elapsedTime As Integer)

        ' Mirrors the GetUpdate overload for filtered requests. FilterID is not part of the log
        ' row, so filtered and unfiltered calls are logged the same way.
        Dim parameters(10) As SqlClient.SqlParameter
        parameters(0) = New SqlClient.SqlParameter("@TableName", SqlDbType.NVarChar, 1000)
        parameters(0).Value = request.TableName
        parameters(1) = New SqlClient.SqlParameter("@Operation", SqlDbType.NVarChar, 1000)
        parameters(1).Value = request.Operation
        parameters(2) = New SqlClient.SqlParameter("@ClientPlatform", SqlDbType.NVarChar, 1000)
        parameters(2).Value = request.ClientPlatform
        parameters(3) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
        parameters(3).Value = request.DatabaseName
        parameters(4) = New SqlClient.SqlParameter("@HHId", SqlDbType.NVarChar, 1000)
        parameters(4).Value = request.HhId
        parameters(5) = New SqlClient.SqlParameter("@Timestamp", SqlDbType.Timestamp)
        Dim int64TimeStamp As Byte() = System.BitConverter.GetBytes(request.Timestamp)
        parameters(5).Value = int64TimeStamp
        parameters(6) = New SqlClient.SqlParameter("@TableVersion", SqlDbType.NVarChar, 1000)
        parameters(6).Value = request.TableVersion
        parameters(7) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
        parameters(7).Value = request.OrganisationID

        parameters(8) = New SqlClient.SqlParameter("@ResponseStatus", SqlDbType.NVarChar, 50)
        parameters(8).Value = status
        parameters(9) = New SqlClient.SqlParameter("@MillisecondsElapsed", SqlDbType.Int)
        parameters(9).Value = elapsedTime
        parameters(10) = New SqlClient.SqlParameter("@Message", SqlDbType.NVarChar, 1000)
        parameters(10).Value = message

        SqlHelper.ExecuteNonQuery(connString, "SP_SaveToLog", parameters)

    End Sub

    'Logs to the database
    Private Sub LogToDatabase(ByVal request As UploadTicketReqInfo,
                          ByVal status As String, ByVal message As String, _
                          ByVal elapsedTime As Integer)

        ' Exceptions are swallowed so that upload logging can never change an upload's result or
        ' fault. The upload request lacks ClientPlatform, Timestamp and TableVersion, so fixed
        ' values fill those parameters.
        Try

            Dim parameters(10) As SqlClient.SqlParameter
            parameters(0) = New SqlClient.SqlParameter("@TableName", SqlDbType.NVarChar, 1000)
            parameters(0).Value = request.TableName
            parameters(1) = New SqlClient.SqlParameter("@Operation", SqlDbType.NVarChar, 1000)
            parameters(1).Value = request.Operation
            parameters(2) = New SqlClient.SqlParameter("@ClientPlatform", SqlDbType.NVarChar, 1000)
            parameters(2).Value = ""
            parameters(3) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
            parameters(3).Value = request.DatabaseName
            parameters(4) = New SqlClient.SqlParameter("@HHId", SqlDbType.NVarChar, 1000)
            parameters(4).Value = request.HhId
            parameters(5) = New SqlClient.SqlParameter("@Timestamp", SqlDbType.BigInt)
            ' This overload passes a null BigInt for @Timestamp, where the other overloads send
            ' bytes.
            parameters(5).Value = DBNull.Value
            parameters(6) = New SqlClient.SqlParameter("@TableVersion", SqlDbType.NVarChar, 1000)
            parameters(6).Value = "1.0"
            parameters(7) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
            parameters(7).Value = request.OrganisationID

            parameters(8) = New SqlClient.SqlParameter("@ResponseStatus", SqlDbType.NVarChar, 50)
            parameters(8).Value = status
            parameters(9) = New SqlClient.SqlParameter("@MillisecondsElapsed", SqlDbType.Int)
            parameters(9).Value = elapsedTime
            parameters(10) = New SqlClient.SqlParameter("@Message", SqlDbType.NVarChar, 1000)
            parameters(10).Value = message

            SqlHelper.ExecuteNonQuery(connString, "SP_SaveToLog", parameters)

        Catch ex As Exception
            ' 1.1Just ignore logging exceptions
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' Inserts one tbl_ReplicationLog row per entry in statusList.RowList with a direct INSERT
    ''' through connString, reusing the same nine parameter objects and changing only the status,
    ''' message and row-values values each time. Any exception stops the loop, leaves the rows
    ''' already inserted in place, and only adds a line to the debug buffer.
    ''' </summary>
    Private Sub LogToDatabase(ByVal request As UploadTicketReqInfo,
                         ByVal statusList As gtRecordsetProcessor.RecordsetStatusList)

        Try
            Dim insertStatement As String
            Dim rowsAffected As Integer
            Dim parameters() As SqlClient.SqlParameter

            insertStatement = "INSERT INTO tbl_ReplicationLog "
            insertStatement &= "([InsertDateTime], [HandheldID], [TableName], [DatabaseName], [Operation], [OrganisationID], [ResponseStatus],"
            insertStatement &= "[Message], [XmlRowValues]) "
            insertStatement &= "VALUES (@InsertDateTime, @HandheldID, @TableName, @DatabaseName, @Operation, @OrganisationID, @ResponseStatus, "
            insertStatement &= "@Message, @XmlRowValues)"

            ReDim parameters(8)

            parameters(0) = New SqlClient.SqlParameter("@InsertDateTime", SqlDbType.DateTime)
            parameters(0).Value = System.DateTime.Now
            parameters(1) = New SqlClient.SqlParameter("@HandheldID", SqlDbType.NVarChar, 1000)
            parameters(1).Value = request.HhId
            parameters(2) = New SqlClient.SqlParameter("@TableName", SqlDbType.NVarChar, 1000)
            parameters(2).Value = request.TableName
            parameters(3) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
            parameters(3).Value = request.DatabaseName
            parameters(4) = New SqlClient.SqlParameter("@Operation", SqlDbType.NVarChar, 1000)
            parameters(4).Value = request.Operation
            parameters(5) = New SqlClient.SqlParameter("@OrganisationID", SqlDbType.Int)
            parameters(5).Value = request.OrganisationID

            parameters(6) = New SqlClient.SqlParameter("@ResponseStatus", SqlDbType.NVarChar, 1000)
            parameters(7) = New SqlClient.SqlParameter("@Message", SqlDbType.NVarChar, 1000)
            ' A size of -1 declares NVarChar(max), so row values of any length fit.
            parameters(8) = New SqlClient.SqlParameter("@XmlRowValues", SqlDbType.NVarChar, -1)


            For Each r As gtRecordsetProcessor.gtRowStatus In statusList.RowList
                parameters(6).Value = r.Status
                parameters(7).Value = r.ErrorMessage
                ' Or evaluates both sides. Row values are stored for every error row, and for
                ' every row when recordAllUploadRecords is set. Otherwise the column gets NULL.
                If r.IsError Or recordAllUploadRecords Then
                    parameters(8).Value = r.RowValues
                Else
                    parameters(8).Value = DBNull.Value
                End If

                rowsAffected = SqlHelper.ExecuteNonQuery(connString, CommandType.Text, insertStatement, parameters)

            Next
        Catch ex As Exception
            BuildLogString("Failed to record replication status: " & ex.Message, False)

        End Try

    End Sub

    'Logs to the database
    Private Sub LogToDatabase(ByVal request As GetSchemaReqInfo, _
                                     ByVal status As String, ByVal message As String, _
                                     ByVal elapsedTime As Integer)

        ' Logs a GetSchema call through SP_SaveToLog. TableName is empty, Operation is fixed as
        ' "getschema", and DbVersion is stored in the TableVersion column. There is no Try, so a
        ' failure here propagates. On the REP001 paths that means it replaces the REP001 fault.
        Dim parameters(10) As SqlClient.SqlParameter
        parameters(0) = New SqlClient.SqlParameter("@TableName", SqlDbType.NVarChar, 1000)
        parameters(0).Value = ""
        parameters(1) = New SqlClient.SqlParameter("@Operation", SqlDbType.NVarChar, 1000)
        parameters(1).Value = "getschema"
        parameters(2) = New SqlClient.SqlParameter("@ClientPlatform", SqlDbType.NVarChar, 1000)
        parameters(2).Value = request.ClientPlatform
        parameters(3) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
        parameters(3).Value = request.DatabaseName
        parameters(4) = New SqlClient.SqlParameter("@HHId", SqlDbType.NVarChar, 1000)
        parameters(4).Value = request.HhId
        parameters(5) = New SqlClient.SqlParameter("@Timestamp", SqlDbType.Timestamp)
        Dim int64TimeStamp As Byte() = System.BitConverter.GetBytes(0)
        parameters(5).Value = int64TimeStamp
        parameters(6) = New SqlClient.SqlParameter("@TableVersion", SqlDbType.NVarChar, 1000)
        parameters(6).Value = request.DbVersion
        parameters(7) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
        parameters(7).Value = request.OrganisationID
        parameters(8) = New SqlClient.SqlParameter("@ResponseStatus", SqlDbType.NVarChar, 50)
        parameters(8).Value = status
        parameters(9) = New SqlClient.SqlParameter("@MillisecondsElapsed", SqlDbType.Int)
        parameters(9).Value = elapsedTime
        parameters(10) = New SqlClient.SqlParameter("@Message", SqlDbType.NVarChar, 1000)
        parameters(10).Value = message

        SqlHelper.ExecuteNonQuery(connString, "SP_SaveToLog", parameters)

    End Sub

    'Logs to the database
    Private Sub LogToDatabase(ByVal request As UploadFileReqInfo, _
                                     ByVal operation As String, ByVal status As String, ByVal message As String, _
                                     ByVal elapsedTime As Integer)

        ' Logs a file-upload block. FileName goes in the TableName column, the caller passes
        ' "uploadfile" or "uploadfolder" as the operation, and the client's own Status ("partial"
        ' or "complete") goes in ResponseStatus. There is no Try, so a logging failure propagates
        ' to the upload method.
        Dim parameters(10) As SqlClient.SqlParameter
        parameters(0) = New SqlClient.SqlParameter("@TableName", SqlDbType.NVarChar, 1000)
        parameters(0).Value = request.FileName
        parameters(1) = New SqlClient.SqlParameter("@Operation", SqlDbType.NVarChar, 1000)
        parameters(1).Value = operation
        parameters(2) = New SqlClient.SqlParameter("@ClientPlatform", SqlDbType.NVarChar, 1000)
        parameters(2).Value = ""
        parameters(3) = New SqlClient.SqlParameter("@DatabaseName", SqlDbType.NVarChar, 1000)
        parameters(3).Value = ""
        parameters(4) = New SqlClient.SqlParameter("@HHId", SqlDbType.NVarChar, 1000)
        parameters(4).Value = request.HhId
        parameters(5) = New SqlClient.SqlParameter("@Timestamp", SqlDbType.Timestamp)
        Dim int64TimeStamp As Byte() = System.BitConverter.GetBytes(0)
        parameters(5).Value = int64TimeStamp
        parameters(6) = New SqlClient.SqlParameter("@TableVersion", SqlDbType.NVarChar, 1000)
        parameters(6).Value = ""
        parameters(7) = New SqlClient.SqlParameter("@OrgID", SqlDbType.Int)
        parameters(7).Value = request.OrganisationID
        parameters(8) = New SqlClient.SqlParameter("@ResponseStatus", SqlDbType.NVarChar, 50)
        parameters(8).Value = status
        parameters(9) = New SqlClient.SqlParameter("@MillisecondsElapsed", SqlDbType.Int)
        parameters(9).Value = elapsedTime
        parameters(10) = New SqlClient.SqlParameter("@Message", SqlDbType.NVarChar, 1000)
        parameters(10).Value = message

        SqlHelper.ExecuteNonQuery(connString, "SP_SaveToLog", parameters)

    End Sub


End Class
