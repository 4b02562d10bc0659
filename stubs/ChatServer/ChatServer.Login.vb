' Stand-in for the chat server, which can't be had here: login and OpenID sign-in, status, operators, users, departments, skills, sites and messages.
Imports System.IO
Imports System.Text
Imports WhosOnClientCore
Imports WhosOnClientCore.clsServer

Partial Public Class clsChatServer
    ' Raw payload blocks of the data file, sent as they are.
    Private Licence As String = ""
    Private ServerInfo As String = ""
    Friend ReadOnly Accounts As New List(Of clsAccount)
    Private ReadOnly Departments As New List(Of String)
    ''' <summary>The skills as raw payload by ID, in data-file order.</summary>
    Private ReadOnly Skills As New Dictionary(Of String, String)
    ''' <summary>The sites as raw payload by SiteKey, in data-file order.</summary>
    Friend ReadOnly Sites As New Dictionary(Of String, String)
    Private NextConnection As Integer
    ' OpenID tokens whose sign-in page the browser has opened.
    Private ReadOnly SignedInTokens As New HashSet(Of String)

    Private Sub RegisterLoginCommands()
        Licence = If(Element(Data, "Licence"), "")
        ServerInfo = If(Element(Data, "Server"), "")
        For Each E As KeyValuePair(Of String, String) In Elements(Element(Data, "Departments"))
            Departments.Add(CStr(Decode(E.Value, GetType(String))))
        Next
        For Each E As KeyValuePair(Of String, String) In Elements(Element(Data, "Skills"))
            Skills(ValueOf(Of String)(E.Value, "ID")) = E.Value
        Next
        For Each E As KeyValuePair(Of String, String) In Elements(Element(Data, "Users"))
            Dim A As New clsAccount With {.RightsXml = If(Element(E.Value, "Rights"), ""), .OptionsXml = If(Element(E.Value, "Options"), "")}
            ReadInto(A, E.Value)
            Accounts.Add(A)
        Next
        For Each E As KeyValuePair(Of String, String) In Elements(Element(Data, "Sites"))
            Sites(ValueOf(Of String)(E.Value, "SiteKey")) = E.Value
        Next
        OpenCommands.UnionWith({"Login", "OpenIdLogin"})
        Commands("Login") = AddressOf Login
        Commands("OpenIdLogin") = AddressOf OpenIdLogin
        Commands("Ready") = AddressOf Ready
        Commands("Logout") = AddressOf Logout
        Commands("SetStatus") = AddressOf SetStatus
        Commands("OperatorSetting") = AddressOf OperatorSetting
        Commands("SetOtherStatus") = AddressOf SetOtherStatus
        Commands("Kick") = AddressOf Kick
        Commands("ChangePassword") = AddressOf ChangePassword
        Commands("Broadcast") = AddressOf Broadcast
        SessionEndSteps.Add(AddressOf OperatorLeft)
    End Sub

    Private Function Login(ByVal S As clsSession, ByVal P As String) As String
        Dim UserName As String = ValueOf(Of String)(P, "UserName")
        Dim A As clsAccount = Accounts.FirstOrDefault(Function(X) String.Equals(X.UserName, UserName, StringComparison.OrdinalIgnoreCase))
        If A IsNot Nothing AndAlso A.OpenId Then
            ' The operator signs in on the page in the browser; the login waits on this connection.
            S.OpenIdToken = Guid.NewGuid.ToString("N")
            S.OpenIdAccount = A
            S.OpenIdLogin = P
            Return PayloadOf("OpenIdUrl", "http://" & Listener.LocalEndpoint.ToString & "/openid?state=" & S.OpenIdToken)
        End If
        If A Is Nothing OrElse A.Password <> ValueOf(Of String)(P, "Password") Then Return ErrorReply("Unknown user name or wrong password.")
        Return LogIn(S, A, P)
    End Function

    Private Function OpenIdLogin(ByVal S As clsSession, ByVal P As String) As String
        Dim Token As String = ValueOf(Of String)(P, "Token")
        If Token.Length = 0 OrElse Token <> S.OpenIdToken OrElse Not SignedInTokens.Remove(Token) Then Return ErrorReply("The OpenID sign-in was not completed.")
        Return LogIn(S, S.OpenIdAccount, S.OpenIdLogin)
    End Function

    ' The OpenID pages: the sign-in page signs in at once and sends the browser on to the address the client waits for ("?openid=").
    Private Sub ServeSignInPage(ByVal S As clsSession, ByVal RequestLine As String, ByVal Reader As StreamReader)
        Do
        Loop Until String.IsNullOrEmpty(Reader.ReadLine)
        Dim Target As String = RequestLine.Split(" "c)(1)
        ' The documents and the visit-list web service share the port (ChatServer.History.vb).
        If ServeHistoryPage(S, Target) Then Return
        Dim Head As String = "HTTP/1.1 200 OK"
        If Target.StartsWith("/openid?state=") Then
            Dim Token As String = Target.Substring(14)
            SyncLock StateLock
                SignedInTokens.Add(Token)
            End SyncLock
            Head = "HTTP/1.1 302 Found" & vbCrLf & "Location: http://" & Listener.LocalEndpoint.ToString & "/signed-in?openid=" & Token
        End If
        Dim Body As String = "Signed in. The client carries on."
        Dim Answer() As Byte = Encoding.ASCII.GetBytes(Head & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & Body.Length.ToString & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & Body)
        S.Client.GetStream.Write(Answer, 0, Answer.Length)
    End Sub

    Private Function LogIn(ByVal S As clsSession, ByVal A As clsAccount, ByVal P As String) As String
        ' One session per user: a second login ends the first.
        For Each Old As clsSession In Sessions.Where(Function(X) X.LoggedIn AndAlso X.Account Is A).ToList
            EndSession(Old, "You have logged in from another place.")
        Next
        NextConnection += 1
        S.Connection = NextConnection
        S.Account = A
        S.DisplayName = If(A.FullName.Length > 0, A.FullName, ValueOf(Of String)(P, "DisplayName"))
        S.Department = If(A.Department.Length > 0, A.Department, ValueOf(Of String)(P, "Department"))
        S.Status = ValueOf(Of Integer)(P, "Status")
        S.StatusDescription = ""
        S.Settings.Clear()
        For Each E As KeyValuePair(Of String, String) In Elements(Element(P, "Settings"))
            S.Settings(E.Key) = CStr(Decode(E.Value, GetType(String)))
        Next
        S.Settings("ClientVersion") = ValueOf(Of String)(P, "ClientVersion")
        S.Settings("FocusOnChats") = ValueOf(Of Boolean)(P, "FocusOnChats").ToString
        S.LoggedIn = True
        PushAll("Operator", OperatorPayload(S), S)
        PushAll("User", UserPayload(A), S)
        PushPresence(S)
        Return Block("Server", ServerInfo) & Block("Licence", Licence) & Block("MyUser", MyUserPayload(S))
    End Function

    ' The initial lists; the reply follows them on the same connection.
    Private Function Ready(ByVal S As clsSession, ByVal P As String) As String
        Push(S, "Sites", String.Concat(Sites.Values.Select(Function(V) Block("Site", V))))
        Push(S, "Users", String.Concat(Accounts.Select(Function(A) Block("User", UserPayload(A)))))
        Push(S, "Departments", DepartmentsPayload)
        Push(S, "Skills", SkillsPayload)
        Push(S, "OperatorList", String.Concat(Sessions.Where(Function(X) X.LoggedIn).Select(Function(X) Block("Operator", OperatorPayload(X)))))
        For Each ReadyStep As Action(Of clsSession) In ReadySteps
            ReadyStep(S)
        Next
        Return ""
    End Function

    Private Function Logout(ByVal S As clsSession, ByVal P As String) As String
        EndSession(S)
        Return Nothing
    End Function

    Private Function SetStatus(ByVal S As clsSession, ByVal P As String) As String
        S.Status = ValueOf(Of Integer)(P, "Status")
        S.StatusDescription = ValueOf(Of String)(P, "StatusDescription")
        PushAll("Operator", OperatorPayload(S))
        PushPresence()
        Return Nothing
    End Function

    Private Function OperatorSetting(ByVal S As clsSession, ByVal P As String) As String
        S.Settings(ValueOf(Of String)(P, "Name")) = ValueOf(Of String)(P, "Value")
        Return Nothing
    End Function

    ' The operator a supervisor acts on: the refusal text, or "" with Target set.
    Private Function Refusal(ByVal S As clsSession, ByVal P As String, ByRef Target As clsSession) As String
        If Not (S.Account.HasRight("Supervisor") OrElse S.Account.HasRight("Admin")) Then Return "Only a supervisor may do that."
        Dim Connection As Integer = ValueOf(Of Integer)(P, "Connection")
        Target = Sessions.FirstOrDefault(Function(X) X.LoggedIn AndAlso X.Connection = Connection)
        If Target Is Nothing Then Return "That operator is no longer connected."
        Return ""
    End Function

    Private Function SetOtherStatus(ByVal S As clsSession, ByVal P As String) As String
        Dim Target As clsSession = Nothing
        Dim Refused As String = Refusal(S, P, Target)
        If Refused.Length > 0 Then
            Push(S, "ErrorMessage", PayloadOf("Text", Refused))
            Return Nothing
        End If
        Target.Status = ValueOf(Of Integer)(P, "Status")
        PushAll("Operator", OperatorPayload(Target))
        PushPresence()
        Return Nothing
    End Function

    Private Function Kick(ByVal S As clsSession, ByVal P As String) As String
        Dim Target As clsSession = Nothing
        Dim Refused As String = Refusal(S, P, Target)
        If Refused.Length > 0 Then Return ErrorReply(Refused)
        EndSession(Target, "You have been logged out by " & S.DisplayName & ".")
        Return ""
    End Function

    Private Function ChangePassword(ByVal S As clsSession, ByVal P As String) As String
        If ValueOf(Of String)(P, "CurrentPassword") <> S.Account.Password Then Return ErrorReply("The current password is wrong.")
        Dim NewPassword As String = ValueOf(Of String)(P, "NewPassword")
        If NewPassword.Trim.Length = 0 OrElse NewPassword.Contains(":") OrElse NewPassword.Contains(vbTab) Then Return ErrorReply("The new password is not allowed.")
        S.Account.Password = NewPassword
        S.Account.RequirePasswordChange = False
        Push(S, "MyUser", MyUserPayload(S))
        Push(S, "Message", PayloadOf("Text", "Your password has been changed."))
        Return ""
    End Function

    Private Function Broadcast(ByVal S As clsSession, ByVal P As String) As String
        PushAll("Message", PayloadOf("Text", S.DisplayName & ": " & ValueOf(Of String)(P, "Text")))
        Return Nothing
    End Function

    Private Sub OperatorLeft(ByVal S As clsSession)
        Dim X As clsXML = NewPayload()
        X.Append(S.Connection, "Connection")
        X.Append(S.Account.UserName, "UserName")
        PushAll("OperatorLeft", X.GetXML)
        PushPresence()
    End Sub

    ''' <summary>Ends the user's sessions as the server's administrator would (console: close USERNAME).</summary>
    Public Sub CloseSession(ByVal UserName As String)
        SyncLock StateLock
            For Each S As clsSession In Sessions.Where(Function(X) X.LoggedIn AndAlso String.Equals(X.Account.UserName, UserName, StringComparison.OrdinalIgnoreCase)).ToList
                EndSession(S, "Your session was closed by the administrator.")
            Next
        End SyncLock
    End Sub

    ''' <summary>Changes one setting of a site and tells every operator (console: site SITEKEY SETTING VALUE).</summary>
    Public Sub SetSiteSetting(ByVal SiteKey As String, ByVal Name As String, ByVal Value As String)
        SyncLock StateLock
            Dim Site As String = Nothing
            If Not Sites.TryGetValue(SiteKey, Site) Then Return
            Site = Replaced(Site, Name, Value)
            Sites(SiteKey) = Site
            PushAll("Site", Site)
        End SyncLock
    End Sub

    Private Function Setting(ByVal S As clsSession, ByVal Name As String) As String
        Dim V As String = Nothing
        Return If(S.Settings.TryGetValue(Name, V), V, "")
    End Function

    Private Function MyUserPayload(ByVal S As clsSession) As String
        Dim X As clsXML = NewPayload()
        X.Append(S.Connection, "MyConnection")
        X.Append(S.Account.UserName, "UserName")
        X.Append(S.DisplayName, "MyName")
        X.Append(S.Department, "MyDepartment")
        X.Append(S.Account.Email, "MyEmailAddress")
        X.Append(Setting(S, "Language"), "MyLanguage")
        X.Append(S.Status, "MyStatus")
        X.Append(S.StatusDescription, "MyStatusDescription")
        X.Append(S.Account.GroupName, "GroupName")
        X.Append(True, "IsNamedUser")
        X.Append(S.Account.HasRight("Supervisor"), "IsSupervisor")
        X.Append(S.Account.HasRight("TeamLeader"), "IsTeamLeader")
        X.Append(S.Account.RequirePasswordChange, "RequirePasswordChange")
        Return X.GetXML & Block("Rights", S.Account.RightsXml) & S.Account.OptionsXml
    End Function

    Private Function OperatorPayload(ByVal S As clsSession) As String
        Dim X As clsXML = NewPayload()
        X.Append(S.Connection, "Connection")
        X.Append(S.Account.UserName, "UserName")
        X.Append(S.DisplayName, "FullName")
        X.Append(S.Status, "Status")
        X.Append(S.StatusDescription, "StatusDescription")
        X.Append(S.Department, "Department")
        X.Append(S.Account.SkillIDs, "SkillIDs")
        X.Append(S.Account.GroupName, "UserGroup")
        Return X.GetXML & Block("Rights", S.Account.RightsXml)
    End Function

    Private Shared Function UserPayload(ByVal A As clsAccount) As String
        Dim X As clsXML = NewPayload()
        X.Append(A.UserName, "UserName")
        X.Append(A.FullName, "FullName")
        Return X.GetXML
    End Function

    ' Departments and skills with who is online (status 0) in them; they change with every login, logout and status.
    Private Sub PushPresence(Optional ByVal Except As clsSession = Nothing)
        PushAll("Departments", DepartmentsPayload, Except)
        PushAll("Skills", SkillsPayload, Except)
    End Sub

    Private Function DepartmentsPayload() As String
        Dim X As clsXML = NewPayload()
        For Each D As String In Departments
            X.XMLSectionStart("Department")
            X.Append(D, "DepartmentName")
            X.Append(Sessions.Any(Function(S) S.LoggedIn AndAlso S.Status = opStatus.Online AndAlso String.Equals(S.Department, D, StringComparison.OrdinalIgnoreCase)), "SomeOnline")
            X.XMLSectionEnd("Department")
        Next
        Return X.GetXML
    End Function

    Private Function SkillsPayload() As String
        Dim Result As New StringBuilder
        For Each Skill As KeyValuePair(Of String, String) In Skills
            Dim Holders As List(Of clsSession) = Sessions.Where(Function(S) S.LoggedIn AndAlso S.Account.HasSkill(Skill.Key)).ToList
            Result.Append(Block("Skill", Skill.Value & PayloadOf("UsersConnected", Holders.Count) & PayloadOf("UsersOnLine", Holders.Where(Function(S) S.Status = opStatus.Online).Count)))
        Next
        Return Result.ToString
    End Function
End Class
