' Supplies the data-binding surface and refresh plumbing for the chat control. Read-only
' properties derive visibilities, brushes and captions from ThisChattingVisitor and MyTheme, and
' FirePropertyChanged raises PropertyChanged so bound XAML rereads them. Refresh only starts
' RefreshTimer when it is not already running, so bursts of calls collapse into one
' RefreshTimer_Tick. That tick stops the timer, re-raises every property, and updates previews,
' canned responses, previous chats, the follow browser, the transfer popup and the upload buttons.
' The file also builds pre-chat survey rows, opens links limited to web (and, on click, mail)
' schemes, and creates transfer and browser child controls lazily on first use.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Parkersoft.WhosOn.Office365
Imports WhosOnClientCore
Imports WpfScreenHelper
Imports WhosOnMinifiedClient.Globals

Partial Public Class ChatUserControl
    Inherits UserControl

#Region "Properties and Methods and Events"
    ''' <summary>
    ''' Builds one survey row: a label in column 0, and in column 1 either a rating block or a
    ''' read-only wrapping TextBox, plus a right-aligned link button for email or URL values. A new
    ''' RowDefinition is added on every call, so RowNumber is expected to be the index of that new
    ''' row, i.e. callers pass 0, 1, 2… in order.
    ''' </summary>
    Private Sub AddSurveyRow(SurveyLine As clsSurveyResult, RowNumber As Integer)
        Try
            Dim RowDefinition1 As New RowDefinition()

            GridSurvey.RowDefinitions.Add(RowDefinition1)

            ' Extract Autolink-xxx (all lowercase) for field names
            Dim sFieldName As String = SurveyLine.FieldName
            ' Mid is 1-based, so this compares the first 9 characters case-insensitively. For
            ' example "AutoLink-Website" becomes "Website". The stripped name is written back to
            ' SurveyLine, so later readers of FieldName see it without the prefix. Names shorter
            ' than 9 characters just fail the compare.
            If Mid(sFieldName, 1, 9).ToLower = "autolink-" Then
                sFieldName = Mid(sFieldName, 10)
                SurveyLine.FieldName = sFieldName
                ' Only URL values are opened automatically; an autolink email field is only
                ' renamed.
                If SurveyLine.IsURL Then
                    ' autoLink
                    StartAutoLink(SurveyLine.FieldValue)
                End If
            End If

            Dim textBlock1 As New TextBlock()
            ' The row-number suffix keeps label and value names distinct within GridSurvey.
            textBlock1.Name = "prechatlabel" + RowNumber.ToString
            textBlock1.Text = sFieldName & ":"
            textBlock1.MinWidth = 120
            textBlock1.Padding = New Thickness(5, 0, 5, 0)
            textBlock1.FontSize = MyTheme.ChatFontSize
            textBlock1.FontFamily = MyTheme.TextFont
            textBlock1.Foreground = MyTheme.Resource("ThemeTextColorLighter")

            Grid.SetColumn(textBlock1, 0)
            Grid.SetRow(textBlock1, RowNumber)

            GridSurvey.Children.Add(textBlock1)

            ' The rating case reuses the textBlock1 variable for the theme's rating block. The
            ' label already added to the grid stays in column 0.
            If SurveyLine.BuiltinField.ToLower = "chat rating" Then
                textBlock1 = Globals.MyTheme.RatingTextBlock(SurveyLine.FieldValue)
                Grid.SetColumn(textBlock1, 1)
                Grid.SetRow(textBlock1, RowNumber)

                GridSurvey.Children.Add(textBlock1)

            Else
                Dim Line As New TextBox()
                Line.Name = "prechat" + RowNumber.ToString
                Line.Text = SurveyLine.FieldValue
                ' Unlike a TextBlock, a read-only TextBox still lets the operator select and copy
                ' the value, while the zero border and transparent background make it look like
                ' plain text.
                Line.IsReadOnly = True
                Line.FontFamily = MyTheme.TextFont
                Line.FontSize = MyTheme.ChatFontSize
                Line.BorderThickness = New Thickness(0)
                Line.Background = Brushes.Transparent
                Line.FontWeight = FontWeights.DemiBold
                Line.Foreground = MyTheme.Resource("ThemeTextColor")
                Line.Margin = New Thickness(0)
                Line.TextWrapping = TextWrapping.Wrap

                Grid.SetColumn(Line, 1)
                Grid.SetRow(Line, RowNumber)

                GridSurvey.Children.Add(Line)

                ' The button shares column 1 with the value and is right-aligned, so it sits over
                ' the right edge of that cell.
                If SurveyLine.IsEmail Or SurveyLine.IsURL Then
                    Dim LinkButton As New Button
                    LinkButton.Content = ChrW(Convert.ToInt32("f08e", 16))
                    LinkButton.Style = LinkButtonStyle
                    ' The Tag carries the link target for SurveyLinkClicked. Email values get a
                    ' mailto: prefix so they pass that handler's scheme check, and URL values are
                    ' stored as typed.
                    LinkButton.Tag = IIf(SurveyLine.IsEmail, "mailto:" + SurveyLine.FieldValue, SurveyLine.FieldValue)
                    LinkButton.Margin = New Thickness(5, 0, 0, 0)
                    LinkButton.HorizontalAlignment = HorizontalAlignment.Right
                    LinkButton.ToolTip = Globals.DefaultTextStrings.Open
                    LinkButton.FontSize = 12

                    Grid.SetColumn(LinkButton, 1)
                    Grid.SetRow(LinkButton, RowNumber)

                    GridSurvey.Children.Add(LinkButton)

                    AddHandler LinkButton.Click, AddressOf SurveyLinkClicked
                End If
            End If
        Catch ex As Exception
            ' Any failure is reported under this method's name. Controls added before the failure
            ' stay in the grid.
            SystemError("ChatUserControl.AddSurveyRow", "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens each distinct autolink URL at most once, tracked in strAutoLinkUrls, which is created
    ''' on first use. A URL is recorded only after Process.Start returns. Values rejected by the
    ''' scheme check, or for which Start throws, are therefore re-evaluated on every later call.
    ''' </summary>
    Private Sub StartAutoLink(Url As String)
        Try
            If strAutoLinkUrls Is Nothing Then
                strAutoLinkUrls = New List(Of String)
            End If

            If Not strAutoLinkUrls.Contains(Url) Then
                ' Only web links are opened
                Dim LinkUri As Uri = Nothing
                If Not Uri.TryCreate(Url, UriKind.Absolute, LinkUri) Then
                    Uri.TryCreate("http://" & Url, UriKind.Absolute, LinkUri)
                End If
                ' Anything not http or https is dropped here, including mailto and file URIs, so
                ' auto-opening never launches non-web handlers.
                If LinkUri Is Nothing OrElse (LinkUri.Scheme <> Uri.UriSchemeHttp AndAlso LinkUri.Scheme <> Uri.UriSchemeHttps) Then
                    Exit Sub
                End If

                ' With a URL string, Process.Start hands it to the shell's default handler. Errors
                ' are swallowed by the empty Catch.
                System.Diagnostics.Process.Start(LinkUri.AbsoluteUri)
                strAutoLinkUrls.Add(Url)
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles clicks on the survey link buttons, using the same parse-then-http fallback as
    ''' StartAutoLink. Mailto is accepted here as well, matching the mailto: tag AddSurveyRow sets
    ''' for email values. Any failure, including a missing Tag, is silently ignored.
    ''' </summary>
    Private Sub SurveyLinkClicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim btn As Button = CType(sender, Button)

            ' Only web and mail links are opened
            Dim LinkUri As Uri = Nothing
            If Not Uri.TryCreate(btn.Tag.ToString, UriKind.Absolute, LinkUri) Then
                Uri.TryCreate("http://" & btn.Tag.ToString, UriKind.Absolute, LinkUri)
            End If
            If LinkUri Is Nothing OrElse (LinkUri.Scheme <> Uri.UriSchemeHttp AndAlso LinkUri.Scheme <> Uri.UriSchemeHttps AndAlso LinkUri.Scheme <> Uri.UriSchemeMailto) Then
                Exit Sub
            End If

            System.Diagnostics.Process.Start(LinkUri.AbsoluteUri)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Passing an empty name tells WPF that every property changed, which RefreshTimer_Tick uses.
    ''' Handler exceptions are swallowed so a failing binding cannot break the caller.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Groups the notifications for the typing indicator so TypingVisibility and TypingText are
    ''' reread together.
    ''' </summary>
    Public Sub ShowTyping()
        FirePropertyChanged("TypingVisibility")

        FirePropertyChanged("TypingText")
    End Sub
    ''' <summary>
    ''' Groups the notifications that depend on the visitor's status.
    ''' </summary>
    Public Sub UpdateStatus()
        FirePropertyChanged("VisitorStatusColor")

        FirePropertyChanged("VisitorSite")
    End Sub

    ''' <summary>
    ''' Acts as a one-shot: it stops the timer first so the next Refresh can start it again. On
    ''' Error Resume Next lets each later step run even if an earlier one throws.
    ''' </summary>
    Public Sub RefreshTimer_Tick(sender As Object, e As EventArgs)
        On Error Resume Next

        RefreshTimer.Stop()
        ShowTyping()

        ChatLines.ShowPreview()

        ' Rereads every binding, which also runs the getters that have side effects, such as
        ' SuggestionsAvailable, VisitorEmail and VisitorIcon.
        FirePropertyChanged("")

        If Not ThisChattingVisitor Is Nothing Then
            If ThisChattingVisitor.CannedResponsesOpen Then
                CannedResponsesSelect.Update()
            End If

            ' Previous chats are filled only while blnPreviousChatsFilled is false and the visitor
            ' has asked for them.
            If Not blnPreviousChatsFilled Then
                If ThisChattingVisitor.PreviousChatsRequested Then
                    FillPreviousChats()
                End If
            End If
        End If

        ' The follow browser is refilled only in popout mode, and only once visit detail has
        ' arrived.
        If FollowBrowserPopout Then
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.Chat.VisitDetailReceived Then
                    FillBrowser()
                End If
            End If
        End If

        ' The transfer view is refreshed only while its popup is already open; the tick never
        ' opens it.
        If GridPopupTransfer.Visibility = Visibility.Visible Then
            ShowTransfer()
        End If

        ' The three button visibilities are set directly from their properties on every tick
        ' rather than through bindings.
        btnUpload.Visibility = UploadButtonVisibility
        btnRequestFile.Visibility = RequestFileButtonVisibility
        btnRequestField.Visibility = RequestFieldButtonVisibility
    End Sub

    ''' <summary>
    ''' Creates the transfer view on first use and hosts it in ContentTransfer. WhosOn is assigned
    ''' only while unset, and the visitor only when it differs, so an existing view keeps its state
    ''' across calls. The view is then refreshed and its popup shown.
    ''' </summary>
    Private Sub ShowTransfer()
        Try
            If TransferView Is Nothing Then
                TransferView = New ChatTransferControl
                ContentTransfer.Content = TransferView
            End If

            If TransferView.WhosOn Is Nothing Then
                TransferView.WhosOn = WhosOn
            End If

            If TransferView.ThisChattingVisitor IsNot ThisChattingVisitor Then
                TransferView.ThisChattingVisitor = ThisChattingVisitor
            End If

            TransferView.ShowTransfer()

            GridPopupTransfer.Visibility = Visibility.Visible
        Catch
            SystemError("ChatUserControl.ShowTransfer", "")
        End Try
    End Sub

    ''' <summary>
    ''' The popup is closed by the transfer view's event, not by this control.
    ''' </summary>
    Private Sub TransferView_TransferWindowClosed() Handles TransferView.TransferWindowClosed
        GridPopupTransfer.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Forwards one operator update to the transfer view. A Nothing user is ignored, and the update
    ''' is dropped when no transfer view exists yet.
    ''' </summary>
    Public Sub UpdateSingleTransferOperator(ThisConnectedUser As clsConnectedUser)
        Try
            If ThisConnectedUser Is Nothing Then
                Exit Sub
            End If

            If Not TransferView Is Nothing Then
                TransferView.UpdateSingleTransferOperator(ThisConnectedUser)
            End If
        Catch
            SystemError("ChatUserControl.UpdateSingleTransferOperator", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same as the update path, but the user name is passed through unchecked.
    ''' </summary>
    Public Sub RemoveSingleTransferOperator(UserName As String)
        Try
            If Not TransferView Is Nothing Then
                TransferView.RemoveSingleTransferOperator(UserName)
            End If
        Catch
            SystemError("ChatUserControl.RemoveSingleTransferOperator", "")
        End Try

    End Sub

    ''' <summary>
    ''' Debounces refresh requests. For example, ten calls before the timer fires cause one
    ''' RefreshTimer_Tick, because calls made while the timer is running return immediately.
    ''' </summary>
    Public Sub Refresh()
        Try
            If RefreshTimer.IsEnabled Then
                Exit Sub
            End If

            RefreshTimer.Start()
        Catch

        End Try
    End Sub

#End Region

#Region "Data Binding"

    Public ReadOnly Property CRMTabVisibility As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.CRMTabActive Then
                    Return Visibility.Visible
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Operator-to-operator chats never show the custom tab, whatever CustomTabActive says.
    ''' </summary>
    Public ReadOnly Property CustomTabVisibility As Visibility
        Get
            Try
                If Not ThisChattingVisitor Is Nothing Then
                    If Not ThisChattingVisitor.IsOtherOperator Then
                        If ThisChattingVisitor.CustomTabActive Then
                            Return Visibility.Visible
                        End If
                    End If
                End If
            Catch
                Return Visibility.Collapsed
            End Try

            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property CustomTabText As String
        Get
            Try
                If Not ThisChattingVisitor Is Nothing Then
                    Return ThisChattingVisitor.CustomTabTitle
                End If

                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Points the CRM browser at CRMURL only once visit detail has arrived and the CRM tab is
    ''' active. Otherwise, or when CRMURL is empty, it uses about:blank. The browser is created once
    ''' and then reused, and it navigates again on every call.
    ''' </summary>
    Public Sub FillCRMBrowser()
        Try
            If Not ThisChattingVisitor Is Nothing Then
                Dim strBrowseTo As String = "about:blank"

                If ThisChattingVisitor.Chat.VisitDetailReceived AndAlso ThisChattingVisitor.CRMTabActive Then
                    strBrowseTo = ThisChattingVisitor.CRMURL

                    If strBrowseTo.Length = 0 Then
                        strBrowseTo = "about:blank"
                    End If
                End If

                If BrowserCRM Is Nothing Then
                    BrowserCRM = New BrowserControl
                    ContentBrowser.Content = BrowserCRM
                End If

                BrowserCRM.ThisChattingVisitor = ThisChattingVisitor
                BrowserCRM.BrowseTo(strBrowseTo)
            End If
        Catch
            SystemError("ChatUserControl.FillCRMBrowser", "")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike FillCRMBrowser, this creates and navigates the custom browser only on the first call.
    ''' Later calls do nothing, even if CustomTabURL has changed since.
    ''' </summary>
    Public Sub FillCustomBrowser()
        Try
            If Not ThisChattingVisitor Is Nothing Then
                If BrowserCustom Is Nothing Then
                    Dim strBrowseTo As String = "about:blank"

                    If ThisChattingVisitor.CustomTabActive Then
                        strBrowseTo = ThisChattingVisitor.CustomTabURL

                        If strBrowseTo.Length = 0 Then
                            strBrowseTo = "about:blank"
                        End If
                    End If

                    BrowserCustom = New BrowserControl
                    ContentCustom.Content = BrowserCustom

                    BrowserCustom.ThisChattingVisitor = ThisChattingVisitor
                    BrowserCustom.BrowseTo(strBrowseTo)
                End If
            End If
        Catch
            SystemError("ChatUserControl.FillCustomBrowser", "")
        End Try
    End Sub


    ''' <summary>
    ''' The send box is hidden for operators with the Invisible right. When monitoring, it shows
    ''' only while the visitor is connected to someone (TalkingToConnection &gt; 0). Otherwise it
    ''' shows for active chats that were not acquired. Any exception, for example a missing
    ''' connected user, yields Collapsed.
    ''' </summary>
    Public ReadOnly Property BorderSendTextVisibility As Visibility
        Get
            Try
                If Not WhosOn.MyConnectedUser.Rights.Invisible Then
                    If Not ThisChattingVisitor Is Nothing Then
                        If ThisChattingVisitor.Chat.IsMonitoredByMe Then
                            If ThisChattingVisitor.TalkingToConnection > 0 Then
                                Return Visibility.Visible
                            End If
                        ElseIf ThisChattingVisitor.Chat.IsActive And Not ThisChattingVisitor.Chat.IsChatWasAquired Then
                            Return Visibility.Visible
                        End If
                    End If
                End If
            Catch
                Return Visibility.Collapsed
            End Try

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' This getter has side effects: it may call Suggestions.Update, change SuggestionsOpen, select
    ''' the first list item and start PopupOpenedTimer. Every binding reread can therefore trigger a
    ''' lookup.
    ''' </summary>
    Public ReadOnly Property SuggestionsAvailable As Boolean
        Get
            If ThisChattingVisitor Is Nothing Then
                Return False
            End If

            ' Vb's Or evaluates both operands, so both chat flags are read even when the first
            ' already decides the result.
            If Not ThisChattingVisitor.Chat.IsActive Or ThisChattingVisitor.Chat.IsChatWasAquired Then
                Return False
            End If

            ' A timeout suppresses suggestions exactly once: the flag is cleared and False is
            ' returned, and the next evaluation proceeds normally.
            If blnSuggestionsTimedout Then
                blnSuggestionsTimedout = False
                Return False
            End If

            ' Suggestions are considered only for 2 to 29 typed characters. They are refreshed
            ' when more than 250 ms have passed since the last key press, or at any time while the
            ' popup is already open. For example, typing "he" then pausing 300 ms triggers Update,
            ' while typing the next key 100 ms later does not.
            If ThisChattingVisitor.Chat.CurrentOperatorTypedText.Length >= 2 And ThisChattingVisitor.Chat.CurrentOperatorTypedText.Length < 30 Then
                Dim ts As TimeSpan = Now.Subtract(ThisChattingVisitor.Chat.CurrentOperatorLastKeyPress)

                If ts.TotalMilliseconds > 250 Or SuggestionsOpen Then
                    SuggestionsOpen = Suggestions.Update(ThisChattingVisitor.Chat,
                                                         ThisChattingVisitor.Site,
                                                         WhosOn.ConnectedUsers)

                    If SuggestionsOpen AndAlso ListBoxSuggestions.HasItems Then
                        ListBoxSuggestions.SelectedIndex = 0
                    End If

                    If SuggestionsOpen Then
                        PopupOpenedTimer.Start()
                    End If

                    Return SuggestionsOpen
                End If
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' The typed text lives on the chat object, not the control, so switching visitors shows each
    ''' visitor's own draft.
    ''' </summary>
    Public Property ChatText As String
        Get
            If Not ThisChattingVisitor Is Nothing Then
                Return ThisChattingVisitor.Chat.CurrentOperatorTypedText
            End If

            Return ""
        End Get
        Set(value As String)
            If Not ThisChattingVisitor Is Nothing Then
                ' Popups are closed and the caret index stored only on a real change, so setting
                ' the same text again does not dismiss an open suggestion list.
                If ThisChattingVisitor.Chat.CurrentOperatorTypedText <> value Then
                    ThisChattingVisitor.Chat.CurrentOperatorTypedText = value
                    ThisChattingVisitor.Chat.CurrentOperatorTypedTextCaretPosition = txtChat.CaretIndex

                    ClosePopups()
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property ChatFont As FontFamily
        Get
            Return MyTheme.ChatFontFamily
        End Get
    End Property

    Public ReadOnly Property ChatFontWeight As FontWeight
        Get
            Return MyTheme.ChatFontWeight
        End Get
    End Property

    Public ReadOnly Property ChatFontSize As Integer
        Get
            Return MyTheme.ChatFontSize
        End Get
    End Property

    ''' <summary>
    ''' A closed or acquired chat takes the closed border, and an open chat with no connection
    ''' (TalkingToConnection = 0) takes the not-chatting border. Only a live, connected chat falls
    ''' through to the lighter text colour.
    ''' </summary>
    Public ReadOnly Property StatusBorder As SolidColorBrush
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If Not ThisChattingVisitor.Chat.IsActive Or ThisChattingVisitor.Chat.IsChatWasAquired Then
                    Return MyTheme.ChattingVisitorBorderClosed
                End If

                If ThisChattingVisitor.TalkingToConnection = 0 Then
                    Return MyTheme.ChattingVisitorBorderNotChatting
                End If
            Else
                Return MyTheme.ChattingVisitorBorderNotChatting
            End If

            Return MyTheme.TextColorLighter
        End Get
    End Property

    Public ReadOnly Property TypingVisibility As Visibility
        Get
            If ThisChattingVisitor Is Nothing Then
                Return Visibility.Collapsed
            End If

            If ThisChattingVisitor.Chat.IsVisitorTyping Or ThisChattingVisitor.Chat.IsOtherOperatorTyping Then
                Return Visibility.Visible
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Builds a comma-separated typing line. For example, when the visitor and the monitored
    ''' operator both type it yields the visitor's name and TalkingToName, each followed by the
    ''' IsTyping text and joined with ", ". In an operator-to-operator chat, VisitorName is used as
    ''' the other party's name.
    ''' </summary>
    Public ReadOnly Property TypingText As String
        Get
            Dim Typers As String = ""

            If Not ThisChattingVisitor Is Nothing Then
                ' Visitor is typing
                If ThisChattingVisitor.IsOtherOperator = False Then
                    'This is a visitor chat
                    If ThisChattingVisitor.Chat.IsVisitorTyping Then
                        Typers = ThisChattingVisitor.VisitorName + " " + Globals.DefaultTextStrings.IsTyping
                    End If

                    If ThisChattingVisitor.Chat.IsMonitoredByMe Then
                        If ThisChattingVisitor.Chat.IsOtherOperatorTyping Then
                            If Typers.Length > 0 Then
                                Typers += ", "
                            End If

                            Typers += ThisChattingVisitor.TalkingToName + " " + Globals.DefaultTextStrings.IsTyping
                        End If
                    Else
                        ' When not monitoring, the other operator is named only if MonitoredByName
                        ' is set. Otherwise another operator's typing adds nothing.
                        If ThisChattingVisitor.MonitoredByName.Length > 0 AndAlso ThisChattingVisitor.Chat.IsOtherOperatorTyping Then
                            If Typers.Length > 0 Then
                                Typers += ", "
                            End If

                            Typers += ThisChattingVisitor.MonitoredByName + " " + Globals.DefaultTextStrings.IsTyping
                        End If
                    End If
                Else
                    'This is an operator to operator chat
                    If ThisChattingVisitor.Chat.IsOtherOperatorTyping Then
                        Typers = ThisChattingVisitor.VisitorName + " " + Globals.DefaultTextStrings.IsTyping
                    End If
                End If
            End If

            Return Typers
        End Get
    End Property

    Public ReadOnly Property CannedResponsesVisibility As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If Not ThisChattingVisitor.Chat.IsClosed Then
                    If ThisChattingVisitor.CannedResponsesOpen Then
                        Return Visibility.Visible
                    End If
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property CannedResponsesWidth As Double
        Get
            Return CannedResponsesDefaultWidth
        End Get
    End Property

    Public ReadOnly Property SurveyVisibility As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                ' The survey panel appears as soon as the pre-chat survey has at least one line.
                If ThisChattingVisitor.Chat.PreChatSurvey.Count > 0 Then
                    Return Visibility.Visible
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Tags are not shown for operator chats or chats being monitored. Open chats show them when
    ''' the site defines any tags. Closed chats show them only when this chat actually has tags.
    ''' </summary>
    Public ReadOnly Property TagsVisibility As Visibility
        Get
            Try
                If Not ThisChattingVisitor Is Nothing Then
                    If Not ThisChattingVisitor.IsOtherOperator And Not ThisChattingVisitor.Chat.IsMonitoredByMe Then
                        If Not ThisChattingVisitor.Chat.IsClosed Then
                            If ThisChattingVisitor.Site.ChatTags.Count > 0 Then
                                Return Visibility.Visible
                            End If
                        Else
                            If ThisChattingVisitor.Chat.Tags.Count > 0 Then
                                Return Visibility.Visible
                            End If
                        End If
                    End If
                End If
            Catch
                Return Visibility.Collapsed
            End Try

            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property VisitDetailVisibility As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.Chat.VisitDetailReceived And Not ThisChattingVisitor.IsOtherOperator Then
                    Return Visibility.Visible
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' The follow button applies only to live visitor chats with visit detail. It is hidden in
    ''' popout mode, where RefreshTimer_Tick fills the browser instead.
    ''' </summary>
    Public ReadOnly Property FollowVisibility As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.Chat.VisitDetailReceived And Not ThisChattingVisitor.IsOtherOperator And
                    ThisChattingVisitor.Chat.IsActive And Not ThisChattingVisitor.Chat.IsChatWasAquired And Not ThisChattingVisitor.Chat.IsMonitoredByMe Then

                    If Not FollowBrowserPopout Then
                        Return Visibility.Visible
                    End If
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Translation is offered only for live visitor chats on a site with translation enabled, and
    ''' only when the visitor's language differs from the operator's.
    ''' </summary>
    Public ReadOnly Property TranslationVisibility As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.Site Is Nothing Then
                    Return Visibility.Collapsed
                End If

                If ThisChattingVisitor.Site.TranslationActive And Not ThisChattingVisitor.IsOtherOperator And
                    Not ThisChattingVisitor.Chat.IsMonitoredByMe And ThisChattingVisitor.Chat.IsActive And
                    Not ThisChattingVisitor.Chat.IsChatWasAquired Then

                    If ThisChattingVisitor.Language <> MyConnectedUser.MyLanguage Then
                        Return Visibility.Visible
                    End If
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Reports Chat.Translation only when a Site exists; a visitor with no Site reads as not
    ''' translated.
    ''' </summary>
    Public ReadOnly Property TranslationChecked As Boolean
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If Not ThisChattingVisitor.Site Is Nothing Then
                    Return ThisChattingVisitor.Chat.Translation
                End If
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' The caption is built from the Translating text, the operator's language name, the ToS text
    ''' and the chat's language name. It falls back to NotTranslating when translation is off or the
    ''' chat language is empty.
    ''' </summary>
    Public ReadOnly Property TranslationCaption As String
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.Chat.Translation And ThisChattingVisitor.Chat.Language.Length > 0 Then
                    Return Globals.DefaultTextStrings.Translating + " " + MyConnectedUser.LanguageName + " " + Globals.DefaultTextStrings.ToS + " " + ThisChattingVisitor.Chat.LanguageName
                Else
                    Return Globals.DefaultTextStrings.NotTranslating
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property TextColorHeader As SolidColorBrush
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.IsOtherOperator Then
                    Return MyTheme.TextColorWhite
                ElseIf ThisChattingVisitor.Chat.IsActive And Not ThisChattingVisitor.Chat.IsChatWasAquired Then
                    Return MyTheme.TextColorLighter
                End If
            End If

            Return MyTheme.TextColorGray
        End Get
    End Property

    Public ReadOnly Property ChatTextBorderBackground As SolidColorBrush
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.Chat.IsMonitoredByMe Then
                    Return MyTheme.ChatLineBackgroundWhispered
                Else
                    Return MyTheme.ChatLineBackgroundVisitor
                End If
            Else
                Return MyTheme.ChatBackground
            End If
        End Get
    End Property

    Public ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property

    Public ReadOnly Property CloseButtonTooltip As String
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If Not ThisChattingVisitor.Chat.IsMonitoredByMe Then
                    Return Globals.DefaultTextStrings.CloseChat
                Else
                    Return Globals.DefaultTextStrings.StopMonitoring
                End If
            Else
                Return Globals.DefaultTextStrings.CloseChat
            End If
        End Get
    End Property

    ''' <summary>
    ''' SystemParameters.MenuDropAlignment is true when menus open to the left of their anchor. The
    ''' getter mirrors that as a placement string for the popup binding.
    ''' </summary>
    Public ReadOnly Property PopupPlacement As String
        Get
            Try
                If SystemParameters.MenuDropAlignment Then
                    Return "Left"
                Else
                    Return "Right"
                End If
            Catch
                Return "Right"
            End Try
        End Get
    End Property

    Public ReadOnly Property VisitorName As String
        Get
            If Not ThisChattingVisitor Is Nothing Then
                Return ThisChattingVisitor.Title
            End If

            Return Globals.DefaultTextStrings.NoActiveChats
        End Get
    End Property

    ''' <summary>
    ''' Reading the email also prefills the contact form's email box when it is empty. It requests
    ''' an avatar once, when none has been requested and none exists yet.
    ''' </summary>
    Public ReadOnly Property VisitorEmail As String
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.ContactEmail.Length > 0 Then
                    If VisitorContactForm.txtEmail.Text.Length = 0 Then
                        VisitorContactForm.txtEmail.Text = ThisChattingVisitor.ContactEmail
                    End If

                    If Not ThisChattingVisitor.ContactGravitarRequested AndAlso
                        Not ThisChattingVisitor.ContactGravitarExists Then

                        GetGravitar()
                    End If
                End If

                Return ThisChattingVisitor.ContactEmail
            End If


            Return ""
        End Get
    End Property

    Public ReadOnly Property VisitorPhone As String
        Get
            If Not ThisChattingVisitor Is Nothing Then
                Return ThisChattingVisitor.ContactTelephone
            End If

            Return ""
        End Get
    End Property

    Public ReadOnly Property PhoneVisibility As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.ContactTelephone.Length > 0 Then
                    Return Visibility.Visible
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property EmailVisibility As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.ContactEmail.Length > 0 Then
                    Return Visibility.Visible
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Each read first tries to write the avatar file, then raises IconFill, IconExists and
    ''' NotIconExists so those bindings follow. The visitor's avatar file is used when it exists,
    ''' otherwise the bundled default avatar.
    ''' </summary>
    Public ReadOnly Property VisitorIcon As Uri
        Get
            Try
                If Not ThisChattingVisitor Is Nothing Then
                    CheckGravitarFile()

                    FirePropertyChanged("IconFill")

                    FirePropertyChanged("IconExists")
                    FirePropertyChanged("NotIconExists")

                    If ThisChattingVisitor.ContactGravitarExists Then
                        Return New Uri(ThisChattingVisitor.ContactGravitarFileName, UriKind.Absolute)
                    End If
                End If

                Return New Uri("resources/defaultAvatar.png", UriKind.Relative)
            Catch
                Return New Uri("resources/defaultAvatar.png", UriKind.Relative)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes the chatting operator's base64 photo to the visitor's avatar file name, overwriting
    ''' any existing file. This happens only when the visitor has an email, no avatar exists yet,
    ''' and the photo string is longer than 60 characters. For operator-to-operator chats the main
    ''' window's operator list is refreshed afterwards.
    ''' </summary>
    Private Sub CheckGravitarFile()
        Try
            If Not ThisChattingVisitor Is Nothing AndAlso ThisChattingVisitor.ContactEmail.Length > 0 AndAlso
                Not ThisChattingVisitor.ContactGravitarExists AndAlso
                Not ThisChattingOperator Is Nothing AndAlso
                Not ThisChattingOperator.User Is Nothing AndAlso
                ThisChattingOperator.User.PhotoBase64.Length > 60 Then

                Dim imageBytes As Byte() = Convert.FromBase64String(ThisChattingOperator.User.PhotoBase64)

                My.Computer.FileSystem.WriteAllBytes(ThisChattingVisitor.ContactGravitarFileName, imageBytes, False)

                If ThisChattingVisitor.IsOtherOperator Then
                    ApplicationMainWindow.UpdateOperators()
                End If
            End If

        Catch ex As Exception
            SystemError("ChatUserControl.CheckGravitarFile", "")
        End Try
    End Sub

    ''' <summary>
    ''' IconExists and NotIconExists are complements. With no visitor, the first is Collapsed and
    ''' the second Visible.
    ''' </summary>
    Public ReadOnly Property IconExists As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.ContactGravitarExists Then
                    Return Visibility.Visible
                End If
            End If

            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property NotIconExists As Visibility
        Get
            If Not ThisChattingVisitor Is Nothing Then
                If ThisChattingVisitor.ContactGravitarExists Then
                    Return Visibility.Collapsed
                End If
            End If

            Return Visibility.Visible
        End Get
    End Property


    ''' <summary>
    ''' Falls back to an empty string when no visitor is selected.
    ''' </summary>
    Public ReadOnly Property Initials As String
        Get
            If Not ThisChattingVisitor Is Nothing Then
                Return ThisChattingVisitor.Initials
            End If

            Return ""
        End Get
    End Property

#End Region
End Class
