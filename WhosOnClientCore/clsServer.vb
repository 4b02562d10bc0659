' The connection to the chat server and the model it keeps up to date: login, own status, operators and sites here, the transport in clsServer.Wire.vb; each further concern (chats, history) has its own partial file.
'
' THE WIRE. The chat server can't be had here and no file shows its format, so the core defines its own:
' - TCP to WhosOnServer, "host" or "host:port" (port DefaultPort, 8011, when none is given), directly or through the
'   proxy of FirewallType/FirewallHost/FirewallPort/FirewallUser/FirewallPass (HTTP CONNECT, SOCKS4, SOCKS4A, SOCKS5).
' - One message per line, UTF-8, ended by LF:   Name SP RequestId SP Payload
'   The payload is clsXML written with EmitSmall (no line breaks; clsXML escapes CR, LF and tab inside values) and
'   EmitBlankTags (so "", 0 and False are sent too); it may be empty. An object's element names are its property
'   names (read with ReadInto); a list is repeated item elements, e.g. <Operator>…</Operator><Operator>…</Operator>.
' - RequestId 0: a one-way message or a push from the server. RequestId > 0: a request; the server answers with a line
'   of the same name and id (Request blocks on it). A refused request answers <Error>text</Error>.
' - Login (request: AuthString, UserName, Password, DisplayName, Department, ClientVersion, Status, FocusOnChats,
'   Settings) answers <Error>, or <OpenIdUrl> (the operator signs in in a browser; OpenIdLogin <Token> then carries the
'   token from the browser's "?openid=" address and answers as Login), or <Server> (ServerBuild, Gateway…),
'   <Licence> (with <Capabilities>) and <MyUser> (with <Rights>). Then Ready (request): the server pushes the initial
'   lists, then answers. Logout (one-way) ends the session; so does closing the socket.
' - Client messages of this file: SetStatus, OperatorSetting (Name, Value), SetOtherStatus, Kick (request),
'   ChangePassword (request), Broadcast.
' - Pushes of this file: MyUser, OperatorList, Operator, OperatorLeft, Users, User, Departments, Skills, Sites, Site,
'   Message, ErrorMessage, SessionClosed (Reason; the server then closes the socket).
' - Another concern adds its commands with Send/Request and its pushes to PushHandlers in its Register…Handlers.
' - Chats (clsServer.Chats.vb; ChatUID, "^" & connection for an operator chat): GetVisitDetail, Invite, VisitorContact, BlockVisitor, StartChat, StartMonitor, RequestMonitor, AquireChat*, RecoverChat*, ChatMessage, ChatLink, ChatRead, ChatTyping, ChatTags, ChatTranslation, ChatWrapUp, ChatEvent, SendFile*, UploadFile, RequestFile*, RequestField*, TwoFactor*, SendTranscript, GetOperatorChatLines, Transfer*, EndChat, SoftCloseChat, LeaveChat, MissedChatResponse, GetVideoChatServer*, StartVideoChat*, EndVideoChat, GetRemoteSessionServer*, CallBackStart* (* request);
'   pushes Visitors, Visitor, VisitorLeft, VisitorsLeft, VisitDetail, Chats, Chat, ChatRemoved, ChatRequest, Notification, Line, ListenLine, LineValidated, Typing, Preview, Read, Survey, ChatVisitDetail, UploadComplete, OperatorChatLines, MissedChats, MissedChat, MissedChatRemoved.
' - History (clsServer.History.vb): PreviousChats*, PreviousChat*, VisitorChats*, DeleteChats, ChatSearch*, PreviousChatTranscript, Ticket, CannedResponses*,
'   CannedResponseAdd/Update/Delete*, DocumentSave/Info/Pin/Delete/Get*, DaySummary*, MonthSummary*, ReportResults*, VisitList*, VisitListDetail*, News*,
'   OperatorOptions, SuperAdmin, ServerStatus*, ServerLog*; pushes PreviousChat, ChatsDeleted, CannedResponses, Documents, Reports, WebServices,
'   ServerStatus, ServerLog. Documents and the visit-list web service are plain HTTP GETs on the addresses the server hands over (the stand-in's port).
Partial Public Class clsServer

    ''' <summary>Operator status values, as compared with MyConnectedUser.MyStatus, clsConnectedUser.Status and OperatorStatus.</summary>
    Public Enum opStatus
        Online = 0
        Busy = 1
        BRB = 2
        BeRightBack = 2
        Away = 3
        Offline = 4
        AwayDND = 5
    End Enum

    ''' <summary>Proxy kinds for FirewallType; the numbers are those of the settings (and of 002's FirewallTypes).</summary>
    Public Enum ProxyType
        ProxyNone = 0
        ProxyTunnel = 1
        ProxySOCKS4 = 2
        ProxySOCKS5 = 3
        ProxySOCKS4A = 10
    End Enum

    ''' <summary>Display texts; Shared because files importing clsServer use a bare TextStrings. Same object as Globals.TextStrings.</summary>
    Public Shared ReadOnly Property TextStrings As clsTextStrings
        Get
            Return Globals.TextStrings
        End Get
    End Property

    Public Sub New()
        ' Set first: model objects and client code reach the connection through Globals.ThisServer.
        Globals.ThisServer = Me
        ServerLicence = New clsServerLicence
        ServerStatus = New clsServerStatus
        MyConnectedUser = New clsConnectedMyUser
        Sites = New dctSites
        ChattingVisitors = New ChattingVisitors
        ClosedChats = New ChattingVisitors
        ConnectedUsers = New dctConnectedUsers
        ConnectedUserDepartments = New dctConnectedUserDepartments
        MissedChats = New dctMissedChats
        Users = New dctUsers
        UserSkills = New colUserSkills
        UserReports = New colUserReports
        UserUploadedFiles = New colUserUploadedFiles
        CannedResponses = New clsCannedResponses
        ChatSuggestions = New clsChatSuggestions
        NewsFeed = New clsNewsFeed
        RegisterSessionHandlers()
        RegisterChatHandlers()
        RegisterHistoryHandlers()
    End Sub

    ' Each further concern implements its own in its partial file (clsServer.Chats.vb, clsServer.History.vb): it adds
    ' its push handlers to PushHandlers and its per-session clearing to SessionResets. Unimplemented, a call compiles away.
    Partial Private Sub RegisterChatHandlers()
    End Sub

    Partial Private Sub RegisterHistoryHandlers()
    End Sub

    ''' <summary>Branding, URLs, gateway and mail server of the server; the branding is valid from construction.</summary>
    Public ReadOnly Property ServerLicence As clsServerLicence

    ''' <summary>What the server version supports; the same object as ServerLicence.Capabilities.</summary>
    Public ReadOnly Property Capabilities As clsCapabilities
        Get
            Return ServerLicence.Capabilities
        End Get
    End Property

    Public ReadOnly Property ServerStatus As clsServerStatus
    ''' <summary>This operator: one instance for the object's life (the client keeps a reference).</summary>
    Public ReadOnly Property MyConnectedUser As clsConnectedMyUser
    Public ReadOnly Property Sites As dctSites
    ''' <summary>Open chats, keyed by ChatUID (operator chats by "^" and the connection).</summary>
    Public ReadOnly Property ChattingVisitors As ChattingVisitors
    ''' <summary>Chats closed in this session; finished chats move here from ChattingVisitors.</summary>
    Public ReadOnly Property ClosedChats As ChattingVisitors
    Public ReadOnly Property ConnectedUsers As dctConnectedUsers
    Public ReadOnly Property ConnectedUserDepartments As dctConnectedUserDepartments
    Public ReadOnly Property MissedChats As dctMissedChats
    Public ReadOnly Property Users As dctUsers
    Public ReadOnly Property UserSkills As colUserSkills
    Public ReadOnly Property UserReports As colUserReports
    ''' <summary>Uploaded documents; the same collection as Globals.UserUploadedFiles.</summary>
    Public ReadOnly Property UserUploadedFiles As colUserUploadedFiles
    Public ReadOnly Property CannedResponses As clsCannedResponses
    Public ReadOnly Property ChatSuggestions As clsChatSuggestions
    Public ReadOnly Property NewsFeed As clsNewsFeed

    ' The gateway's addressing, which the login fills; clsSite.TrackingCode builds on it.
    ''' <summary>host[:port] of the gateway's SSL side.</summary>
    Public Property GatewayAddressSSL As String = ""
    ''' <summary>True when the gateway listens on ports 80/443, so pages may load it with their own scheme.</summary>
    Public Property GatewayUsingStandardPorts As Boolean
    ''' <summary>True when the gateway is reached at its external address (the client then checks the sites' tracking code).</summary>
    Public Property GatewayUsingExternalAddress As Boolean
    ''' <summary>The server's build, as the options show it.</summary>
    Public Property ServerBuild As String = ""

    ' Settings the client gives before Connect.
    ''' <summary>"host" or "host:port" of the chat server.</summary>
    Public Property WhosOnServer As String = ""
    Public Property WhosOnServerAuthString As String = ""
    Public Property ClientVersion As String = ""
    ''' <summary>Logs every message's name and id (received ones whole) to Trace.</summary>
    Public Property ClientCommandDebugLogEnabled As Boolean
    ''' <summary>Sent at login: the operator starts on the chats rather than the whole visitor list.</summary>
    Public Property FocusOnChats As Boolean
    Public Property OperatorStatusOnLogin As opStatus = opStatus.Online
    Public Property FirewallType As Integer = ProxyType.ProxyNone
    Public Property FirewallHost As String = ""
    Public Property FirewallPort As Integer
    Public Property FirewallUser As String = ""
    Public Property FirewallPass As String = ""

    ' State of the connection; the setters are the backing fields (_IsConnected…).
    Public ReadOnly Property IsConnected As Boolean
    ''' <summary>True when the link broke without the server ending the session (read in the Disconnected handler).</summary>
    Public ReadOnly Property ConnectionFailed As Boolean
    Public ReadOnly Property ConnectionFailedReason As String = ""
    ''' <summary>Why the last login failed; "" when it did not.</summary>
    Public ReadOnly Property LastErrorText As String = ""
    Public ReadOnly Property OpenIdStatus As Globals.OpenIdState = Globals.OpenIdState.None
    ''' <summary>The password of the current session (the change-password dialog checks against it).</summary>
    Public ReadOnly Property WhosOnServerPassword As String = ""
    Private LoginPassword As String = ""

    ' Operator settings: each setter sends the new value to the server while connected.
    Private mGreeting As String = ""
    Private mTransferMessage As String = ""
    Private mLanguage As String = ""
    Private mListenMode As Boolean
    Private mCacheDays As Integer

    Public Property OperatorGreeting As String
        Get
            Return mGreeting
        End Get
        Set(value As String)
            mGreeting = If(value, "")
            SendSetting("Greeting", mGreeting)
        End Set
    End Property

    Public Property OperatorTransferMessage As String
        Get
            Return mTransferMessage
        End Get
        Set(value As String)
            mTransferMessage = If(value, "")
            SendSetting("TransferMessage", mTransferMessage)
        End Set
    End Property

    ''' <summary>Language code of the operator, e.g. "en".</summary>
    Public Property OperatorLanguage As String
        Get
            Return mLanguage
        End Get
        Set(value As String)
            mLanguage = If(value, "")
            SendSetting("Language", mLanguage)
        End Set
    End Property

    ''' <summary>Supervisor listen mode: the server sends the lines of other operators' chats.</summary>
    Public Property OperatorListenMode As Boolean
        Get
            Return mListenMode
        End Get
        Set(value As Boolean)
            mListenMode = value
            SendSetting("ListenMode", value.ToString)
        End Set
    End Property

    Public Property OperatorToOperatorChatCacheDays As Integer
        Get
            Return mCacheDays
        End Get
        Set(value As Integer)
            mCacheDays = value
            SendSetting("CacheDays", value.ToString)
        End Set
    End Property

    ''' <summary>My status (an opStatus value); setting it tells the server, which answers with MyStatusChanged.</summary>
    Public Property OperatorStatus As Integer
        Get
            Return MyConnectedUser.MyStatus
        End Get
        Set(value As Integer)
            MyConnectedUser.MyStatus = value
            SendStatus()
        End Set
    End Property

    ''' <summary>My status message; setting it tells the server, like OperatorStatus.</summary>
    Public Property OperatorStatusDescription As String
        Get
            Return MyConnectedUser.MyStatusDescription
        End Get
        Set(value As String)
            MyConnectedUser.MyStatusDescription = If(value, "")
            SendStatus()
        End Set
    End Property

    ''' <summary>The main window's title: application, my name, and "(Invisible)" for an invisible operator.</summary>
    Public ReadOnly Property WindowTitle As String
        Get
            If Not IsConnected Then Return ServerLicence.AppTitle
            Return ServerLicence.AppTitle & " - " & MyConnectedUser.MyName & If(MyConnectedUser.Rights.Invisible, " (Invisible)", "")
        End Get
    End Property

    Public Event Connected(sender As Object, e As EventArgs)
    Public Event Disconnected(sender As Object, e As EventArgs)
    Public Event ServerClosedSession(sender As Object, e As EventArgs)
    Public Event OpenIdState(sender As Object, e As clsOpenIdStatus)
    Public Event MyUserUpdated(sender As Object, e As EventArgs)
    Public Event MyStatusChanged(sender As Object, e As Integer)
    Public Event UserMessageReceived(sender As Object, e As String)
    Public Event UserErrorMessageReceived(sender As Object, e As String)
    Public Event RunTimeError(sender As Object, e As String)
    Public Event AllSitesUpdated(sender As Object, e As EventArgs)
    Public Event SiteUpdated(sender As Object, e As clsSite)
    Public Event ConnectedUsersUpdated(sender As Object, e As EventArgs)
    Public Event ConnectedUserUpdated(sender As Object, e As clsConnectedUser)
    ''' <summary>e = the UserName of the operator who left.</summary>
    Public Event ConnectedUserRemoved(sender As Object, e As String)
    Public Event UsersUpdated(sender As Object, e As EventArgs)
    Public Event UserUpdated(sender As Object, e As clsUser)

    ''' <summary>
    ''' Opens the link and logs in; blocking (the client calls it on a worker thread). True once the licence,
    ''' capabilities and my user are filled, Connected is raised and the initial lists are in; also True when the server
    ''' asked for an OpenID sign-in (OpenIdState Redirect; ConnectCompleteOpenId finishes). False with LastErrorText.
    ''' </summary>
    Public Function Connect(ByVal Server As String, ByVal AuthString As String, ByVal UserName As String, ByVal Password As String, ByVal DisplayName As String, ByVal Department As String) As Boolean
        DropLink()
        ResetSession()
        If Not OpenLink(Server) Then Return False
        LoginPassword = If(Password, "")
        Dim X As clsXML = NewPayload()
        X.Append(If(AuthString, ""), "AuthString")
        X.Append(If(UserName, ""), "UserName")
        X.Append(LoginPassword, "Password")
        X.Append(If(DisplayName, ""), "DisplayName")
        X.Append(If(Department, ""), "Department")
        X.Append(ClientVersion, "ClientVersion")
        X.Append(CInt(OperatorStatusOnLogin), "Status")
        X.Append(FocusOnChats, "FocusOnChats")
        X.XMLSectionStart("Settings")
        X.Append(mGreeting, "Greeting")
        X.Append(mTransferMessage, "TransferMessage")
        X.Append(mLanguage, "Language")
        X.Append(mListenMode.ToString, "ListenMode")
        X.Append(mCacheDays.ToString, "CacheDays")
        X.XMLSectionEnd("Settings")
        Return CompleteLogin(Request("Login", X))
    End Function

    ''' <summary>The login after the operator was authorised outside (OpenIdStatus SelfHostedAuthorized): as Connect.</summary>
    Public Function ConnectCompleteLogin(ByVal Server As String, ByVal AuthString As String, ByVal UserName As String, ByVal Password As String, ByVal DisplayName As String, ByVal Department As String) As Boolean
        Return Connect(Server, AuthString, UserName, Password, DisplayName, Department)
    End Function

    ''' <summary>Finishes an OpenID login on the link Connect left open, with the token of the browser's "?openid=" address.</summary>
    Public Function ConnectCompleteOpenId(ByVal Url As String) As Boolean
        Dim At As Integer = If(Url, "").IndexOf("openid=", StringComparison.OrdinalIgnoreCase)
        Dim X As clsXML = NewPayload()
        X.Append(If(At < 0, "", Uri.UnescapeDataString(Url.Substring(At + 7).Split("&"c, "#"c)(0))), "Token")
        If Link Is Nothing Then
            _LastErrorText = "The sign-in took too long; please log in again."
        ElseIf CompleteLogin(Request("OpenIdLogin", X)) AndAlso IsConnected Then
            Return True
        End If
        SetOpenIdState(Globals.OpenIdState.Failed, "")
        Return False
    End Function

    ' The answer to Login or OpenIdLogin.
    Private Function CompleteLogin(ByVal Reply As clsXML) As Boolean
        Dim Err As String = ReplyError(Reply)
        If Err.Length > 0 Then
            _LastErrorText = Err
            DropLink()
            Return False
        End If
        Dim P As String = Reply.XML
        If Element(P, "OpenIdUrl") IsNot Nothing Then
            ' True: the login goes on in the browser, which a failed login would cover with the login view.
            SetOpenIdState(Globals.OpenIdState.Redirect, ValueOf(Of String)(P, "OpenIdUrl"))
            Return True
        End If
        ReadInto(Me, Element(P, "Server"))
        ReadInto(ServerLicence, Element(P, "Licence"))
        ReadInto(MyConnectedUser, Element(P, "MyUser"))
        _WhosOnServerPassword = LoginPassword
        _OpenIdStatus = Globals.OpenIdState.None
        _IsConnected = True
        RaiseOnUiThread(Sub() RaiseEvent Connected(Me, EventArgs.Empty))
        RaiseOnUiThread(Sub() RaiseEvent MyUserUpdated(Me, EventArgs.Empty))
        ' The server pushes the initial lists before it answers Ready, so they are handled (or queued ahead of the
        ' caller's continuation on the UI thread) when Connect returns.
        Request("Ready", Nothing)
        Return IsConnected
    End Function

    Private Sub SetOpenIdState(ByVal State As Globals.OpenIdState, ByVal Url As String)
        _OpenIdStatus = State
        Dim E As New clsOpenIdStatus With {.State = State, .Url = Url}
        RaiseOnUiThread(Sub() RaiseEvent OpenIdState(Me, E))
    End Sub

    ''' <summary>Logs out and closes the link; Disconnected follows when a session was on. The object serves the next Connect.</summary>
    ''' <param name="IsShutdown">True when the client shuts down; the logout is the same.</param>
    Public Sub Disconnect(ByVal IsShutdown As Boolean)
        If Not DropLink() Then Return
        _ConnectionFailed = False
        _ConnectionFailedReason = ""
        RaiseOnUiThread(Sub() RaiseEvent Disconnected(Me, EventArgs.Empty))
    End Sub

    ' A new login starts from an empty session; the objects stay the same instances (the client keeps references).
    Private Sub ResetSession()
        _LastErrorText = ""
        _ConnectionFailed = False
        _ConnectionFailedReason = ""
        _OpenIdStatus = Globals.OpenIdState.None
        ResetToDefaults(ServerLicence)
        ResetToDefaults(ServerLicence.Capabilities)
        ResetToDefaults(MyConnectedUser)
        ServerBuild = ""
        GatewayAddressSSL = ""
        GatewayUsingExternalAddress = False
        GatewayUsingStandardPorts = False
        Sites.Dictionary.Clear()
        ConnectedUsers.Dictionary.Clear()
        ConnectedUserDepartments.Dictionary.Clear()
        Users.Dictionary.Clear()
        UserSkills.Clear()
        For Each Reset As Action In SessionResets
            Reset()
        Next
    End Sub

    Private Shared Sub ResetToDefaults(ByVal Target As Object)
        Dim Fresh As Object = Activator.CreateInstance(Target.GetType)
        For Each P As Reflection.PropertyInfo In Target.GetType.GetProperties
            If P.CanWrite AndAlso P.GetIndexParameters.Length = 0 Then P.SetValue(Target, P.GetValue(Fresh))
        Next
    End Sub

    ''' <summary>Raises RunTimeError (on the UI thread) for an error the core reports through Globals.SystemError.</summary>
    Friend Sub ReportRunTimeError(ByVal Text As String)
        RaiseOnUiThread(Sub() RaiseEvent RunTimeError(Me, Text))
    End Sub

    Private Sub SendStatus()
        Dim X As clsXML = NewPayload()
        X.Append(MyConnectedUser.MyStatus, "Status")
        X.Append(MyConnectedUser.MyStatusDescription, "StatusDescription")
        Send("SetStatus", X)
    End Sub

    Private Sub SendSetting(ByVal Name As String, ByVal Value As String)
        If Not IsConnected Then Return
        Dim X As clsXML = NewPayload()
        X.Append(Name, "Name")
        X.Append(Value, "Value")
        Send("OperatorSetting", X)
    End Sub

    ''' <summary>Sets another operator's status (supervisors); every operator sees the change, that one as MyStatusChanged.</summary>
    Public Sub SetOtherOperatorStatus(ByVal Op As clsConnectedUser, ByVal Status As opStatus)
        Dim X As clsXML = NewPayload()
        X.Append(Op.Connection, "Connection")
        X.Append(CInt(Status), "Status")
        Send("SetOtherStatus", X)
    End Sub

    ''' <summary>Logs another operator out (supervisors); blocking. True when the server did; ConnectedUserRemoved follows.</summary>
    Public Function KickOtherOperator(ByVal Op As clsConnectedUser) As Boolean
        Dim X As clsXML = NewPayload()
        X.Append(Op.Connection, "Connection")
        Return Ask("Kick", X) IsNot Nothing
    End Function

    ''' <summary>Changes my password; the outcome comes as UserMessageReceived or UserErrorMessageReceived.</summary>
    Public Sub OperatorChangePassword(ByVal CurrentPassword As String, ByVal NewPassword As String)
        Dim X As clsXML = NewPayload()
        X.Append(CurrentPassword, "CurrentPassword")
        X.Append(NewPassword, "NewPassword")
        If Ask("ChangePassword", X) IsNot Nothing Then _WhosOnServerPassword = NewPassword
    End Sub

    ''' <summary>Sends a message to every connected operator; it arrives as UserMessageReceived.</summary>
    Public Sub SendBroadcastMessage(ByVal Text As String)
        Dim X As clsXML = NewPayload()
        X.Append(Text, "Text")
        Send("Broadcast", X)
    End Sub

    ' A request whose refusal is shown to the operator in the message bar: its reply, or Nothing when refused.
    Private Function Ask(ByVal Command As String, ByVal X As clsXML) As clsXML
        Dim Reply As clsXML = Request(Command, X)
        Dim Err As String = ReplyError(Reply)
        If Err.Length = 0 Then Return Reply
        RaiseOnUiThread(Sub() RaiseEvent UserErrorMessageReceived(Me, Err))
        Return Nothing
    End Function

    Private Sub RegisterSessionHandlers()
        PushHandlers("MyUser") = AddressOf OnMyUser
        PushHandlers("OperatorList") = AddressOf OnOperatorList
        PushHandlers("Operator") = AddressOf OnOperator
        PushHandlers("OperatorLeft") = AddressOf OnOperatorLeft
        PushHandlers("Users") = AddressOf OnUsers
        PushHandlers("User") = AddressOf OnUser
        PushHandlers("Departments") = AddressOf OnDepartments
        PushHandlers("Skills") = AddressOf OnSkills
        PushHandlers("Sites") = AddressOf OnSites
        PushHandlers("Site") = AddressOf OnSite
        PushHandlers("Message") = Sub(X) RaiseEvent UserMessageReceived(Me, ValueOf(Of String)(X.XML, "Text"))
        PushHandlers("ErrorMessage") = Sub(X) RaiseEvent UserErrorMessageReceived(Me, ValueOf(Of String)(X.XML, "Text"))
        PushHandlers("SessionClosed") = AddressOf OnSessionClosed
    End Sub

    ' The items of a list payload, e.g. each <Operator> of OperatorList.
    Private Shared Function Items(ByVal X As clsXML, ByVal ItemName As String) As IEnumerable(Of String)
        Return Elements(X.XML).Where(Function(E) E.Key = ItemName).Select(Function(E) E.Value)
    End Function

    ' A whole list replaces the held one: Update updates (or adds) each item and gives its key; the held entries the
    ' list leaves out are dropped.
    Private Shared Sub ReplaceAll(Of TKey, TValue)(ByVal Held As Dictionary(Of TKey, TValue), ByVal X As clsXML, ByVal ItemName As String, ByVal Update As Func(Of String, TKey))
        Dim Listed As New HashSet(Of TKey)(Items(X, ItemName).Select(Update), Held.Comparer)
        For Each Gone As TKey In Held.Keys.Where(Function(K) Not Listed.Contains(K)).ToList
            Held.Remove(Gone)
        Next
    End Sub

    Private Sub OnMyUser(ByVal X As clsXML)
        ReadInto(MyConnectedUser, X.XML)
        RaiseEvent MyUserUpdated(Me, EventArgs.Empty)
    End Sub

    ' Updates the held operator of that connection, or adds one.
    Private Function UpdateOperator(ByVal Payload As String) As clsConnectedUser
        Dim Connection As Integer = ValueOf(Of Integer)(Payload, "Connection")
        Dim U As clsConnectedUser = ConnectedUsers.ConnectedUserFromConnection(Connection)
        If U Is Nothing Then
            U = New clsConnectedUser
            ConnectedUsers.Dictionary(Connection) = U
        End If
        ReadInto(U, Payload)
        U.User = Users.UserForUsername(U.UserName)
        Return U
    End Function

    Private Sub OnOperatorList(ByVal X As clsXML)
        ReplaceAll(ConnectedUsers.Dictionary, X, "Operator", Function(P) UpdateOperator(P).Connection)
        RaiseEvent ConnectedUsersUpdated(Me, EventArgs.Empty)
    End Sub

    ' One operator joined or changed; when it is me, my own status follows.
    Private Sub OnOperator(ByVal X As clsXML)
        Dim U As clsConnectedUser = UpdateOperator(X.XML)
        RaiseEvent ConnectedUserUpdated(Me, U)
        If U.Connection <> MyConnectedUser.MyConnection Then Return
        MyConnectedUser.MyStatus = U.Status
        MyConnectedUser.MyStatusDescription = U.StatusDescription
        RaiseEvent MyStatusChanged(Me, U.Status)
    End Sub

    Private Sub OnOperatorLeft(ByVal X As clsXML)
        ConnectedUsers.Dictionary.Remove(ValueOf(Of Integer)(X.XML, "Connection"))
        RaiseEvent ConnectedUserRemoved(Me, ValueOf(Of String)(X.XML, "UserName"))
    End Sub

    Private Function UpdateUser(ByVal Payload As String) As clsUser
        Dim UserName As String = ValueOf(Of String)(Payload, "UserName")
        Dim U As clsUser = Users.UserForUsername(UserName)
        If U Is Nothing Then
            U = New clsUser
            Users.Dictionary(UserName) = U
        End If
        ReadInto(U, Payload)
        For Each C As clsConnectedUser In ConnectedUsers.Dictionary.Values
            If String.Equals(C.UserName, UserName, StringComparison.OrdinalIgnoreCase) Then C.User = U
        Next
        Return U
    End Function

    Private Sub OnUsers(ByVal X As clsXML)
        ReplaceAll(Users.Dictionary, X, "User", Function(P) UpdateUser(P).UserName)
        RaiseEvent UsersUpdated(Me, EventArgs.Empty)
    End Sub

    Private Sub OnUser(ByVal X As clsXML)
        RaiseEvent UserUpdated(Me, UpdateUser(X.XML))
    End Sub

    ' Departments and skills change with the operators' presence; the operator events that come with it redraw them.
    Private Sub OnDepartments(ByVal X As clsXML)
        For Each Payload As String In Items(X, "Department")
            Dim D As clsConnectedUserDepartment = ConnectedUserDepartments.DepartmentForName(ValueOf(Of String)(Payload, "DepartmentName"))
            If D Is Nothing Then D = New clsConnectedUserDepartment
            ReadInto(D, Payload)
            ConnectedUserDepartments.Add(D)
        Next
    End Sub

    Private Sub OnSkills(ByVal X As clsXML)
        For Each Payload As String In Items(X, "Skill")
            Dim S As clsSkill = UserSkills.SkillFromID(ValueOf(Of String)(Payload, "ID"))
            If S IsNot Nothing Then
                ReadInto(S, Payload)
            Else
                S = New clsSkill
                ReadInto(S, Payload)
                UserSkills.Add(S)
            End If
        Next
    End Sub

    ' Updates the held site of that key, or adds one, and marks it for redrawing.
    Private Function UpdateSite(ByVal Payload As String) As clsSite
        Dim Key As String = ValueOf(Of String)(Payload, "SiteKey")
        Dim S As clsSite = Sites(Key)
        If S Is Nothing Then
            S = New clsSite
            Sites.Dictionary(Key) = S
        End If
        ReadInto(S, Payload)
        S.ISDirty = True
        Return S
    End Function

    Private Sub OnSites(ByVal X As clsXML)
        ReplaceAll(Sites.Dictionary, X, "Site", Function(P) UpdateSite(P).SiteKey)
        RaiseEvent AllSitesUpdated(Me, EventArgs.Empty)
    End Sub

    Private Sub OnSite(ByVal X As clsXML)
        RaiseEvent SiteUpdated(Me, UpdateSite(X.XML))
    End Sub

    ' The server ends the session; the link's close that follows raises Disconnected, not as a failure.
    Private Sub OnSessionClosed(ByVal X As clsXML)
        _LastErrorText = ValueOf(Of String)(X.XML, "Reason")
        RaiseEvent ServerClosedSession(Me, EventArgs.Empty)
    End Sub

End Class
