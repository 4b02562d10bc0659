' The operators connected to the server, by connection number (clsServer.ConnectedUsers).
Public Class dctConnectedUsers
    Public ReadOnly Property Dictionary As New Dictionary(Of Integer, clsConnectedUser)

    ''' <summary>The operator on this connection, Nothing when not connected.</summary>
    Public Function ConnectedUserFromConnection(ByVal Connection As Integer) As clsConnectedUser
        Return Dictionary.ValueOrNothing(Connection)
    End Function

    ''' <summary>The operator with this display name (case-insensitive), Nothing when none.</summary>
    Public Function ConnectedUserFromName(ByVal Name As String) As clsConnectedUser
        Return Dictionary.Values.FirstOrDefault(Function(U) String.Equals(U.FullName, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The operator with this login name (case-insensitive), Nothing when none.</summary>
    Public Function ConnectedUserFromUserName(ByVal UserName As String) As clsConnectedUser
        Return Dictionary.Values.FirstOrDefault(Function(U) String.Equals(U.UserName, UserName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>True when one of these operators has written in a chat with me that waits for my answer.</summary>
    Public ReadOnly Property SomeWaitingForMe As Boolean
        Get
            If Globals.ThisServer Is Nothing Then Return False
            For Each U As clsConnectedUser In Dictionary.Values
                Dim CV As clsChattingVisitor = Globals.ThisServer.ChattingVisitors(ChattingVisitors.OperatorKeyPrefix & U.Connection.ToString)
                If CV IsNot Nothing AndAlso CV.Chat.IsWaitingForResponse Then Return True
            Next
            Return False
        End Get
    End Property
End Class
