' Branding, licence, URLs, gateway and mail server of the connected server (clsServer.ServerLicence).
Public Class clsServerLicence
    ' The branding is read right after New clsServer, before any connection: plain defaults until the server sends its own.
    ''' <summary>Application name; the client shows it with " 2018" unless white-label.</summary>
    Public Property AppTitle As String = "Chat Client"
    ''' <summary>Vendor web address; the order and support pages of a white-label client.</summary>
    Public Property AppDomain As String = "https://www.vendor.example"
    Public Property IsWhiteLabel As Boolean
    Public Property RegisteredUser As String = ""
    Public Property EvaluationVersion As Boolean
    Public Property BuildRevision As Integer
    Public Property BuildNoGeoIP As String = ""
    ''' <summary>Base of the chat pages; ends with "/".</summary>
    Public Property ChatURL As String = ""
    Public Property WebChartsURL As String = ""
    Public Property SettingsPortalURL As String = ""
    Public Property DataPortalURL As String = ""
    Public Property GatewayAddress As String = ""
    Public Property GatewayPort As Integer
    Public Property EmailSendingEnabled As Boolean
    Public Property MailServer As String = ""
    Public Property MailServerPort As Integer
    Public Property MailServerUser As String = ""
    Public Property MailServerPass As String = ""
    Public Property MailServerSecure As Boolean
    Public ReadOnly Property Capabilities As New clsCapabilities
End Class
