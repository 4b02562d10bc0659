' One open chat (with a visitor, or with another operator) and the client's view state of it (clsServer.ChattingVisitors).
Imports System.IO

Public Class clsChattingVisitor
    ''' <summary>What a notification link stands for: a chat of mine or one to monitor.</summary>
    Public Enum eChatType
        ChatWithMe
        Monitoring
    End Enum

    Private _TalkingToConnection As Integer
    Private _HasTalkedToMe As Boolean

    Public ReadOnly Property MyServer As clsServer
    Public Property Site As clsSite
    Public Property Chat As clsChat
    ''' <summary>The chat's key in ChattingVisitors ("^" &amp; connection for an operator chat).</summary>
    Public Property ChatUID As String = ""
    ''' <summary>The visitor's connection, or the other operator's for an operator chat.</summary>
    Public Property Connection As Integer
    ''' <summary>When the chat request came in, in the site's time (as CurrentTime).</summary>
    Public Property StartDate As Date
    Public Property VisitorName As String = ""
    Public Property VisitorUsername As String = ""
    Public Property IPAddress As String = ""
    Public Property Language As String = ""
    Public Property Location As String = ""
    Public Property LocationCity As String = ""
    Public Property LocationCountry As String = ""
    Public Property LocationOrganization As String = ""
    Public Property State As String = ""
    ''' <summary>The channel the visitor came through ("" or "web" for the website).</summary>
    Public Property Channel As String = ""
    ''' <summary>An asynchronous chat, which can be recovered after it closed.</summary>
    Public Property IsAsync As Boolean
    Public Property CurrentPageURL As String = ""
    ''' <summary>The department the visitor asked for.</summary>
    Public Property Department As String = ""
    ''' <summary>Comma-separated IDs of the skills the chat needs.</summary>
    Public Property RequiredSkillIDs As String = ""
    ''' <summary>Text the client puts in the chat box after taking the chat over.</summary>
    Public Property Greeting As String = ""
    Public Property LastUploadedFile As String = ""
    Public Property ChatDownloadURL As String = ""
    Public Property QueuePosition As Integer
    Public Property SentimentScore As Integer
    Public Property SentimentScoreServer As Integer
    Public Property Notified30 As Boolean
    Public Property Notified60 As Boolean
    Public Property TalkingToName As String = ""
    Public Property TalkingToBot As Boolean
    Public Property IsAutoAccepted As Boolean
    Public Property MonitoredBy As String = ""
    Public Property MonitoredByName As String = ""
    Public Property IsRemoved As Boolean
    Public Property IsSoftClosed As Boolean
    Public Property IsTransferred As Boolean
    Public Property IsOtherOperator As Boolean
    Public Property IsOtherOperatorUsername As String = ""
    Public Property IsOtherOperatorLowestLineID As Integer
    Public Property IsOtherOperatorLoadedAllLines As Boolean
    Public Property IsOtherOperatorLoadNotAvailable As Boolean
    Public Property OperatorInLineChatActive As Boolean
    Public Property OperatorInLineChatWith As clsChattingVisitor
    Public Property ChatListenLines As List(Of clsChatLine)
    Public Property ChatListenSurvey As clsChatSurvey
    Public Property ContactName As String = ""
    Public Property ContactFirstName As String = ""
    Public Property ContactSurname As String = ""
    Public Property ContactEmail As String = ""
    Public Property ContactTelephone As String = ""
    Public Property ContactCompany As String = ""
    Public Property ContactStreet As String = ""
    Public Property ContactCity As String = ""
    Public Property ContactPostCode As String = ""
    Public Property ContactCountry As String = ""
    Public Property ContactWeb As String = ""
    Public Property ContactGravitarURL As String = ""
    Public Property ContactGravitarFileName As String = ""
    Public Property ContactGravitarRequested As Boolean
    Public Property ContactGravitarExists As Boolean
    Public Property CannedResponsesOpen As Boolean
    Public Property CannedSearchText As List(Of String)
    Public Property ChatSearchText As String = ""
    Public Property CRMTabActive As Boolean
    Public Property CRMURL As String = ""
    Public Property CustomTabActive As Boolean
    Public Property CustomTabTitle As String = ""
    Public Property CustomTabURL As String = ""
    Public Property VideoChatActive As Boolean
    Public Property VideoChatURL As String = ""
    Public Property Office365Saved As Boolean
    Public Property PreviousChats As dctPreviousChats
    Public Property PreviousChatsRequested As Boolean

    Public Sub New(Server As clsServer)
        MyServer = Server
        Chat = New clsChat(Server)
        ChatListenLines = New List(Of clsChatLine)
        ChatListenSurvey = New clsChatSurvey
        CannedSearchText = New List(Of String)
        PreviousChats = New dctPreviousChats
    End Sub

    ''' <summary>The operator's connection the chat is with; 0 while nobody has taken it.</summary>
    Public Property TalkingToConnection As Integer
        Get
            Return _TalkingToConnection
        End Get
        Set(value As Integer)
            _TalkingToConnection = value
            ' Remembered, so that a chat I handed on still counts as one I talked in.
            If IsMe(value) Then _HasTalkedToMe = True
        End Set
    End Property

    ''' <summary>The chat is with the logged-in operator.</summary>
    Public ReadOnly Property TalkingToMe As Boolean
        Get
            Return IsMe(_TalkingToConnection)
        End Get
    End Property

    ''' <summary>The chat is or was with the logged-in operator.</summary>
    Public ReadOnly Property HasTalkedToMe As Boolean
        Get
            Return _HasTalkedToMe Or TalkingToMe
        End Get
    End Property

    Public ReadOnly Property MonitoredByMe As Boolean
        Get
            Return Chat.IsMonitoredByMe
        End Get
    End Property

    ''' <summary>An open visitor chat of someone else (or nobody yet) that a supervisor or team leader may monitor, or monitors already (the client then shows it again).</summary>
    Public ReadOnly Property CanMonitor As Boolean
        Get
            If IsOtherOperator Or IsRemoved Or Not Chat.IsActive Then Return False
            If TalkingToMe Or MyServer Is Nothing Then Return False
            Dim Rights As clsUserRights = MyServer.MyConnectedUser.Rights
            Return Rights.Supervisor Or Rights.TeamLeader Or Rights.Admin
        End Get
    End Property

    Public ReadOnly Property SiteName As String
        Get
            Return If(Site Is Nothing, "", Site.SiteName)
        End Get
    End Property

    Public ReadOnly Property Domain As String
        Get
            Return If(Site Is Nothing, "", Site.Domain)
        End Get
    End Property

    ''' <summary>The site's time now (the local time for an operator chat); the time stamp of lines made here.</summary>
    Public ReadOnly Property CurrentTime As Date
        Get
            Return If(Site Is Nothing, Now, Site.SiteCurrentTime)
        End Get
    End Property

    ''' <summary>The chat came through a messaging channel rather than the website.</summary>
    Public ReadOnly Property ChannelIsAsync As Boolean
        Get
            Return Not Globals.ChannelIsEmptyOrDefault(Channel)
        End Get
    End Property

    ''' <summary>The heading of the chat: the visitor's name, else the contact name, else the word for a visitor.</summary>
    Public ReadOnly Property Title As String
        Get
            If VisitorName.Length > 0 Then Return VisitorName
            If ContactName.Length > 0 Then Return ContactName
            Return Globals.TextStrings.Visitor
        End Get
    End Property

    ''' <summary>Avatar text: the first letters of the first and last word of the Title, upper case.</summary>
    Public ReadOnly Property Initials As String
        Get
            Dim Words() As String = Title.Split(New Char() {" "c, "."c, "-"c, "_"c}, StringSplitOptions.RemoveEmptyEntries)
            If Words.Length = 0 Then Return ""
            Dim Result As String = Words(0).Substring(0, 1)
            If Words.Length > 1 Then Result &= Words(Words.Length - 1).Substring(0, 1)
            Return Result.ToUpper
        End Get
    End Property

    ''' <summary>Seconds since the chat request came in.</summary>
    Public ReadOnly Property WaitedForSeconds As Integer
        Get
            If StartDate = Date.MinValue Then Return 0
            Return Math.Max(0, CInt((CurrentTime - StartDate).TotalSeconds))
        End Get
    End Property

    Public ReadOnly Property WaitedFor As String
        Get
            Return Globals.DurationFromSeconds(WaitedForSeconds)
        End Get
    End Property

    ''' <summary>Where the chat stands, in the TextStrings: closed/missed/waiting for wrap-up, queued, waiting, monitoring, chatting, or chatting to another operator.</summary>
    Public ReadOnly Property ChatStatusDescription As String
        Get
            Dim T As clsTextStrings = Globals.TextStrings
            If Chat.IsClosed Or Not Chat.IsActive Then
                If Chat.IsWaitingForWrapUp Then Return T.WaitingForWrapUp
                Return If(Chat.HasStartedChatting, T.Closed, T.Missed)
            End If
            If _TalkingToConnection = 0 Then Return If(QueuePosition > 0, T.Queued, T.Waiting)
            If Chat.IsMonitoredByMe Then Return T.Monitoring
            If TalkingToMe Then Return T.Chatting
            Return T.ChattingTo.Replace("%VALUE%", TalkingToName)
        End Get
    End Property

    ''' <summary>The department and the names of the required skills.</summary>
    Public ReadOnly Property DepartmentAndSkills As String
        Get
            Return Globals.DepartmentAndSkillNames(Department, RequiredSkillIDs)
        End Get
    End Property

    Public ReadOnly Property RequiredSkillsList As List(Of String)
        Get
            Return RequiredSkillIDs.Split(","c).Select(Function(S) S.Trim).Where(Function(S) S.Length > 0).ToList
        End Get
    End Property

    ''' <summary>The chat's last line; Nothing when it has none.</summary>
    Public ReadOnly Property LastChatLine As clsChatLine
        Get
            Return Chat.ChatLines.LastOrDefault
        End Get
    End Property

    ''' <summary>The last line of the supervisor's listen view; Nothing when none.</summary>
    Public ReadOnly Property LastListenLine As clsChatLine
        Get
            Return ChatListenLines.LastOrDefault
        End Get
    End Property

    ''' <summary>The text of the last line, "" when none.</summary>
    Public ReadOnly Property LastMessage As String
        Get
            Dim L As clsChatLine = LastChatLine
            Return If(L Is Nothing, "", L.Text)
        End Get
    End Property

    ''' <summary>A file name (no folder, no extension) for the transcript: domain, visitor and start time.</summary>
    Public ReadOnly Property TranscriptFileName As String
        Get
            Dim Name As String = "Chat " & If(Site Is Nothing, "", Site.DomainForFile & " ") & Title & " " & StartDate.ToString("yyyy-MM-dd HHmm")
            For Each C As Char In Path.GetInvalidFileNameChars.Concat("\/:*?""<>|")
                Name = Name.Replace(C, "_"c)
            Next
            Return Name
        End Get
    End Property

    ''' <summary>"Chat with &lt;visitor&gt;" (TextStrings.ChatWith), the site name and the start date, for mails of the transcript.</summary>
    Public ReadOnly Property TranscriptSubject As String
        Get
            Dim Subject As String = Globals.TextStrings.ChatWith.Replace("%VALUE%", Title)
            If SiteName.Length > 0 Then Subject &= " - " & SiteName
            Return Subject & " - " & StartDate.ToString("g")
        End Get
    End Property

    ''' <summary>
    ''' Fills the placeholders {name}, {ip}, {username}, {domain}, {sitekey}, {chatuid}, {email},
    ''' {operatorname} and {operatorusername} (any case) from this chat, as in wrap-up links.
    ''' </summary>
    Public Function ChatTextReplacements(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Text = clsChat.ReplaceAny(Text, "{name}", VisitorName)
        Text = clsChat.ReplaceAny(Text, "{ip}", IPAddress)
        Text = clsChat.ReplaceAny(Text, "{username}", VisitorUsername)
        Text = clsChat.ReplaceAny(Text, "{domain}", Domain)
        Text = clsChat.ReplaceAny(Text, "{sitekey}", If(Site Is Nothing, "", Site.SiteKey))
        Text = clsChat.ReplaceAny(Text, "{chatuid}", ChatUID)
        Text = clsChat.ReplaceAny(Text, "{email}", If(ContactEmail.Length > 0, ContactEmail, Chat.EmailAddress))
        Return clsChat.OperatorReplacements(Text, MyServer)
    End Function

    ''' <summary>List filter: the text (case-insensitive) occurs in the visitor's name, contact details, location, site, operator or chat lines; "" matches all.</summary>
    Public Function Contains(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return True
        For Each Field As String In {VisitorName, VisitorUsername, ContactName, ContactEmail, ContactTelephone, ContactCompany, IPAddress, Location, LocationCity, LocationCountry, SiteName, Domain, TalkingToName, Department}
            If Globals.TextContains(Field, Text) Then Return True
        Next
        Return Chat.ChatLines.Any(Function(L) Globals.TextContains(L.Text, Text))
    End Function

    Private Function IsMe(Connection As Integer) As Boolean
        Return Connection > 0 AndAlso MyServer IsNot Nothing AndAlso Connection = MyServer.MyConnectedUser.MyConnection
    End Function
End Class
