' All user accounts of the server, by login name (clsServer.Users).
Public Class dctUsers
    Public ReadOnly Property Dictionary As New Dictionary(Of String, clsUser)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The account with this login name (case-insensitive), Nothing when unknown.</summary>
    Public Function UserForUsername(ByVal UserName As String) As clsUser
        Return Dictionary.ValueOrNothing(UserName)
    End Function
End Class
