' Tests of clsServer's login, status, operators, sites and session end, against the chat-server stand-in on a free loopback port.
Imports System.Collections.Concurrent
Imports Xunit

<Collection("Globals.ThisServer")>
Public Class ServerLoginTests
    Inherits StandInTests

    ' A clsServer whose events are recorded as "Event" or "Event:argument".
    Private Function NewClient() As clsServer
        Dim C As New clsServer
        Dim Q As New ConcurrentQueue(Of String)
        ' The queue goes into Seen before any handler is attached, so Saw can poll it and
        ' StandInTests.Dispose disconnects this client; a ConcurrentQueue lets handlers enqueue
        ' while Saw is enumerating it.
        Seen(C) = Q
        AddHandler C.Connected, Sub(s, e) Q.Enqueue("Connected")
        AddHandler C.Disconnected, Sub(s, e) Q.Enqueue("Disconnected")
        AddHandler C.ServerClosedSession, Sub(s, e) Q.Enqueue("ServerClosedSession")
        AddHandler C.MyUserUpdated, Sub(s, e) Q.Enqueue("MyUserUpdated")
        ' The status argument is recorded as text; the tests below expect numbers here, 1 after
        ' Busy and 3 after Away.
        AddHandler C.MyStatusChanged, Sub(s, e) Q.Enqueue("MyStatusChanged:" & e.ToString)
        AddHandler C.UserMessageReceived, Sub(s, e) Q.Enqueue("UserMessageReceived:" & e)
        AddHandler C.UserErrorMessageReceived, Sub(s, e) Q.Enqueue("UserErrorMessageReceived")
        AddHandler C.AllSitesUpdated, Sub(s, e) Q.Enqueue("AllSitesUpdated")
        ' The site key is appended so a test can tell which site changed, as in "SiteUpdated:1".
        AddHandler C.SiteUpdated, Sub(s, e) Q.Enqueue("SiteUpdated:" & e.SiteKey)
        AddHandler C.ConnectedUsersUpdated, Sub(s, e) Q.Enqueue("ConnectedUsersUpdated")
        ' The user name is appended so a test can wait for one particular operator's update.
        AddHandler C.ConnectedUserUpdated, Sub(s, e) Q.Enqueue("ConnectedUserUpdated:" & e.UserName)
        AddHandler C.ConnectedUserRemoved, Sub(s, e) Q.Enqueue("ConnectedUserRemoved:" & e)
        AddHandler C.UsersUpdated, Sub(s, e) Q.Enqueue("UsersUpdated")
        AddHandler C.UserUpdated, Sub(s, e) Q.Enqueue("UserUpdated:" & e.UserName)
        Return C
    End Function

    Private Function LogIn(UserName As String, Password As String) As clsServer
        Dim C As clsServer = NewClient()
        ' Connect returns False when the login is refused or fails, so LastErrorText is passed as
        ' the assertion message and a failing test shows the server's reason.
        Assert.True(C.Connect(Address, "", UserName, Password, "", ""), C.LastErrorText)
        ' On a SynchronizationContext the initial lists are posted; the operator list comes last.
        Assert.True(Saw(C, "ConnectedUsersUpdated"))
        ' LogIn returns only after ConnectedUsersUpdated is recorded, so callers can expect the
        ' initial operator list to have arrived.
        Return C
    End Function

    <Fact>
    Public Sub LogsInAndOutAndARefusedLoginSaysWhy()
        Dim C As clsServer = LogIn("ann", "ann-pass")
        Assert.True(C.IsConnected)
        Assert.Equal("Ann Lee", C.MyConnectedUser.MyName)
        Assert.True(C.MyConnectedUser.Rights.Supervisor)
        Assert.True(C.MyConnectedUser.AutoAwayOverride)
        Assert.Equal("Chat Server", C.ServerLicence.AppTitle)
        Assert.True(C.Capabilities.Version19)
        ' The gateway address and the licence title are values the server sends at login, not
        ' values passed to Connect.
        Assert.Equal("gateway.example:8443", C.GatewayAddressSSL)
        ' WhosOnServerPassword is expected to hold the password given to Connect.
        Assert.Equal("ann-pass", C.WhosOnServerPassword)
        Assert.True(Saw(C, "Connected"))
        Assert.True(Saw(C, "MyUserUpdated"))

        C.Disconnect(False)
        Assert.False(C.IsConnected)
        Assert.True(Saw(C, "Disconnected"))
        ' A wrong password makes Connect return False, puts a reason containing "wrong password"
        ' in LastErrorText and leaves the client disconnected.
        Assert.False(C.Connect(Address, "", "ann", "wrong", "", ""))
        Assert.Contains("wrong password", C.LastErrorText)
        Assert.False(C.IsConnected)

        ' The same object serves the next login, with nothing left of the last session.
        Assert.True(C.Connect(Address, "", "bob", "bob-pass", "", ""))
        ' The second login on the same object replaces the first user's fields: the supervisor
        ' right is not carried over, and the error text from the refused login is reset to "".
        Assert.Equal("bob", C.MyConnectedUser.UserName)
        Assert.False(C.MyConnectedUser.Rights.Supervisor)
        Assert.True(C.MyConnectedUser.RequirePasswordChange)
        Assert.Equal("", C.LastErrorText)
    End Sub

    <Fact>
    Public Sub StatusChangesReachTheOtherOperators()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Bob As clsServer = LogIn("bob", "bob-pass")
        ' The object returned here is kept and read again later, so the test expects the status
        ' change to update this same object in place rather than replace it.
        Dim AnnAsBobSees As clsConnectedUser = OperatorNamed(Bob, "ann")
        Ann.OperatorStatus = clsServer.opStatus.Busy
        ' Eventually polls because the change goes from Ann's client through the server before it
        ' reaches Bob's list.
        Assert.True(Eventually(Function() AnnAsBobSees.Status = clsServer.opStatus.Busy))
        Assert.True(Saw(Bob, "ConnectedUserUpdated:ann"))
        Assert.True(Saw(Ann, "MyStatusChanged:1"))

        ' A supervisor sets another operator's status, which becomes that operator's own.
        Ann.SetOtherOperatorStatus(OperatorNamed(Ann, "bob"), clsServer.opStatus.Away)
        ' The server tells Bob of the status that Ann set for him, and Bob's own MyStatus follows
        ' it.
        Assert.True(Saw(Bob, "MyStatusChanged:3"))
        Assert.Equal(clsServer.opStatus.Away, Bob.MyConnectedUser.MyStatus)
        ' An operator without the right is refused.
        Bob.SetOtherOperatorStatus(AnnAsBobSees, clsServer.opStatus.Online)
        ' Bob has no supervisor right, so the request is refused with an error message.
        Assert.True(Saw(Bob, "UserErrorMessageReceived"))
        ' After the refusal, Ann's status as Bob sees it is still the Busy set above.
        Assert.Equal(clsServer.opStatus.Busy, AnnAsBobSees.Status)
    End Sub

    <Fact>
    Public Sub OperatorAndSiteListsFollowTheServer()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Assert.True(Saw(Ann, "AllSitesUpdated"))
        ' Sites is indexed by the site key as a string.
        Dim Shop As clsSite = Ann.Sites("1")
        Assert.Equal("shop.example", Shop.Domain)
        Assert.Equal(60, Shop.ChatSLAWarning)
        Assert.Equal({"Order", "Complaint"}, Shop.ChatTags)
        Assert.True(Shop.DynamicInvitesAvailable)
        Assert.Equal("Support", Shop.TransferQueues(1).Name)
        Assert.True(Shop.CRMSettings.Enabled)
        ' Assert.Same checks that the lookup returns the very object stored under key "2", not a
        ' copy.
        Assert.Same(Ann.Sites("2"), Ann.Sites.FirstSiteWithoutTrackingCode)
        Assert.Equal("Cara Diaz", Ann.Users.UserForUsername("cara").FullName)
        Assert.Same(Ann.UserSkills.Root, Ann.UserSkills.SkillFromID("2").Parent)
        ' NameAndCounts has the form "name (online/connected)".
        Assert.Equal("French (1/1)", Ann.UserSkills.SkillFromID("2").NameAndCounts)
        ' Before Bob logs in, only Sales has an operator online; Support turns on once Bob
        ' connects.
        Assert.True(Ann.ConnectedUserDepartments.DepartmentForName("Sales").SomeOnline)
        Assert.False(Ann.ConnectedUserDepartments.DepartmentForName("Support").SomeOnline)

        Dim Bob As clsServer = LogIn("bob", "bob-pass")
        Assert.Equal("Bob Stone", OperatorNamed(Ann, "bob").FullName)
        Assert.True(Saw(Ann, "UserUpdated:bob"))
        Assert.True(Eventually(Function() Ann.ConnectedUserDepartments.DepartmentForName("Support").SomeOnline))
        Bob.Disconnect(False)
        ' Ann is told of Bob's disconnect, and afterwards a lookup by user name returns Nothing.
        Assert.True(Saw(Ann, "ConnectedUserRemoved:bob"))
        Assert.Null(Ann.ConnectedUsers.ConnectedUserFromUserName("bob"))

        ' A changed site is updated in place.
        Stand.SetSiteSetting("1", "Paused", "True")
        ' SetSiteSetting changes a setting on the server's side, and Ann's client receives it as
        ' an update of site 1.
        Assert.True(Saw(Ann, "SiteUpdated:1"))
        ' The same clsSite object is kept and updated in place, so references taken before the
        ' update stay current, and fields left unchanged keep their values.
        Assert.Same(Shop, Ann.Sites("1"))
        Assert.True(Shop.Paused)
        Assert.Equal("shop.example", Shop.Domain)
    End Sub

    <Fact>
    Public Sub ASupervisorLogsAnotherOperatorOut()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Bob As clsServer = LogIn("bob", "bob-pass")
        ' Bob has no supervisor right, so KickOtherOperator returns False and he gets an error
        ' message.
        Assert.False(Bob.KickOtherOperator(OperatorNamed(Bob, "ann")))
        Assert.True(Saw(Bob, "UserErrorMessageReceived"))

        Assert.True(Ann.KickOtherOperator(OperatorNamed(Ann, "bob")))
        Assert.True(Saw(Ann, "ConnectedUserRemoved:bob"))
        ' The kicked client is first told that the server closed its session and then raises
        ' Disconnected, while the supervisor stays connected.
        Assert.True(Saw(Bob, "ServerClosedSession"))
        Assert.True(Saw(Bob, "Disconnected"))
        Assert.False(Bob.IsConnected)
        Assert.True(Ann.IsConnected)
    End Sub

    <Fact>
    Public Sub ABroadcastReachesEveryOperator()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Bob As clsServer = LogIn("bob", "bob-pass")
        ' The broadcast reaches every operator, the sender included, as the sender's full name, a
        ' colon and the text.
        Ann.SendBroadcastMessage("Meeting at ten")
        Assert.True(Saw(Bob, "UserMessageReceived:Ann Lee: Meeting at ten"))
        Assert.True(Saw(Ann, "UserMessageReceived:Ann Lee: Meeting at ten"))
    End Sub

    <Fact>
    Public Sub TheServerEndingASessionIsNoFailureButALostLinkIs()
        ' A second login of the same user makes the server close the first session.
        Dim First As clsServer = LogIn("ann", "ann-pass")
        Dim Second As clsServer = LogIn("ann", "ann-pass")
        Assert.True(Saw(First, "Disconnected"))
        ' ToList takes a snapshot of the queue in arrival order, so IndexOf can compare the order
        ' of the events.
        Dim Events As List(Of String) = Seen(First).ToList
        ' ServerClosedSession must be recorded, and must come before Disconnected.
        Assert.True(Events.IndexOf("ServerClosedSession") >= 0 AndAlso Events.IndexOf("ServerClosedSession") < Events.IndexOf("Disconnected"))
        Assert.False(First.ConnectionFailed)
        Assert.True(Second.IsConnected)

        ' Disposing Stand drops the link without a closed-session notice, so the client reports
        ' ConnectionFailed with a non-empty reason.
        Stand.Dispose()
        Assert.True(Saw(Second, "Disconnected"))
        Assert.True(Second.ConnectionFailed)
        Assert.NotEqual("", Second.ConnectionFailedReason)
    End Sub
End Class
