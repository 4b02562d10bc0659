' Argument of clsServer.OpenIdState: where an OpenID login stands.
Public Class clsOpenIdStatus
    Public Property State As Globals.OpenIdState
    ''' <summary>The page to open when State is Redirect.</summary>
    Public Property Url As String = ""
End Class
