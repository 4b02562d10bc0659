' All user accounts of the server, by login name (clsServer.Users).
Public Class dctUsers
    Public ReadOnly Property Dictionary As New Dictionary(Of String, clsUser)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The account with this login name (case-insensitive), Nothing when unknown.</summary>
    Public Function UserForUsername(ByVal UserName As String) As clsUser
        Dim U As clsUser = Nothing
        If UserName IsNot Nothing Then Dictionary.TryGetValue(UserName, U)
        Return U
    End Function
End Class
