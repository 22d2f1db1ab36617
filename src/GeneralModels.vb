' Defines the XML message shapes exchanged with devices, serialized and deserialized by
' XmlSerializer; the classes hold data only and have no behaviour. Most come as Req/Res pairs:
' schema retrieval, table updates (plain and filtered), ticket upload and file upload. The ticket
' parser call has only a request type here. Value-type members such as OrganisationID are always
' written, and a missing element reads back as 0.
Imports System.Xml.Serialization

''' <summary>
''' The XmlRoot and XmlElement names form the wire contract with the devices and are matched
''' case-sensitively. The property names can change freely, but these strings cannot.
''' </summary>
<XmlRoot("GetSchemaReqInfo")>
Public Class GetSchemaReqInfo
    <XmlElement("appVersion")>
    Public Property AppVersion As String
    <XmlElement("dbVersion")>
    Public Property DbVersion As String
    <XmlElement("hhId")>
    Public Property HhId As String
    <XmlElement("clientPlatform")>
    Public Property ClientPlatform As String
    <XmlElement("databaseName")>
    Public Property DatabaseName As String
    ''' <summary>
    ''' Integer is non-nullable, so XmlSerializer always emits this element, with 0 when the caller
    ''' never set it; a receiver cannot tell "absent" from organisation 0.
    ''' </summary>
    <XmlElement("organisationID")>
    Public Property OrganisationID As Integer

End Class

<XmlRoot("GetSchemaResInfo")>
Public Class GetSchemaResInfo
    <XmlElement("status")>
    Public Property Status As String
    <XmlElement("deviceDatabaseID")>
    Public Property DeviceDatabaseID As Integer
    ''' <summary>
    ''' Produces &lt;schema&gt;&lt;String&gt;...&lt;/String&gt;&lt;/schema&gt;; the item name is
    ''' literally "String" with a capital S, and devices must match it exactly.
    ''' </summary>
    <XmlArray("schema")>
    <XmlArrayItem("String")>
    Public Property Schema() As List(Of String)

    ''' <summary>
    ''' Starting with an empty list lets callers Add entries without a null check, and an empty
    ''' result serializes as an empty schema element instead of being omitted, as a Nothing list
    ''' would be.
    ''' </summary>
    Public Sub New()
        Schema = New List(Of String)()
    End Sub
End Class

<XmlRoot("GetUpdateReqInfo")>
Public Class GetUpdateReqInfo
    ''' <summary>
    ''' The backing fields are Protected, not public, so XmlSerializer ignores them and only the
    ''' properties reach the wire; a subclass can still set them directly.
    ''' </summary>
    Protected _tableName As String
    Protected _operation As String
    Protected _clientPlatform As String
    Protected _databaseName As String
    Protected _hhId As String
    ''' <summary>
    ''' ULong serializes as an unsignedLong value, so a negative or non-numeric timestamp in
    ''' incoming XML makes deserialization fail instead of clamping.
    ''' </summary>
    Protected _timestamp As ULong
    Protected _tableVersion As String
    Protected _organisationID As Integer

    <XmlElement("tableName")>
    Public Property TableName As String
        Get
            Return _tableName
        End Get
        Set(value As String)
            _tableName = value
        End Set
    End Property
    <XmlElement("operation")>
    Public Property Operation As String
        Get
            Return _operation
        End Get
        Set(value As String)
            _operation = value
        End Set
    End Property
    <XmlElement("clientPlatform")>
    Public Property ClientPlatform As String
        Get
            Return _clientPlatform
        End Get
        Set(value As String)
            _clientPlatform = value
        End Set
    End Property
    <XmlElement("databaseName")>
    Public Property DatabaseName As String
        Get
            Return _databaseName
        End Get
        Set(value As String)
            _databaseName = value
        End Set
    End Property
    <XmlElement("hhId")>
    Public Property HhId As String
        Get
            Return _hhId
        End Get
        Set(value As String)
            _hhId = value
        End Set
    End Property
    <XmlElement("timestamp")>
    Public Property Timestamp As ULong
        Get
            Return _timestamp
        End Get
        Set(value As ULong)
            _timestamp = value
        End Set
    End Property
    <XmlElement("tableVersion")>
    Public Property TableVersion As String
        Get
            Return _tableVersion
        End Get
        Set(value As String)
            _tableVersion = value
        End Set
    End Property
    <XmlElement("organisationID")>
    Public Property OrganisationID As Integer
        Get
            Return _organisationID
        End Get
        Set(value As Integer)
            _organisationID = value
        End Set
    End Property

End Class

''' <summary>
''' XmlRootAttribute(ElementName:=...) has the same effect as the XmlRoot("...") form used
''' elsewhere. This class repeats every element of GetUpdateReqInfo instead of inheriting, so an
''' element renamed in one must be renamed in the other to keep the two requests consistent.
''' </summary>
<XmlRootAttribute(ElementName:="GetFilteredUpdateReqInfo")>
Public Class GetFilteredUpdateReqInfo
    Protected _tableName As String
    Protected _operation As String
    Protected _clientPlatform As String
    Protected _databaseName As String
    Protected _hhId As String
    Protected _timestamp As ULong
    Protected _tableVersion As String
    Protected _organisationID As Integer
    ''' <summary>
    ''' Long, unlike the Integer OrganisationID, so filter identifiers above Int32.MaxValue
    ''' round-trip.
    ''' </summary>
    Protected _filterId As Long

    <XmlElement("tableName")>
    Public Property TableName As String
        Get
            Return _tableName
        End Get
        Set(value As String)
            _tableName = value
        End Set
    End Property
    <XmlElement("operation")>
    Public Property Operation As String
        Get
            Return _operation
        End Get
        Set(value As String)
            _operation = value
        End Set
    End Property
    <XmlElement("clientPlatform")>
    Public Property ClientPlatform As String
        Get
            Return _clientPlatform
        End Get
        Set(value As String)
            _clientPlatform = value
        End Set
    End Property
    <XmlElement("databaseName")>
    Public Property DatabaseName As String
        Get
            Return _databaseName
        End Get
        Set(value As String)
            _databaseName = value
        End Set
    End Property
    <XmlElement("hhId")>
    Public Property HhId As String
        Get
            Return _hhId
        End Get
        Set(value As String)
            _hhId = value
        End Set
    End Property
    <XmlElement("timestamp")>
    Public Property Timestamp As ULong
        Get
            Return _timestamp
        End Get
        Set(value As ULong)
            _timestamp = value
        End Set
    End Property
    <XmlElement("tableVersion")>
    Public Property TableVersion As String
        Get
            Return _tableVersion
        End Get
        Set(value As String)
            _tableVersion = value
        End Set
    End Property
    <XmlElement("organisationID")>
    Public Property OrganisationID As Integer
        Get
            Return _organisationID
        End Get
        Set(value As Integer)
            _organisationID = value
        End Set
    End Property
    ''' <summary>
    ''' The element is spelled "filterID" with a capital ID, unlike "hhId", and devices must send it
    ''' that way.
    ''' </summary>
    <XmlElement("filterID")>
    Public Property FilterID As Long
        Get
            Return _filterId
        End Get
        Set(value As Long)
            _filterId = value
        End Set
    End Property
