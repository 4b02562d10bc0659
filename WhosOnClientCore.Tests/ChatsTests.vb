' Tests of the chat model: the chat collections, a chat's derived state, its transcripts and the missed chats.
Imports Xunit

''' <summary>
''' Shares the "Globals.ThisServer" collection with GlobalsTests, so xUnit runs these classes one
''' after the other and never in parallel. That matters because GlobalsTests shows that constructing
''' a clsServer makes it Globals.ThisServer, and each test here constructs one.
''' </summary>
<Collection("Globals.ThisServer")>
Public Class ChatsTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test gets its own server.
    ''' Changes a test makes to it, such as supervisor rights or added canned responses, do not
    ''' carry over into other tests.
    ''' </summary>
    Private ReadOnly Server As New clsServer
    ''' <summary>
    ''' Thirty minutes in the past, so every StartDate that AddChat derives (T0 plus 0 to 5 minutes)
    ''' lies in the past, and the chats sort by their Minutes argument.
    ''' </summary>
    Private ReadOnly T0 As Date = Now.AddMinutes(-30)

    ''' <summary>
    ''' Makes the local operator connection 7, named Ann, with user name ann. In the tests below,
    ''' Talking = 7 means the chat is mine and 9 means another operator has it. The replacement
    ''' tests expect Ann and ann for the operator placeholders.
    ''' </summary>
    Public Sub New()
        Server.MyConnectedUser.MyConnection = 7
        Server.MyConnectedUser.MyName = "Ann"
        Server.MyConnectedUser.UserName = "ann"
    End Sub

    ' A chat in the list: Talking = the operator's connection (0 = not taken), Minutes = minutes after T0 it came in.
    Private Function AddChat(List As ChattingVisitors, UID As String, Talking As Integer, Minutes As Integer, Optional Active As Boolean = True) As clsChattingVisitor
        ' Connection = 100 + Minutes gives each chat its own visitor connection. For example,
        ' Minutes 0 gives 100 and Minutes 4 gives 104, which ActiveChatFromConnection is then
        ' looked up by.
        Dim CV As New clsChattingVisitor(Server) With {.ChatUID = UID, .TalkingToConnection = Talking, .StartDate = T0.AddMinutes(Minutes), .Connection = 100 + Minutes}
        CV.Chat.IsActive = Active
        ' Adds straight to the dictionary under the chat UID, so the ChattingVisitors indexer and
        ' the UID lookups find the chat by that key.
        List.Dictionary.Add(UID, CV)
        Return CV
    End Function

    ''' <summary>
    ''' The fixed 14:03:09 timestamp and the names Bob and Ann are what the transcript test expects
    ''' to see in "[14:03:09] Bob:".
    ''' </summary>
    Private Shared Function Line(Text As String, Optional IsOperator As Boolean = False) As clsChatLine
        Return New clsChatLine(New Date(2024, 5, 6, 14, 3, 9)) With {.Text = Text, .IsOperator = IsOperator, .OperatorName = "Ann", .VisitorName = "Bob"}
    End Function

    <Fact>
    Public Sub ChatListCountsWaitingAndMyChatsAndFindsChats()
        Dim Chats As New ChattingVisitors
        Dim Mine = AddChat(Chats, "mine", 7, 0)
        Mine.Chat.ChatLines.Add(Line("hello?"))
        Dim Queued = AddChat(Chats, "queued", 0, 1)
        Queued.QueuePosition = 1
        Dim Waiting = AddChat(Chats, "waiting", 0, 2)
        AddChat(Chats, "other", 9, 3)
        AddChat(Chats, "closed", 7, 4, Active:=False)
        ' An operator-to-operator chat on connection 42. The counts below expect it to be left out
        ' of both the active and the waiting totals.
        Chats.AddChatWithOperator(New clsConnectedUser With {.Connection = 42}, False)

        ' Only "mine" counts here: "closed" is also on connection 7 but is inactive.
        Assert.Equal(1, Chats.CountMyActiveChats)
        Assert.Equal(2, Chats.CountWaitingForMe) ' the unqueued waiting chat and mine with an unanswered visitor
        ' Uses And rather than AndAlso, so all three properties are evaluated even if one is
        ' False.
        Assert.True(Chats.SomeWaiting And Chats.SomeWaitingForMe And Chats.SomeWaitingOrActive)
        ' Queued chats come after unqueued ones, however long they waited.
        Assert.Same(Waiting, Chats.ChattingVisitorFromOldestWaiting)
        ' 100 is the visitor connection of "mine", which was added with Minutes 0.
        Assert.Same(Mine, Chats.ActiveChatFromConnection(100))
        ' 104 belongs to "closed", so an inactive chat is not returned even when its connection
        ' matches.
        Assert.Null(Chats.ActiveChatFromConnection(104))
        Assert.Same(Waiting, Chats.ChattingVisitorFromChatUID("waiting"))
        ' The indexer returns Nothing for an unknown UID rather than throwing.
        Assert.Null(Chats("nope"))

        ' After the operator's reply nothing is waiting. "mine" is answered, "waiting" is taken by
        ' connection 9, and "queued" is closed.
        Mine.Chat.ChatLines.Add(Line("hi", IsOperator:=True))
        Waiting.TalkingToConnection = 9
        Queued.Chat.IsActive = False
        Assert.False(Chats.SomeWaiting Or Chats.SomeWaitingForMe)
        Assert.Null(Chats.ChattingVisitorFromOldestWaiting)
        Assert.False(Chats.SomeVideoChatting Or Chats.SomeWaitingForWrapUp)
        ' The inactive "closed" chat still makes SomeVideoChatting and SomeWaitingForWrapUp true.
        Chats("closed").VideoChatActive = True
        Chats("closed").Chat.WrapUp.Required = True
        Assert.True(Chats.SomeVideoChatting And Chats.SomeWaitingForWrapUp)
    End Sub

    <Fact>
    Public Sub NavigationGoesRoundMyChatsInStartOrder()
        Dim Chats As New ChattingVisitors
        Dim C = AddChat(Chats, "c", 7, 5)
        Dim A = AddChat(Chats, "a", 7, 1)
        AddChat(Chats, "x", 9, 2)
        Dim B = AddChat(Chats, "b", 7, 3)
        ' Ordered sorts by StartDate, not by insertion order: c, a, x, b were added with minutes
        ' 5, 1, 2, 3. The result also includes "x", another operator's chat.
        Assert.Equal({"a", "x", "b", "c"}, Chats.Ordered.Select(Function(KV) KV.Key))
        ' Moving on from a skips x, which is on connection 9, and lands on b, the next chat on my
        ' connection 7.
        Assert.Same(B, Chats.NextMyChattingVisitor(A))
        ' After the last of my chats, c, navigation wraps round to the first, a.
        Assert.Same(A, Chats.NextMyChattingVisitor(C))
        Assert.Same(C, Chats.PreviousMyChattingVisitor(A))
        ' With no current chat, Previous gives my last chat and Next gives my first.
        Assert.Same(C, Chats.PreviousMyChattingVisitor(Nothing))
        Assert.Same(A, Chats.NextMyChattingVisitor(Nothing))

        Dim Op = Chats.AddChatWithOperator(New clsConnectedUser With {.Connection = 42, .FullName = "Cy Dee", .UserName = "cy"}, True)
        Assert.Null(Chats.NextMyChattingOperator(Op)) ' no other operator chat
        ' Passing a visitor chat still returns the one operator chat.
        Assert.Same(Op, Chats.PreviousMyChattingOperator(A))
    End Sub

    <Fact>
    Public Sub OperatorChatIsKeyedByConnectionAndMadeOnce()
        Dim Chats As New ChattingVisitors
        Dim Cy As New clsConnectedUser With {.Connection = 42, .FullName = "Cy Dee", .UserName = "cy"}
        Dim Op = Chats.AddChatWithOperator(Cy, False)
        ' An operator chat is keyed "^" followed by the other operator's connection, so 42 gives
        ' "^42".
        Assert.Same(Op, Chats("^42"))
        Assert.True(Op.IsOtherOperator And Op.Chat.IsOtherOperator)
        Assert.Equal("Cy Dee", Op.Title)
        ' A second call for the same connection returns the existing chat, whatever the flag, and
        ' the count stays at 1.
        Assert.Same(Op, Chats.AddChatWithOperator(Cy, True))
        Assert.Equal(1, Chats.Count)
        Chats.RemoveChat("^42")
        Assert.Equal(0, Chats.Count)
    End Sub

    <Fact>
    Public Sub ChattingVisitorDerivesNamesStatusAndTexts()
        Dim Site As New clsSite With {.SiteName = "Shop", .Domain = "shop.example", .SiteKey = "12"}
        ' "3, ,5" checks that RequiredSkillsList trims the entries and drops the blank one between
        ' the commas.
        Dim CV As New clsChattingVisitor(Server) With {.Site = Site, .ChatUID = "u1", .IPAddress = "10.0.0.1", .RequiredSkillIDs = "3, ,5", .Channel = "web"}
        ' With no VisitorName set, Title falls back to TextStrings.Visitor.
        Assert.Equal(TextStrings.Visitor, CV.Title)
        CV.VisitorName = "bob van dyke"
        ' "bob van dyke" gives "BD": the initials come from the first and last words, upper-cased,
        ' and the middle word is skipped.
        Assert.Equal("BD", CV.Initials)
        Assert.Equal({"3", "5"}, CV.RequiredSkillsList)
        Assert.False(CV.ChannelIsAsync)
        CV.Channel = "WhatsApp"
        Assert.True(CV.ChannelIsAsync)

        ' Status texts follow the chat's state.
        Assert.Equal(TextStrings.Missed, CV.ChatStatusDescription)
        CV.Chat.IsActive = True
        Assert.Equal(TextStrings.Waiting, CV.ChatStatusDescription)
        ' A queue position above zero turns Waiting into Queued.
        CV.QueuePosition = 2
        Assert.Equal(TextStrings.Queued, CV.ChatStatusDescription)
        ' Once another operator has the chat, the status names that operator.
        CV.TalkingToConnection = 9
        CV.TalkingToName = "Cy"
        Assert.Equal("Chatting to Cy", CV.ChatStatusDescription)
        Assert.False(CV.TalkingToMe Or CV.HasTalkedToMe)
        Assert.False(CV.CanMonitor)
        Server.MyConnectedUser.Rights.Supervisor = True
        Assert.True(CV.CanMonitor)
        CV.TalkingToConnection = 7
        Assert.Equal(TextStrings.Chatting, CV.ChatStatusDescription)
        Assert.False(CV.CanMonitor)
        CV.TalkingToConnection = 9 ' transferred on: no longer mine, but I talked in it
        Assert.True(CV.HasTalkedToMe And Not CV.TalkingToMe)
        CV.Chat.IsActive = False
        CV.Chat.HasStartedChatting = True
        Assert.Equal(TextStrings.Closed, CV.ChatStatusDescription)
        ' WrapUp.Required takes precedence over Closed.
        CV.Chat.WrapUp.Required = True
        Assert.Equal(TextStrings.WaitingForWrapUp, CV.ChatStatusDescription)

        ' The placeholders match whatever their case. {Name} comes from the visitor, the operator
        ' names from Server.MyConnectedUser, {domain} and {sitekey} from the Site, and {chatuid}
        ' and {ip} from the chat.
        Assert.Equal("Hi bob van dyke from Ann (ann) on shop.example/12 #u1 10.0.0.1",
                     CV.ChatTextReplacements("Hi {Name} from {operatorname} ({OPERATORUSERNAME}) on {domain}/{sitekey} #{chatuid} {ip}"))
        ' The search ignores case and covers the visitor name and the site, and an empty search
        ' string always matches.
        Assert.True(CV.Contains("VAN") And CV.Contains("shop") And CV.Contains(""))
        Assert.False(CV.Contains("zzz"))
        ' The chat's lines are searched too, so "zzz" is found only after this line is added.
        CV.Chat.ChatLines.Add(Line("my order zzz"))
        Assert.True(CV.Contains("zzz"))
    End Sub

    <Fact>
    Public Sub ChatStateFollowsItsLines()
        ' An active chat with no lines is waiting for an operator but is not yet waiting for a
        ' response.
        Dim Chat As New clsChat(Server) With {.IsActive = True}
        Assert.True(Chat.ChatWaitingForOperator)
        Assert.False(Chat.IsWaitingForResponse Or Chat.HasSentMessage)
        Chat.ChatLines.Add(Line("hello?"))
        Assert.True(Chat.IsWaitingForResponse)
        Chat.AddLine("Uploading file", True) ' a local note answers nothing
        ' A server message, like the local note, does not end the wait for a response.
        Chat.ChatLines.Add(New clsChatLine(Now) With {.Text = "Ann joined", .IsServerMessage = True})
        Assert.True(Chat.IsWaitingForResponse)
        ' LastVisitorLine skips the later note and server line and returns the visitor's "hello?".
        Assert.Same(Chat.ChatLines(0), Chat.LastVisitorLine)
        Dim Note = Chat.ChatLines(1)
        ' AddLine with True makes a local, new, operator line, and takes its OperatorName from
        ' Server.MyConnectedUser.
        Assert.True(Note.IsLocal And Note.IsNew And Note.IsOperator)
        Assert.Equal("Ann", Note.OperatorName)
        Chat.ChatLines.Add(Line("hi", IsOperator:=True))
        Assert.False(Chat.IsWaitingForResponse)
        Assert.True(Chat.HasSentMessage)
        ' HasStartedChatting ends ChatWaitingForOperator even though the chat is still active.
        Chat.HasStartedChatting = True
        Assert.False(Chat.ChatWaitingForOperator)
        ' On a bare clsChat, {IP} comes from its IPAddress and {operatorusername} from the
        ' server's user, with the case of the placeholder not mattering.
        Assert.Equal("1.2.3.4 ann", New clsChat(Server) With {.IPAddress = "1.2.3.4"}.ChatTextReplacements("{IP} {operatorusername}"))
    End Sub

    <Fact>
    Public Sub TranscriptsLeaveOutWhispersAndNotesAndEscapeHtml()
        Dim Chat As New clsChat(Server)
        Chat.ChatLines.Add(New clsChatLine(New Date(2024, 5, 6, 14, 0, 0)) With {.Text = "Chat started", .IsServerMessage = True})
        Chat.ChatLines.Add(Line("Is 2 < 3 & 4 > 1?" & vbCrLf & "Ça va"))
        Chat.ChatLines(1).Translated = "Is it?"
        Chat.ChatLines.Add(Line("psst", IsOperator:=True))
        ' A whispered line must appear in neither the text nor the HTML transcript.
        Chat.ChatLines(2).Whispered = True
        Chat.AddLine("my note", True)
        ' A link line carries its file name in Text and its address in FileURL. Both appear in the
        ' transcripts.
        Chat.ChatLines.Add(New clsChatLine(New Date(2024, 5, 6, 14, 4, 0)) With {.Text = "price.pdf", .IsOperator = True, .OperatorName = "Ann", .IsLink = True, .FileURL = "https://x.example/f?a=1&b=2"})

        ' Each kept line becomes "[HH:mm:ss] " and then "Name: " (server lines have no name),
        ' ending in a CRLF. Multi-line text is kept, a translation follows in brackets, and
        ' nothing is escaped.
        Assert.Equal("[14:00:00] Chat started" & vbCrLf &
                     "[14:03:09] Bob: Is 2 < 3 & 4 > 1?" & vbCrLf & "Ça va (Is it?)" & vbCrLf &
                     "[14:04:00] Ann: price.pdf https://x.example/f?a=1&b=2" & vbCrLf, Chat.ToText)

        Dim Fragment As String = Chat.ChatHTML()
        Assert.StartsWith("<div", Fragment)
        ' The HTML escapes <, & and >, turns line breaks into <br>, writes Ç as &#199;, and puts
        ' the translation in italics.
        Assert.Contains("<b>Bob:</b> Is 2 &lt; 3 &amp; 4 &gt; 1?<br>&#199;a va<br><i>(Is it?)</i>", Fragment)
        ' The & inside the link address is escaped in the href as well.
        Assert.Contains("<a href=""https://x.example/f?a=1&amp;b=2"">price.pdf</a>", Fragment)
        Assert.DoesNotContain("psst", Fragment)
        Assert.DoesNotContain("my note", Fragment)
        Assert.True(Fragment.All(Function(C) AscW(C) < 128)) ' the client saves it as ASCII
        ' Passing True as the first argument wraps the same fragment in a full page that starts
        ' with a doctype.
        Dim Page As String = Chat.ChatHTML(True, "", "", False, "")
        Assert.StartsWith("<!DOCTYPE html>", Page)
        Assert.Contains(Fragment, Page)
    End Sub

    <Fact>
    Public Sub LineTimeShowsTheDateOnlyWhenNeeded()
        ' Five days ago at 09:00, so "today", "yesterday" and the start day are three different
        ' dates.
        Dim Started As Date = Now.Date.AddDays(-5).AddHours(9)
        Dim Today As New clsChatLine(Now.Date.AddHours(10))
        Dim Yesterday As New clsChatLine(Now.Date.AddDays(-1).AddHours(10))
        Dim OnStartDay As New clsChatLine(Started.AddMinutes(5))
        ' With True as the second argument, a line from today shows only its time and one from
        ' yesterday shows "Yesterday".
        Assert.Equal(Today.Dated.ToShortTimeString, Today.LineTime(Started, True))
        Assert.Equal("Yesterday", Yesterday.LineTime(Started, True))
        ' Without that flag, a line on another day than the start shows its date and time.
        Assert.Equal(Yesterday.Dated.ToShortDateString & " " & Yesterday.Dated.ToShortTimeString, Yesterday.LineTime(Started))
        Assert.Equal(OnStartDay.Dated.ToShortTimeString, OnStartDay.LineTime(Started))
    End Sub

    <Fact>
    Public Sub CannedKeywordsAreFoundInLines()
        ' Keywords are comma separated, and a keyword may contain several words ("delivery time").
        ' Line() builds its clsChatLine without a server, yet the checks below expect these
        ' responses to be found.
        Server.CannedResponses.Responses.Add(New clsCannedResponse With {.Keywords = "price, delivery time,送料"})
        Server.CannedResponses.Responses.Add(New clsCannedResponse With {.Keywords = "料"})
        ' The keyword match ignores case, and a partial keyword such as "pric" does not match.
        Assert.True(Line("x").ContainsCannedKeyword("Price"))
        Assert.False(Line("x").ContainsCannedKeyword("pric"))
        Assert.True(Line("What's the PRICE?").ContainsAnyCannedKeywords)
        ' "priceless" does not count as "price", but "PRICE?" does, so punctuation bounds a word
        ' while more letters do not.
        Assert.False(Line("priceless").ContainsAnyCannedKeywords)
        ' Japanese text has no spaces, yet 送料 is expected to be found inside it.
        Assert.True(Line("送料はいくらですか").ContainsAnyCannedKeywords)

        Dim Chat As New clsChat(Server)
        Assert.Empty(Chat.NonLatinKeyWords(Server.CannedResponses))
        Chat.ChatLines.Add(Line("送料はいくらですか"))
        ' Only the non-Latin keywords found in the chat come back, in the order they are listed:
        ' 送料 and then 料. "price" and "delivery time" are left out.
        Assert.Equal({"送料", "料"}, Chat.NonLatinKeyWords(Server.CannedResponses).Select(Function(K) K.Word))
        Assert.True(Chat.NonLatinKeyWords(Server.CannedResponses).All(Function(K) K.HasCannedResponse))
    End Sub

    <Fact>
    Public Sub MissedChatsAreFoundAndCallbacksComeDueOnce()
        Dim Missed As New dctMissedChats
        Assert.False(Missed.AnyWaiting)
        Dim Plain As New clsChatMissed With {.ChatUID = "m1", .Department = "Sales", .Skills = "French", .City = "Lyon"}
        ' A callback due in an hour counts as waiting but not as ready.
        Dim Later As New clsChatMissed With {.ChatUID = "m2", .WantsCallback = True, .CallbackTime = Now.AddHours(1)}
        Missed.Dictionary.Add("m1", Plain)
        Missed.Dictionary.Add("m2", Later)
        Assert.Same(Plain, Missed.MissedChatFromChatUID("m1"))
        Assert.Null(Missed.MissedChatFromChatUID("m9"))
        ' Department and skills are joined with ", ".
        Assert.Equal("Sales, French", Plain.DepartmentAndSkills)
        ' With no country set, only the city is shown, with no separator.
        Assert.Equal("Lyon", Plain.CountryAndCity)
        Assert.True(Missed.AnyWaiting And Missed.AnyCallBacksWaiting)
        Assert.False(Missed.AnyCallBacksReady)
        Assert.Null(Missed.FirstCallbackNotNotified)

        Dim Due1 As New clsChatMissed With {.ChatUID = "m3", .WantsCallback = True, .CallbackTime = Now.AddMinutes(-1)}
        Dim Due2 As New clsChatMissed With {.ChatUID = "m4", .WantsCallback = True, .CallbackTime = Now.AddMinutes(-9)}
        Missed.Dictionary.Add("m3", Due1)
        Missed.Dictionary.Add("m4", Due2)
        Assert.True(Missed.AnyCallBacksReady)
        ' Of the two due callbacks, the one 9 minutes overdue comes before the one 1 minute
        ' overdue.
        Assert.Same(Due2, Missed.FirstCallbackNotNotified)
        Due2.NotificationSent = True
        Assert.Same(Due1, Missed.FirstCallbackNotNotified)
        ' Both NotificationSent and CallbackStarted take a callback out of
        ' FirstCallbackNotNotified.
        Due1.CallbackStarted = True
        Assert.Null(Missed.FirstCallbackNotNotified)

        Plain.ResponseStarted = True
        Later.CallbackStarted = True
        Due2.CallbackStarted = True
        ' All four are now handled: Plain by ResponseStarted, and the callbacks by CallbackStarted
        ' (Due1 was set above), so nothing counts as waiting or ready.
        Assert.False(Missed.AnyWaiting Or Missed.AnyCallBacksWaiting Or Missed.AnyCallBacksReady)
    End Sub
End Class
