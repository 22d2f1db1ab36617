Imports System.Configuration
Imports System.Web

Public Class Global_asax
    Inherits HttpApplication

    ''' <summary>
    ''' HHRepWS reads its settings from Application state: every appSetting of Web.config goes there.
    ''' </summary>
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        For Each key As String In ConfigurationManager.AppSettings.AllKeys
            Application(key) = ConfigurationManager.AppSettings(key)
        Next
    End Sub

End Class
