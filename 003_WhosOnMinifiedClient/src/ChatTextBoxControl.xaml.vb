' Hosts the operator's message entry box for a live, previous or missed chat, and runs what
' surrounds it: sending text, suggestions, emoji, canned responses, picking and uploading files,
' and the typing state. Setup takes the chat, site and server from whichever of
' ThisChattingVisitor or ThisPreviousChat the owner assigned, then creates the timers and fills
' the emoji and file lists. The control is its own DataContext, so its read-only properties feed
' the markup, and FirePropertyChanged tells bindings to read them again; reading
' SuggestionsAvailable recomputes the suggestion list each time. Outgoing work leaves either as
' events or as calls on the server object, while replies to missed chats become lines in
' ThisMissedChat.ResponseLines.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports WhosOnClientCore
Imports System.IO
Imports System.Windows.Media
Public Class ChatTextBoxControl
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Assigned by the owner before Setup. It holds a live chat with a visitor or, when its
    ''' Chat.IsOtherOperator is set, a chat with another operator. Setup prefers it over
    ''' ThisPreviousChat.
    ''' </summary>
    Public ThisChattingVisitor As clsChattingVisitor
    ''' <summary>
    ''' Set for a missed chat. It switches which height setting is used, hides the request-file and
    ''' canned buttons, and sends uploads and sent files into its ResponseLines. Setup does not read
    ''' it, so ThisChat comes only from the other two fields.
    ''' </summary>
    Public ThisMissedChat As clsChatMissed
    ''' <summary>
    ''' Used by Setup only when ThisChattingVisitor is Nothing.
    ''' </summary>
    Public ThisPreviousChat As clsPreviousChat
    ''' <summary>
    ''' Ticks every 2 seconds while any popup is open and closes the popups the mouse has left.
    ''' </summary>
    Private PopupOpenedTimer As DispatcherTimer
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Polls every 700 ms and clears the operator-typing flag once key presses have stopped.
    ''' </summary>
    Private TypingTimer As DispatcherTimer
    ''' <summary>
    ''' One-shot 200 ms delay before keyboard focus moves; it is created only when UsingGrid is
    ''' False.
    ''' </summary>
    Private FocusTimer As DispatcherTimer
    ''' <summary>
    ''' One-shot 100 ms delay that passes strUploadingFile to DoUpload outside the handler that
    ''' chose the file.
    ''' </summary>
    Private UploadTimer As DispatcherTimer
    ''' <summary>
    ''' Backing list for ListBoxSuggestions, rebuilt whenever SuggestionsAvailable is read.
    ''' </summary>
    Private ReadOnly Suggestions As New colSuggestionsView
    Private ListViewUploadedFiles As colUploadedFilesListView
    ''' <summary>
    ''' Set by the owner before Setup; when True, no focus timer is created and the typing timer is
    ''' not started.
    ''' </summary>
    Public UsingGrid As Boolean
    ''' <summary>
    ''' Holds the last result of Suggestions.Update. It also lets SuggestionsAvailable refresh
    ''' without waiting 250 ms, and it is what makes Tab run a suggestion.
    ''' </summary>
    Private SuggestionsOpen As Boolean
    ''' <summary>
    ''' Set by the popup timer once the mouse has left the suggestions; SuggestionsAvailable
    ''' consumes it and returns False once.
    ''' </summary>
    Private blnSuggestionsTimedout As Boolean
    Private blnIsOperatorChat As Boolean
    ''' <summary>
    ''' Path waiting for DoUpload; it is emptied in DoUpload's Finally block.
    ''' </summary>
    Private strUploadingFile As String = ""
    Private ThisChat As clsChat
    Private ThisSite As clsSite
    Private WhosOn As clsServer
    ''' <summary>
    ''' Carries the whole box text when Enter sends; the box is cleared right after the handlers
    ''' return.
    ''' </summary>
    Public Event TextReadyToSend(ByVal Text As String)
    ''' <summary>
    ''' Asks the owner to redraw the chat lines after a file, upload or error line has been added.
    ''' </summary>
    Public Event FillLines()
    Public Event CannedResponsesShow()
    ''' <summary>
    ''' Raised after an operator is picked from a suggestion button and an inline chat with that
    ''' operator is active.
    ''' </summary>
    Public Event RefreshInLine()
    ''' <summary>
    ''' Raised on typing or file actions in a missed chat while its ResponseStarted flag is False.
    ''' </summary>
    Public Event ResponseStarted()
    Public Sub New()
        Try
            Me.InitializeComponent()
            ' With DataContext set to Me, bindings in the markup resolve against this control's
            ' own properties.
            Me.DataContext = Me
        Catch
            SystemError("ChatUserControl.New", "")
        End Try
    End Sub
    ''' <summary>
    ''' Must run after the owner has set ThisChattingVisitor or ThisPreviousChat, and UsingGrid. If
    ''' neither chat is set, reading MyServer throws and the catch reports it before any timer
    ''' exists.
    ''' </summary>
    Public Sub Setup()
        Try
            ' A live chat takes priority over a previous chat, and only a live chat can mark this
            ' as a chat with another operator.
            If Not ThisChattingVisitor Is Nothing Then
                ThisChat = Me.ThisChattingVisitor.Chat
                Me.ThisSite = Me.ThisChattingVisitor.Site
                Me.blnIsOperatorChat = Me.ThisChattingVisitor.Chat.IsOtherOperator
            ElseIf Not ThisPreviousChat Is Nothing Then
                Me.ThisChat = Me.ThisPreviousChat.Chat
                Me.ThisSite = Me.ThisPreviousChat.Site
            End If
            Me.WhosOn = Me.ThisChat.MyServer
            TypingTimer = New DispatcherTimer
            AddHandler TypingTimer.Tick, AddressOf TypingTimer_Tick
            TypingTimer.Interval = TimeSpan.FromMilliseconds(700)
            TypingTimer.Stop()
            PopupOpenedTimer = New DispatcherTimer
            AddHandler PopupOpenedTimer.Tick, AddressOf PopupOpenTimer_Tick
            PopupOpenedTimer.Interval = TimeSpan.FromSeconds(2)
            PopupOpenedTimer.Stop()
            UploadTimer = New DispatcherTimer
            AddHandler UploadTimer.Tick, AddressOf UploadTimer_Tick
            UploadTimer.Interval = TimeSpan.FromMilliseconds(100)
            UploadTimer.Stop()
            ' Spell checking follows the user's saved setting.
            txtChat.SpellCheck.IsEnabled = My.Settings.SpellCheckEnabled
            ListBoxSuggestions.ItemsSource = Suggestions
            FillEmoji()
            FillFiles()
            ' Here ClosePopups also stops PopupOpenedTimer, which was only just created.
            ClosePopups()
            ' FocusTimer fires once after 200 ms to focus the box; the typing timer keeps running
            ' from then on.
            If Not Me.UsingGrid Then
                FocusTimer = New DispatcherTimer
                AddHandler FocusTimer.Tick, AddressOf FocusTimer_Tick
                FocusTimer.Interval = TimeSpan.FromMilliseconds(200)
                FocusTimer.Start()
                TypingTimer.Start()
            End If
        Catch
            SystemError("ChatTextBoxControl.Setup", "")
        End Try
    End Sub
    Public Sub ClosePopups()
        ' On Error Resume Next lets each later popup still close if an earlier statement fails,
        ' for example when PopupOpenedTimer is still Nothing before Setup.
        On Error Resume Next
        Me.PopupEmoji.IsOpen = False
        Me.PopupFiles.IsOpen = False
        Me.PopupSuggestions.IsOpen = False
        PopupOpenedTimer.Stop()
    End Sub
    ''' <summary>
    ''' Empty text sends nothing. Otherwise subscribers get the text, then the box is cleared and
    ''' refocused for the next message.
    ''' </summary>
    Private Sub SendCurrentText()
        Try
            If Me.txtChat.Text.Length = 0 Then
                Return
            End If
            RaiseEvent TextReadyToSend(Me.txtChat.Text)
            Me.txtChat.Text = ""
            Me.txtChat.Focus()
        Catch
        End Try
    End Sub
    Private Sub ShowCannedResponses()
        RaiseEvent CannedResponsesShow()
    End Sub
    Private Sub FillNewLines()
        RaiseEvent FillLines()
    End Sub
    ''' <summary>
    ''' Reads return the raw box text. Writes go through SetText, which applies the chat text
    ''' replacements and moves the caret to the end.
    ''' </summary>
    Public Property Text As String
        Get
            Return Me.txtChat.Text
        End Get
        Set(ByVal value As String)
            SetText(value)
        End Set
    End Property
    ''' <summary>
    ''' Restarts the one-shot FocusTimer, so focus moves after 200 ms rather than at once.
    ''' </summary>
    Public Sub SetFocus()
        Me.FocusTimer.Start()
    End Sub
    ''' <summary>
    ''' A popup counts as left when the pointer is over neither the popup nor BorderSendText. The
    ''' emoji and files popups then close directly. The suggestions popup is only flagged as timed
    ''' out, and SuggestionsAvailable is announced again so that its next read returns False.
    ''' </summary>
    Public Sub PopupOpenTimer_Tick(sender As Object, e As EventArgs)
        On Error Resume Next
        If Me.PopupEmoji.IsOpen Then
            If Me.PopupEmoji.IsMouseOver = False And Me.BorderSendText.IsMouseOver = False Then
                Me.PopupEmoji.IsOpen = False
            End If
        End If
        If Me.PopupSuggestions.IsOpen Then
            If Me.PopupSuggestions.IsMouseOver = False And Me.BorderSendText.IsMouseOver = False Then
                Me.blnSuggestionsTimedout = True
                FirePropertyChanged("SuggestionsAvailable")
            End If
        End If
        If Me.PopupFiles.IsOpen Then
            If Me.PopupFiles.IsMouseOver = False And Me.BorderSendText.IsMouseOver = False Then
                Me.PopupFiles.IsOpen = False
            End If
        End If
        ' The timer stops once nothing is open. Suggestions are judged by SuggestionsOpen, the
        ' last Update result, rather than by the popup's IsOpen.
        If Me.PopupEmoji.IsOpen = False And Me.SuggestionsOpen = False And Me.PopupFiles.IsOpen = False Then
            PopupOpenedTimer.Stop()
        End If
    End Sub
    ''' <summary>
    ''' Non-empty text first passes through the ChatTextReplacements of the visitor or the chat. New
    ''' text replaces the box content, puts the caret at the end and records the caret and key time
    ''' on the chat. If the final text equals what the box already shows, the box is emptied
    ''' instead, so assigning the same value twice clears it.
    ''' </summary>
    Private Sub SetText(ByVal Text As String)
        Try
            If Text.Length > 0 Then
                If Not Me.ThisChattingVisitor Is Nothing Then
                    Text = ThisChattingVisitor.ChatTextReplacements(Text)
                ElseIf Not Me.ThisChat Is Nothing Then
                    Text = Me.ThisChat.ChatTextReplacements(Text)
                End If
            End If
            ' Trace of the sequence: SuggestionsOpen becomes False and the key time is set to Now
            ' just below, so the re-announced SuggestionsAvailable sees a gap under 250 ms with
            ' nothing open and returns False.
            Me.SuggestionsOpen = False
            If Not Text = Me.txtChat.Text Then
                Me.txtChat.Text = Text
                Me.txtChat.CaretIndex = Text.Length
                Me.txtChat.ScrollToEnd()
                If Not ThisChat Is Nothing Then
                    Me.ThisChat.CurrentOperatorTypedTextCaretPosition = Me.txtChat.CaretIndex
                    Me.ThisChat.CurrentOperatorLastKeyPress = Now
                End If
                FirePropertyChanged("SuggestionsAvailable")
            Else
                Me.txtChat.Text = ""
            End If
        Catch
            SystemError("ChatUserControl.SetText", "")
        End Try
    End Sub
    ''' <summary>
    ''' Any exception thrown by a handler is dropped, so the caller carries on.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Uses the whispered colour when the operator is monitoring this chat and the visitor colour
    ''' otherwise; with no chat it uses the plain chat background.
    ''' </summary>
    Public ReadOnly Property ChatTextBorderBackground As SolidColorBrush
        Get
            If Not Me.ThisChat Is Nothing Then
                If Me.ThisChat.IsMonitoredByMe Then
                    Return Globals.MyTheme.ChatLineBackgroundWhispered
                Else
                    Return Globals.MyTheme.ChatLineBackgroundVisitor
                End If
            Else
                Return Globals.MyTheme.ChatBackground
            End If
        End Get
    End Property
    ''' <summary>
    ''' Follows the system menu alignment: True gives "Left", while False or a failed read gives
    ''' "Right".
    ''' </summary>
    Public ReadOnly Property PopupPlacement As String
        Get
            Try
                If System.Windows.SystemParameters.MenuDropAlignment = True Then
                    Return "Left"
                Else
                    Return "Right"
                End If
            Catch
                Return "Right"
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Operators with Invisible rights never get the send area. For a live chat it shows when the
    ''' operator monitors the chat and TalkingToConnection is above 0, or when the chat is active
    ''' and not acquired; every other live case is collapsed. With ThisChattingVisitor Nothing it is
    ''' visible.
    ''' </summary>
    Public ReadOnly Property BorderSendTextVisibility As Visibility
        Get
            If Globals.MyConnectedUser.Rights.Invisible = False Then
                If Not Me.ThisChattingVisitor Is Nothing Then
                    If Me.ThisChattingVisitor.Chat.IsMonitoredByMe Then
                        If Me.ThisChattingVisitor.TalkingToConnection > 0 Then
                            Return Visibility.Visible
                        End If
                    ElseIf Me.ThisChattingVisitor.Chat.IsActive And Not Me.ThisChattingVisitor.Chat.IsChatWasAquired Then
                        Return Visibility.Visible
                    End If
                    Return Visibility.Collapsed
                End If
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property CornerRadius As Integer
        Get
            Return Globals.MyTheme.CornerRadius
        End Get
    End Property
    ''' <summary>
    ''' Missed chats keep their own shared height, and txtChat_KeyUp changes whichever of the two
    ''' applies.
    ''' </summary>
    Public ReadOnly Property ChatTextBoxHeight As Integer
        Get
            If Not Me.ThisMissedChat Is Nothing Then
                Return Globals.MissedChatTextboxHeight
            Else
                Return Globals.ChatTextboxHeight
            End If
        End Get
    End Property
    ''' <summary>
    ''' Stores the operator's draft and caret on the chat object, so the draft lives with the chat
    ''' rather than with the control. A real change also closes the emoji and files popups; with no
    ''' chat, or with an unchanged value, a write does nothing.
    ''' </summary>
    Public Property ChatText As String
        Get
            If Not Me.ThisChat Is Nothing Then
                Return Me.ThisChat.CurrentOperatorTypedText
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Not Me.ThisChat Is Nothing Then
                If Not Me.ThisChat.CurrentOperatorTypedText = value Then
                    ThisChat.CurrentOperatorTypedText = value
                    ThisChat.CurrentOperatorTypedTextCaretPosition = Me.txtChat.CaretIndex
                    If Me.PopupEmoji.IsOpen Then
                        Me.PopupEmoji.IsOpen = False
                    End If
                    If Me.PopupFiles.IsOpen Then
                        Me.PopupFiles.IsOpen = False
                    End If
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property ChatFont As FontFamily
        Get
            Return Globals.MyTheme.ChatFontFamily
        End Get
    End Property
    Public ReadOnly Property ChatFontWeight As FontWeight
        Get
            Return Globals.MyTheme.ChatFontWeight
        End Get
    End Property
    Public ReadOnly Property ChatFontSize As Integer
        Get
            Return Globals.MyTheme.ChatFontSize
        End Get
    End Property
    ''' <summary>
    ''' Needs a chat with a visitor, or any chat on an 18 server, that the operator is not
    ''' monitoring, that is active and not acquired, and a site whose ChatDisableFileSend is False.
    ''' Anything else collapses the button.
    ''' </summary>
    Public ReadOnly Property UploadButtonVisibility As Visibility
        Get
            If Me.ThisChat Is Nothing = False Then
                If Me.blnIsOperatorChat = False Or Globals.WhosOnIs18Server Then
                    If Me.ThisChat.IsMonitoredByMe = False And Me.ThisChat.IsActive = True And Me.ThisChat.IsChatWasAquired = False Then
                        If Not Me.ThisSite Is Nothing Then
                            If Me.ThisSite.ChatDisableFileSend = False Then
                                Return Visibility.Visible
                            Else
                                Return Visibility.Collapsed
                            End If
                        Else
                            Return Visibility.Collapsed
                        End If
                    Else
                        Return Visibility.Collapsed
                    End If
                Else
                    Return Visibility.Collapsed
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Uses the same chain as UploadButtonVisibility, but also excludes missed chats and tests
    ''' ChatAllowFileUpload instead of ChatDisableFileSend.
    ''' </summary>
    Public ReadOnly Property RequestFileButtonVisibility As Visibility
        Get
            If Me.ThisChat Is Nothing = False And Me.ThisMissedChat Is Nothing = True Then
                If Me.blnIsOperatorChat = False Or Globals.WhosOnIs18Server Then
                    If Me.ThisChat.IsMonitoredByMe = False And Me.ThisChat.IsActive = True And Me.ThisChat.IsChatWasAquired = False Then
                        If Not Me.ThisSite Is Nothing Then
                            If Me.ThisSite.ChatAllowFileUpload = True Then
                                Return Visibility.Visible
                            Else
                                Return Visibility.Collapsed
                            End If
                        Else
                            Return Visibility.Collapsed
                        End If
                    Else
                        Return Visibility.Collapsed
                    End If
                Else
                    Return Visibility.Collapsed
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' The global ShowEmoji setting off hides the button. Otherwise only a site with ChatAllowEmoji
    ''' False hides it, and having no site leaves it visible.
    ''' </summary>
    Public ReadOnly Property EmojiButtonVisibility As Visibility
        Get
            If Globals.ShowEmoji = True Then
                If Not Me.ThisSite Is Nothing Then
                    If Me.ThisSite.ChatAllowEmoji = False Then
                        Return Visibility.Collapsed
                    Else
                        Return Visibility.Visible
                    End If
                Else
                    Return Visibility.Visible
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    ''' <summary>
    ''' Shown only for a chat that is not a missed chat, once the server's canned responses have
    ''' been received.
    ''' </summary>
    Public ReadOnly Property CannedButtonVisibility As Visibility
        Get
            If Me.ThisChat Is Nothing = False And Me.ThisMissedChat Is Nothing = True Then
                If Not Me.WhosOn Is Nothing Then
                    If Me.WhosOn.CannedResponses.Received Then
                        Return Visibility.Visible
                    End If
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Reading this property has side effects: it consumes the timeout flag, rebuilds Suggestions,
    ''' selects the first item and starts the popup timer. The list is rebuilt only for typed text
    ''' of 3 to 29 characters, and only when the last key press is over 250 ms old or suggestions
    ''' are already open. For example, "hel" typed 300 ms ago calls Update, while "he" or a
    ''' 30-character draft returns False without calling it.
    ''' </summary>
    Public ReadOnly Property SuggestionsAvailable As Boolean
        Get
            If Me.ThisChat Is Nothing Then
                Return False
            ElseIf Me.ThisChat.IsActive = False Or Me.ThisChat.IsChatWasAquired Then
                Return False
            ElseIf Me.blnSuggestionsTimedout = True Then
                Me.blnSuggestionsTimedout = False
                Return False
            Else
                If Me.ThisChat.CurrentOperatorTypedText.Length > 2 And Me.ThisChat.CurrentOperatorTypedText.Length < 30 Then
                    Dim TimeGap As TimeSpan = Now.Subtract(Me.ThisChat.CurrentOperatorLastKeyPress)
                    If TimeGap.TotalMilliseconds > 250 Or Me.SuggestionsOpen Then
                        Me.SuggestionsOpen = Me.Suggestions.Update(ThisChat, Me.ThisSite, Me.WhosOn.ConnectedUsers)
                        ' Preselecting the first item lets Enter or Tab run it straight away.
                        If Me.SuggestionsOpen = True AndAlso Me.ListBoxSuggestions.HasItems Then
                            Me.ListBoxSuggestions.SelectedIndex = 0
                        End If
                        If Me.SuggestionsOpen Then
                            Me.PopupOpenedTimer.Start()
                        End If
                        Return Me.SuggestionsOpen
                    End If
                End If
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Enter or Tab inside the list runs the selected suggestion and keeps the key from going
    ''' further.
    ''' </summary>
    Private Sub ListBoxSuggestions_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles ListBoxSuggestions.PreviewKeyDown
        Try
            If e.Key = Key.Enter Or e.Key = Key.Tab Then
                ExecuteSuggestion()
                e.Handled = True
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Up and Down move the current item but stop at either end, instead of leaving the list with
    ''' no current item.
    ''' </summary>
    Private Sub ListBoxSuggestions_KeyDown(sender As Object, e As KeyEventArgs) Handles ListBoxSuggestions.KeyDown
        Try
            Select Case e.Key
                Case Key.Up
                    If Me.ListBoxSuggestions.Items.MoveCurrentToPrevious = False Then
                        Me.ListBoxSuggestions.Items.MoveCurrentToFirst()
                    End If
                Case Key.Down
                    If Me.ListBoxSuggestions.Items.MoveCurrentToNext = False Then
                        Me.ListBoxSuggestions.Items.MoveCurrentToLast()
                    End If
            End Select
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Only a plain text suggestion (not a file and with empty ActionText) is flagged Selected.
    ''' Every item is cleared first, so at most one carries the flag.
    ''' </summary>
    Private Sub ListBoxSuggestions_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListBoxSuggestions.SelectionChanged
        Try
            For Each Item As clsSuggestionListView In Me.Suggestions
                Item.Selected = False
            Next
            Dim SelectedItem As clsSuggestionListView = TryCast(Me.ListBoxSuggestions.SelectedItem, clsSuggestionListView)
            If Not SelectedItem Is Nothing Then
                If SelectedItem.IsFile = False And SelectedItem.ActionText.Length = 0 Then
                    SelectedItem.Selected = True
                End If
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Handles the action button inside a suggestion row. The button's Content says which action it
    ''' is, and its Tag carries the key: a hashed file name for SendFile, a skill ID for TransferTo,
    ''' and otherwise an operator connection number. The box is cleared and suggestions are
    ''' announced again before the action runs.
    ''' </summary>
    Private Sub btnSuggestionAction_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.txtChat.Text = ""
            FirePropertyChanged("SuggestionsAvailable")
            Dim ThisButton As Button = TryCast(sender, Button)
            If ThisButton.Content.ToString = Globals.DefaultTextStrings.SendFile Then
                Dim ThisFile As clsUserUploadedFile = Me.WhosOn.UserUploadedFiles.DocumentFromHashedFileName(ThisButton.Tag.ToString)
                If Not ThisFile Is Nothing Then
                    SendFile(ThisFile.FileName, ThisFile.URL)
                End If
            Else
                If Not ThisChattingVisitor Is Nothing Then
                    If ThisButton.Content.ToString = Globals.DefaultTextStrings.TransferTo Then
                        Dim SkillID As String = ThisButton.Tag.ToString
                        Dim ThisSkill As clsSkill = Globals.Skills.SkillFromID(SkillID)
                        If Not ThisSkill Is Nothing Then
                            Globals.ApplicationMainWindow.TransferToSkillClicked(Me.ThisChattingVisitor, ThisSkill)
                        End If
                    Else
                        ' A non-numeric Tag makes CInt throw, which the catch reports. Connection
                        ' 0 only turns the inline chat off and raises nothing.
                        Dim Connection As Integer = CInt(ThisButton.Tag.ToString)
                        Me.ThisChattingVisitor.OperatorInLineChatActive = False
                        If Connection > 0 Then
                            Dim ThisOperator As clsConnectedUser = Me.WhosOn.ConnectedUsers.ConnectedUserFromConnection(Connection)
                            If Not ThisOperator Is Nothing Then
                                ' Chats with another operator are keyed in ChattingVisitors as "^"
                                ' plus the connection number, for example "^12"; a missing one is
                                ' created through AddChatWithOperator.
                                Dim ThisVisitor As clsChattingVisitor = Me.WhosOn.ChattingVisitors("^" & Connection.ToString)
                                If ThisVisitor Is Nothing Then
                                    ThisVisitor = Me.WhosOn.ChattingVisitors.AddChatWithOperator(ThisOperator, True)
                                End If
                                If Not ThisVisitor Is Nothing Then
                                    Me.ThisChattingVisitor.OperatorInLineChatWith = ThisVisitor
                                    Me.ThisChattingVisitor.OperatorInLineChatActive = True
                                End If
                            End If
                        End If
                        ' RefreshInLine fires only when an operator chat was found or created
                        ' above.
                        If Me.ThisChattingVisitor.OperatorInLineChatActive = True Then
                            RaiseEvent RefreshInLine()
                        End If
                    End If
                End If
            End If
        Catch
            SystemError("ChatUserControl.btnSuggestionAction_Click", "")
        End Try
    End Sub
    ''' <summary>
    ''' Picks the action from the item's fields, in this order. A file is sent after the box is
    ''' cleared. A skill ID with a live chat transfers the chat to that skill. OperatorConnection 0
    ''' marks a text suggestion, whose text goes into the box through SetText. Any other connection
    ''' transfers the chat to that operator. A skill ID without a live chat falls through to the
    ''' OperatorConnection test.
    ''' </summary>
    Private Sub ExecuteSuggestion()
        Try
            If Not Me.ListBoxSuggestions.SelectedItem Is Nothing Then
                Dim SelectedItem As clsSuggestionListView = TryCast(Me.ListBoxSuggestions.SelectedItem, clsSuggestionListView)
                If Not SelectedItem Is Nothing Then
                    If SelectedItem.IsFile = False Then
                        If SelectedItem.SkillID.Length > 0 And Not Me.ThisChattingVisitor Is Nothing Then
                            Me.txtChat.Text = ""
                            FirePropertyChanged("SuggestionsAvailable")
                            Dim ThisSkill As clsSkill = Globals.Skills.SkillFromID(SelectedItem.SkillID)
                            If Not ThisSkill Is Nothing Then
                                Globals.ApplicationMainWindow.TransferToSkillClicked(Me.ThisChattingVisitor, ThisSkill)
                            End If
                        ElseIf SelectedItem.OperatorConnection = 0 Then
                            SetText(SelectedItem.Suggestion)
                        Else
                            Me.txtChat.Text = ""
                            FirePropertyChanged("SuggestionsAvailable")
                            Dim ThisOperator As clsConnectedUser = Me.WhosOn.ConnectedUsers.ConnectedUserFromConnection(SelectedItem.OperatorConnection)
                            If Not ThisOperator Is Nothing Then
                                Globals.ApplicationMainWindow.TransferToUserClicked(Me.ThisChattingVisitor, ThisOperator.Connection)
                            End If
                        End If
                    Else
                        Me.txtChat.Text = ""
                        FirePropertyChanged("SuggestionsAvailable")
                        Dim ThisFile As clsUserUploadedFile = Me.WhosOn.UserUploadedFiles.DocumentFromHashedFileName(SelectedItem.HashedFileName)
                        If Not ThisFile Is Nothing Then
                            SendFile(ThisFile.FileName, ThisFile.URL)
                        End If
                    End If
                End If
            End If
        Catch
            SystemError("ChatTextBoxControl.ExecuteSuggestion", "")
        End Try
    End Sub
    ''' <summary>
    ''' Enter sends the text under any modifier state other than Control alone, so Shift+Enter also
    ''' sends. Ctrl+Enter is only swallowed here, and its newline is inserted in txtChat_KeyUp. Tab
    ''' runs the selected suggestion only while suggestions are open. Ctrl+R opens canned responses
    ''' for a live chat, and Ctrl+U toggles the files popup.
    ''' </summary>
    Private Sub txtChat_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtChat.PreviewKeyDown
        Try
            If e.Key = Key.Enter Then
                If System.Windows.Input.Keyboard.Modifiers <> ModifierKeys.Control Then
                    SendCurrentText()
                    e.Handled = True
                    Return
                End If
            ElseIf e.Key = Key.Tab Then
                If Me.SuggestionsOpen Then
                    ExecuteSuggestion()
                    e.Handled = True
                End If
            End If
            If System.Windows.Input.Keyboard.Modifiers = ModifierKeys.Control Then
                Select Case e.Key
                    Case Key.R
                        If Not Me.ThisChattingVisitor Is Nothing Then
                            Me.ThisChattingVisitor.CannedResponsesOpen = True
                            ShowCannedResponses()
                            e.Handled = True
                        End If
                    Case Key.U
                        ShowUploadPopup()
                        e.Handled = True
                    Case Key.Enter
                        e.Handled = True
                End Select
            End If
        Catch
            SystemError("ChatTextBoxControl.txtChat_KeyDown", "")
        End Try
    End Sub
    Private Sub txtChat_PreviewDragOver(sender As Object, e As DragEventArgs)
        ' Marking drag-over as handled keeps the TextBox's built-in drag handling from processing
        ' it.
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Accepts only a drag of exactly one item that is not a folder; two files, or a folder, get no
    ''' drop effect. Reading the attributes of a path that has vanished throws, and the catch
    ''' reports it.
    ''' </summary>
    Private Sub txtChat_PreviewDragEnter(sender As Object, e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim DragData As DataObject = TryCast(e.Data, DataObject)
                If Not DragData Is Nothing Then
                    If DragData.ContainsFileDropList Then
                        Dim Data As Specialized.StringCollection = DragData.GetFileDropList
                        If Data.Count = 1 Then
                            If (IO.File.GetAttributes(Data(0)) And IO.FileAttributes.Directory) <> IO.FileAttributes.Directory Then
                                e.Effects = DragDropEffects.Copy
                                Return
                            End If
                        End If
                    End If
                End If
                e.Effects = DragDropEffects.None
            Else
                e.Effects = DragDropEffects.None
            End If
        Catch
            SystemError("ChatTextBoxControl.txtChat_PreviewDragEnter", "")
        End Try
    End Sub
    ''' <summary>
    ''' Uploads the first dropped item that is not a folder and ignores the rest.
    ''' </summary>
    Private Sub txtChat_Drop(sender As Object, e As DragEventArgs)
        Try
            Dim DragData As DataObject = TryCast(e.Data, DataObject)
            If Not DragData Is Nothing Then
                If DragData.ContainsFileDropList Then
                    Dim Data As Specialized.StringCollection = DragData.GetFileDropList
                    Dim ThisItem As String
                    For Each ThisItem In Data
                        If (IO.File.GetAttributes(ThisItem) And IO.FileAttributes.Directory) <> IO.FileAttributes.Directory Then
                            UploadNew(ThisItem)
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Ctrl+Up or Ctrl+Plus grows the shared box height by 20, and Ctrl+Down or Ctrl+Minus shrinks
    ''' it by 20. Growth stops once the height reaches 240 for chats or 400 for missed chats, and
    ''' only heights above 20 shrink. For example, 220 grows to 240, and a further press leaves it
    ''' there.
    ''' </summary>
    Private Sub txtChat_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtChat.KeyUp
        Try
            If System.Windows.Input.Keyboard.Modifiers = ModifierKeys.Control Then
                If e.Key = Key.Up Or e.Key = Key.OemPlus Then
                    If Me.ThisMissedChat Is Nothing Then
                        If Me.ChatTextBoxHeight < 240 Then
                            Globals.ChatTextboxHeight += 20
                        End If
                    Else
                        If Me.ChatTextBoxHeight < 400 Then
                            Globals.MissedChatTextboxHeight += 20
                        End If
                    End If
                    FirePropertyChanged("ChatTextBoxHeight")
                    e.Handled = True
                    Return
                ElseIf e.Key = Key.Down Or e.Key = Key.OemMinus Then
                    If Me.ThisMissedChat Is Nothing Then
                        If Me.ChatTextBoxHeight > 20 Then
                            Globals.ChatTextboxHeight -= 20
                        End If
                    Else
                        If Me.ChatTextBoxHeight > 20 Then
                            Globals.MissedChatTextboxHeight -= 20
                        End If
                    End If
                    FirePropertyChanged("ChatTextBoxHeight")
                    e.Handled = True
                    Return
                End If
            End If
            ' Keys that must not count as typing return early: Ctrl+R and Ctrl+U (already acted on
            ' in PreviewKeyDown), Tab, a lone Ctrl or Alt, and Enter except in a missed chat.
            If Not Me.ThisChat Is Nothing Then
                If System.Windows.Input.Keyboard.Modifiers = ModifierKeys.Control Then
                    Select Case e.Key
                        Case Key.Enter
                            ' Example: text "ab" with the caret at 1 becomes "a", a newline and
                            ' "b", and the caret moves to 1 + 2 = 3, just after the newline.
                            Dim CaretIndex As Integer = Me.txtChat.CaretIndex
                            Me.txtChat.Text = Me.txtChat.Text.Insert(CaretIndex, Environment.NewLine)
                            Me.txtChat.CaretIndex = CaretIndex + Environment.NewLine.Length
                            e.Handled = True
                            Return
                        Case Key.R, Key.U
                            e.Handled = True
                            Return
                    End Select
                End If
                Select Case e.Key
                    Case Key.Tab
                        e.Handled = True
                        Return
                    Case Key.Enter
                        If Me.ThisMissedChat Is Nothing Then
                            e.Handled = True
                            Return
                        End If
                    Case Key.LeftCtrl, Key.RightCtrl, Key.LeftAlt, Key.RightAlt
                        e.Handled = True
                        Return
                End Select
                ' Every other key counts as typing. Suggestions are evaluated again, the key time
                ' and caret are stored for the 250 ms gap and for TypingTimer, and live chats are
                ' marked as operator typing.
                FirePropertyChanged("SuggestionsAvailable")
                Me.ThisChat.CurrentOperatorLastKeyPress = Now
                Me.ThisChat.CurrentOperatorTypedTextCaretPosition = Me.txtChat.CaretIndex
                If Not Me.ThisChattingVisitor Is Nothing Then
                    If Me.ThisChat.IsOperatorTyping = False Then
                        Me.ThisChat.IsOperatorTyping = True
                    End If
                End If
            End If
            ' Reached for any key that did not return early above, including when there is no
            ' chat.
            StartMissedChatResponse()
        Catch
            SystemError("ChatTextBoxControl.txtChat_KeyUp", "")
        End Try
    End Sub
    ''' <summary>
    ''' Fires ResponseStarted only while the missed chat's flag is False. This control never sets
    ''' the flag itself, so the event repeats on each call until something else sets it.
    ''' </summary>
    Private Sub StartMissedChatResponse()
        If Not Me.ThisMissedChat Is Nothing Then
            If Me.ThisMissedChat.ResponseStarted = False Then
                RaiseEvent ResponseStarted()
            End If
        End If
    End Sub
    Private Sub txtChat_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles txtChat.SelectionChanged
        On Error Resume Next
        If Me.ThisChat Is Nothing = False Then
            ' Keeps the chat's stored selection in step with the box.
            Me.ThisChat.CurrentOperatorTypedTextSelection = Me.txtChat.SelectedText
        End If
    End Sub
    ''' <summary>
    ''' Applies only to live chats. Once DateDiff reports one second or more since the last key
    ''' press, the typing flag is cleared and suggestions are announced again.
    ''' </summary>
    Private Sub TypingTimer_Tick(sender As Object, e As EventArgs)
        Try
            If Me.ThisChat Is Nothing Then Return
            If Me.ThisChattingVisitor Is Nothing Then Return
            If Me.ThisChat.IsOperatorTyping Then
                If DateDiff(DateInterval.Second, Me.ThisChat.CurrentOperatorLastKeyPress, Now) >= 1 Then
                    Me.ThisChat.IsOperatorTyping = False
                    FirePropertyChanged("SuggestionsAvailable")
                End If
            End If
        Catch
            SystemError("ChatTextBoxControl.TypingTimer", "")
        End Try
    End Sub
    Private Sub FocusTimer_Tick(sender As Object, e As EventArgs)
        On Error Resume Next
        ' The timer stops itself first, so each start gives a single focus attempt. Focus goes to
        ' the text box when the send area is visible, and to the control itself otherwise.
        Me.FocusTimer.Stop()
        If Me.BorderSendTextVisibility = Visibility.Visible Then
            If Me.txtChat.IsFocused = False Then
                Me.txtChat.Focus()
            End If
        Else
            Me.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Builds a fresh list on each call. On an 18 server the list comes from the server and the
    ''' live chat, which may be Nothing. Otherwise only a live visitor chat with a site gets the
    ''' site's old-style list, and every other case leaves the list empty.
    ''' </summary>
    Public Sub FillFiles()
        Try
            ListViewUploadedFiles = New colUploadedFilesListView
            If Globals.WhosOnIs18Server Then
                ListViewUploadedFiles.Update(Me.WhosOn, ThisChattingVisitor, "")
            Else
                If Not ThisChattingVisitor Is Nothing Then
                    If ThisChattingVisitor.IsOtherOperator = False Then
                        If Not ThisChattingVisitor.Site Is Nothing Then
                            ListViewUploadedFiles.UpdateOldStyle(ThisChattingVisitor.Site)
                        End If
                    End If
                End If
            End If
            Me.ListFiles.ItemsSource = ListViewUploadedFiles
        Catch
            SystemError("ChatTextBoxControl.FillFiles", "")
        End Try
    End Sub
    Private Sub btnUpload_Click(sender As Object, e As RoutedEventArgs) Handles btnUpload.Click
        ShowUploadPopup()
    End Sub
    ''' <summary>
    ''' Toggles the files popup; opening it closes the emoji popup and starts the close-on-leave
    ''' timer. Clearing the selection lets the same file be picked again, because SelectionChanged
    ''' fires only on a change.
    ''' </summary>
    Private Sub ShowUploadPopup()
        Try
            Me.PopupFiles.IsOpen = Not Me.PopupFiles.IsOpen
            If Me.PopupFiles.IsOpen = True Then
                Me.PopupEmoji.IsOpen = False
                Me.PopupOpenedTimer.Start()
            End If
            Me.ListFiles.SelectedItem = Nothing
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Any selection change closes the popup, and the Nothing selection set by ShowUploadPopup
    ''' stops here. On an 18 server the item is resolved to its stored document name and URL;
    ''' otherwise only its file name is sent.
    ''' </summary>
    Private Sub ListFiles_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListFiles.SelectionChanged
        Try
            Me.PopupFiles.IsOpen = False
            If Me.ListFiles.SelectedItem Is Nothing Then Return
            Dim ThisFile As clsUploadedFileListView = TryCast(Me.ListFiles.SelectedItem, clsUploadedFileListView)
            If Not ThisFile Is Nothing Then
                If Globals.WhosOnIs18Server Then
                    Dim ThisDocument As clsUserUploadedFile = Me.WhosOn.UserUploadedFiles.DocumentFromHashedFileName(ThisFile.HashedFileName)
                    If Not ThisDocument Is Nothing Then
                        SendFile(ThisDocument.FileName, ThisDocument.URL)
                    End If
                Else
                    SendFile(ThisFile.FileName, "")
                End If
            End If
        Catch
            SystemError("ChatTextBoxControl.ListFiles_SelectionChanged", "")
        End Try
    End Sub
    ''' <summary>
    ''' Three paths. Without an 18 server the operator confirms and the server sends by name alone.
    ''' On an 18 server with a live chat, only chats with visitors ask first, and the server sends
    ''' both name and URL. With no live chat, the file becomes a link line in the missed chat's
    ''' reply. Each path that adds something then calls FillNewLines.
    ''' </summary>
    Private Sub SendFile(Filename As String, URL As String)
        Try
            If Not Globals.WhosOnIs18Server Then
                If Me.AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileMessage", "Do you want to send the file %VALUE%?%CRLF%%CRLF%The visitor will be able to download the file via their chat window.", Filename, "", ""), True) Then
                    Me.WhosOn.SendFile(Me.ThisChattingVisitor, Filename, "")
                    FillNewLines()
                End If
            ElseIf Not Me.ThisChattingVisitor Is Nothing Then
                If Me.ThisChattingVisitor.IsOtherOperator = False Then
                    If Me.AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileMessage", "Do you want to send the file %VALUE%?%CRLF%%CRLF%The visitor will be able to download the file via their chat window.", Filename, "", ""), True) = False Then
                        Return
                    End If
                End If
                Me.WhosOn.SendFile(Me.ThisChattingVisitor, Filename, URL)
                FillNewLines()
            Else
                Dim ThisLine As New clsChatLine(Now)
                ' Without a URL, the link is ChatDownloadURL followed directly by the file name,
                ' with no separator added between them.
                If URL.Length > 0 Then
                    ThisLine.FileURL = URL
                Else
                    ThisLine.FileURL = ThisChat.ChatDownloadURL & Filename
                End If
                ThisLine.IsLink = True
                ThisLine.Text = Filename
                ThisLine.OperatorName = Globals.MyConnectedUser.MyName
                ThisLine.IsOperator = True
                Me.ThisMissedChat.ResponseLines.Add(ThisLine)
                StartMissedChatResponse()
                FillNewLines()
            End If
        Catch
            SystemError("ChatTextBoxControl.SendFile", "")
        End Try
    End Sub
    ''' <summary>
    ''' Sends the live visitor's LastUploadedFile through SendFile after redrawing the lines. The
    ''' older-server path in DoUpload only calls UploadFile and sends nothing itself.
    ''' </summary>
    Public Sub UploadComplete()
        Try
            If Me.ThisChattingVisitor Is Nothing Then Return
            FillNewLines()
            SendFile(Me.ThisChattingVisitor.LastUploadedFile, "")
        Catch
            SystemError("ChatTextBoxControl.UploadComplete", "")
        End Try
    End Sub
    Private Sub btnUploadNew_Click(sender As Object, e As RoutedEventArgs) Handles btnUploadNew.Click
        Try
            ' The popup closes before the modal file dialog opens; only a True result from
            ' ShowDialog continues.
            Me.PopupFiles.IsOpen = False
            Dim OpenFileDialog1 As New Microsoft.Win32.OpenFileDialog()
            If OpenFileDialog1.ShowDialog() Then
                Dim strFilePath As String = OpenFileDialog1.FileName
                If strFilePath.Length > 0 Then
                    UploadNew(strFilePath)
                End If
            End If
        Catch
            SystemError("ChatTextBoxControl.btnUploadNew", "")
        End Try
    End Sub
    ''' <summary>
    ''' The size limit is 2,000,000 bytes without an 18 server and 10 × 1,000,000 = 10,000,000 bytes
    ''' with one, so a 3,000,000-byte file is refused on the first and accepted on the second. On an
    ''' 18 server, a file whose name matches an already uploaded document needs confirmation. The
    ''' method then writes an uploading line into the live or missed chat and leaves the actual
    ''' upload to DoUpload via UploadTimer.
    ''' </summary>
    Private Function UploadNew(FileName As String) As Boolean
        Try
            Dim MyFileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FileName)
            If Not MyFileInfo Is Nothing Then
                If Globals.WhosOnIs18Server = False Then
                    If MyFileInfo.Length > 2000000 Then
                        AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileTooLarge", "The file %VALUE% is too large. Max %VALUE2%", FileName, "", ""), False)
                        Return False
                    End If
                Else
                    If MyFileInfo.Length > 10 * 1000000 Then
                        AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileTooLarge", "The file %VALUE% is too large. Max %VALUE2%", FileName, "10mb", ""), False)
                        Return False
                    End If
                    ' The name is everything after the last backslash, so C:\docs\a.pdf gives
                    ' a.pdf. With no backslash LastIndexOf is -1, nothing is removed, and the
                    ' whole string is used.
                    Dim ThisDocument As clsUserUploadedFile = Me.WhosOn.UserUploadedFiles.DocumentFromFileName(FileName.Remove(0, FileName.LastIndexOf("\") + 1))
                    If Not ThisDocument Is Nothing Then
                        If AskForConfirmation(Globals.DefaultTextStrings.SendFile, "File already uploaded. Do you want to upload another copy?", True) = False Then
                            Return False
                        End If
                    End If
                End If
                If Not ThisChattingVisitor Is Nothing Then
                    ThisChattingVisitor.Chat.AddLine(Globals.TextString("txtUploadingFile", "Uploading File: %VALUE%", FileName, "", ""), True)
                Else
                    Dim ThisLine As New clsChatLine(Now)
                    ThisLine.IsOperator = True
                    ThisLine.Text = Globals.TextString("txtUploadingFile", "Uploading File: %VALUE%", FileName, "", "")
                    ThisLine.IsLocal = True
                    Me.ThisMissedChat.ResponseLines.Add(ThisLine)
                End If
                FillNewLines()
                ' Only one pending path is kept, so a second upload started within the 100 ms tick
                ' replaces the first.
                strUploadingFile = FileName
                UploadTimer.Start()
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    Private Sub UploadTimer_Tick(sender As Object, e As EventArgs)
        On Error Resume Next
        ' Stopping first means each UploadNew call leads to a single DoUpload run.
        UploadTimer.Stop()
        DoUpload()
    End Sub
    ''' <summary>
    ''' On an 18 server the file is stored through DocumentSaveOnServer under the live or missed
    ''' chat's site, and the returned URL is then sent or added as a link. Older servers get the
    ''' file through UploadFile, and only for a live chat. The pending path is emptied in Finally
    ''' whatever the outcome.
    ''' </summary>
    Private Sub DoUpload()
        Try
            If strUploadingFile Is Nothing Then Return
            Dim MyFilename As String = strUploadingFile
            If MyFilename.Length > 0 Then
                If Globals.WhosOnIs18Server Then
                    Dim URL As String = ""
                    If Not Me.ThisChattingVisitor Is Nothing Then
                        URL = Me.WhosOn.DocumentSaveOnServer(MyFilename, False, ThisChattingVisitor.Site)
                    Else
                        URL = Me.WhosOn.DocumentSaveOnServer(MyFilename, False, Me.ThisMissedChat.Site)
                    End If
                    ' A result starting with "Error [" carries a message: the first seven
                    ' characters and the last one are cut off, so "Error [Disk full]" becomes
                    ' "Disk full". That message is shown in a box and added as a local line.
                    If Mid(URL, 1, 7) = "Error [" Then
                        URL = Mid(URL, 8)
                        URL = Mid(URL, 1, URL.Length - 1)
                        AskForConfirmation(Globals.DefaultTextStrings.SendFile, URL, False)
                        If Not Me.ThisChattingVisitor Is Nothing Then
                            Me.ThisChattingVisitor.Chat.AddLine(URL, True)
                        Else
                            Dim ThisLine As New clsChatLine(Now)
                            ThisLine.IsOperator = True
                            ThisLine.IsLocal = True
                            ThisLine.Text = URL
                            Me.ThisMissedChat.ResponseLines.Add(ThisLine)
                        End If
                        FillNewLines()
                        Return
                    End If
                    MyFilename = MyFilename.Remove(0, MyFilename.LastIndexOf("\") + 1)
                    ' After a successful send, the files list is rebuilt so the new document
                    ' appears in the popup.
                    If Not Me.ThisChattingVisitor Is Nothing Then
                        If Me.WhosOn.SendFile(Me.ThisChattingVisitor, MyFilename, URL) Then
                            FillFiles()
                            FillNewLines()
                        End If
                    ElseIf Not ThisMissedChat Is Nothing Then
                        Dim ThisLine As New clsChatLine(Now)
                        ThisLine.FileURL = URL
                        ThisLine.IsLink = True
                        ThisLine.Text = MyFilename
                        ThisLine.OperatorName = Globals.MyConnectedUser.MyName
                        ThisLine.IsOperator = True
                        Me.ThisMissedChat.ResponseLines.Add(ThisLine)
                        StartMissedChatResponse()
                        FillFiles()
                        FillNewLines()
                    End If
                Else
                    If Not ThisChattingVisitor Is Nothing Then
                        Me.WhosOn.UploadFile(Me.ThisChattingVisitor, MyFilename)
                    End If
                End If
            End If
        Catch
            SystemError("ChatTextBoxControl.DoUpload", "")
        Finally
            strUploadingFile = ""
        End Try
    End Sub
    ''' <summary>
    ''' Fills the emoji list from a single string of characters separated by spaces.
    ''' </summary>
    Private Sub FillEmoji()
        Try
            ListEmoji.Items.Clear()
            LoadEmoticon("🙂 😀 😁 😂 😃 😄 😅 😆 😇 😉 😊 😋 😌 😍 😎 😉 😏 😔 😐 😑 😶 😕 😖 😗 😘 😙 😚 👄 😛 😜 😝 😞 😟 😓 😠 😢 😭 😦 😧 😨 😩 😬 🙁 😮 😲 😱 😷 😴 👍 👎 👌 👏 ❤")
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Splitting on single spaces leaves empty entries where spaces are doubled, and those entries
    ''' are skipped. Repeated characters in the string are added as they stand.
    ''' </summary>
    Private Sub LoadEmoticon(ByVal Smiley As String)
        Try
            Dim words() As String = Smiley.Split(New [Char]() {" "c})
            Dim i As Integer
            For i = 0 To words.Count - 1 Step 1
                If words(i).Length > 0 Then
                    ListEmoji.Items.Add(words(i))
                End If
            Next i
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Toggles the emoji popup and clears its selection, so the same emoji can be picked twice in a
    ''' row. Opening it closes the files popup and starts the close-on-leave timer.
    ''' </summary>
    Private Sub btnEmoji_Click(sender As Object, e As RoutedEventArgs) Handles btnEmoji.Click
        Me.PopupEmoji.IsOpen = Not Me.PopupEmoji.IsOpen
        Me.ListEmoji.SelectedItem = Nothing
        If Me.PopupEmoji.IsOpen Then
            Me.PopupFiles.IsOpen = False
            Me.PopupOpenedTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Appends the picked emoji to the chat's stored draft with one separating space, then applies
    ''' the result through SetText. For example, "hi" plus 👍 gives "hi 👍", and "hi " gets no extra
    ''' space.
    ''' </summary>
    Private Sub ListEmoji_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListEmoji.SelectionChanged
        Try
            If ListEmoji.SelectedItem Is Nothing Then Return
            If Not ThisChat Is Nothing Then
                Dim NewText As String = Me.ThisChat.CurrentOperatorTypedText
                If NewText.Length > 0 Then
                    If Not Mid(NewText, NewText.Length, 1) = " " Then
                        NewText = NewText & " "
                    End If
                End If
                NewText = NewText & ListEmoji.SelectedItem.ToString
                SetText(NewText)
            End If
            Me.PopupEmoji.IsOpen = False
        Catch
            SystemError("ChatTextBoxControl.ListEmoji_SelectionChanged", "")
        End Try
    End Sub
    ''' <summary>
    ''' With ShowCancel False this is an information box with OK only; OK is not counted, so the
    ''' result is False. With ShowCancel True it asks Yes/No with Yes as the default and returns
    ''' True for Yes; Cancel also maps to True. Any failure returns False.
    ''' </summary>
    Private Function AskForConfirmation(Heading As String, Message As String, Optional ShowCancel As Boolean = True) As Boolean
        Try
            Dim ThisResult As MessageBoxResult
            Dim ThisButtons As System.Windows.MessageBoxButton
            Dim ThisIcon As System.Windows.MessageBoxImage
            Dim Result As Boolean = False
            Dim DefaultAnwser As MessageBoxResult
            If ShowCancel = False Then
                ThisIcon = MessageBoxImage.Information
                ThisButtons = MessageBoxButton.OK
                DefaultAnwser = MessageBoxResult.OK
            Else
                ThisIcon = MessageBoxImage.Question
                ThisButtons = MessageBoxButton.YesNo
                DefaultAnwser = MessageBoxResult.Yes
            End If
            ThisResult = MessageBox.Show(Message, Heading, ThisButtons, ThisIcon, DefaultAnwser)
            If ThisResult = MessageBoxResult.Cancel Or ThisResult = MessageBoxResult.Yes Then
                Result = True
            End If
            Return Result
        Catch
            Return False
        End Try
    End Function
End Class
