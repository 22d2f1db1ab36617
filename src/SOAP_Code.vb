''' <summary>
''' Which side a SOAP fault blames: the web service (Server) or the caller's input (Client).
''' </summary>
Public Enum SOAP_Code
    Server
    Client
End Enum
