Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports WhosOnClientCore

''' <summary>
''' Panel for one previous or missed chat. It is its own DataContext, and its visibility properties
''' are computed on read, so FirePropertyChanged must be raised after the public fields change.
''' </summary>
Public Class PreviousChatControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through FirePropertyChanged. The visibility and text properties below have no
    ''' backing fields and are computed on each read, so the XAML bindings see a change only when
    ''' this event names the property, or passes an empty name to refresh them all.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Created in the constructor with a two-second interval. Each of the three popup buttons
    ''' starts it when its popup opens, and PopupOpenTimer_Tick stops it again once no popup is
    ''' open.
    ''' </summary>
    Private ReadOnly PopupOpenedTimer As DispatcherTimer
    ''' <summary>
    ''' Read by SentimentVisibility and SentimentIcon. Because the field is ReadOnly, the language
    ''' allows it to be assigned only in a constructor or initializer, and neither assigns it here.
    ''' </summary>
    Private ReadOnly CurrentSentimentScore As Integer
    ''' <summary>
    ''' True from a valid Send click in the email popup until the Finally block of SendEmail. It
    ''' drives TranscriptSendingVisibility and TranscriptSendingVisibilityNot, which are always
    ''' opposites, so the popup shows either the form or the sending indicator, never both.
    ''' </summary>
    Private blnTranscriptSending As Boolean

    ''' <summary>
    ''' The host sets these public fields before calling FillChat. FillChat dereferences
    ''' ThisChattingVisitor and ThisPreviousChat without checks, and it needs ThisMissedChat as well
    ''' when FromMissedChats is True. Assigning a field raises no PropertyChanged, so bindings
    ''' refresh only after FillChat or FirePropertyChanged.
    ''' </summary>
    Public ThisChattingVisitor As clsChattingVisitor
    Public ThisPreviousChat As clsPreviousChat
    Public ThisMissedChat As clsChatMissed
    ''' <summary>
    ''' The possible hosts of this panel. CloseChat notifies only the first one that is set. The
    ''' ticket button also needs SiteControl, and SendMissedChatResponse calls MissedChatsControl
    ''' directly, so that field must be set whenever FromMissedChats is True.
    ''' </summary>
    Public SiteControl As SiteControl
    Public ChatControl As ChatUserControl
    Public MissedChatsControl As MissedChatsControl
    ''' <summary>
    ''' The server object behind every remote action here: sending transcripts, starting callbacks,
    ''' reporting missed-chat response state, deleting and recovering chats, and looking up users
    ''' for the Seen By row.
    ''' </summary>
    Public WhosOn As clsServer
    ''' <summary>
    ''' Mode flags the host sets before FillChat. FromTicketForm hides the Close and Handled
    ''' buttons. FromMissedChats switches the heading layout, the reply box, Ctrl-S and the email
    ''' button. FromMissedChatsGrid is passed on to the reply box, and FromSearch picks which
    ''' SiteControl close method CloseChat calls.
    ''' </summary>
    Public FromTicketForm As Boolean
    Public FromMissedChats As Boolean
    Public FromMissedChatsGrid As Boolean
    Public FromSearch As Boolean
    ''' <summary>
    ''' Set by FillChat: cleared in the missed-chat view and taken from the chat when it came from a
    ''' search. When it is non-empty, AddSurveyLine draws values as highlight blocks and each chat
    ''' line is given it as HighlightText.
    ''' </summary>
    Private SearchTerm As String = ""
    ''' <summary>
    ''' Declared WithEvents so the ResponseStarted, FillLines and TextReadyToSend handlers below are
    ''' wired up. FillChat assigns a new instance in the missed-chat view, and the WithEvents
    ''' assignment moves those handlers from the old instance to the new one.
    ''' </summary>
    Private WithEvents ChatTextBox As ChatTextBoxControl
    ''' <summary>
    ''' Both timers are one-shot. Each Tick handler stops its own timer before doing its work, so
    ''' every Start produces exactly one tick 100 ms later.
    ''' </summary>
    Private ReadOnly SendTimer As New DispatcherTimer
    Private ReadOnly FocusTimer As New DispatcherTimer
    ''' <summary>
    ''' One visit detail view is kept for the panel's lifetime. The constructor places it in
    ''' ContentVisitDetail, and FillVisitDetail later gives it new data instead of replacing it.
    ''' </summary>
    Private ReadOnly VisitDetailView As New VisitDetailControl
    ''' <summary>
    ''' Both are Nothing until their tab is first shown. FillCRMBrowser and FillCustomBrowser create
    ''' them on demand, place them in their content hosts and reuse them for every later navigation.
    ''' </summary>
    Private BrowserView As BrowserControl
    Private BrowserCustom As BrowserControl

    ' Commnad bindings
    Private ReadOnly CloseCmdBinding As New CommandBinding(
    ApplicationCommands.Close, AddressOf CloseCmdExecuted)
    ''' <summary>
    ''' Ctrl-S, through ApplicationCommands.Save, and the Handled button both end in
    ''' SaveCmdExecuted, so the keyboard and the button follow the same missed-chat path.
    ''' </summary>
    Private ReadOnly HandledCmdBinding As New CommandBinding(
    ApplicationCommands.Save, AddressOf SaveCmdExecuted)

    ''' <summary>
    ''' The usable width of the chat lines panel. It is read again at the start of each fill method
    ''' and passed to every ChatLineControl constructor, so lines created in a later call use the
    ''' width at that time.
    ''' </summary>
    Private SPWidth As Double

    ''' <summary>
    ''' The close and save command bindings are also added in code, so Escape and Ctrl-S reach
    ''' CloseCmdExecuted and SaveCmdExecuted.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Me.CommandBindings.Add(CloseCmdBinding)
        Me.CommandBindings.Add(HandledCmdBinding)
        Me.DataContext = Me
        ' The popup timer is created stopped; only the email, SMS and callback buttons start it.
        PopupOpenedTimer = New DispatcherTimer
        AddHandler PopupOpenedTimer.Tick, AddressOf PopupOpenTimer_Tick
        PopupOpenedTimer.Interval = TimeSpan.FromSeconds(2.0)
        PopupOpenedTimer.Stop()

        ' The 100 ms delay lets the sending indicator render before SendEmail runs; see
        ' SendTimer_Tick.
        SendTimer = New DispatcherTimer
        AddHandler SendTimer.Tick, AddressOf SendTimer_Tick
        SendTimer.Interval = TimeSpan.FromMilliseconds(100.0)
        SendTimer.Stop()

        FocusTimer = New DispatcherTimer
        AddHandler FocusTimer.Tick, AddressOf FocusTimer_Tick
        FocusTimer.Interval = TimeSpan.FromMilliseconds(100.0)
        ' The focus timer is started here and by SetFocus. It moves focus to the Close button 100
        ' ms later, after the panel has been laid out.
        FocusTimer.Start()

        ' Restores the PDF checkbox from the value SendEmail saved after the previous send, so the
        ' choice carries over between panels.
        If My.Settings.PDFTranscript Then
            chkPDF.IsChecked = True
        End If
        ' The view is placed in its host once. Later fills change only its ThisPreviousChat and
        ' contents.
        ContentVisitDetail.Content = VisitDetailView
    End Sub

    ''' <summary>
    ''' Public so a host can ask for focus again, for example after showing the panel once more. It
    ''' restarts the same one-shot timer the constructor uses, so the Close button is focused after
    ''' the next layout pass.
    ''' </summary>
    Public Sub SetFocus()
        FocusTimer.Start()
    End Sub
    Private Sub FocusTimer_Tick(sender As Object, e As EventArgs)
        ' On Error Resume Next keeps a failed Focus call from raising an exception on the
        ' dispatcher thread; any error in the tick is ignored.
        On Error Resume Next
        ' The timer is stopped before anything else so each start gives exactly one focus attempt.
        FocusTimer.Stop()
        btnClose.Focus()
    End Sub

    ''' <summary>
    ''' Shows the post-chat survey tab when the chat has at least one post-chat survey field. The
    ''' count includes internal fields, which FillPostChatSurvey filters only when it draws the
    ''' rows.
    ''' </summary>
    Public ReadOnly Property PostChatSurveyVisibility As Visibility
        Get
            If ThisPreviousChat IsNot Nothing AndAlso ThisPreviousChat.Chat.PostChatSurvey.Count > 0 Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property SentimentVisibility As Visibility
        Get
            ' Scores of 0 and 50 hide the sentiment icon.
            If CurrentSentimentScore <> 50 And CurrentSentimentScore > 0 Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Re-read when FillVisitDetail fires its change notification, so the visit detail tab appears
    ''' only for chats that carry visit detail data.
    ''' </summary>
    Public ReadOnly Property VisitDetailVisibility As Visibility
        Get
            If ThisPreviousChat IsNot Nothing AndAlso ThisPreviousChat.Chat.ChatVisitDetail IsNot Nothing Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Follows the CRM setting of the previous chat's site. FillCRMBrowser reads the missed chat's
    ''' site instead when FromMissedChats is True, so the tab's visibility and its content can come
    ''' from different site objects.
    ''' </summary>
    Public ReadOnly Property CRMVisibility As Visibility
        Get
            If ThisPreviousChat IsNot Nothing AndAlso ThisPreviousChat.Site.CRMTabEnabled Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Needs a previous chat and a visitor whose custom tab is active. Any exception while reading
    ''' the visitor collapses the tab instead of breaking the binding.
    ''' </summary>
    Public ReadOnly Property CustomTabVisibility As Visibility
        Get
            Try
                If ThisPreviousChat IsNot Nothing AndAlso
                    ThisChattingVisitor IsNot Nothing AndAlso
                        ThisChattingVisitor.CustomTabActive Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Catch
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Header text of the custom tab, taken from the visitor. It is empty when there is no visitor
    ''' or when reading the title throws.
    ''' </summary>
    Public ReadOnly Property CustomTabText As String
        Get
            Try
                If ThisChattingVisitor IsNot Nothing Then
                    Return ThisChattingVisitor.CustomTabTitle
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Like the post-chat version, this counts internal fields too; FillSurvey skips them only when
    ''' it draws the rows.
    ''' </summary>
    Public ReadOnly Property PreChatSurveyVisibility As Visibility
        Get
            If ThisPreviousChat IsNot Nothing AndAlso ThisPreviousChat.Chat.PreChatSurvey.Count > 0 Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' A null tag collection and an empty one both hide the tags area. FillChat binds ListTags to
    ''' this same collection.
    ''' </summary>
    Public ReadOnly Property TagsVisibility As Visibility
        Get
            If ThisPreviousChat IsNot Nothing AndAlso
                    ThisPreviousChat.Chat.Tags IsNot Nothing AndAlso
                        ThisPreviousChat.Chat.Tags.Count > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' The theme maps the numeric score to the icon text used by the binding; SentimentVisibility
    ''' decides separately whether it is shown.
    ''' </summary>
    Public ReadOnly Property SentimentIcon As String
        Get
            Return MyTheme.SentimentIcon(CurrentSentimentScore)
        End Get
    End Property

    ''' <summary>
    ''' Emailing a transcript is offered everywhere except the missed-chat view, where the reply box
    ''' and the Handled button take its place.
    ''' </summary>
    Public ReadOnly Property EmailButtonVisibility As Visibility
        Get
            If FromMissedChats = False Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' This also drives the Copy button, which binds to the same property.
    ''' </summary>
    Public ReadOnly Property SaveButtonVisibility As Visibility
        Get
            ' Both Save and Copy are hidden when no user is connected or when that user is not
            ' allowed to copy chat text.
            If MyConnectedUser IsNot Nothing AndAlso Not MyConnectedUser.PreventChatTextCopy Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property DeleteButtonVisibility As Visibility
        Get
            ' All four conditions are required: a connected user, a 19 server, admin rights and
            ' the delete-chats right.
            If MyConnectedUser IsNot Nothing AndAlso
                WhosOnIs19Server AndAlso
                MyConnectedUser.Rights.Admin And MyConnectedUser.Rights.CanDeleteChats Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property SMSButtonVisibility As Visibility
        Get
            ' The SMS button is disabled
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Needs a previous chat, both site call flags and a non-empty phone number on the chat itself.
    ''' ThisPreviousChat.Chat.PhoneNumber being Nothing would throw, which the Catch turns into
    ''' Collapsed.
    ''' </summary>
    Public ReadOnly Property PhoneButtonVisibility As Visibility
        Get
            Try
                ' Any exception while reading site or phone values collapses the button.
                If ThisPreviousChat IsNot Nothing AndAlso
                    ThisPreviousChat.Site.TwilioEnabled And ThisPreviousChat.Site.TwilioCallbackEnabled AndAlso
                        ThisPreviousChat.Chat.PhoneNumber.Length > 0 Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Catch
                Return Visibility.Collapsed
            End Try
        End Get
    End Property
    Public ReadOnly Property HandledButtonVisibility As Visibility
        Get
            ' Shown only from the missed chats list, not from the ticket form, and only while the
            ' chat is not yet handled.
            If FromTicketForm = False And FromMissedChats = True Then
                If ThisPreviousChat IsNot Nothing AndAlso
                        ThisPreviousChat.MissedChatHandled = False Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Either a transcript URL or a data URL shows the button. btnViewInBrowser_Click opens only
    ''' the transcript URL, so a chat with a data URL alone shows a button that does nothing.
    ''' </summary>
    Public ReadOnly Property ViewInBrowserVisibility As Visibility
        Get
            If ThisPreviousChat IsNot Nothing Then
                If ThisPreviousChat.Chat.TranscriptURL.Length > 0 Then Return Visibility.Visible
                If ThisPreviousChat.Chat.DataURL.Length > 0 Then Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' The Handled button's tooltip has three texts: close and send when this user started the
    ''' response, close and mark when someone else did or no response was started, and plain mark
    ''' when there is no missed-chat object. It is empty outside the missed-chat view.
    ''' </summary>
    Public ReadOnly Property HandledButtonToolTip As String
        Get
            If FromMissedChats Then
                If ThisMissedChat IsNot Nothing Then
                    ' The tooltip says "close and send" only when this user started the response.
                    If ThisMissedChat.ResponseStarted And ThisMissedChat.ResponseStartedBy = WhosOn.MyConnectedUser.UserName Then
                        Return DefaultTextStrings.PrevChatCloseAndSend & " (Ctrl-S)"
                    Else
                        Return DefaultTextStrings.PrevChatCloseAndMark & " (Ctrl-S)"
                    End If
                Else
                    Return DefaultTextStrings.PrevChatMark & " (Ctrl-S)"
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property TicketButtonVisibility As Visibility
        Get
            ' SiteControl is required because the ticket click goes through it.
            If ThisPreviousChat IsNot Nothing AndAlso
                SiteControl IsNot Nothing AndAlso
                    ThisPreviousChat.Site.TicketingActive Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' The ticket form hosts this panel without a Close button; every other host shows it.
    ''' </summary>
    Public ReadOnly Property CloseButtonVisibility As Visibility
        Get
            If FromTicketForm = False Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Recovery is offered only for asynchronous visitors; btnRecover_Click passes this same
    ''' visitor to the server.
    ''' </summary>
    Public ReadOnly Property RecoverButtonVisibility As Visibility
        Get
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.IsAsync Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Exposes the theme's corner radius so the XAML can bind to it through this DataContext.
    ''' </summary>
    Public ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property

    Public ReadOnly Property BorderSendTextVisibility As Visibility
        Get
            ' The reply box is shown only for missed chats.
            If FromMissedChats Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Public so a host can refresh only the visit detail tab; FillChat also calls it near the end.
    ''' The change notification afterwards lets VisitDetailVisibility pick up whether the chat has
    ''' visit detail.
    ''' </summary>
    Public Sub FillVisitDetail()
        Try
            VisitDetailView.ThisPreviousChat = ThisPreviousChat
            VisitDetailView.FillVisitDetail()
            FirePropertyChanged("VisitDetailVisibility")
        Catch ex As Exception
            ' Exceptions are logged under a fixed context string and not rethrown, so the caller
            ' carries on with the rest of its work.
            SystemError("PrevioysChatControl.FillVisitDetail")
        End Try
    End Sub

    ''' <summary>
    ''' The main entry point. It clears the panel, merges contact data from the chat into the
    ''' visitor and the missed chat, builds the heading for the current mode, fills both surveys and
    ''' the tags, draws the history and any response lines, then refreshes visit detail, the
    ''' selected browser tab and every binding. Calling it again rebuilds everything from the
    ''' current fields.
    ''' </summary>
    Public Sub FillChat()
        Try
            ' Width is read before the lines are cleared. ChatLineControl sizes from it, and
            ' ActualWidth is 0 until the panel has been laid out.
            SPWidth = StackPanelChatLines.ActualWidth
            ' The popups are closed so none stay open with values from the chat shown before.
            PopupEmail.IsOpen = False
            PopupSMS.IsOpen = False
            PopupCallback.IsOpen = False
            ' Rows and children are cleared together. AddSurveyLine takes the current row count as
            ' the index of the next row, so clearing the row definitions restarts the numbering at
            ' 0 for the new chat.
            StackPanelChatLines.Children.Clear()
            GridPreChatSurvey.RowDefinitions.Clear()
            GridPostChatSurvey.RowDefinitions.Clear()
            GridHeading.RowDefinitions.Clear()
            GridPreChatSurvey.Children.Clear()
            GridPostChatSurvey.Children.Clear()
            GridHeading.Children.Clear()
            ' A newly filled chat is shown from its heading and first line. FillPreviousChatLines
            ' and the send actions scroll to the end instead.
            ScrollViewerLines.ScrollToTop()

            ' In the missed-chat branch the same result object is reused for several rows; in the
            ' other branch a new one is created for almost every row.
            Dim NewSurvey As New clsSurveyResult

            ' Requires ThisChattingVisitor and ThisPreviousChat to be set, and ThisMissedChat as
            ' well when FromMissedChats. Only empty visitor fields are copied in, so values
            ' already on the visitor are kept.
            If ThisChattingVisitor.IPAddress.Length = 0 Then
                ThisChattingVisitor.IPAddress = ThisPreviousChat.Chat.IPAddress
            End If
            If ThisChattingVisitor.VisitorUsername.Length = 0 Then
                ThisChattingVisitor.VisitorUsername = ThisPreviousChat.Chat.Username
            End If
            If ThisChattingVisitor.ContactEmail.Length = 0 Then
                ThisChattingVisitor.ContactEmail = ThisPreviousChat.ContactEmail
            End If
            If ThisChattingVisitor.ContactCompany.Length = 0 Then
                ThisChattingVisitor.ContactCompany = ThisPreviousChat.ContactCompany
            End If
            If ThisChattingVisitor.ContactStreet.Length = 0 Then
                ThisChattingVisitor.ContactStreet = ThisPreviousChat.ContactStreet
            End If
            If ThisChattingVisitor.ContactCity.Length = 0 Then
                ThisChattingVisitor.ContactCity = ThisPreviousChat.City
            End If
            If ThisChattingVisitor.ContactCountry.Length = 0 Then
                ThisChattingVisitor.ContactCountry = ThisPreviousChat.CountryName
            End If
            If ThisChattingVisitor.ContactTelephone.Length = 0 Then
                ThisChattingVisitor.ContactTelephone = ThisPreviousChat.ContactTelephone
            End If
            If ThisChattingVisitor.ContactWeb.Length = 0 Then
                ThisChattingVisitor.ContactWeb = ThisPreviousChat.ContactWeb
            End If
            If ThisChattingVisitor.ChatUID.Length = 0 Then
                ThisChattingVisitor.ChatUID = ThisPreviousChat.ChatUID
            End If
            If ThisChattingVisitor.TalkingToName.Length = 0 Then
                ThisChattingVisitor.TalkingToName = ThisPreviousChat.TakenByUser
            End If
            ThisChattingVisitor.Channel = ThisPreviousChat.Channel
            ThisChattingVisitor.State = ThisPreviousChat.State
            If FromMissedChats Then
                ' The missed chat's own email and phone are filled only when empty, first from the
                ' previous chat's contact record and then, still only when empty, from visit
                ' detail below. For example, an empty missed-chat email with an empty ContactEmail
                ' ends up with the visit detail contact email.
                If ThisMissedChat.EmailAddress.Length = 0 Then
                    ThisMissedChat.EmailAddress = ThisPreviousChat.ContactEmail
                End If
                If ThisMissedChat.PhoneNumber.Length = 0 Then
                    ThisMissedChat.PhoneNumber = ThisPreviousChat.ContactTelephone
                End If
            End If

            ' Visit detail values fill only fields still empty after the previous-chat values
            ' above, so the previous-chat record takes precedence. Channel and State are always
            ' overwritten from the previous chat.
            If ThisPreviousChat.Chat.ChatVisitDetail IsNot Nothing Then
                If ThisChattingVisitor.IPAddress.Length = 0 Then
                    ThisChattingVisitor.IPAddress = ThisPreviousChat.Chat.ChatVisitDetail.IP
                End If
                If ThisChattingVisitor.VisitorUsername.Length = 0 Then
                    ThisChattingVisitor.VisitorUsername = ThisPreviousChat.Chat.ChatVisitDetail.UserName
                End If
                If ThisChattingVisitor.LocationOrganization.Length = 0 Then
                    ThisChattingVisitor.LocationOrganization = ThisPreviousChat.Chat.ChatVisitDetail.Organization
                End If
                If ThisChattingVisitor.LocationCity.Length = 0 Then
                    ThisChattingVisitor.LocationCity = ThisPreviousChat.Chat.ChatVisitDetail.City
                End If
                If ThisChattingVisitor.LocationCountry.Length = 0 Then
                    ThisChattingVisitor.LocationCountry = ThisPreviousChat.Chat.ChatVisitDetail.Country
                End If

                If ThisChattingVisitor.ContactEmail.Length = 0 Then
                    ThisChattingVisitor.ContactEmail = ThisPreviousChat.Chat.ChatVisitDetail.ContactEmail
                End If
                If ThisChattingVisitor.ContactCompany.Length = 0 Then
                    ThisChattingVisitor.ContactCompany = ThisPreviousChat.Chat.ChatVisitDetail.ContactCompany
                End If
                If ThisChattingVisitor.ContactStreet.Length = 0 Then
                    ThisChattingVisitor.ContactStreet = ThisPreviousChat.Chat.ChatVisitDetail.ContactStreet
                End If
                If ThisChattingVisitor.ContactCity.Length = 0 Then
                    ThisChattingVisitor.ContactCity = ThisPreviousChat.Chat.ChatVisitDetail.ContactCity
                End If
                If ThisChattingVisitor.ContactCountry.Length = 0 Then
                    ThisChattingVisitor.ContactCountry = ThisPreviousChat.Chat.ChatVisitDetail.ContactCountry
                End If
                If ThisChattingVisitor.ContactTelephone.Length = 0 Then
                    ThisChattingVisitor.ContactTelephone = ThisPreviousChat.Chat.ChatVisitDetail.ContactTelephone
                End If
                If ThisChattingVisitor.ContactWeb.Length = 0 Then
                    ThisChattingVisitor.ContactWeb = ThisPreviousChat.Chat.ChatVisitDetail.ContactWebSite
                End If

                If FromMissedChats Then
                    If ThisMissedChat.EmailAddress.Length = 0 Then
                        ThisMissedChat.EmailAddress = ThisPreviousChat.Chat.ChatVisitDetail.ContactEmail
                    End If
                    If ThisMissedChat.PhoneNumber.Length = 0 Then
                        ThisMissedChat.PhoneNumber = ThisPreviousChat.Chat.ChatVisitDetail.ContactTelephone
                    End If
                End If

            End If

            If FromMissedChats Then
                ' Search highlighting is turned off in the missed-chat view, so AddSurveyLine
                ' draws plain read-only text boxes for every heading value.
                ChatTextBox = New ChatTextBoxControl
                ChatTextBox.ThisPreviousChat = ThisPreviousChat
                SearchTerm = ""

                ' The missed-chat heading always starts with Site and Visitor Name. Rows whose
                ' values are blank, such as a missing email, are dropped by AddSurveyLine rather
                ' than here.
                NewSurvey.FieldName = TextString("lblSite", "Site")
                NewSurvey.FieldValue = ThisMissedChat.Site.SiteName
                ' AddSurveyLine copies the name and value into new controls immediately, so one
                ' result object can be reused for consecutive rows.
                AddSurveyLine(GridHeading, NewSurvey)

                NewSurvey.FieldName = TextString("lblVisitorName", "Visitor Name")
                NewSurvey.FieldValue = ThisMissedChat.VisitorName
                AddSurveyLine(GridHeading, NewSurvey)

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblEmailAddress", "Email Address")
                NewSurvey.FieldValue = ThisMissedChat.EmailAddress
                AddSurveyLine(GridHeading, NewSurvey)

                ' The telephone row is checked here, while the email row above is always passed
                ' and left for AddSurveyLine to drop when blank.
                If ThisMissedChat.PhoneNumber.Length > 0 Then
                    NewSurvey = New clsSurveyResult
                    NewSurvey.FieldName = TextString("lblPhone", "Telephone")
                    NewSurvey.FieldValue = ThisMissedChat.PhoneNumber
                    AddSurveyLine(GridHeading, NewSurvey)
                End If

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblLocation", "Location")
                NewSurvey.FieldValue = ThisMissedChat.CountryAndCity
                AddSurveyLine(GridHeading, NewSurvey)

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblOrganization", "Organization")
                NewSurvey.FieldValue = ThisMissedChat.OrganisationName
                AddSurveyLine(GridHeading, NewSurvey)

                NewSurvey.FieldName = TextString("lblSkills", "Skills")
                NewSurvey.FieldValue = ThisMissedChat.DepartmentAndSkills
                AddSurveyLine(GridHeading, NewSurvey)

                NewSurvey.FieldName = DefaultTextStrings.OnS
                ' Format "G" gives the current culture's short date followed by its long time.
                NewSurvey.FieldValue = ThisMissedChat.Dated.ToString("G")
                AddSurveyLine(GridHeading, NewSurvey)

                ' This instance replaces the one created at the start of the branch. It receives
                ' both chat objects and the grid flag before Setup runs, and is then hosted in
                ' ContentChatTextBox, where its events reach the WithEvents handlers below.
                ChatTextBox = New ChatTextBoxControl
                ChatTextBox.ThisPreviousChat = ThisPreviousChat
                ChatTextBox.ThisMissedChat = ThisMissedChat
                ChatTextBox.UsingGrid = FromMissedChatsGrid
                ChatTextBox.Setup()
                ContentChatTextBox.Content = ChatTextBox
            Else

                ' Search results keep the search term on the chat object, and it is copied here
                ' before any heading row is built so every value row and chat line can highlight
                ' it.
                If ThisPreviousChat.IsFromSearch Then
                    SearchTerm = ThisPreviousChat.IsFromSearchTerm
                End If

                NewSurvey.FieldName = TextString("lblVisitorName", "Visitor Name")
                NewSurvey.FieldValue = ThisPreviousChat.VisitorName
                AddSurveyLine(GridHeading, NewSurvey)

                ' Email and telephone rows are only added when the chat has a value; the rows that
                ' follow are always passed and dropped only if blank.
                If ThisPreviousChat.Chat.EmailAddress.Length > 0 Then
                    NewSurvey = New clsSurveyResult
                    NewSurvey.FieldName = TextString("lblEmailAddress", "Email Address")
                    NewSurvey.FieldValue = ThisPreviousChat.Chat.EmailAddress
                    AddSurveyLine(GridHeading, NewSurvey)
                End If

                If ThisPreviousChat.Chat.PhoneNumber.Length > 0 Then
                    NewSurvey = New clsSurveyResult
                    NewSurvey.FieldName = TextString("lblPhone", "Telephone")
                    NewSurvey.FieldValue = ThisPreviousChat.Chat.PhoneNumber
                    AddSurveyLine(GridHeading, NewSurvey)
                End If

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblLocation", "Location")
                NewSurvey.FieldValue = ThisPreviousChat.CountryAndCity
                AddSurveyLine(GridHeading, NewSurvey)

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblOrganization", "Organization")
                NewSurvey.FieldValue = ThisPreviousChat.OrganisationName
                AddSurveyLine(GridHeading, NewSurvey)

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblDNS", "DNS")
                NewSurvey.FieldValue = ThisPreviousChat.DNS
                ' DNS names are kept on one line.
                AddSurveyLine(GridHeading, NewSurvey, , True)

                ' Chatted To appears only when a user took the chat. Missed chats get their own
                ' Chatted To row further down.
                If ThisPreviousChat.TakenByUser.Length > 0 Then
                    NewSurvey = New clsSurveyResult
                    NewSurvey.FieldName = TextString("lblChattedTo", "Chatted To")
                    NewSurvey.FieldValue = ThisPreviousChat.TakenByUser
                    AddSurveyLine(GridHeading, NewSurvey)
                End If

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblSkills", "Skills")
                NewSurvey.FieldValue = ThisPreviousChat.DepartmentAndSkills
                AddSurveyLine(GridHeading, NewSurvey)

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblStarted", "Started")
                NewSurvey.FieldValue = ThisPreviousChat.StartDate.ToString("G")
                ' Passing the wait time makes the Started row show "(Waited ...)" coloured against
                ' the site's SLA limits.
                AddSurveyLine(GridHeading, NewSurvey,
                              ThisPreviousChat.WaitedForSeconds)

                ' The Finished row is shown only for chats that were not missed, not missed-seen
                ' and are no longer active.
                If ThisPreviousChat.Missed = False And ThisPreviousChat.MissedSeen = False AndAlso ThisPreviousChat.IsActive = False Then
                    NewSurvey = New clsSurveyResult
                    NewSurvey.FieldName = TextString("lblFinished", "Finished")
                    ' The value is the end date plus " (Chatted <duration>)" when
                    ' ChattedForSeconds is above zero, otherwise the end date alone. IIf returns
                    ' Object, so ToString turns it back into text before it is appended.
                    NewSurvey.FieldValue = ThisPreviousChat.EndDate.ToString("G") & IIf(ThisPreviousChat.ChattedForSeconds > 0, " (" + TextString("lblChatted", "Chatted") + " " + ThisPreviousChat.ChattedForDuration + ")", "").ToString
                    AddSurveyLine(GridHeading, NewSurvey)
                End If

                NewSurvey = New clsSurveyResult
                NewSurvey.FieldName = TextString("lblWrapUp", "Wrap Up")
                ' An empty wrap-up value is dropped by AddSurveyLine, so chats without a wrap-up
                ' show no row.
                NewSurvey.FieldValue = ThisPreviousChat.Chat.WrapUp.Value
                AddSurveyLine(GridHeading, NewSurvey)

                ' Missed and missed-seen chats get a Chatted To row reading Missed Chat, and the
                ' Seen By and Seen at rows follow only when a username of the user who saw it is
                ' recorded.
                If ThisPreviousChat.MissedChat = True Or ThisPreviousChat.MissedSeen = True Then
                    NewSurvey = New clsSurveyResult
                    NewSurvey.FieldName = TextString("lblChattedTo", "Chatted To")
                    NewSurvey.FieldValue = TextString("lblMissedChat", "Missed Chat")
                    AddSurveyLine(GridHeading, NewSurvey)

                    If ThisPreviousChat.MissedSeenByUserName.Length > 0 Then
                        NewSurvey = New clsSurveyResult
                        NewSurvey.FieldName = TextString("lblMissedSeenBy", "Seen By")
                        ' The display name is resolved in three steps: the stored seen-by name,
                        ' then the full name of the matching user in the server's user list, then
                        ' the raw username. A username that is not in the list is therefore shown
                        ' as it is.
                        Dim UserName As String = ThisPreviousChat.MissedSeenByName
                        If UserName.Length = 0 Then
                            Dim ThisUser As clsUser = WhosOn.Users.UserForUsername(ThisPreviousChat.MissedSeenByUserName)
                            If ThisUser IsNot Nothing Then
                                UserName = ThisUser.FullName
                            Else
                                UserName = ThisPreviousChat.MissedSeenByUserName
                            End If
                        End If
                        NewSurvey.FieldValue = UserName
                        AddSurveyLine(GridHeading, NewSurvey)

                        NewSurvey = New clsSurveyResult
                        NewSurvey = New clsSurveyResult
                        NewSurvey.FieldName = TextString("lblMissedSeenAt", "Seen at")
                        ' Seen at reuses the chat's EndDate rather than a separate seen time.
                        NewSurvey.FieldValue = ThisPreviousChat.EndDate.ToString("G")
                        AddSurveyLine(GridHeading, NewSurvey)
                    End If

                End If
            End If

            ' The surveys are built after the heading so they use the SearchTerm chosen above;
            ' both append to their own grids, which were cleared at the start.
            FillSurvey()
            FillPostChatSurvey()
            ListTags.ItemsSource = ThisPreviousChat.Chat.Tags

            Dim ThisChatLine As clsChatLine
            Dim NewLine As ChatLineControl

            ' Each history line has IsNew cleared as it is read, whether or not it ends up drawn.
            For i = 0 To ThisPreviousChat.Chat.ChatLines.Count - 1
                ThisChatLine = ThisPreviousChat.Chat.ChatLines(i)
                ThisChatLine.IsNew = False
                ' A line is hidden only in the missed-chat view, when the chat has message text
                ' and the line's text equals the chat email address. Outside missed chats every
                ' line is shown.
                If ThisChatLine.Text <> ThisPreviousChat.Chat.EmailAddress Or FromMissedChats = False Or ThisPreviousChat.MessageText.Length = 0 Then
                    ' Transfer lines are checked first, so a line marked as both transfer and
                    ' finish becomes a plain separator with its text and no time.
                    If ThisChatLine.IsTransferLine = False Then
                        If ThisChatLine.IsFinish = False Then
                            ' Each line control gets the visitor, the width captured at the start
                            ' and the search term, which is empty in the missed-chat view, so no
                            ' highlighting happens there.
                            NewLine = New ChatLineControl(ThisChattingVisitor, SPWidth)
                            NewLine.ChatLine = ThisChatLine
                            NewLine.IsPrevious = True
                            NewLine.HighlightText = SearchTerm
                            StackPanelChatLines.Children.Add(NewLine)
                        Else
                            AddFinishLine(ThisChatLine)
                        End If
                    Else
                        AddTransferLine(ThisChatLine)
                    End If
                End If
            Next

            If FromMissedChats Then
                ' The separator divides the chat history from the operator's response lines, which
                ' follow it.
                AddSeparatorLine(TextString("txtMissedChatResponse", "Missed Chat Response"))
                ' Marking every response line new makes the call below draw all of them once after
                ' the history. That method clears IsNew as it draws, so later calls append only
                ' lines added since.
                For Each ThisChatLine In ThisMissedChat.ResponseLines
                    ThisChatLine.IsNew = True
                Next
                FillNewMissedChatResponseLines()
            End If

            ' Visit detail and the browser tabs come after the chat lines. ShowCRM navigates only
            ' a browser whose tab is currently selected, so a hidden tab is not loaded here.
            FillVisitDetail()
            ShowCRM()
            ' An empty property name refreshes every binding on the panel.
            FirePropertyChanged("")
        Catch ex As Exception
            ' One Try wraps the whole fill. An exception at any step stops the steps after it,
            ' including the final binding refresh, and is logged.
            SystemError("PreviousChatControl.FillChat")
        End Try
    End Sub
    ''' <summary>
    ''' Redraws only the chat history into the lines panel. The heading, the surveys and the browser
    ''' tabs are left as they are.
    ''' </summary>
    Public Sub FillPreviousChatLines()
        Try
            SPWidth = StackPanelChatLines.ActualWidth
            ' Clearing the children also removes separators, response lines and the local notes
            ' such as Saved To or Transcript Emailed To added by earlier actions.
            StackPanelChatLines.Children.Clear()
            Dim ThisChatLine As clsChatLine
            Dim NewLine As ChatLineControl
            For i = 0 To ThisPreviousChat.Chat.ChatLines.Count - 1
                ThisChatLine = ThisPreviousChat.Chat.ChatLines(i)
                ThisChatLine.IsNew = False
                If ThisChatLine.IsTransferLine = False Then
                    If ThisChatLine.IsFinish = False Then
                        NewLine = New ChatLineControl(ThisChattingVisitor, SPWidth)
                        NewLine.ChatLine = ThisChatLine
                        NewLine.IsPrevious = True
                        NewLine.HighlightText = SearchTerm
                        StackPanelChatLines.Children.Add(NewLine)
                    Else
                        AddFinishLine(ThisChatLine)
                    End If
                Else
                    AddTransferLine(ThisChatLine)
                End If
            Next
            ' Unlike FillChat, this applies no missed-chat line filter and scrolls to the newest
            ' line.
            ScrollViewerLines.ScrollToEnd()
        Catch ex As Exception
            SystemError("PreviousChatControl.FillPreviousChatLines")
        End Try
    End Sub
    ''' <summary>
    ''' Appends without clearing and draws only lines whose IsNew is set. Calling it twice in a row
    ''' draws nothing the second time.
    ''' </summary>
    Public Sub FillNewMissedChatResponseLines(Optional ScrollToEnd As Boolean = False)
        Try
            ' The width is read on every call, so response lines added after a resize match the
            ' panel's current width.
            SPWidth = StackPanelChatLines.ActualWidth
            Dim ThisChatLine As clsChatLine
            Dim NewLine As ChatLineControl
            For i = 0 To ThisMissedChat.ResponseLines.Count - 1
                ThisChatLine = ThisMissedChat.ResponseLines(i)
                If ThisChatLine.IsNew Then
                    ThisChatLine.IsNew = False
                    NewLine = New ChatLineControl(ThisChattingVisitor, SPWidth)
                    NewLine.ChatLine = ThisChatLine
                    NewLine.IsPrevious = True
                    StackPanelChatLines.Children.Add(NewLine)
                End If
            Next
            ' AddMissedChatResponse passes True so a newly added reply comes into view. FillChat
            ' uses the default False and stays at the top.
            If ScrollToEnd Then
                ScrollViewerLines.ScrollToEnd()
            End If
        Catch ex As Exception
            SystemError("PreviousChatControl.FillNewMissedChatResponseLines")
        End Try
    End Sub

    ''' <summary>
    ''' Draws the pre-chat survey into its own grid. Unlike the post-chat survey, no field is
    ''' renamed or reformatted, and blank values are still dropped by AddSurveyLine.
    ''' </summary>
    Private Sub FillSurvey()
        Try
            Dim ThisSurveyResult As clsSurveyResult
            For i = 0 To ThisPreviousChat.Chat.PreChatSurvey.Count - 1
                ThisSurveyResult = ThisPreviousChat.Chat.PreChatSurvey.Fields(i)
                ' Internal survey fields are never shown.
                If ThisSurveyResult.IsInternal = False Then
                    AddSurveyLine(GridPreChatSurvey, ThisSurveyResult)
                End If
            Next
        Catch ex As Exception
            SystemError("PreviousChatControl.FillSurvey")
        End Try
    End Sub

    ''' <summary>
    ''' ShowCRM checks which tab is selected itself, so the event arguments are not needed.
    ''' </summary>
    Private Sub Tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Tabs.SelectionChanged
        ShowCRM()
    End Sub
    ''' <summary>
    ''' Browser tabs load only while selected, and navigate again each time their tab is reselected.
    ''' </summary>
    Public Sub ShowCRM()
        Try
            ' Nothing is loaded while no tab is selected. The empty Catch ignores any error here;
            ' both browser methods log their own.
            If Tabs.SelectedItem IsNot Nothing Then
                If TabVisitCRM IsNot Nothing AndAlso TabVisitCRM.IsSelected Then FillCRMBrowser()
                If TabCustom IsNot Nothing AndAlso TabCustom.IsSelected Then FillCustomBrowser()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without a visitor. The CRM address comes from the previous chat, or from the
    ''' missed chat in the missed-chat view, and in both cases needs CRM enabled on that chat's
    ''' site.
    ''' </summary>
    Public Sub FillCRMBrowser()
        Try
            If ThisChattingVisitor IsNot Nothing Then
                ' This falls back to a blank page when CRM is disabled for the site.
                Dim BrowseTo As String = "about:blank"
                If Not FromMissedChats Then
                    If ThisPreviousChat.Site.CRMTabEnabled Then
                        BrowseTo = ThisPreviousChat.CRMURL
                    End If
                Else
                    If ThisMissedChat.Site.CRMTabEnabled Then
                        BrowseTo = ThisMissedChat.CRMURL
                    End If
                End If
                ' The browser is created once and reused for later navigations.
                If BrowserView Is Nothing Then
                    BrowserView = New BrowserControl
                    ContentBrowser.Content = BrowserView
                End If
                BrowserView.BrowseTo(BrowseTo)
            End If
        Catch ex As Exception
            SystemError("PreviousChatControl.FillCRMBrowser")
        End Try
    End Sub

    Public Sub FillCustomBrowser()
        Try
            If ThisChattingVisitor IsNot Nothing Then
                ' The custom browser is created before the address is chosen and is given the
                ' visitor on every call before it navigates.
                If BrowserCustom Is Nothing Then
                    BrowserCustom = New BrowserControl
                    ContentCustom.Content = BrowserCustom
                End If
                Dim BrowseTo As String = "about:blank"
                If ThisChattingVisitor.CustomTabActive Then
                    BrowseTo = ThisChattingVisitor.CustomTabURL
                    ' An active custom tab with no URL also shows a blank page.
                    If BrowseTo.Length = 0 Then BrowseTo = "about:blank"
                End If

                BrowserCustom.ThisChattingVisitor = ThisChattingVisitor
                BrowserCustom.BrowseTo(BrowseTo)
            End If
        Catch ex As Exception
            SystemError("PreviousChatControl.FillCustomBrowser")
        End Try
    End Sub

    Private Sub SurveyLinkClicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim Target As String = CType(sender, Button).Tag.ToString()
            Dim Link As Uri = Nothing
            If Not Uri.TryCreate(Target, UriKind.Absolute, Link) Then
                Uri.TryCreate("http://" & Target, UriKind.Absolute, Link)
            End If
            ' Only http, https and mailto links are launched; any other scheme is ignored.
            If IsWebOrMailLink(Link) Then
                ' AbsoluteUri is the normalised form of the link. Any failure to launch it is
                ' ignored by the empty Catch.
                Process.Start(Link.AbsoluteUri)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for Nothing and for relative URIs, so callers can pass the result of a failed
    ''' TryCreate straight in.
    ''' </summary>
    Private Shared Function IsWebOrMailLink(Link As Uri) As Boolean
        ' Uri.Scheme is always lower case, so a link written with an upper-case scheme still
        ' matches these constants.
        If Link Is Nothing OrElse Not Link.IsAbsoluteUri Then Return False
        Return Link.Scheme = Uri.UriSchemeHttp OrElse
            Link.Scheme = Uri.UriSchemeHttps OrElse
            Link.Scheme = Uri.UriSchemeMailto
    End Function

    ''' <summary>
    ''' Adds one row: the field name in column 0 and the value in column 1. A positive wait time
    ''' switches to the Started layout with the waited note, NoWrapping keeps the value on one line,
    ''' and email or URL fields also get a launch button.
    ''' </summary>
    Private Sub AddSurveyLine(GridSurvey As Grid, SurveyLine As clsSurveyResult, Optional WaitedForSecs As Integer = 0, Optional NoWrapping As Boolean = False)
        Try

            ' Blank or whitespace-only values add no row at all, so optional heading rows
            ' disappear rather than showing an empty value.
            If SurveyLine.FieldValue.Trim.Length = 0 Then Return

            Dim NewRow As New RowDefinition
            Dim ThisTextBlock As TextBlock
            Dim ThisTextBox As TextBox
            Dim ThisWrap As TextWrapping
            Dim blnRating As Boolean

            If Not NoWrapping Then
                ThisWrap = TextWrapping.Wrap
            Else
                ThisWrap = TextWrapping.NoWrap
            End If
            ' The count is read before the new row is added, so r is the index of the row being
            ' added.
            Dim r As Integer = GridSurvey.RowDefinitions.Count
            If r < 0 Then r = 0
            GridSurvey.RowDefinitions.Add(NewRow)

            ' Field name and ":"
            ThisTextBlock = New TextBlock
            ' The name label is two points smaller than the chat font and never wraps; the value
            ' beside it carries the wrapping.
            ThisTextBlock.Text = SurveyLine.FieldName & ":"
            ThisTextBlock.FontSize = MyTheme.ChatFontSize - 2
            ThisTextBlock.TextWrapping = TextWrapping.NoWrap
            ThisTextBlock.Padding = New Thickness(0, 0, 0, 2)
            ThisTextBlock.VerticalAlignment = VerticalAlignment.Top
            Grid.SetColumn(ThisTextBlock, 0)
            Grid.SetRow(ThisTextBlock, r)
            GridSurvey.Children.Add(ThisTextBlock)

            ' A field whose name contains "rating" in any case and whose value is numeric is drawn
            ' as a rating block. That happens even while a search term is active, so ratings are
            ' never highlighted.
            If SurveyLine.FieldName.ToLower.Contains("rating") And IsNumeric(SurveyLine.FieldValue) Then
                blnRating = True
            End If

            ' The wait-time layout ignores SearchTerm, the rating check, NoWrapping and the link
            ' button; it always draws a plain wrapping value followed by the waited note.
            If WaitedForSecs > 0 Then
                Dim StackPanel As New StackPanel
                StackPanel.Orientation = Orientation.Horizontal
                StackPanel.Margin = New Thickness(0)
                ' A read-only borderless TextBox is used instead of a TextBlock, so the value can
                ' still be selected and copied while looking like plain text.
                Dim ThisTextBox1 As New TextBox
                ThisTextBox1.Text = SurveyLine.FieldValue
                ThisTextBox1.IsReadOnly = True
                ThisTextBox1.BorderThickness = New Thickness(0)
                ThisTextBox1.Background = Brushes.Transparent
                ThisTextBox1.Foreground = MyTheme.TextColorLighter
                ThisTextBox1.FontWeight = FontWeights.Bold
                ThisTextBox1.FontSize = MyTheme.ChatFontSize - 2
                ThisTextBox1.TextWrapping = TextWrapping.Wrap
                ThisTextBox1.VerticalAlignment = VerticalAlignment.Top
                StackPanel.Children.Add(ThisTextBox1)

                ' (Waited 2m)
                Dim WaitedTextBlock As New TextBlock
                WaitedTextBlock.Text = "(" + DefaultTextStrings.Waited + " " + DurationFromSeconds(WaitedForSecs) + ")"
                WaitedTextBlock.Foreground = MyTheme.TextColorLighter
                WaitedTextBlock.FontSize = MyTheme.ChatFontSize - 2
                WaitedTextBlock.FontWeight = FontWeights.Bold
                WaitedTextBlock.Margin = New Thickness(3, 0, 0, 0)
                WaitedTextBlock.VerticalAlignment = VerticalAlignment.Top
                ' The warning colour is applied first and the error colour second, so a wait over
                ' both limits shows the error colour. For example, with a warning limit of 60 and
                ' an error limit of 120, a 90 s wait gets the warning colour and a 150 s wait the
                ' error colour.
                If WaitedForSecs > ThisPreviousChat.Site.ChatSLAWarning Then WaitedTextBlock.Foreground = MyTheme.ChattingVisitorBorderNotChatting30
                If WaitedForSecs > ThisPreviousChat.Site.ChatSLAError Then WaitedTextBlock.Foreground = MyTheme.ChattingVisitorBorderNotChatting60

                StackPanel.VerticalAlignment = VerticalAlignment.Top
                StackPanel.Children.Add(WaitedTextBlock)

                Grid.SetColumn(StackPanel, 1)
                Grid.SetRow(StackPanel, r)
                GridSurvey.Children.Add(StackPanel)
            Else

                ' Text of answer
                If SearchTerm.Length = 0 Or blnRating Then
                    If Not blnRating Then
                        ThisTextBox = New TextBox
                        ThisTextBox.Text = SurveyLine.FieldValue
                        ThisTextBox.IsReadOnly = True
                        ThisTextBox.BorderThickness = New Thickness(0)
                        ThisTextBox.Background = Brushes.Transparent
                        ThisTextBox.Foreground = MyTheme.TextColorLighter
                        ThisTextBox.FontWeight = FontWeights.Bold
                        ThisTextBox.FontSize = MyTheme.ChatFontSize - 2
                        ThisTextBox.TextWrapping = ThisWrap
                        ThisTextBox.VerticalAlignment = VerticalAlignment.Top
                        Grid.SetColumn(ThisTextBox, 1)
                        Grid.SetRow(ThisTextBox, r)
                        GridSurvey.Children.Add(ThisTextBox)
                    Else
                        ' The theme builds the rating display from the value text; only its
                        ' alignment and grid cell are set here.
                        ThisTextBlock = MyTheme.RatingTextBlock(SurveyLine.FieldValue)
                        ThisTextBlock.VerticalAlignment = VerticalAlignment.Top
                        Grid.SetColumn(ThisTextBlock, 1)
                        Grid.SetRow(ThisTextBlock, r)
                        GridSurvey.Children.Add(ThisTextBlock)
                    End If
                Else
                    ' The highlight block receives both the full value and SearchTerm and does the
                    ' highlighting itself; alignment, wrapping and styling match the plain text
                    ' box.
                    Dim TB As New SearchHightlightTextBlock
                    TB.Text = SurveyLine.FieldValue
                    TB.SearchText = SearchTerm
                    TB.Background = Brushes.Transparent
                    TB.Foreground = MyTheme.TextColorLighter
                    TB.FontWeight = FontWeights.Bold
                    TB.FontSize = MyTheme.ChatFontSize - 2
                    TB.TextWrapping = ThisWrap
                    TB.VerticalAlignment = VerticalAlignment.Top
                    Grid.SetColumn(TB, 1)
                    Grid.SetRow(TB, r)
                    GridSurvey.Children.Add(TB)
                End If

                ' The link button sits in the same cell as the value, right-aligned over it. Its
                ' Tag holds the launch target, with "mailto:" added for email fields.
                If SurveyLine.IsEmail Or SurveyLine.IsURL Then
                    Dim ThisButton As New Button
                    ' The button shows a single character built from a hexadecimal code point,
                    ' styled by LinkButtonStyle.
                    ThisButton.Content = ChrW(Convert.ToInt32("f08e", 16))
                    ThisButton.Style = LinkButtonStyle
                    ThisButton.Tag = IIf(SurveyLine.IsEmail,
                                         "mailto:" & SurveyLine.FieldValue,
                                         SurveyLine.FieldValue)
                    ThisButton.Margin = New Thickness(5, 2, 0, 0)
                    ThisButton.HorizontalAlignment = HorizontalAlignment.Right
                    ThisButton.VerticalAlignment = VerticalAlignment.Top
                    ThisButton.ToolTip = DefaultTextStrings.Open
                    ThisButton.FontSize = MyTheme.ChatFontSize - 2
                    Grid.SetColumn(ThisButton, 1)
                    Grid.SetRow(ThisButton, r)
                    GridSurvey.Children.Add(ThisButton)
                    ' The handler is attached to each new button. The buttons are removed with the
                    ' other children when FillChat clears the grid.
                    AddHandler ThisButton.Click, AddressOf SurveyLinkClicked

                End If
            End If
        Catch ex As Exception
            SystemError("PreviousChatControl.AddSurveyLine")
        End Try
    End Sub
    ''' <summary>
    ''' The field name is lowercased before matching, so any case of queuedseconds is caught. The
    ''' rewrite changes the chat's own result, so a later FillChat of the same chat no longer
    ''' matches this case and shows that row only if it is not internal. ExportToExcel also reads
    ''' the rewritten name and value.
    ''' </summary>
    Private Sub FillPostChatSurvey()
        Try
            Dim ThisSurveyResult As clsSurveyResult
            For i = 0 To ThisPreviousChat.Chat.PostChatSurvey.Count - 1
                ThisSurveyResult = ThisPreviousChat.Chat.PostChatSurvey.Fields(i)
                Select Case ThisSurveyResult.FieldName.ToLower
                    ' The queued-seconds field is shown even when internal. Its name and value are
                    ' rewritten on the chat's own survey result, not on a copy.
                    Case "queuedseconds"
                        ' Time in queue is in seconds - show nicely
                        If IsNumeric(ThisSurveyResult.FieldValue) Then
                            ' A numeric value becomes a readable duration; for example a value of
                            ' 125 is passed to DurationFromSeconds as 125 seconds. A non-numeric
                            ' value is shown unchanged under the new name.
                            Dim Secs As Integer = CInt(ThisSurveyResult.FieldValue)
                            ThisSurveyResult.FieldValue = DurationFromSeconds(Secs)
                        End If
                        ThisSurveyResult.FieldName = TextString("txtInQueueFor", "In Queue For")
                        AddSurveyLine(GridPostChatSurvey, ThisSurveyResult)

                    Case Else
                        If ThisSurveyResult.IsInternal = False Then
                            AddSurveyLine(GridPostChatSurvey, ThisSurveyResult)
                        End If
                End Select
            Next
        Catch ex As Exception
            SystemError("PreviousChatControl.FillPostChatSurvey")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the text of a finish line and draws it as a separator. With empty text, no time is
    ''' added and an empty separator is drawn.
    ''' </summary>
    Private Sub AddFinishLine(ThisChatLine As clsChatLine)
        Try
            Dim S As String = ThisChatLine.Text
            If S.Length > 0 Then
                ' A trailing period is dropped so the time can follow. Today's lines read "<text>
                ' <At> <time>", older ones "<text> <time>".
                If Mid(S, S.Length, 1) = "." Then
                    S = Mid(S, 1, S.Length - 1)
                End If

                ' The line's time text is produced with the chat's start date passed in, and the
                ' At word is inserted only when the line is dated today.
                Dim HideDate As String = ThisChatLine.LineTime(ThisPreviousChat.Chat.DateStarted)
                S += IIf(ThisChatLine.Dated.Date = Now.Date,
                         " " + DefaultTextStrings.At + " ", " ").ToString +
                     HideDate
            End If
            AddSeparatorLine(S)
        Catch ex As Exception
            SystemError("ChatUserControl.AddFinishLine")
        End Try
    End Sub

    ''' <summary>
    ''' Also used for the local notes the panel adds, such as emailed, texted, saved, copied and
    ''' call started. Those lines are only drawn and are not added to the chat.
    ''' </summary>
    Private Sub AddTransferLine(ThisChatLine As clsChatLine)
        Try
            AddSeparatorLine(ThisChatLine.Text)
        Catch ex As Exception
            SystemError("PreviousChatControl.AddTransferLine")
        End Try
    End Sub

    ''' <summary>
    ''' Separators go into the same panel as the chat lines, so they are cleared along with them by
    ''' FillChat and FillPreviousChatLines.
    ''' </summary>
    Private Sub AddSeparatorLine(Text As String)
        Try
            Dim Border As New Border
            Dim TextBlock As New TextBlock

            Border.BorderThickness = New Thickness(0, 1, 0, 0)
            Border.SnapsToDevicePixels = True
            Border.BorderBrush = MyTheme.ChatViewSeparator
            Border.Margin = New Thickness(0, 15, 0, 10)

            TextBlock.Text = Text
            TextBlock.TextWrapping = TextWrapping.Wrap
            TextBlock.Padding = New Thickness(20, 0, 20, 0)
            TextBlock.HorizontalAlignment = HorizontalAlignment.Center
            TextBlock.Foreground = MyTheme.TextColorGray
            TextBlock.Background = MyTheme.ChatBackground
            ' The negative top margin pulls the text up over the border's top line. The
            ' chat-coloured background then masks the line behind the text, leaving a centred
            ' label on a rule.
            TextBlock.Margin = New Thickness(0, -9, 0, 0)

            Border.Child = TextBlock
            StackPanelChatLines.Children.Add(Border)
        Catch ex As Exception
            SystemError("PreviousChatControl.AddSeparatorLine")
        End Try
    End Sub

    ''' <summary>
    ''' Handles hyperlink navigation requests and applies the same scheme check as the survey
    ''' buttons before launching; any failure is ignored.
    ''' </summary>
    Private Sub LinkClicked(sender As Object, e As Navigation.RequestNavigateEventArgs)
        Try
            Dim Text As String = e.Uri.ToString
            If IsWebOrMailLink(e.Uri) Then
                Process.Start(e.Uri.ToString)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The name must match a property exactly, since bindings compare names as text; an empty
    ''' string refreshes all of them. Exceptions thrown by subscribers are swallowed here.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Each button toggles its own popup and closes the other two. On open, the fields are
            ' refilled from the chat, which discards earlier edits.
            PopupEmail.IsOpen = Not PopupEmail.IsOpen
            PopupSMS.IsOpen = False
            PopupCallback.IsOpen = False
            If PopupEmail.IsOpen Then
                ' The sending flag is reset each time the popup opens, so a popup reopened after
                ' an earlier send shows the form rather than the sending indicator.
                blnTranscriptSending = False
                FirePropertyChanged("TranscriptSendingVisibility")
                FirePropertyChanged("TranscriptSendingVisibilityNot")
                ' From comes from the connected user, while To and Subject come from the chat.
                txtEmailFrom.Text = MyConnectedUser.EmailAddressFrom
                txtEmailTo.Text = ThisPreviousChat.ContactEmail
                txtSubject.Text = ThisPreviousChat.TranscriptSubject
                txtEmailTo.Focus()
                ' Starting the timer makes the popup close on a later tick once the pointer has
                ' left both the popup and the toolbar.
                PopupOpenedTimer.Start()
            End If
        Catch ex As Exception
            SystemError("PreviousChatControl.btnEmail")
        End Try
    End Sub

    Private Sub btnSMS_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Same toggle-and-refill pattern as the email popup. The Catch is empty, so errors
            ' here are neither shown nor logged.
            PopupSMS.IsOpen = Not PopupSMS.IsOpen
            PopupEmail.IsOpen = False
            PopupCallback.IsOpen = False
            If PopupSMS.IsOpen Then
                txtSMSTo.Text = ThisPreviousChat.ContactTelephone
                txtSMSMessage.Text = ThisPreviousChat.TranscriptSubject
                txtSMSTo.Focus()
                PopupOpenedTimer.Start()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BtnPhone_Click(sender As Object, e As RoutedEventArgs)
        Try
            PopupCallback.IsOpen = Not PopupCallback.IsOpen
            PopupEmail.IsOpen = False
            PopupSMS.IsOpen = False
            If PopupCallback.IsOpen Then
                txtPhoneNumber.Text = ThisPreviousChat.ContactTelephone
                ' The spoken message starts from the site's callback text and passes through the
                ' visitor's text replacements before it is shown for editing.
                txtPhoneSay.Text = ThisChattingVisitor.ChatTextReplacements(ThisPreviousChat.Site.TwilioCallbackSay)
                txtPhoneNumber.Focus()
                PopupOpenedTimer.Start()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Every two seconds this closes any popup the mouse is over neither it nor the toolbar. The
    ''' popups set StaysOpen, so this tick is what dismisses them when the pointer leaves. The timer
    ''' stops once all three are closed and is restarted by the next open.
    ''' </summary>
    Public Sub PopupOpenTimer_Tick(sender As Object, e As EventArgs)
        ' On Error Resume Next makes each popup check run even if an earlier one throws.
        On Error Resume Next
        If PopupEmail.IsOpen Then
            ' For example, if the email popup is open and the pointer moves onto the chat lines,
            ' the next tick, at most two seconds later, closes it; resting the pointer on the
            ' toolbar keeps it open.
            If PopupEmail.IsMouseOver = False And BorderTools.IsMouseOver = False Then
                PopupEmail.IsOpen = False
            End If
        End If
        If PopupSMS.IsOpen Then
            If PopupSMS.IsMouseOver = False And BorderTools.IsMouseOver = False Then
                PopupSMS.IsOpen = False
            End If
        End If
        If PopupCallback.IsOpen Then
            If PopupCallback.IsMouseOver = False And BorderTools.IsMouseOver = False Then
                PopupCallback.IsOpen = False
            End If
        End If
        ' The timer stops only when all three popups are closed, so it keeps ticking while any one
        ' of them is still open.
        If PopupEmail.IsOpen = False And
            PopupSMS.IsOpen = False And
            PopupCallback.IsOpen = False Then
            PopupOpenedTimer.Stop()
        End If
    End Sub


    ''' <summary>
    ''' Shows a modal message box and maps the answer to True or False. An exception while showing
    ''' it returns False, so callers that require confirmation then do nothing.
    ''' </summary>
    Private Function AskForConfirmation(Heading As String, Message As String, Optional ShowYesNo As Boolean = True) As Boolean
        Try
            ' The email popup is closed before the message box is shown.
            If PopupEmail.IsOpen = True Then PopupEmail.IsOpen = False
            Dim Button As MessageBoxButton
            Dim Icon As MessageBoxImage

            Dim blnChoice As Boolean = False
            Dim Choice As MessageBoxResult
            Dim ChoiceYes As MessageBoxResult

            If Not ShowYesNo Then
                Icon = MessageBoxImage.Information
                Button = MessageBoxButton.OK
                ChoiceYes = MessageBoxResult.OK
            Else
                Icon = MessageBoxImage.Question
                Button = MessageBoxButton.YesNo
                ChoiceYes = MessageBoxResult.Yes
            End If

            ' The default button is the positive choice, so pressing Enter answers Yes, or OK for
            ' information boxes.
            Choice = MessageBox.Show(Message, Heading, Button,
                                     Icon, ChoiceYes)
            ' Yes or Cancel returns True. With ShowYesNo False the only result is OK, which
            ' returns False, so callers ignore the result of information-only boxes.
            If Choice = MessageBoxResult.Cancel Or Choice = MessageBoxResult.Yes Then blnChoice = True
            Return blnChoice
        Catch
            Return False
        End Try
    End Function

    Public ReadOnly Property TranscriptFromVisibility As Visibility
        Get
            ' With Office 365 sending, the From row is hidden and the popup height shrinks to
            ' match.
            If Office365Enabled Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property
    Public ReadOnly Property TranscriptHeight As Integer
        Get
            If Office365Enabled Then
                ' The From row is hidden under Office 365, so the popup is 30 pixels shorter.
                Return 150
            Else
                Return 180
            End If
        End Get
    End Property
    ''' <summary>
    ''' These two always return opposite values of blnTranscriptSending, so the XAML can switch
    ''' between the form and the sending indicator.
    ''' </summary>
    Public ReadOnly Property TranscriptSendingVisibility As Visibility
        Get
            If blnTranscriptSending Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property TranscriptSendingVisibilityNot As Visibility
        Get
            If Not blnTranscriptSending Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sending runs one 100 ms tick after the click so the "Sending..." binding change can render
    ''' before SendEmail blocks the UI thread with the actual send.
    ''' </summary>
    Private Sub SendTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first means one send per click, even if SendEmail takes longer than the timer
        ' interval.
        SendTimer.Stop()
        SendEmail()
    End Sub

    ''' <summary>
    ''' Checks the required addresses, switches the popup to its sending state and defers the actual
    ''' send to SendTimer_Tick. A missing address shows a message and leaves the popup as it is.
    ''' </summary>
    Private Sub btnEmailSend_Click(sender As Object, e As RoutedEventArgs)
        Try

            ' Office 365 needs only a To address; other routes need both From and To.
            If Not Office365Enabled Then
                If txtEmailFrom.Text.Length = 0 Or
                        txtEmailTo.Text.Length = 0 Then
                    ' Used as an information box with an OK button; the result is ignored.
                    AskForConfirmation(TextString("txtSendTranscript", "Send Transcript"),
                                       TextString("txtSendTranscriptNoAddress", "You must enter the From and To addresses."),
                                       False)
                    Exit Sub
                End If
            Else
                If txtEmailTo.Text.Length = 0 Then
                    AskForConfirmation(TextString("txtSendTranscript", "Send Transcript"),
                                       TextString("txtSendTranscriptNoToAddress", "You must enter the To address."),
                                       False)
                    Exit Sub
                End If
            End If

            ' Once this flag is set, the Finally block in SendEmail clears it on every outcome,
            ' including its early Exit Sub paths.
            blnTranscriptSending = True
            FirePropertyChanged("TranscriptSendingVisibility")
            FirePropertyChanged("TranscriptSendingVisibilityNot")
            SendTimer.Start()
        Catch ex As Exception
            SystemError("PreviousChatControl.btnEmailSend")
        End Try
    End Sub

    ''' <summary>
    ''' The Texted To note is drawn before the server call, so it appears even if the call throws.
    ''' The chat is then marked handled.
    ''' </summary>
    Private Sub btnSMSSend_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' An empty To number is ignored without any message.
            If txtSMSTo.Text.Length = 0 Then Exit Sub

            Dim NewLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
            NewLine.IsTransferLine = True
            NewLine.Text = TextString("txtTranscriptTextedTo", "Transcript Texted To") & " " & txtSMSTo.Text
            AddTransferLine(NewLine)
            ScrollViewerLines.ScrollToEnd()

            WhosOn.SendTranscriptPreviousChat(ThisPreviousChat, txtSMSTo.Text, "", txtSMSMessage.Text, True, False)
            PopupSMS.IsOpen = False
            ThisPreviousChat.MissedChatHandled = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts a phone callback for this chat. In the missed-chat view it first registers the
    ''' response as started, and a successful call is recorded as a response line.
    ''' </summary>
    Private Sub BtnCallBack_Click(sender As Object, e As RoutedEventArgs)
        Try
            If txtPhoneNumber.Text.Length = 0 Then Exit Sub

            ' Starting a callback on a missed chat registers the response as started first, once
            ' per chat.
            If FromMissedChats AndAlso
                ThisMissedChat IsNot Nothing AndAlso
                    ThisMissedChat.ResponseStarted = False Then
                WhosOn.MissedChatResponseStarted(ThisMissedChat)
                FirePropertyChanged("")
            End If

            ' The server call returns True when the call starts. On False nothing is recorded and
            ' only the popup closes.
            If WhosOn.CallBackStart(ThisPreviousChat.Site, ThisPreviousChat.ChatUID, txtPhoneNumber.Text, txtPhoneSay.Text) Then
                Dim CallStartedText As String = TextString("txtCallBackStarted", "Call started") + " " + txtPhoneNumber.Text
                ' For missed chats the call is recorded as a response line, so it counts toward
                ' the close confirmation in SendMissedChatResponse. Otherwise it is only shown as
                ' a separator.
                If FromMissedChats Then
                    ThisMissedChat.CallbackStarted = True
                    ThisMissedChat.CallbackStartedAt = Now
                    AddMissedChatResponse(CallStartedText)
                Else
                    Dim NewLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
                    NewLine.IsTransferLine = True
                    NewLine.Text = CallStartedText
                    AddTransferLine(NewLine)
                    ScrollViewerLines.ScrollToEnd()
                End If
            End If
            ' The popup closes whether or not the call started.
            PopupCallback.IsOpen = False
        Catch ex As Exception
            SystemError("PreviousChatControl.btnCallBack")
        End Try
    End Sub

    ''' <summary>
    ''' Sends the transcript by one of three routes. Office 365 when enabled. A direct SMTP send
    ''' using the server licence's mail settings when PDF is checked and BuildRevision is below 666.
    ''' Otherwise the server sends it. After any route that did not fail, a note line is added and
    ''' the chat marked handled.
    ''' </summary>
    Private Sub SendEmail()
        Try
            Dim PDF As Boolean
            If chkPDF.IsChecked Then
                PDF = True
            End If
            ' The checkbox state is stored as the default for the next panel, which the
            ' constructor reads back.
            My.Settings.PDFTranscript = PDF

            Dim ToAddress As String = txtEmailTo.Text
            ' Semicolons become commas, so either separator can be typed. For example, two
            ' addresses separated by ";" give two entries. Empty entries, from a trailing comma or
            ' ",,", are skipped only in the SMTP route; the Office 365 and server routes receive
            ' the whole string.
            ToAddress = ToAddress.Replace(";", ",")
            Dim ToAddresses As String() = ToAddress.Split(","c)

            Dim FromAddress As String = txtEmailFrom.Text
            FromAddress = FromAddress.Replace(";", ",")
            ' The From text is split the same way, but only the SMTP route uses an entry, the
            ' first one. The server route receives the whole From text.
            Dim FromAddresses As String() = FromAddress.Split(","c)

            Dim PDFFilename As String = ""

            ' A Version18 licence with no mail server configured stops the send before any PDF is
            ' built, unless Office 365 is handling mail.
            If WhosOn.ServerLicence.Capabilities.Version18 AndAlso WhosOn.ServerLicence.MailServer.Length = 0 And Not Office365Enabled Then
                AskForConfirmation("No mail server", "Cannot send email. Please configure the mail server settings for the WhosOn Server", False)
                Exit Sub
            End If

            Dim blnPDFOK As Boolean
            ' The PDF is built only for the Version18 licence or Office 365. Otherwise the PDF
            ' flag is only passed on to the server route at the end.
            If PDF AndAlso (WhosOn.ServerLicence.Capabilities.Version18 Or Office365Enabled) Then
                Try
                    ' Any existing file is deleted first, so the FileExists check afterwards shows
                    ' this call created the PDF. If creation fails, blnPDFOK stays False and the
                    ' HTML transcript is sent as the body instead.
                    PDFFilename = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & ThisPreviousChat.TranscriptFileName & ".pdf"
                    If My.Computer.FileSystem.FileExists(PDFFilename) Then
                        My.Computer.FileSystem.DeleteFile(PDFFilename)
                    End If
                    HTMLToPDF.CreatePDFFromHTML(ThisPreviousChat.ChatHTML(True), PDFFilename)
                    blnPDFOK = My.Computer.FileSystem.FileExists(PDFFilename)
                Catch ex As Exception
                    SystemError("ChatUserControl.btnEmailSend_PDF")
                End Try
            End If

            If Office365Enabled Then
                ' A new Office 365 client is created and logged in for every send.
                Dim ThisOff365 As New WhosOnOffice365.clsWhosOnOffice365()
                ' Only a login result of "OK" goes on to send.
                If ThisOff365.Login(Office365URL,
                                        Office365Username,
                                        Office365Password) = "OK" Then
                    Dim Body As String
                    ' With a PDF the body is a short note naming the transcript, otherwise it is
                    ' the full chat HTML.
                    If blnPDFOK Then
                        Body = TextString("txtPleaseFindAttached", "Please find attached") + ":" + vbCrLf +
                                    ThisPreviousChat.TranscriptSubject
                    Else
                        Body = ThisPreviousChat.ChatHTML
                    End If
                    ' The message also goes to the configured CC address for sent transcripts, and
                    ' the PDF path is passed as the attachment file name.
                    Dim R As String = ThisOff365.SendMessage(ToAddress,
                                                             Office365CCSentTrancripts,
                                                             "",
                                                             txtSubject.Text,
                                                             Body,
                                                             PDFFilename)
                    ' Office 365 reports success as "OK"; any other text is shown to the user.
                    If R <> "OK" Then
                        AskForConfirmation("Office 365",
                                           "Could not send message via Office 365: " & R,
                                           False)
                        Exit Sub
                    End If
                Else
                    AskForConfirmation("Office 365", "Could not log in to Office 365", False)
                    Exit Sub
                End If
                ThisOff365 = Nothing
            ElseIf PDF And WhosOn.ServerLicence.BuildRevision < 666 Then
                ' The host, port, credentials and TLS setting all come from the server licence's
                ' mail settings.
                Dim ThisClient As New Net.Mail.SmtpClient(WhosOn.ServerLicence.MailServer, WhosOn.ServerLicence.MailServerPort)
                Dim ThisMessage As New System.Net.Mail.MailMessage

                ThisClient.Credentials = New Net.NetworkCredential(WhosOn.ServerLicence.MailServerUser, WhosOn.ServerLicence.MailServerPass)
                ThisClient.EnableSsl = WhosOn.ServerLicence.MailServerSecure

                ' Without a PDF the chat HTML is attached as an HTML alternate view; with one, the
                ' PDF is attached and the body is a short note.
                If Not blnPDFOK Then
                    Dim AV1 As Net.Mail.AlternateView =
                                Net.Mail.AlternateView.CreateAlternateViewFromString(
                                    ThisPreviousChat.ChatHTML, Nothing, "text/html")
                    ThisMessage.AlternateViews.Add(AV1)
                Else
                    Dim Attachment As New Net.Mail.Attachment(PDFFilename)
                    ThisMessage.Attachments.Add(Attachment)
                    blnPDFOK = True
                    ThisMessage.Body = TextString("txtPleaseFindAttached", "Please find attached") + " " + ThisPreviousChat.TranscriptSubject
                End If


                ' UTF-8 subject encoding keeps non-ASCII characters in the subject intact.
                ThisMessage.SubjectEncoding = System.Text.Encoding.UTF8
                ThisMessage.Subject = txtSubject.Text
                ' Only the first From entry is used as the sender.
                ThisMessage.From = New Net.Mail.MailAddress(FromAddresses(0), MyConnectedUser.MyName)

                ' Each non-empty entry is parsed as an address when added. An invalid entry throws
                ' to the outer Catch, which logs it and leaves the popup open.
                For i = 0 To ToAddresses.Count - 1
                    If ToAddresses(i).Length > 0 Then
                        ThisMessage.[To].Add(ToAddresses(i))
                    End If
                Next

                ' The body is marked as HTML; in the PDF case that is the short note.
                ThisMessage.IsBodyHtml = True
                ' Timeout is in milliseconds: 10000 allows 10 seconds for the send.
                ThisClient.Timeout = 10000
                Try
                    ' A failed send shows the error text and exits. The Finally block still
                    ' disposes the message and client on that path, and disposing the message also
                    ' releases its attachments.
                    ThisClient.Send(ThisMessage)
                Catch
                    AskForConfirmation("Error", "Could not send email. Check email server sending configuration: " & Err.Description, False)
                    Exit Sub
                Finally
                    ThisMessage.Dispose()
                    ThisClient.Dispose()
                End Try
                ThisMessage = Nothing
                ThisClient = Nothing
            Else
                ' The server route gets the raw To and From strings, the subject and the PDF
                ' checkbox value.
                WhosOn.SendTranscriptPreviousChat(ThisPreviousChat, ToAddress, FromAddress, txtSubject.Text, False, PDF)
            End If

            ' This line and the handled flag are set after whichever route ran, unless the login
            ' or a send failed or an exception reached the outer Catch.
            Dim ThisChatLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
            ' The note is drawn locally only and not added to the chat.
            ThisChatLine.IsTransferLine = True
            ThisChatLine.Text = TextString("txtTranscriptEmailedTo", "Transcript Emailed To") & " " & txtEmailTo.Text
            AddTransferLine(ThisChatLine)
            ScrollViewerLines.ScrollToEnd()
            PopupEmail.IsOpen = False
            ' Any successful email also marks the chat handled, in every view, not just the
            ' missed-chat one.
            ThisPreviousChat.MissedChatHandled = True
        Catch ex As Exception
            SystemError("PreviousChatControl.SendEmail")
        Finally
            ' Runs after every outcome, so the popup always returns to its form state even if
            ' sending failed or threw.
            blnTranscriptSending = False
            FirePropertyChanged("TranscriptSendingVisibility")
            FirePropertyChanged("TranscriptSendingVisibilityNot")
        End Try

    End Sub

    Private Sub btnEmailCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Cancel only closes the popup; the next open refills its fields from the chat.
        PopupEmail.IsOpen = False
    End Sub

    Private Sub btnSMSCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnSMSCancel.Click
        PopupSMS.IsOpen = False
    End Sub

    Private Sub BtnCallBackCancel_Click(sender As Object, e As RoutedEventArgs)
        PopupCallback.IsOpen = False
    End Sub

    ''' <summary>
    ''' Saves the transcript in the format chosen by the file extension, adds a Saved To note and
    ''' opens the file. The suggested name is the chat's transcript file name.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim SaveFileBrowser As New Microsoft.Win32.SaveFileDialog
            SaveFileBrowser.Filter = "HTML File (*.htm)|*.htm|Excel File (*.xlsx)|*.xlsx|Text File (*.txt)|*.txt|PDF File (*.pdf)|*.pdf"
            SaveFileBrowser.FileName = ThisPreviousChat.TranscriptFileName
            ' ShowDialog returns a nullable Boolean; a Nothing result counts as False here, so the
            ' save runs only after OK.
            If SaveFileBrowser.ShowDialog Then

                Dim Filename As String = SaveFileBrowser.FileName
                If Filename.Length > 0 Then
                    Try
                        ' An existing file is deleted first. If it is locked, the save is
                        ' abandoned with a message.
                        If My.Computer.FileSystem.FileExists(Filename) Then
                            My.Computer.FileSystem.DeleteFile(Filename)
                        End If
                    Catch
                        AskForConfirmation("Error", "Unable to delete existing file. Is the file open?", False)
                        Exit Sub
                    End Try

                    Dim Ext As String = ""
                    ' The extension is taken after the last dot and lowercased, so "Chat.XLSX"
                    ' selects the Excel branch.
                    Dim iDot As Integer = InStrRev(Filename, ".")
                    ' A name without a dot leaves Ext empty, which reaches Case Else; the
                    ' NotSupportedException is caught below and shown as "Could not save".
                    If iDot > 0 Then Ext = Mid(Filename, iDot + 1).ToLower
                    Try
                        Select Case Ext
                            Case "pdf"
                                HTMLToPDF.CreatePDFFromHTML(ThisPreviousChat.ChatHTML(True), Filename)
                            Case "htm", "html"
                                ' The file was deleted above, so writing with append False creates
                                ' it fresh.
                                My.Computer.FileSystem.WriteAllText(Filename, ThisPreviousChat.ChatHTML(True), False, System.Text.Encoding.ASCII)
                            Case "xlsx"
                                ' A failed Excel export stops here, so no "Saved To" line is added
                                ' and the file is not opened.
                                If Not ExportToExcel(Filename) Then Exit Sub
                            Case "txt"
                                ' The text export uses the same ToText output as the Copy button,
                                ' written as UTF-8.
                                My.Computer.FileSystem.WriteAllText(Filename, ThisPreviousChat.ToText, False, System.Text.Encoding.UTF8)
                            Case Else
                                Throw New NotSupportedException(Ext)
                        End Select

                        ' The Saved To note is not marked as a transfer line, but AddTransferLine
                        ' draws any line as a separator.
                        Dim ThisChatLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
                        ThisChatLine.Text = TextString("txtSavedTo", "Saved To") & " " & Filename
                        AddTransferLine(ThisChatLine)
                        ScrollViewerLines.ScrollToEnd()

                        Try
                            ' Opens the saved file with its associated application; failure to
                            ' open it is ignored.
                            Process.Start(Filename)
                        Catch

                        End Try
                    Catch
                        ' The result of this box is ignored.
                        AskForConfirmation("Error Saving", "Could not save " & Filename, True)
                    End Try
                End If
            End If
        Catch ex As Exception
            SystemError("PreviousChatControl.btnSave")
        End Try
    End Sub

    Private Sub BtnCopy_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Copies the same plain text the txt export writes, then adds a local note line.
            Clipboard.SetText(ThisPreviousChat.ToText)
            Dim ThisChatLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
            ThisChatLine.Text = "Copied to Clipboard."
            AddTransferLine(ThisChatLine)
            ScrollViewerLines.ScrollToEnd()
        Catch ex As Exception
            SystemError("ChatUserControl.btnCopy")
        End Try
    End Sub

    ''' <summary>
    ''' Builds an Excel workbook with the chat details, non-internal survey fields, every chat line,
    ''' the wrap-up and the transcript URL. Any exception is logged and returns False, which makes
    ''' btnSave_Click stop before the Saved To note.
    ''' </summary>
    Private Function ExportToExcel(FileName As String) As Boolean
        Try

            ' GemBox requires a licence to be set before a workbook is created.
            GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")

            ' The title becomes the worksheet name.
            Dim Title As String = TextString("txtPopupChatWith", "Chat Width %VALUE%", ThisPreviousChat.VisitorName)

            Dim wbook As New GemBox.Spreadsheet.ExcelFile
            Dim WS As GemBox.Spreadsheet.ExcelWorksheet = wbook.Worksheets.Add(Title)
            WS.Cells(0, 0).Value = ThisPreviousChat.TranscriptSubject
            ' A font weight of 700 is bold.
            WS.Cells(0, 0).Style.Font.Weight = 700
            ' The title cell is merged across columns 0 to 5. Fixed rows 2 to 9 follow, and the
            ' email hyperlink below targets row 4, the email row.
            WS.Cells.GetSubrangeAbsolute(0, 0, 0, 5).Merged = True

            AddExcelRow(WS, 2, TextString("lblSite", "Site"), ThisPreviousChat.Site.SiteName)
            AddExcelRow(WS, 3, TextString("lblName", "Name"), ThisPreviousChat.VisitorName)
            AddExcelRow(WS, 4, TextString("lblEmailAddress", "Email"), ThisPreviousChat.Chat.EmailAddress)
            AddExcelRow(WS, 5, TextString("lblLocation", "Location"), ThisPreviousChat.Location)
            AddExcelRow(WS, 6, TextString("txtChatTakenBy", "Taken By"), ThisPreviousChat.TakenByUser)
            AddExcelRow(WS, 7, TextString("lblSkills", "Skills"), ThisPreviousChat.DepartmentAndSkills)
            ' Started and Finished are written as text: the day name, the long date and the long
            ' time in the current culture.
            AddExcelRow(WS, 8, TextString("lblStarted", "Started"), ThisPreviousChat.StartDate.ToString("dddd") & ", " & ThisPreviousChat.StartDate.ToLongDateString & " " & ThisPreviousChat.StartDate.ToLongTimeString)
            AddExcelRow(WS, 9, TextString("lblFinished", "Finished"), ThisPreviousChat.EndDate.ToString("dddd") & ", " & ThisPreviousChat.EndDate.ToLongDateString & " " & ThisPreviousChat.EndDate.ToLongTimeString)

            ' Survey rows are incremented before writing, so the first lands on row 11 and row 10
            ' stays blank. Two more rows are skipped before the transcript header.
            Dim RowNumber As Integer = 10

            ' The email cell in row 4 is made a mailto hyperlink only when the chat has an email
            ' address.
            If ThisPreviousChat.Chat.EmailAddress.Length > 0 Then
                WS.Cells(4, 1).Hyperlink.IsExternal = True
                WS.Cells(4, 1).Hyperlink.Location = "mailto:" + ThisPreviousChat.Chat.EmailAddress
                WS.Cells(4, 1).Style.Font.UnderlineStyle = GemBox.Spreadsheet.UnderlineStyle.Single
                WS.Cells(4, 1).Style.Font.Color = GemBox.Spreadsheet.SpreadsheetColor.FromName(GemBox.Spreadsheet.ColorName.Blue)
            End If

            For Each ThisSurveyLine As clsSurveyResult In ThisPreviousChat.Chat.PreChatSurvey.Fields
                If Not ThisSurveyLine.IsInternal Then
                    RowNumber += 1
                    AddExcelRow(WS, RowNumber, ThisSurveyLine.FieldName, ThisSurveyLine.FieldValue)
                End If
            Next
            For Each ThisSurveyLine As clsSurveyResult In ThisPreviousChat.Chat.PostChatSurvey.Fields
                If Not ThisSurveyLine.IsInternal Then
                    RowNumber += 1
                    AddExcelRow(WS, RowNumber, ThisSurveyLine.FieldName, ThisSurveyLine.FieldValue)
                End If
            Next
            ' Two steps leave one blank row between the surveys and the transcript header.
            RowNumber += 2

            ' Column widths are in 1/256 of a character, so 4845 is about 19 characters wide.
            WS.Columns(0).Width = 4845
            WS.Cells(RowNumber, 0).Value = TextString("txtTime", "Time")
            WS.Cells(RowNumber, 0).Style.HorizontalAlignment = GemBox.Spreadsheet.HorizontalAlignmentStyle.Center
            WS.Cells(RowNumber, 0).Style.Font.Weight = 700
            WS.Cells(RowNumber, 1).Value = TextString("lblOperator", "Operator")
            WS.Cells(RowNumber, 1).Style.Font.Weight = 700
            WS.Cells(RowNumber, 2).Value = TextString("lblName", "Name")
            WS.Cells(RowNumber, 2).Style.Font.Weight = 700
            WS.Cells(RowNumber, 3).Value = TextString("lblMessage", "Message")
            WS.Cells(RowNumber, 3).Style.Font.Weight = 700
            Dim NameLengths As Integer
            ' Every chat line gets a row, including transfer and finish lines, with no filtering
            ' like the on-screen view.
            For Each ThisChatLine As clsChatLine In ThisPreviousChat.Chat.ChatLines
                RowNumber += 1
                Dim Name As String

                If ThisChatLine.IsServerMessage Then
                    Name = "Server"
                ElseIf ThisChatLine.IsOperator Then
                    Name = ThisChatLine.OperatorName
                Else
                    Name = ThisChatLine.VisitorName
                End If
                ' The time is stored as a date value, not text, so its display follows the cell's
                ' format.
                WS.Cells(RowNumber, 0).Value = ThisChatLine.Dated
                WS.Cells(RowNumber, 0).Style.HorizontalAlignment = GemBox.Spreadsheet.HorizontalAlignmentStyle.Center
                ' This column holds True for operator or server lines and False for visitor lines,
                ' not a name.
                WS.Cells(RowNumber, 1).Value = ThisChatLine.IsOperator Or ThisChatLine.IsServerMessage
                WS.Cells(RowNumber, 2).Value = Name
                WS.Cells(RowNumber, 3).Value = ThisChatLine.Text
                WS.Cells(RowNumber, 3).Style.WrapText = False
                ' Tracks the longest name written, for sizing the name column after the loop.
                If Name.Length > NameLengths Then NameLengths = Name.Length
            Next

            ' This gives roughly one character per letter of the longest name, so a 12-letter name
            ' gives 3060.
            WS.Columns(2).Width = NameLengths * 255
            ' The wrap-up row follows directly after the last chat line; with no wrap-up value the
            ' row stays empty.
            RowNumber += 1

            If ThisPreviousChat.Chat.WrapUp.Value.Length > 0 Then
                WS.Cells(RowNumber, 2).Value = DefaultTextStrings.WrapUpComplete
                WS.Cells(RowNumber, 3).Value = ThisPreviousChat.Chat.WrapUp.Value
            End If

            ' The transcript URL comes from the previous chat object rather than from its Chat,
            ' and is written two rows further down as a hyperlink.
            If ThisPreviousChat.TranscriptURL.Length > 0 Then
                RowNumber += 2
                WS.Cells(RowNumber, 0).Value = TextString("txtTranscriptURL", "Transcript URL")
                WS.Cells(RowNumber, 1).Value = ThisPreviousChat.TranscriptURL
                WS.Cells(RowNumber, 1).Hyperlink.IsExternal = True
                WS.Cells(RowNumber, 1).Hyperlink.Location = ThisPreviousChat.TranscriptURL
                WS.Cells(RowNumber, 1).Style.Font.UnderlineStyle = GemBox.Spreadsheet.UnderlineStyle.Single
                WS.Cells(RowNumber, 1).Style.Font.Color = GemBox.Spreadsheet.SpreadsheetColor.FromName(GemBox.Spreadsheet.ColorName.Blue)
            End If
            ' GemBox picks the file format from the extension of the name, which btnSave_Click has
            ' already matched to xlsx.
            wbook.Save(FileName)

            Return True
        Catch ex As Exception
            SystemError("PreviousChatControl.ExportToExcel")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes a label into column 0 and its value into column 1 of the given row.
    ''' </summary>
    Private Sub AddExcelRow(WS As GemBox.Spreadsheet.ExcelWorksheet, Row As Integer, FieldName As String, Value As String)
        WS.Cells(Row, 0).Value = FieldName
        WS.Cells(Row, 1).Value = Value
    End Sub

    Private Sub CloseCmdExecuted()
        Try
            ' Only the user who started the response is asked to confirm. Declining keeps the
            ' panel open and the response in progress.
            If FromMissedChats AndAlso
                ThisMissedChat IsNot Nothing AndAlso
                    ThisMissedChat.ResponseStarted And
                        ThisMissedChat.ResponseStartedBy = WhosOn.MyConnectedUser.UserName Then
                If Not AskForConfirmation(TextString("txtMissedChatResponse", "Missed Chat Response"),
                                          TextString("txtMissedChatResponseConfirm", "Are you sure you want to cancel the response to this missed chat?"),
                                          True) Then Exit Sub
                ' The cancellation is reported to the server before the panel closes.
                WhosOn.MissedChatResponseCancelled(ThisMissedChat)
            End If
            CloseChat()
        Catch ex As Exception
            SystemError("PreviousChatControl.btnClose")
        End Try
    End Sub
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseCmdExecuted()
    End Sub

    ''' <summary>
    ''' The first host that is set receives the close, checked in this order: SiteControl, then
    ''' ChatControl, then MissedChatsControl.
    ''' </summary>
    Private Sub CloseChat()
        Try
            PopupEmail.IsOpen = False
            If SiteControl IsNot Nothing Then
                If FromSearch Then
                    SiteControl.PreviousSearchChatWindowClose(ThisPreviousChat)
                Else
                    SiteControl.PreviousChatWindowClose(ThisPreviousChat)
                End If
            ElseIf ChatControl IsNot Nothing Then
                ChatControl.PreviousChatWindowClose()
            ElseIf MissedChatsControl IsNot Nothing Then
                MissedChatsControl.PreviousChatWindowClose(ThisPreviousChat)
            End If
            ' The reply box's popups are closed after the host has been notified.
            If ChatTextBox IsNot Nothing Then ChatTextBox.ClosePopups()
        Catch
        End Try
    End Sub

    Private Sub SaveCmdExecuted()
        ' Ctrl-S and the Handled button do nothing outside the missed-chat view.
        If FromMissedChats Then
            SendMissedChatResponse()
        End If
    End Sub

    Private Sub btnHandled_Click(sender As Object, e As RoutedEventArgs)
        SaveCmdExecuted()
    End Sub

    ''' <summary>
    ''' Registers the response as started on the server once. Later events do nothing once
    ''' ResponseStarted is True.
    ''' </summary>
    Private Sub ChatTextBox_ResponseStarted() Handles ChatTextBox.ResponseStarted
        Try
            If ThisMissedChat IsNot Nothing AndAlso ThisMissedChat.ResponseStarted = False Then
                WhosOn.MissedChatResponseStarted(ThisMissedChat)
                FirePropertyChanged("")
            End If
        Catch ex As Exception
            SystemError("PreviousChatControl.ChatTextBox_ResponseStarted")
        End Try
    End Sub

    ''' <summary>
    ''' The reply box raises this when it has added response lines itself; only lines still marked
    ''' new are drawn.
    ''' </summary>
    Private Sub ChatTextBox_FillLines() Handles ChatTextBox.FillLines
        FillNewMissedChatResponseLines()
    End Sub

    Private Sub ChatTextBox_TextReadyToSend(Text As String) Handles ChatTextBox.TextReadyToSend
        Try
            AddMissedChatResponse(Text)
        Catch ex As Exception
            SystemError("PreviousChatControl.ChatTextBox_TextReadyToSend")
        End Try
    End Sub

    ''' <summary>
    ''' Adds an operator line under the connected user's name to the missed chat's responses, then
    ''' draws new response lines and scrolls to the end. Drawing depends on the line's IsNew flag.
    ''' </summary>
    Private Sub AddMissedChatResponse(Text As String)
        Try
            ' Nothing or whitespace-only text adds no line.
            If Text Is Nothing Then Exit Sub
            If Text.Trim.Length = 0 Then Exit Sub
            Dim NewChatLine As New clsChatLine(ThisChattingVisitor.CurrentTime)
            NewChatLine.IsOperator = True
            NewChatLine.OperatorName = MyConnectedUser.MyName
            NewChatLine.Text = Text
            ThisMissedChat.ResponseLines.Add(NewChatLine)
            FillNewMissedChatResponseLines(True)
        Catch ex As Exception
            SystemError("PreviousChatControl.AddMissedChatResponse")
        End Try
    End Sub
    ''' <summary>
    ''' Confirmation follows the response lines. With none, the user confirms closing without a
    ''' response. With a single line after a callback started, that line is the call note and no
    ''' question is asked. With no callback, or with more than one line, the user confirms sending.
    ''' Declining any question leaves the panel open.
    ''' </summary>
    Private Sub SendMissedChatResponse()
        Try
            If FromMissedChats Then
                ' Pending text in the box is added as a response line first, so it counts in the
                ' line checks below.
                If ChatTextBox.Text.Length > 0 Then
                    AddMissedChatResponse(ChatTextBox.Text)
                    ChatTextBox.Text = ""
                End If

                If ThisMissedChat.ResponseLines.Count = 0 Then
                    If Not AskForConfirmation(TextString("txtMissedChatResponse", "Missed Chat Response"),
                                              TextString("txtMissedChatNoResponse", "Are you sure you want to mark this missed chat as handled without sending a response?"),
                                              True) Then Exit Sub
                ElseIf ThisMissedChat.CallbackStarted = False Or ThisMissedChat.ResponseLines.Count > 1 Then
                    If Not AskForConfirmation(TextString("txtMissedChatResponse", "Missed Chat Response"),
                                              TextString("txtMissedChatSend", "Send this response and close this missed chat?"),
                                              True) Then Exit Sub
                End If
                ' The server is told the response is complete before the missed-chats host closes
                ' the panel. MissedChatsControl must be set here; if it is not, the exception is
                ' logged and the chat is not marked handled.
                WhosOn.MissedChatResponseComplete(ThisMissedChat)
                MissedChatsControl.PreviousChatWindowClose(ThisPreviousChat)

            End If
            ' This is reached only when not cancelled above.
            ThisPreviousChat.MissedChatHandled = True
            CloseChat()
        Catch ex As Exception
            SystemError("PreviousChatControl.SendMissedChatResponse")
        End Try
    End Sub

    Private Sub btnTicket_Click(sender As Object, e As RoutedEventArgs)
        Try
            If SiteControl IsNot Nothing Then
                PopupEmail.IsOpen = False
                ' The email popup is closed before the host handles the ticket request.
                SiteControl.PreviousChatWindowTicketClicked(ThisPreviousChat)
            End If
        Catch
        End Try
    End Sub

    Private Sub btnViewInBrowser_Click(sender As Object, e As RoutedEventArgs)
        Try
            If ThisPreviousChat IsNot Nothing AndAlso ThisPreviousChat.Chat.TranscriptURL.Length > 0 Then
                ' The suffix is appended with "&", so this assumes TranscriptURL already holds a
                ' query string.
                Process.Start(ThisPreviousChat.Chat.TranscriptURL & "&tracking=n")
            End If
        Catch
        End Try
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Not AskForConfirmation(TextString("lblDelete", "Delete"),
                                      TextString("txtDeleteChat", "Are you sure you want to delete this chat?"),
                                      True) Then Exit Sub
            ' Deletion goes ahead only after the Yes answer, and then the panel closes.
            WhosOn.DeleteChats(ThisPreviousChat.Site, ThisPreviousChat.ChatUID)
            CloseChat()
        Catch
        End Try
    End Sub

    Private Sub btnRecover_Click(sender As Object, e As RoutedEventArgs)
        ' AutoReply stays True for users who are not supervisors. For a supervisor, Yes gives True
        ' and No gives False, which by the message text returns the chat to the queue.
        Dim AutoReply As Boolean = True
        Try
            ' Only supervisors are asked. Everyone else recovers with AutoReply True.
            If MyConnectedUser.Rights.Supervisor Then
                AutoReply = AskForConfirmation(TextString("lblTakeUnclosedChatCaption", "Take chat yourself?"),
                                      TextString("txtTakeUnclosedChatDetail", "Do you want to pick this chat up yourself?  Otherwise it will return to the queue"),
                                      True)
            End If
            ' RecoverChat returns True on success. Nothing further happens on failure or when
            ' AutoReply is False.
            If WhosOn.RecoverChat(ThisChattingVisitor, AutoReply) Then
                If AutoReply Then
                    ' After a successful recover with AutoReply, the chat is opened about one
                    ' second later by its ChatUID.
                    Task.Run(Sub()
                                 ' The delay runs on a thread-pool thread, so the interface is not
                                 ' blocked during that second.
                                 Task.Delay(1000).Wait()
                                 ApplicationMainWindow.ChatClicked(ThisChattingVisitor.ChatUID)
                             End Sub)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
End Class
