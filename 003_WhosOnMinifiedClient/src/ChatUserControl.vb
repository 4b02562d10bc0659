Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Web.WebView2.Wpf
Imports Microsoft.Web.WebView2.Core
Imports WhosOnClientCore
Imports System.Web
Imports System.Web.UI
Imports System.Text.RegularExpressions
Imports System.Windows.Media.Animation
Imports System.Windows.Input


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class ChatUserControl
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    ''' <summary>
    ''' Bound views update only when this event is raised. Assigning the public fields below does
    ''' not raise it, because they are fields, not properties.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Changing these fields gives no change notification, so bindings that read them will not see
    ''' a new value on their own.
    ''' </summary>
    Public WhosOn As clsServer
    Public ThisChattingVisitor As clsChattingVisitor

    Private ListViewPreviousChats As colPreviousChatsListView
    Private ListViewUploadedFiles As colUploadedFilesListView

    'Previous Chats
    Private ViewPreviousChats As CollectionView
    Private PreviousChatVisible As Boolean

    Private ListFilesView As CollectionView
    'Browsers
    Private BrowserCRM As BrowserControl
    Private BrowserCustom As BrowserControl


    ''' <summary>
    ''' ReadOnly allows these timers to be created only in the constructor. Code elsewhere can start
    ''' and stop them but never replace them, so their Tick handlers stay wired to one instance.
    ''' </summary>
    Private ReadOnly TypingTimer As DispatcherTimer
    Private ReadOnly FocusTimer As DispatcherTimer
    Private ReadOnly GravitarGotTimer As DispatcherTimer
    Private ReadOnly PopupOpenedTimer As DispatcherTimer
    Private ReadOnly StartupTimer As DispatcherTimer
    Private ReadOnly SendTimer As DispatcherTimer
    Private ReadOnly UploadTimer As DispatcherTimer
    Private ReadOnly AutoTextTimer As DispatcherTimer
    Private ReadOnly RefreshTimer As DispatcherTimer

    ''' <summary>
    ''' ReadOnly, so one contact form instance serves this panel for its whole life.
    ''' </summary>
    Private ReadOnly VisitorContactForm As VisitorContactControl

    Private VisitDetailUpdatedOnce As Boolean

    Private ThisChattingOperator As clsConnectedUser

    Private ReadOnly Suggestions As colSuggestionsView
    Private SuggestionsOpen As Boolean

    Private CurrentSentimentScore As Integer
    Private blnSuggestionsTimedout As Boolean
    Private blnGettingGravitar As Boolean

    Private blnTranscriptSending As Boolean

    Private blnPreviousChatsFilled As Boolean
    Private blnUploadingFileSingleUse As Boolean
    Private LastCannedResponse As clsCannedResponse

    Private PreviewImage As ChatLineImageViewControl

    Private FillComplete As Boolean
    ''' <summary>
    ''' Shared, so one compiled pattern serves every chat panel. It matches each run of characters
    ''' other than digits, "." and "-". For example, "£1,250.00" has the matches "£" and ",", and
    ''' removing them leaves "1250.00". It checks characters only, not their order, so "1.2-3"
    ''' contains no match at all.
    ''' </summary>
    Private Shared InvalidPaymentCharacters As New Regex("[^0-9.-]+")
    ''' <summary>
    ''' ReadOnly, so this flag can change only in the constructor and is fixed after construction.
    ''' </summary>
    Private ReadOnly blnVideoChatControlCreated As Boolean

    Private VideoChatControl As VideoChat

    Private blnSurveyFilled As Boolean

    Private strAutoLinkUrls As List(Of String)

    Private ChatLines As ChatLinesControl

    ''' <summary>
    ''' The fields from here down are set by IComponentConnector.Connect when the XAML loads. Each
    ''' name must match an x:Name in the XAML, so renaming one means renaming both.
    ''' </summary>
    Friend WithEvents BorderName As System.Windows.Controls.Border
    Friend WithEvents GridTop As System.Windows.Controls.Grid
    Friend WithEvents VisitorStatusCircle As System.Windows.Shapes.Ellipse
    Friend WithEvents lblSite As System.Windows.Controls.TextBlock
    Friend WithEvents btnStatus As System.Windows.Controls.Button
    Friend WithEvents btnSoftClose As System.Windows.Controls.Button
    Friend WithEvents btnClose As System.Windows.Controls.Button
    Friend WithEvents btnRecover As System.Windows.Controls.Button
    Friend WithEvents btnTransfer As System.Windows.Controls.Button
    Friend WithEvents btnRequestMonitor As System.Windows.Controls.Button
    Friend WithEvents btnAquire As System.Windows.Controls.Button
    Friend WithEvents btnEmail As System.Windows.Controls.Button
    Friend WithEvents btnPhone As System.Windows.Controls.Button
    Friend WithEvents btnCobrowse As System.Windows.Controls.Button
    Friend WithEvents btnVideo As System.Windows.Controls.Button
    Friend WithEvents btnVideoStop As System.Windows.Controls.Button
    Friend WithEvents btnRemote As System.Windows.Controls.Button
    Friend WithEvents btnRemoteMeeting As System.Windows.Controls.Button
    Friend WithEvents btnTicket As System.Windows.Controls.Button
    Friend WithEvents btnSave As System.Windows.Controls.Button
    ''' <summary>
    ''' Unlike the other toolbar buttons, this is a ToggleButton, so it keeps a checked state
    ''' between clicks.
    ''' </summary>
    Friend WithEvents btnSaveCRM As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnCopy As System.Windows.Controls.Button
    Friend WithEvents btnBlock As System.Windows.Controls.Button
    Friend WithEvents btnLogout As System.Windows.Controls.Button
    Friend WithEvents chkTranslating As System.Windows.Controls.CheckBox
    Friend WithEvents PopupStatus As System.Windows.Controls.Primitives.Popup
    Friend WithEvents ListBoxStatus As System.Windows.Controls.ListBox
    Friend WithEvents statOnline As System.Windows.Controls.ListBoxItem
    Friend WithEvents statCircleOnline As System.Windows.Shapes.Ellipse
    Friend WithEvents statBusy As System.Windows.Controls.ListBoxItem
    Friend WithEvents statCircleBusy As System.Windows.Shapes.Ellipse
    Friend WithEvents statBRB As System.Windows.Controls.ListBoxItem
    Friend WithEvents statCircleBRB As System.Windows.Shapes.Ellipse
    Friend WithEvents statAway As System.Windows.Controls.ListBoxItem
    Friend WithEvents statCircleAway As System.Windows.Shapes.Ellipse
    Friend WithEvents BorderChat As System.Windows.Controls.Border
    Friend WithEvents Tabs As System.Windows.Controls.TabControl
    Friend WithEvents TabConversation As System.Windows.Controls.TabItem
    Friend WithEvents GridVideo As System.Windows.Controls.Grid
    Friend WithEvents ContentVideo As System.Windows.Controls.ContentControl
    Friend WithEvents GridChat As System.Windows.Controls.Grid
    Friend WithEvents BorderSurvey As System.Windows.Controls.Border
    Friend WithEvents GridSurvey As System.Windows.Controls.Grid
    Friend WithEvents BorderTags As System.Windows.Controls.Border
    Friend WithEvents ListTags As System.Windows.Controls.ListBox
    Friend WithEvents ContentSearch As System.Windows.Controls.ContentControl
    Friend WithEvents btnLoadMore As System.Windows.Controls.Button
    Friend WithEvents ContentChatLines As System.Windows.Controls.ContentControl
    Friend WithEvents BorderSendText As System.Windows.Controls.Border
    Friend WithEvents lblWaterMark As System.Windows.Controls.TextBlock
    Friend WithEvents txtChat As System.Windows.Controls.TextBox
    Friend WithEvents PopupSuggestions As System.Windows.Controls.Primitives.Popup
    Friend WithEvents ListBoxSuggestions As System.Windows.Controls.ListBox
    Friend WithEvents PopupEmoji As System.Windows.Controls.Primitives.Popup
    Friend WithEvents ListEmoji As System.Windows.Controls.ListBox
    Friend WithEvents PopupFields As System.Windows.Controls.Primitives.Popup
    Friend WithEvents cmboDynamicFields As System.Windows.Controls.ComboBox
    Friend WithEvents txtDynamicFieldText As System.Windows.Controls.TextBox
    Friend WithEvents btnDynamicFieldSend As System.Windows.Controls.Button
    Friend WithEvents btnDynamicFieldCancel As System.Windows.Controls.Button
    Friend WithEvents PopupFiles As System.Windows.Controls.Primitives.Popup
    Friend WithEvents txtSearchFiles As System.Windows.Controls.TextBox
    Friend WithEvents btnSearchFiles As System.Windows.Controls.Button
    Friend WithEvents btnUploadNew As System.Windows.Controls.Button
    Friend WithEvents ListFiles As System.Windows.Controls.ListBox
    Friend WithEvents PopupPayment As System.Windows.Controls.Primitives.Popup
    Friend WithEvents lblPaymentError As System.Windows.Controls.TextBlock
    Friend WithEvents txtPaymentDescription As System.Windows.Controls.TextBox
    Friend WithEvents txtPaymentAmount As System.Windows.Controls.TextBox
    Friend WithEvents txtPaymentReference As System.Windows.Controls.TextBox
    Friend WithEvents txtEmailAddress As System.Windows.Controls.TextBox
    Friend WithEvents btnPaymentSend As System.Windows.Controls.Button
    Friend WithEvents btnPaymentCancel As System.Windows.Controls.Button
    ''' <summary>
    ''' Despite the name, this is a FontAwesome5 ImageAwesome, not a StackPanel. Code that treats it
    ''' as a panel will not compile.
    ''' </summary>
    Friend WithEvents StackPanelChatLoading As FontAwesome5.ImageAwesome
    Friend WithEvents btnEmoji As System.Windows.Controls.Button
    Friend WithEvents btnCanned As System.Windows.Controls.Button
    Friend WithEvents btnUpload As System.Windows.Controls.Button
    Friend WithEvents btnRequestFile As System.Windows.Controls.Button
    Friend WithEvents btnRequestField As System.Windows.Controls.Button
    Friend WithEvents btnRequestPayment As System.Windows.Controls.Button
    Friend WithEvents OperatorInLineChatBorder As System.Windows.Controls.Border
    Friend WithEvents btnTransferInLine As System.Windows.Controls.Button
    Friend WithEvents btnInLineClose As System.Windows.Controls.Button
    Friend WithEvents OperatorInLineChatScrollViewer As System.Windows.Controls.ScrollViewer
    Friend WithEvents OperatorInLineStackPanel As System.Windows.Controls.StackPanel
    Friend WithEvents txtInLine As System.Windows.Controls.TextBox
    Friend WithEvents CannedResponsesSplitter As System.Windows.Controls.GridSplitter
    Friend WithEvents GridCannedResponses As System.Windows.Controls.Grid
    Friend WithEvents ContentCannedResponses As System.Windows.Controls.ContentControl
    Friend WithEvents TabPreviousChats As System.Windows.Controls.TabItem
    Friend WithEvents ContentPreviousChat As System.Windows.Controls.ContentControl
    Friend WithEvents ListPreviousChats As System.Windows.Controls.ListBox
    Friend WithEvents TabCRM As System.Windows.Controls.TabItem
    Friend WithEvents ContentBrowser As System.Windows.Controls.ContentControl
    Friend WithEvents TabCustom As System.Windows.Controls.TabItem
    Friend WithEvents ContentCustom As System.Windows.Controls.ContentControl
    Friend WithEvents TabVisitDetail As System.Windows.Controls.TabItem
    Friend WithEvents GridVD As System.Windows.Controls.Grid
    Friend WithEvents lblVisitDetailHeader As System.Windows.Controls.TextBlock
    Friend WithEvents BorderHeader As System.Windows.Controls.Border
    Friend WithEvents gridVisitDetail As System.Windows.Controls.Grid
    Friend WithEvents BorderPages As System.Windows.Controls.Border
    Friend WithEvents gridVisitPages As System.Windows.Controls.Grid
    Friend WithEvents BorderForms As System.Windows.Controls.Border
    Friend WithEvents gridVisitForms As System.Windows.Controls.Grid
    Friend WithEvents TabFollow As System.Windows.Controls.TabItem
    Friend WithEvents btnFollowPopout As System.Windows.Controls.Button
    ''' <summary>
    ''' WebView2 must finish initialising its CoreWebView2 before CoreWebView2 can be used. Until
    ''' then that property is Nothing.
    ''' </summary>
    Friend WithEvents BrowserFollow As Microsoft.Web.WebView2.Wpf.WebView2
    Friend WithEvents TabContact As System.Windows.Controls.TabItem
    Friend WithEvents ContentVisitorContact As System.Windows.Controls.ContentControl
    Friend WithEvents GridPopupTransfer As System.Windows.Controls.Grid
    Friend WithEvents ContentTransfer As System.Windows.Controls.ContentControl
    Friend WithEvents PopupEmail As System.Windows.Controls.Primitives.Popup
    Friend WithEvents txtEmailFrom As System.Windows.Controls.TextBox
    Friend WithEvents txtSubject As System.Windows.Controls.TextBox
    Friend WithEvents chkPDF As System.Windows.Controls.CheckBox
    Friend WithEvents btnEmailSend As System.Windows.Controls.Button
    Friend WithEvents btnEmailCancel As System.Windows.Controls.Button
    Friend WithEvents PopupCallback As System.Windows.Controls.Primitives.Popup
    Friend WithEvents txtPhoneNumber As System.Windows.Controls.TextBox
    Friend WithEvents txtPhoneSay As System.Windows.Controls.TextBox
    Friend WithEvents btnCall As System.Windows.Controls.Button
    Friend WithEvents btnCallCancel As System.Windows.Controls.Button

    ''' <summary>
    ''' WPF's generated InitializeComponent sets this flag so the XAML is loaded only once for each
    ''' instance.
    ''' </summary>
    Private _contentLoaded As Boolean

End Class
