' What the clsServer test classes share: the chat-server stand-in, started per test on a free loopback port, and the clients' recorded events.
Imports System.Collections.Concurrent
Imports Xunit

Public MustInherit Class StandInTests
    Implements IDisposable

    ' The stand-in, seeded from its chatserver-data.xml (copied beside the tests).
    Protected ReadOnly Stand As New ChatServer.clsChatServer
    ' Each client's events as "Event" or "Event:argument"; its LogIn fills the queue.
    Protected ReadOnly Seen As New Dictionary(Of clsServer, ConcurrentQueue(Of String))

    Protected Sub New()
        Stand.Start(0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each C As clsServer In Seen.Keys
            C.Disconnect(True)
        Next
        Stand.Dispose()
    End Sub

    Protected ReadOnly Property Address As String
        Get
            Return "127.0.0.1:" & Stand.Port.ToString
        End Get
    End Property

    ' The event (EventText, or one starting with it and containing Part) seen at least Times times.
    Protected Function Saw(C As clsServer, EventText As String, Optional Times As Integer = 1, Optional Part As String = Nothing) As Boolean
        Return Eventually(Function() Seen(C).Where(Function(E) If(Part Is Nothing, E = EventText, E.StartsWith(EventText) AndAlso E.Contains(Part))).Count >= Times)
    End Function

    Protected Shared Function ChatOf(C As clsServer, Key As String) As clsChattingVisitor
        Dim CV As clsChattingVisitor = Nothing
        Assert.True(Eventually(Function()
                                   CV = C.ChattingVisitors(Key)
                                   Return CV IsNot Nothing
                               End Function))
        Return CV
    End Function

    Protected Shared Function OperatorNamed(C As clsServer, UserName As String) As clsConnectedUser
        Dim U As clsConnectedUser = Nothing
        Assert.True(Eventually(Function()
                                   U = C.ConnectedUsers.ConnectedUserFromUserName(UserName)
                                   Return U IsNot Nothing
                               End Function))
        Return U
    End Function
End Class
