' Holds the state of a WPF chat user control, one part of a partial class: the server and visitor
' it works with, list views, two browser hosts, several UI-thread timers and flags that track
' one-time work such as filling previous chats or the survey. It implements INotifyPropertyChanged
' so that data bindings can observe it.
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


Partial Public Class ChatUserControl
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    ''' <summary>
    ''' Raised to tell WPF bindings that a property value changed, since bound elements refresh only
    ''' when this event fires.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' These are public fields, so code outside the control can set the server connection and the
    ''' visitor for this chat.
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
    ''' Each of these DispatcherTimers is ReadOnly, so it can be assigned only in a constructor;
    ''' DispatcherTimer raises Tick on the dispatcher's thread, so handlers can touch controls
    ''' directly.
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
    ''' Shared, so one pattern object serves every instance; it matches each run of characters other
    ''' than digits, periods and minus signs.
    ''' </summary>
    Private Shared InvalidPaymentCharacters As New Regex("[^0-9.-]+")
    Private ReadOnly blnVideoChatControlCreated As Boolean

    Private VideoChatControl As VideoChat

    Private blnSurveyFilled As Boolean

    Private strAutoLinkUrls As List(Of String)

    Private ChatLines As ChatLinesControl

End Class
