' The connection to the chat server and the model it keeps up to date.
Public Class clsServer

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

    ' The gateway's addressing, which the login fills (issues 5-7); clsSite.TrackingCode builds on it.
    ''' <summary>host[:port] of the gateway's SSL side.</summary>
    Public Property GatewayAddressSSL As String = ""
    ''' <summary>True when the gateway listens on ports 80/443, so pages may load it with their own scheme.</summary>
    Public Property GatewayUsingStandardPorts As Boolean

End Class