End Class

<XmlRoot("GetUpdateResInfo")>
Public Class GetUpdateResInfo
    <XmlElement("status")>
    Public Property Status As String
    ''' <summary>
    ''' Points to a nested object of another class that XmlSerializer walks recursively; when
    ''' Recordset is Nothing the recordset element is left out entirely.
    ''' </summary>
    <XmlElement("recordset")>
    Public Property Recordset As gtRecordsetProcessor.gtRecordSet
End Class

''' <summary>
''' Reuses the same recordset element shape as GetUpdateResInfo, so a change to gtRecordSet's
''' serialized form affects both downloads and ticket uploads.
''' </summary>
<XmlRoot("UploadTicketReqInfo")>
Public Class UploadTicketReqInfo
    <XmlElement("status")>
    Public Property Status As String
    <XmlElement("recordset")>
    Public Property Recordset As gtRecordsetProcessor.gtRecordSet
    <XmlElement("databaseName")>
    Public Property DatabaseName As String
    <XmlElement("tableName")>
    Public Property TableName As String
    <XmlElement("hhId")>
    Public Property HhId As String
    <XmlElement("organisationID")>
    Public Property OrganisationID As Integer
    <XmlElement("operation")>
    Public Property Operation As String
End Class

<XmlRoot("UploadTicketResInfo")>
Public Class UploadTicketResInfo
    ''' <summary>
    ''' Plain string acknowledgement; its accepted values are not checked here.
    ''' </summary>
    <XmlElement("ack")>
    Public Property Ack As String
End Class

<XmlRoot("UploadFileReqInfo")>
Public Class UploadFileReqInfo
    <XmlElement("fileName")>
    Public Property FileName As String
    <XmlElement("status")>
    Public Property Status As String
    ''' <summary>
    ''' XmlSerializer treats this as ordinary text; callers must do the Base64 encoding and decoding
    ''' themselves.
    ''' </summary>
    <XmlElement("base64String")>
    Public Property Base64String As String
    <XmlElement("hhId")>
    Public Property HhId As String
    ''' <summary>
    ''' Integer, so positions beyond Int32.MaxValue bytes cannot be expressed; an unset value goes
    ''' out as 0.
    ''' </summary>
    <XmlElement("offset")>
    Public Property Offset As Integer
    <XmlElement("organisationID")>
    Public Property OrganisationID As Integer
End Class

<XmlRoot("UploadFileResInfo")>
Public Class UploadFileResInfo
    <XmlElement("ack")>
    Public Property Ack As String
    ''' <summary>
    ''' Sent back to the device alongside Ack; like the request's Offset it is always present,
    ''' defaulting to 0.
    ''' </summary>
    <XmlElement("offset")>
    Public Property Offset As Integer
End Class

<XmlRoot("CallTicketParserReqInfo")>
Public Class CallTicketParserReqInfo
    ''' <summary>
    ''' Carries only device and organisation identifiers, with no payload.
    ''' </summary>
    <XmlElement("hhId")>
    Public Property HhId As String
    <XmlElement("organisationID")>
    Public Property OrganisationID As Integer
End Class
