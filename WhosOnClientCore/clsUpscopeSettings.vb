' A site's co-browsing settings (clsSite.Upscope): the API host and key the cobrowse window calls.
Public Class clsUpscopeSettings
    Public Property Enabled As Boolean
    ''' <summary>Host name of the co-browsing API, without scheme.</summary>
    Public Property Endpoint As String = ""
    Public Property PrivateApiKey As String = ""
End Class
