' This operator: identity, status, rights and the options the administrator set (clsServer.MyConnectedUser).

Public Class clsConnectedMyUser
    Public Property MyConnection As Integer
    Public Property UserName As String = ""
    Public Property MyName As String = ""
    Public Property MyDepartment As String = ""
    Public Property MyEmailAddress As String = ""
    Public Property EmailAddressFrom As String = ""
    ''' <summary>Language code, e.g. "en" or "de-DE".</summary>
    Public Property MyLanguage As String = ""
    ''' <summary>A clsServer.opStatus value.</summary>
    Public Property MyStatus As Integer = clsServer.opStatus.Offline
    Public Property MyStatusDescription As String = ""
    Public Property GroupName As String = ""
    Public Property IsNamedUser As Boolean
    Public Property IsSupervisor As Boolean
    Public Property IsTeamLeader As Boolean
    Public Property Rights As New clsUserRights
    Public Property DefaultChatMessage As String = ""
    Public Property ChatOnlyCanned As Boolean
    Public Property AutoAcceptChats As Boolean
    Public Property AutoBusyActive As Boolean
    ' Each setting below has an ...Override flag: True when the administrator's value replaces the client's own setting.
    Public Property AutoAway As Boolean
    Public Property AutoAwayOverride As Boolean
    Public Property AutoAwayMins As Integer
    Public Property AutoAwayMinsOverride As Boolean
    Public Property AutoLogOff As Boolean
    Public Property AutoLogOffOverride As Boolean
    Public Property AutoLogOffMins As Integer
    Public Property AutoLogOffMinsOverride As Boolean
    Public Property PopupAlerts As Boolean
    Public Property PopupAlertsOverride As Boolean
    Public Property PopupChatWarning As Boolean
    Public Property PopupChatWarningOverride As Boolean
    Public Property RssFeed As String = ""
    Public Property RssFeedOverride As Boolean
    Public Property ShowSuggestions As Boolean
    Public Property HideFeedback As Boolean
    Public Property PreventChatTextCopy As Boolean
    Public Property VisitorEventsDisabled As Boolean
    Public Property AllowChangePassword As Boolean
    Public Property AlwaysAskForPassword As Boolean
    Public Property RequirePasswordChange As Boolean
    Public Property RemoteControlPassword As String = ""
    Public Property RemoteControlMeetingOnly As Boolean

    ''' <summary>The display text of MyStatus, from the TextStrings.</summary>
    Public ReadOnly Property MyStatusText As String
        Get
            Return StatusTextFor(MyStatus)
        End Get
    End Property

    ''' <summary>The name of MyLanguage in that language's own tongue, or the code itself when it is no known culture.</summary>
    Public ReadOnly Property LanguageName As String
        Get
            Return NativeLanguageName(MyLanguage)
        End Get
    End Property
End Class
