' Tests of clsServer's visitors and live chats against the chat-server stand-in on a free loopback port, the visitor played through the stand-in.
Imports System.Collections.Concurrent
Imports Xunit

''' <summary>
''' Every test class in this xUnit collection runs one after another, never in parallel with the
''' others, since they share one global server.
''' </summary>
<Collection("Globals.ThisServer")>
Public Class ServerChatTests
    Inherits StandInTests

    ' A logged-in operator (password USERNAME-pass) whose events are recorded as "Event:detail"; ready once the last initial list is in.
    Private Function LogIn(UserName As String) As clsServer
        Dim C As New clsServer
        Dim Q As New ConcurrentQueue(Of String)
        ' Saw finds this queue through Seen, so each client's events are kept apart.
        Seen(C) = Q
        AddHandler C.ChatRequest, Sub(s, e) Q.Enqueue("ChatRequest:" & e.VisitorName & If(e.IsTransfer, ":transfer", ""))
        AddHandler C.ChatAccepted, Sub(s, e) Q.Enqueue("ChatAccepted:" & e.ChatUID)
        AddHandler C.ChatMonitorAccepted, Sub(s, e) Q.Enqueue("ChatMonitorAccepted:" & e.ChatUID)
        AddHandler C.ChatLineReceived, Sub(s, e) Q.Enqueue("Line:" & e.LastMessage)
        AddHandler C.ChatPreviewUpdated, Sub(s, e) Q.Enqueue("Preview:" & e.Chat.PreviewMessage)
        AddHandler C.ReadRecieved, Sub(s, e) Q.Enqueue("Read:" & e)
        AddHandler C.ChatSurveyUpdated, Sub(s, e) Q.Enqueue("Survey")
        AddHandler C.ChattingVisitorRemoved, Sub(s, e) Q.Enqueue("Removed")
        AddHandler C.Notification, Sub(s, e) Q.Enqueue("Notification:" & e.Text)
        AddHandler C.ChatOperatorPreviousLinesReceived, Sub(s, e) Q.Enqueue("PreviousLines")
        AddHandler C.MissedChatsUpdated, Sub(s, e) Q.Enqueue("MissedChatsUpdated")
        AddHandler C.MissedChatUpdated, Sub(s, e) Q.Enqueue("MissedChat:" & e.ResponseStartedBy)
        AddHandler C.MissedChatRemoved, Sub(s, e) Q.Enqueue("MissedChatRemoved:" & e)
        ' A batch of visitors becomes one entry with user names joined by commas, such as
        ' "Visitors:Guest".
        AddHandler C.VisitorBatchUpdated, Sub(s, e) Q.Enqueue("Visitors:" & String.Join(",", e.Select(Function(V) V.UserName)))
        AddHandler C.VisitorUpdated, Sub(s, e) Q.Enqueue("Visitor:" & e.UserName)
        AddHandler C.VisitorDetailUpdated, Sub(s, e) Q.Enqueue("Detail:" & e.UserName)
        AddHandler C.VisitorRemoved, Sub(s, e) Q.Enqueue("VisitorRemoved:" & e.VisitorKey)
        ' The client's error text becomes the failure message if the login fails.
        Assert.True(C.Connect(Address, "", UserName, UserName & "-pass", "", ""), C.LastErrorText)
        ' Waiting for the missed-chats list makes sure the initial lists are all in before a test
        ' acts.
        Assert.True(Saw(C, "MissedChatsUpdated"))
        Return C
    End Function

    ' A visitor on the shop who asks for a chat; returns the ChatUID.
    Private Function VisitorAsks(Name As String, ByRef V As ChatServer.clsPlayedVisitor) As String
        ' Site "1" is the shop; the played visitor comes back through V so that the caller can
        ' drive it further.
        V = Stand.VisitorArrive("1", Name)
        Return Stand.VisitorChat(V.Number)
    End Function

    Private Function Taken(C As clsServer, UID As String) As clsChattingVisitor
        Dim CV As clsChattingVisitor = ChatOf(C, UID)
        ' StartChat alone does not make the chat this operator's: the wait below holds until the
        ' server accepts it.
        C.StartChat(CV)
        Assert.True(Saw(C, "ChatAccepted:" & UID))
        Return CV
    End Function

    <Fact>
    Public Sub AVisitorArrivesBrowsesAndLeaves()
        Dim Ann As clsServer = LogIn("ann")
        Assert.True(Saw(Ann, "Visitors:Guest")) ' the one already on the help desk, in the initial list

        Dim V As ChatServer.clsPlayedVisitor = Stand.VisitorArrive("1", "Eve")
        Assert.True(Saw(Ann, "Visitor:Eve"))
        Dim Shop As clsSite = Ann.Sites("1")
        ' The visitor's number, as a string, is its key in the site's Visitors.
        Dim Key As String = V.Number.ToString
        Dim Held As clsVisitor = Shop.Visitors(Key)
        Assert.Same(Shop, Held.Site)
        Assert.True(Shop.ISDirty)
        Stand.VisitorPage(V.Number, "https://shop.example/basket?id=3")
        ' The page change arrives from the server later, so the test polls; the stored page drops
        ' the query string.
        Assert.True(Eventually(Function() Held.LastPageWithoutQueryString = "https://shop.example/basket"))
        ' The page update changes the held visitor in place rather than replacing it.
        Assert.Same(Held, Shop.Visitors(Key))

        Ann.GetVisitDetail(Held)
        Assert.True(Saw(Ann, "Detail:Eve"))
        ' The visit detail keeps the full URL, query string included, unlike
        ' LastPageWithoutQueryString.
        Assert.Equal("https://shop.example/basket?id=3", Held.VisitDetail.PagesViewed.Single.PageURL)
        Ann.SendInvite(Held, 1)
        ' The invite must show on both sides: the client marks the visitor invited, and the
        ' visitor receives invite 1.
        Assert.True(Eventually(Function() Held.Invited AndAlso V.InvitedWith = 1))

        Stand.VisitorLeave(V.Number)
        Assert.True(Saw(Ann, "VisitorRemoved:" & Key))
        Assert.Null(Shop.Visitors(Key))
    End Sub

    <Fact>
    Public Sub AChatRequestIsTakenAndLinesGoBothWays()
        Dim Ann As clsServer = LogIn("ann")
        Dim V As ChatServer.clsPlayedVisitor = Nothing
        Dim UID As String = VisitorAsks("Eve", V)
        Assert.True(Saw(Ann, "ChatRequest:Eve"))
        Dim CV As clsChattingVisitor = ChatOf(Ann, UID)
        ' A chat request that nobody has taken has no connection in TalkingToConnection.
        Assert.Equal(0, CV.TalkingToConnection)
        Assert.False(Ann.ChattingVisitors.SomeWaitingForWrapUp) ' a waiting chat is nobody's to wrap up
        Assert.Same(Ann.Sites("1"), CV.Site)

        Ann.StartChat(CV)
        Assert.True(Saw(Ann, "ChatAccepted:" & UID))
        Assert.True(CV.TalkingToMe)
        Assert.Same(CV, Ann.ChattingVisitors(UID))
        Stand.VisitorSay(V.Number, "Where is my parcel?")
        Assert.True(Saw(Ann, "Line:Where is my parcel?"))
        ' The visitor's last line is the newest, so the chat waits for an answer until the
        ' operator replies.
        Assert.True(CV.Chat.IsWaitingForResponse)

        Ann.SendChatMessage(CV, "Let me look.")
        ' SendChatMessage sets LastMessage before the server answers, so no wait is needed.
        Assert.Equal("Let me look.", CV.LastMessage) ' there at once, for the client to draw
        Assert.False(CV.Chat.IsWaitingForResponse)
        ' The visitor's transcript shows the operator's display name, "Ann Lee", not the login
        ' "ann".
        Assert.True(Eventually(Function() V.Transcript.Contains("Ann Lee: Let me look.")))
    End Sub

    <Fact>
    Public Sub TypingAndReadStateReachTheOtherSide()
        Dim Ann As clsServer = LogIn("ann")
        Dim V As ChatServer.clsPlayedVisitor = Nothing
        Dim UID As String = VisitorAsks("Eve", V)
        Dim CV As clsChattingVisitor = Taken(Ann, UID)

        Stand.VisitorType(V.Number, "I wo")
        ' The visitor's typed text arrives as a preview before the line is sent.
        Assert.True(Saw(Ann, "Preview:I wo"))
        Assert.True(CV.Chat.IsVisitorTyping)
        Stand.VisitorSay(V.Number, "I would like a refund")
        Assert.True(Saw(Ann, "Line:I would like a refund"))
        ' Once the line arrives, the typing flag and the preview text are both cleared.
        Assert.False(CV.Chat.IsVisitorTyping)
        Assert.Equal("", CV.Chat.PreviewMessage)
        ' Setting the property is enough to send the typing state; no explicit send call follows.
        CV.Chat.IsOperatorTyping = True
        Assert.True(Eventually(Function() V.OperatorTyping))

        ' The operator's read mark goes once per new visitor line: the second SendRead sends nothing.
        Ann.SendRead(CV.Chat)
        Assert.True(Eventually(Function() V.ReadByOperator))
        ' Clearing the visitor's flag lets the test see whether the second SendRead reaches it.
        V.ReadByOperator = False
        Ann.SendRead(CV.Chat)
        CV.Chat.IsOperatorTyping = False
        ' The typing-off message is sent after the second SendRead, so once it arrives, any read
        ' mark from that SendRead would already have come; ReadByOperator staying False then shows
        ' that none was sent.
        Assert.True(Eventually(Function() Not V.OperatorTyping))
        Assert.False(V.ReadByOperator)

        Ann.SendChatMessage(CV, "Of course.")
        ' A new operator line resets HasBeenRead until the visitor reads it.
        Assert.False(CV.Chat.HasBeenRead)
        Stand.VisitorRead(V.Number)
        Assert.True(Saw(Ann, "Read:" & UID))
        Assert.True(CV.Chat.HasBeenRead)
    End Sub

    <Fact>
    Public Sub ATransferHandsTheChatToAnotherOperator()
        Dim Bob As clsServer = LogIn("bob")
        Dim Ann As clsServer = LogIn("ann")
        Dim V As ChatServer.clsPlayedVisitor = Nothing
        Dim UID As String = VisitorAsks("Eve", V)
        Dim CV As clsChattingVisitor = Taken(Bob, UID)

        ' A refused transfer leaves the chat where it is, with a note.
        Assert.False(Bob.TransferChatToQueue(CV, 9))
        Assert.StartsWith(clsServer.TextStrings.TransferredUnable, CV.LastMessage)

        Assert.True(Bob.TransferChat(CV, OperatorNamed(Bob, "ann")))
        ' Ann receives the chat as a new request flagged as a transfer.
        Assert.True(Saw(Ann, "ChatRequest:Eve:transfer"))
        Assert.True(Saw(Bob, "Removed"))
        ' After the transfer the chat leaves Bob's live chats.
        Assert.Null(Bob.ChattingVisitors(UID))
        Assert.True(CV.Chat.IsTransferredOut)
        Assert.Null(Bob.ClosedChats(UID)) ' no close, so no wrap-up waits

        Taken(Ann, UID)
        Stand.VisitorSay(V.Number, "Hello Ann")
        Assert.True(Saw(Ann, "Line:Hello Ann"))
        ' Bob's old instance stays transferred out: lines after the hand-over reach only Ann's
        ' instance.
        Assert.DoesNotContain(CV.Chat.ChatLines, Function(L) L.Text = "Hello Ann")
    End Sub

    <Fact>
    Public Sub ASupervisorMonitorsWhispersAndTakesOver()
        Dim Bob As clsServer = LogIn("bob")
        Dim Ann As clsServer = LogIn("ann")
        Dim V As ChatServer.clsPlayedVisitor = Nothing
        Dim UID As String = VisitorAsks("Eve", V)
        Dim BobsCV As clsChattingVisitor = Taken(Bob, UID)
        Stand.VisitorSay(V.Number, "Any discount?")
        ' Ann is not in the chat but still holds a clsChattingVisitor for it, which is what she
        ' monitors.
        Dim AnnsCV As clsChattingVisitor = ChatOf(Ann, UID)
        ' Ann's view of the chat only learns its operator once the server has reported Bob taking
        ' it.
        Assert.True(Eventually(Function() AnnsCV.TalkingToName = "Bob Stone" AndAlso AnnsCV.CanMonitor))
        Assert.True(Bob.ChattingVisitors.SomeWaitingForWrapUp And Not Ann.ChattingVisitors.SomeWaitingForWrapUp) ' only its operator wraps it up

        Ann.StartMonitor(AnnsCV)
        Assert.True(Saw(Ann, "ChatMonitorAccepted:" & UID))
        ' Accepting a monitor leaves CanMonitor set.
        Assert.True(AnnsCV.CanMonitor) ' still, so that the client shows the monitored chat again
        ' Monitoring brings the lines said before it began.
        Assert.True(Eventually(Function() AnnsCV.Chat.ChatLines.Any(Function(L) L.Text = "Any discount?"))) ' the lines so far
        Assert.True(Eventually(Function() BobsCV.MonitoredByName = "Ann Lee"))
        Ann.SendChatMessage(AnnsCV, "Offer ten percent")
        ' An operator who monitors and sends a message reaches the chat's operator as a whispered
        ' line.
        Assert.True(Saw(Bob, "Line:Offer ten percent"))
        Assert.True(BobsCV.LastChatLine.Whispered)

        Bob.RequestMonitor(BobsCV)
        ' The notice text combines the asking operator's name, the visitor and the site name.
        Assert.True(Saw(Ann, "Notification:Bob Stone requests that you monitor Eve On Example Shop"))
        Assert.True(Ann.AquireChat(AnnsCV))
        ' Taking over makes Ann the chat's operator and ends her monitoring.
        Assert.True(Eventually(Function() AnnsCV.TalkingToMe AndAlso Not AnnsCV.Chat.IsMonitoredByMe))
        Assert.True(Saw(Bob, "Removed"))
        Assert.True(BobsCV.Chat.IsChatWasAquired)
        ' The whisper never reached the visitor's transcript.
        Assert.DoesNotContain(V.Transcript, Function(T) T.Contains("ten percent"))
    End Sub

    <Fact>
    Public Sub ClosingSoftClosingAndRecoveringWithWrapUp()
        Dim Ann As clsServer = LogIn("ann")
        Dim V As ChatServer.clsPlayedVisitor = Nothing
        Dim UID As String = VisitorAsks("Eve", V)
        Dim CV As clsChattingVisitor = Taken(Ann, UID)

        ' Ending a chat moves its instance from ChattingVisitors to ClosedChats.
        Ann.EndChat(CV)
        Assert.True(Saw(Ann, "Removed"))
        Assert.Same(CV, Ann.ClosedChats(UID))
        Assert.Null(Ann.ChattingVisitors(UID))
        Assert.True(CV.Chat.IsClosed)
        Assert.Contains("Chat closed by Ann Lee.", V.Transcript)
        ' The wrap-up type comes from the site's settings.
        Assert.Equal("list", CV.Chat.WrapUp.Type)
        Assert.True(Ann.ClosedChats.SomeWaitingForWrapUp) ' the shop requires one
        CV.Chat.WrapUp.Value = "Sale"
        CV.Chat.WrapUp.Done = True
        ' Value and Done are set before the send; afterwards Sent is true and no wrap-up waits.
        Ann.SendChatWrapUp(CV)
        Assert.True(CV.Chat.WrapUp.Sent)
        Assert.True(Eventually(Function() Stand.WrapUpOf(UID) = "Sale"))
        Assert.True(Eventually(Function() Ann.Sites("1").PreviousChats(UID).WrapUpValue = "Sale")) ' the closed chat's record too
        Assert.False(Ann.ClosedChats.SomeWaitingForWrapUp)

        ' A soft-closed chat (the client offers it for a channel's chats) comes back, the same instance, while its visitor is there; once the visitor left it cannot.
        Dim W As ChatServer.clsPlayedVisitor = Stand.VisitorArrive("1", "Max")
        ' The second word of the reply is the new chat's UID.
        Dim UID2 As String = Stand.VisitorCommand("visitor chat " & W.Number.ToString & " via WhatsApp").Split(" "c)(1) ' "Chat UID requested."
        Dim CV2 As clsChattingVisitor = Taken(Ann, UID2)
        ' A chat on a WhatsApp channel counts as asynchronous.
        Assert.True(CV2.ChannelIsAsync And CV2.IsAsync)
        Ann.SoftCloseChat(CV2)
        ' A soft-closed chat goes into ClosedChats as the same instance.
        Assert.True(Eventually(Function() Ann.ClosedChats(UID2) Is CV2))
        Assert.True(Ann.RecoverChat(CV2, True))
        ' Recovery puts the same instance back among the live chats, with the operator talking and
        ' the chat open again.
        Assert.True(Eventually(Function() Ann.ChattingVisitors(UID2) Is CV2 AndAlso CV2.TalkingToMe AndAlso Not CV2.Chat.IsClosed))
        Assert.Null(Ann.ClosedChats(UID2))
        ' Visitor V, whose chat CV was closed earlier, leaves now, so CV can no longer be
        ' recovered.
        Stand.VisitorLeave(V.Number)
        Assert.False(Ann.RecoverChat(CV, True))
    End Sub

    <Fact>
    Public Sub AChatNobodyTakesIsMissedAndAnswered()
        Dim Ann As clsServer = LogIn("ann")
        Dim Bob As clsServer = LogIn("bob")
        Dim V As ChatServer.clsPlayedVisitor = Nothing
        Dim UID As String = VisitorAsks("Eve", V)
        Stand.VisitorSay(V.Number, "Is anyone there?")
        Stand.MissedChatSeconds = 1 ' the data file's timeout, shortened

        ' The notice uses the same "visitor On site" form as the monitor request.
        Assert.True(Saw(Ann, "Notification:Missed chat with Eve On Example Shop"))
        Dim MC As clsChatMissed = Ann.MissedChats(UID)
        ' The missed chat keeps the visitor's last line as its digest and as its only chat line.
        Assert.Equal("Is anyone there?", MC.MessageDigest)
        Assert.Same(Ann.Sites("1"), MC.Site)
        Assert.Equal("Is anyone there?", MC.PreviousChat.Chat.ChatLines.Single.Text)
        ' A missed chat is neither live nor closed.
        Assert.True(Eventually(Function() Ann.ChattingVisitors(UID) Is Nothing AndAlso Ann.ClosedChats(UID) Is Nothing))

        Ann.MissedChatResponseStarted(MC)
        ' The other operator learns who started the response by login name.
        Assert.True(Saw(Bob, "MissedChat:ann"))
        ' The reply lines are added to the missed chat's ResponseLines before it is completed.
        MC.ResponseLines.Add(New clsChatLine(Now) With {.Text = "We will call you today.", .IsOperator = True})
        Ann.MissedChatResponseComplete(MC)
        ' Completing the response removes the missed chat from the other operators' lists, and
        ' then from Ann's.
        Assert.True(Saw(Bob, "MissedChatRemoved:" & UID))
        Assert.True(Eventually(Function() Ann.MissedChats(UID) Is Nothing))
        Assert.Contains(Stand.Outbox, Function(M) M.Contains("We will call you today."))
    End Sub

    <Fact>
    Public Sub TwoOperatorsChatAndLoadTheirEarlierLines()
        Dim Ann As clsServer = LogIn("ann")
        Dim Bob As clsServer = LogIn("bob")
        ' The False passed here is the second argument of AddChatWithOperator; the chat with Bob
        ' is then used like a visitor chat.
        Dim AnnsChat As clsChattingVisitor = Ann.ChattingVisitors.AddChatWithOperator(OperatorNamed(Ann, "bob"), False)
        Ann.SendChatMessage(AnnsChat, "Lunch at one?")
        Assert.True(Saw(Bob, "Line:Lunch at one?"))
        ' For Bob the chat is keyed "^" plus Ann's connection number.
        Dim BobsChat As clsChattingVisitor = Bob.ChattingVisitors("^" & Ann.MyConnectedUser.MyConnection.ToString)
        Assert.True(BobsChat.IsOtherOperator)
        ' From Bob's side Ann's line is not his own, so IsOperator is False and VisitorName
        ' carries her display name.
        Assert.False(BobsChat.LastChatLine.IsOperator)
        Assert.Equal("Ann Lee", BobsChat.LastChatLine.VisitorName)

        BobsChat.Chat.IsOperatorTyping = True
        Assert.True(Eventually(Function() AnnsChat.Chat.IsOtherOperatorTyping))
        Bob.SendChatMessage(BobsChat, "Yes")
        Assert.True(Saw(Ann, "Line:Yes"))
        ' Bob's reply lands in Ann's existing instance, still under the same key.
        Assert.Same(AnnsChat, Ann.ChattingVisitors(AnnsChat.ChatUID))

        ' Their lines from before this session come from the server's history, above the new ones.
        Ann.SendGetOperatorChatLines(AnnsChat)
        Assert.True(Saw(Ann, "PreviousLines"))
        ' The two earlier lines come before the two sent in this session.
        Assert.Equal({"Can you take the Sales queue at ten?", "Yes, I will.", "Lunch at one?", "Yes"}, AnnsChat.Chat.ChatLines.Select(Function(L) L.Text))
        ' Bob's earlier line is marked as a previous line and is not Ann's; Ann's own earlier line
        ' counts as the operator's.
        Assert.True(AnnsChat.Chat.ChatLines(0).IsPreviousOperatorLine And Not AnnsChat.Chat.ChatLines(0).IsOperator)
        Assert.True(AnnsChat.Chat.ChatLines(1).IsOperator)
        Assert.True(AnnsChat.IsOtherOperatorLoadedAllLines)
    End Sub

    <Fact>
    Public Sub AFieldAndAFileRequestAreAnsweredByTheVisitor()
        Dim Ann As clsServer = LogIn("ann")
        Dim V As ChatServer.clsPlayedVisitor = Nothing
        Dim UID As String = VisitorAsks("Eve", V)
        Dim CV As clsChattingVisitor = Taken(Ann, UID)

        ' The request goes out as a chat line with the prompt and also names the field the visitor
        ' is asked for.
        Assert.True(Ann.RequestDynamicField(CV, "Email", "Your e-mail, please?"))
        Assert.Equal("Email", V.RequestedField)
        Assert.Contains("Your e-mail, please?", V.Transcript)
        Stand.VisitorField(V.Number, "Email", "eve@mail.example")
        Assert.True(Saw(Ann, "Survey"))
        ' The answer is added to the pre-chat survey as a field of that name.
        Dim F As clsSurveyResult = CV.Chat.PreChatSurvey.Fields.Single(Function(X) X.FieldName = "Email")
        Assert.Equal("eve@mail.example", F.FieldValue)
        Assert.True(F.IsEmail)
        Assert.True(CV.Chat.PreChatSurvey.Changed)
        ' Answering the field clears the visitor's pending request.
        Assert.Equal("", V.RequestedField)

        Assert.True(Ann.RequestFile(CV))
        Assert.True(V.FileRequested)
        Dim Receipt As String = IO.Path.Combine(IO.Path.GetTempPath, "receipt.pdf")
        IO.File.WriteAllText(Receipt, "Total 12.00")
        Stand.VisitorFile(V.Number, Receipt)
        ' The later download still expects this text, so VisitorFile must have read the file
        ' before it is deleted here.
        IO.File.Delete(Receipt)
        ' The file name is the text of the chat line, which is a link.
        Assert.True(Saw(Ann, "Line:receipt.pdf"))
        Assert.True(CV.LastChatLine.IsLink)
        ' The stand-in's port serves it, as the client's viewer fetches it.
        Dim Got As New IO.MemoryStream
        ' "&isop=true" marks the fetch as the operator's; the single-use document test shows that
        ' such a fetch does not use up a document.
        Assert.True(Ann.DownloadFile(CV.LastChatLine.FileURL & "&isop=true", Got))
        Assert.Equal("Total 12.00", Text.Encoding.UTF8.GetString(Got.ToArray))

        ' Once the visitor has gone the chat takes no requests.
        Stand.VisitorLeave(V.Number)
        ' Once the visitor has left, the chat is marked finished by the visitor, and
        ' RequestDynamicField then returns False.
        Assert.True(Eventually(Function() CV.Chat.IsFinishedByVisitor))
        Assert.False(Ann.RequestDynamicField(CV, "Order", "Your order number?"))
    End Sub
End Class
