' Declares part of the main window class: a WPF Window that also implements INotifyPropertyChanged
' so that data bindings can observe it. It holds public references to user controls, a Task, and
' private Boolean, Integer and Date fields that keep state between the class's other members.
' Fields are only declared here, so each one starts at its language default until other code in
' the class assigns it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports System.Windows.Shell
Imports System.Windows.Threading
Imports Hardcodet.Wpf.TaskbarNotification
Imports Microsoft.Web.WebView2.Wpf
Imports WhosOnClientCore
Imports WhosOnOffice365


Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' INotifyPropertyChanged requires this event; WPF bindings subscribe to it and re-read a
    ''' property when it is raised with that property's name.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public WindowPosition As clsWindowPosition


    '///////////////////////////////////////////////////////////////////////////
    '//////////////////////////////// WINDOWS VIEWS ////////////////////////////
    '///////////////////////////////////////////////////////////////////////////
    Public ChattingVisitorsListView As ChattingVisitorsControl
    Public MissedChatsListView As MissedChatsControl
    ''' <summary>
    ''' Uses the same ChattingVisitorsControl type as ChattingVisitorsListView, so only the field
    ''' tells the two lists apart.
    ''' </summary>
    Public ClosedChatsListView As ChattingVisitorsControl
    Public OperatorsListView As OperatorsControl
    Public SitesListView As SitesControl
    Public OptionsView As OptionsControl
    Public SupervisorView As ChatSupervisorViewControl
    Public FeedbackView As FeedbackControl
    Public SettingsMenu As SettingsMenuControl
    Public ServerStatusView As ServerStatusControl
    Public NewsView As NewsControl
    Public FilesView As OptionsFiles

    'Used to store individual chat controls, keeps them loaded when we open/close the chat tab
    Public SiteView As SiteControl
    Public CannedResponsesEditView As CannedResponsesEditControl
    Public LoginView As LoginControl
    ''' <summary>
    ''' Stays Nothing until a Task is assigned, so code that awaits it or checks its status must
    ''' test for Nothing first.
    ''' </summary>
    Public WebviewLoader As Task


    ''' <summary>
    ''' Every Boolean flag below starts False and each minute count starts at 0 until it is set.
    ''' </summary>
    Private ShowNotifications As Boolean
    Private ShowNotificationsVisitors As Boolean
    Private ShowNotificationsChatWarning As Boolean
    Private PanesActive As Boolean
    Private ListViewHidden As Boolean
    Private AutoAwayOnStartHandled As Boolean
    Private AutoAwayActive As Boolean
    Private AutoAwayEnabled As Boolean
    Private AutoAwayMins As Integer
    Private AutoLogoutEnabled As Boolean
    Private AutoLogoutMins As Integer
    Private AutoLogoutOnLock As Boolean
    Private IsLoggedIn As Boolean
    ''' <summary>
    ''' Holds Date.MinValue until it is first assigned.
    ''' </summary>
    Private LoggedInAt As Date
    Private blnMessageAvailable As Boolean
    Private blnMessageBarButtonShow As Boolean
    Private blnStatusChangedManually As Boolean
    Private blnManualLogout As Boolean
    Private blnGracefullClose As Boolean
    Private blnShutDownFromWindow As Boolean
    Private blnStatusChangedBackOnUnlockHandled As Boolean
    Private blnMonitorAllPrevChatsGot As Boolean
    Private blnInMouseGet As Boolean
    Private blnHasNews As Boolean
    Private blnNewsVisible As Boolean
    Private blnToolbarSmall As Boolean
    Private blnUpdatesChecked As Boolean
    Private blnNewsFeedChecked As Boolean
    Private blnStatusPopupOpen As Boolean
    Private IdleTime As clsIdleTime

    Private CloseChatWindowFor As clsChattingVisitor
    Dim SkillUserControl As SkillUserControl
    Private Office365 As clsWhosOnOffice365
    ''' <summary>
    ''' SpeechSynthesizer implements IDisposable and stays Nothing until it is created.
    ''' </summary>
    Private Speech As System.Speech.Synthesis.SpeechSynthesizer

End Class
