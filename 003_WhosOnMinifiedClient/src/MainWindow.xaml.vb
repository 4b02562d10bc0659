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


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' WPF bindings on this window refresh only when this event is raised with the exact name of
    ''' the changed property. A misspelt or missing name leaves the bound UI showing stale values,
    ''' with no error.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public WindowPosition As clsWindowPosition


    '///////////////////////////////////////////////////////////////////////////
    '//////////////////////////////// WINDOWS VIEWS ////////////////////////////
    '///////////////////////////////////////////////////////////////////////////
    Public ChattingVisitorsListView As ChattingVisitorsControl
    Public MissedChatsListView As MissedChatsControl
    Public ClosedChatsListView As ChattingVisitorsControl
    Public OperatorsListView As OperatorsControl
    Public SitesListView As SitesControl
    Public OptionsView As SettingsControl
    Public SupervisorView As ChatSupervisorViewControl
    Public FeedbackView As FeedbackControl
    Public SettingsMenu As SettingsMenuControl
    Public ServerStatusView As ServerStatusControl
    Public NewsView As NewsControl
    Public FilesView As OptionsFiles

    'Used to store individual chat controls, keeps them loaded when we open/close the chat tab
    Public SiteView As SiteEditControl
    Public CannedResponsesEditView As CannedResponsesEditControl
    Public LoginView As LoginControl
    Public WebviewLoader As Task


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
    ''' A Date field starts at Date.MinValue. Any elapsed time measured from it before it is
    ''' assigned comes out enormous.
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
    Private Speech As System.Speech.Synthesis.SpeechSynthesizer

    Friend WithEvents Window As MainWindow
    Friend WithEvents TaskBarItem As TaskbarItemInfo

    Friend WithEvents MainGrid As Grid
    Friend WithEvents TitleBar As DockPanel
    Friend WithEvents btnWindowClose As Button
    Friend WithEvents btnWindowMaximize As Button
    Friend WithEvents btnWindowMinimize As Button
    Friend WithEvents WindowTitle As TextBlock
    Friend WithEvents BorderToolBar As Border
    Friend WithEvents TabsScrollViewer As ScrollViewer
    Friend WithEvents Tabs As TabControl
    Friend WithEvents TabStatus As TabItem


    Friend WithEvents miMeStatusCircle As Ellipse

    Friend WithEvents TabChats As TabItem
    Friend WithEvents TabClosed As TabItem
    Friend WithEvents TabMissed As TabItem
    Friend WithEvents TabTeam As TabItem
    Friend WithEvents TabSupervisor As TabItem
    Friend WithEvents TabSites As TabItem
    Friend WithEvents TabFiles As TabItem
    Friend WithEvents TabCannedResponses As TabItem
    Friend WithEvents btnFeedback As ToggleButton
    Friend WithEvents btnSettings As ToggleButton
    ''' <summary>
    ''' CoreWebView2 stays Nothing until the control's initialization completes. Any call into it
    ''' must wait for that.
    ''' </summary>
    Friend WithEvents GlobalWebview As WebView2
    Friend WithEvents BorderMessage As Border
    Friend WithEvents btnMessageAction As Button
    Friend WithEvents btnMessageClose As Button

    Friend WithEvents BorderListView As Border
    Friend WithEvents PanelList As ContentControl

    Friend WithEvents BorderNews As Border
    Friend WithEvents PanelNews As ContentControl
    Friend WithEvents PanelChat As ContentControl

    Friend WithEvents CanvasStatus As Canvas
    Friend WithEvents ListBoxStatus As ListBox
    Friend WithEvents statOnline As ListBoxItem
    Friend WithEvents statCircleOnline As Ellipse
    Friend WithEvents statBusy As ListBoxItem
    Friend WithEvents statCircleBusy As Ellipse
    Friend WithEvents statBRB As ListBoxItem
    Friend WithEvents statCircleBRB As Ellipse
    Friend WithEvents statAway As ListBoxItem
    Friend WithEvents statCircleAway As Ellipse
    Friend WithEvents txtStatus As System.Windows.Controls.TextBox
    Friend WithEvents btnStatusMessage As Button
    Friend WithEvents CanvasList As Canvas
    Friend WithEvents BorderPopupList As Border
    Friend WithEvents PanelListPopup As ContentControl
    Friend WithEvents PopupConnecting As Popup
    Friend WithEvents lblConnecting As TextBlock

    ''' <summary>
    ''' TaskbarIcon is IDisposable. If it is not disposed on shutdown, the notification area can
    ''' keep showing a stale icon until the mouse passes over it.
    ''' </summary>
    Friend WithEvents SystemTray As TaskbarIcon
    Friend WithEvents mnuOpen As MenuItem
    Friend WithEvents mnuQuit As MenuItem
    Friend WithEvents mnuLogout As MenuItem


End Class
