' Builds SoapException objects for an ASP.NET web service. The constructor stores the service and
' sets the fault kind to Server, and FaultCode can change it before any GetException call. Every
' overload gets its fault code from SoapFaultCode, which reads the service's SOAP version at call
' time. The fullest overload also attaches an XML detail element.
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Web.Services
Imports System.Xml

Public Class BO_WebServiceException

    Private m_ServicePointer As WebService
    Private m_SoapFaultCode As SOAP_Code

    Public Property FaultCode As SOAP_Code
        Get
            Return m_SoapFaultCode
        End Get
        Set(value As SOAP_Code)
            m_SoapFaultCode = value
        End Set
    End Property

    Public Sub New(service As WebService)
        m_ServicePointer = service
        ' Until FaultCode is set, faults blame the receiver, or the server under SOAP 1.1.
        m_SoapFaultCode = SOAP_Code.Server

    End Sub

    Public Function GetException() As SoapException
        GetException = GetException("Web Server Application Exception")
    End Function

    Public Function GetException(msg As String) As SoapException
        GetException = New SoapException(msg, SoapFaultCode)
    End Function

    Public Function GetException(ByVal ErrorCode As String, ByVal msg As String, Optional ex As Exception = Nothing) As SoapException
        Dim detailnode As XmlNode
        Dim codenode As XmlNode
        Dim exnode As XmlNode
        Dim typenode As XmlNode
        Dim oException As SoapException

        Dim doc As XmlDocument
        doc = New XmlDocument

        ' Using DetailElementName gives the standard detail element, and its children are
        ' unqualified.
        detailnode = doc.CreateNode(XmlNodeType.Element, SoapException.DetailElementName.Name, SoapException.DetailElementName.Namespace)
        exnode = doc.CreateNode(XmlNodeType.Element, "ExceptionMessage", "")
        exnode.InnerText = msg
        codenode = doc.CreateNode(XmlNodeType.Element, "ExceptionCode", "")
        codenode.InnerText = ErrorCode

        detailnode.AppendChild(exnode)
        detailnode.AppendChild(codenode)

        ' The type node is always created but appended only when ex is given, so the detail holds
        ' two or three children.
        typenode = doc.CreateNode(XmlNodeType.Element, "ExceptionType", "")
        If Not IsNothing(ex) Then
            typenode.InnerText = ex.GetType.ToString
            detailnode.AppendChild(typenode)
        End If

        ' The actor is the current request's URL, so this needs HttpContext.Current and works only
        ' inside a request.
        oException = New SoapException(msg, SoapFaultCode, HttpContext.Current.Request.Url.ToString, detailnode)

        GetException = oException
    End Function

    Private Function SoapFaultCode() As XmlQualifiedName

        Dim qualifcode As XmlQualifiedName = Nothing
        ' Example: with Client, a Soap12 service gets the SOAP 1.2 Sender code, and any other
        ' version gets the SOAP 1.1 Client code.
        If m_ServicePointer.SoapVersion = SoapProtocolVersion.Soap12 Then

            Select Case m_SoapFaultCode
                Case SOAP_Code.Server '= web services failure
                    qualifcode = Soap12FaultCodes.ReceiverFaultCode
                Case SOAP_Code.Client 'can't applied input parameters
                    qualifcode = Soap12FaultCodes.SenderFaultCode
            End Select

        Else
            Select Case m_SoapFaultCode
                Case SOAP_Code.Server '= web services failure
                    qualifcode = SoapException.ServerFaultCode
                Case SOAP_Code.Client 'can't applied input parameters
                    qualifcode = SoapException.ClientFaultCode
            End Select
        End If
        ' Any SOAP_Code other than Server or Client leaves this Nothing.
        Return qualifcode
    End Function

End Class
