' Computes what a chat tab shows and handles input typed into it. The read-only properties are
' recalculated every time a binding reads them, from ThisChattingVisitor, ThisChattingOperator,
' the site settings, the connected user's rights and the server flags in Globals. They store
' nothing, so a binding only refreshes after FirePropertyChanged is raised for that name. The same
' visitor record decides whether the tab is a visitor chat or a conversation with another operator
' (IsOtherOperator), and most button rules branch on that. The event handlers route keys,
' suggestion picks, clipboard commands and dropped files to SendCurrentText, ExecuteSuggestion,
' PasteImage and UploadNew.
Imports GemBox.Document.Tables
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Documents
Imports System.IO
Imports WhosOnClientCore
Imports System.Windows.Input
Imports System.Xaml

Partial Public Class ChatUserControl
        Inherits UserControl
        Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Gives the avatar a colour keyed to a username: the other operator's username on an operator
    ''' tab, otherwise the visitor's name. With no visitor it falls back to the selected-tab colour.
    ''' </summary>
    Public ReadOnly Property IconFill As SolidColorBrush
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.IsOtherOperator Then
                    Return Globals.MyTheme.ColorForUsername(ThisChattingVisitor.IsOtherOperatorUsername)
                Else
                    Return Globals.MyTheme.ColorForUsername(ThisChattingVisitor.VisitorName)
                End If
            Else
                Return Globals.MyTheme.ChatTabSelected
            End If
        End Get
    End Property

    ''' <summary>
    ''' A score of 50 counts as neutral and 0 as no score, so both hide the indicator. For example
    ''' 50 or 0 gives Collapsed, while 12 or 73 gives Visible.
    ''' </summary>
    Public ReadOnly Property SentimentVisibility As Visibility
        Get
            If CurrentSentimentScore <> 50 And CurrentSentimentScore > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Prefers the server's sentiment score and falls back to the locally held
    ''' CurrentSentimentScore only when the server score is 0. Any exception from the theme lookup
    ''' gives the question-mark icon name instead.
    ''' </summary>
    Public ReadOnly Property MoodIcon As String
        Get
            Dim score As Integer
            Try
                If ThisChattingVisitor IsNot Nothing Then
                    score = ThisChattingVisitor.SentimentScoreServer
                End If
                If score = 0 Then
                    score = CurrentSentimentScore
                End If
                Return Globals.MyTheme.MoodIcon(score)
            Catch ex As Exception
                Return "Regular_Question"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses only the server score, never CurrentSentimentScore, so the colour can stay neutral
    ''' while MoodIcon shows a local score. For example 49 gives the negative colour, 50 the
    ''' positive one, and 0 the lighter text colour.
    ''' </summary>
    Public ReadOnly Property SentimentColor As SolidColorBrush
        Get
            Try
                If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.SentimentScoreServer <> 0 Then
                    If ThisChattingVisitor.SentimentScoreServer < 50 Then
                        Return Globals.MyTheme.SentimentNegative
                    Else
                        Return Globals.MyTheme.SentimentPositive
                    End If
                Else
                    Return Globals.MyTheme.TextColorLighter
                End If
            Catch ex As Exception
                Return Globals.MyTheme.TextColorLighter
            End Try
        End Get
    End Property

    Public ReadOnly Property ChatTextBoxHeight As Integer
        Get
            Return Globals.ChatTextboxHeight
        End Get
    End Property

    ''' <summary>
    ''' Visitor tabs are checked in priority order: closed or acquired first, then typing, then
    ''' waiting, then online. A chat that is closed while the visitor is still typing therefore
    ''' shows the closed border.
    ''' </summary>
    Public ReadOnly Property VisitorStatusColor As SolidColorBrush
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If Not ThisChattingVisitor.IsOtherOperator Then
                    If Not ThisChattingVisitor.Chat.IsActive Or ThisChattingVisitor.Chat.IsChatWasAquired Then
                        Return Globals.MyTheme.ChattingVisitorBorderClosed
                    ElseIf ThisChattingVisitor.Chat.IsVisitorTyping Then
                        Return Globals.MyTheme.ChattingVisitorBorderTyping
                    ElseIf ThisChattingVisitor.Chat.IsWaitingForResponse Then
                        Return Globals.MyTheme.ChattingVisitorBorderWaiting
                    Else
                        Return Globals.MyTheme.MyStatusOnline
                    End If
                ElseIf ThisChattingOperator IsNot Nothing Then
                    Return Globals.MyTheme.OperatorStatusColor(ThisChattingOperator)
                End If
            End If
            Return Globals.MyTheme.ChatBackground
        End Get
    End Property

    ''' <summary>
    ''' The second header line shows the site name on visitor tabs. On operator tabs it shows the
    ''' operator's status, an optional description and a count of current chats.
    ''' </summary>
    Public ReadOnly Property VisitorSite As String
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If Not ThisChattingVisitor.IsOtherOperator Then
                    If ThisChattingVisitor.Site IsNot Nothing Then
                        Return ThisChattingVisitor.SiteName
                    Else
                        Return ""
                    End If
                ElseIf ThisChattingOperator IsNot Nothing Then
                    Dim sChats As String = ""
                    If ThisChattingOperator.CurrentChatsCount > 0 Then
                        ' Picks the singular or plural label by count. IIf returns Object, hence
                        ' ToString. For example 2 chats gives " (2 " followed by the ActiveChats
                        ' text and ")".
                        sChats = " (" & ThisChattingOperator.CurrentChatsCount.ToString & " " & IIf(ThisChattingOperator.CurrentChatsCount > 1, Globals.DefaultTextStrings.ActiveChats, Globals.DefaultTextStrings.ActiveChat).ToString & ")"
                    End If
                    ' For example status "Busy", description "Lunch" and one chat gives "Busy
                    ' (Lunch) (1 " followed by the ActiveChat text and ")". An empty description
                    ' adds nothing.
                    Return ThisChattingOperator.StatusText & IIf(ThisChattingOperator.StatusDescription.Length > 0, " (" & ThisChattingOperator.StatusDescription & ")", "").ToString & sChats
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property VisitorLocation As String
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If Not ThisChattingVisitor.IsOtherOperator Then
                    Dim sLanguage As String = ""
                    ' The language name is appended only when the visitor's language is non-empty
                    ' and differs from the connected user's language, and only when a Chat object
                    ' exists to supply the name.
                    If (ThisChattingVisitor.Language <> Globals.MyConnectedUser.MyLanguage And ThisChattingVisitor.Language.Length > 0) AndAlso ThisChattingVisitor.Chat IsNot Nothing Then
                        sLanguage = ThisChattingVisitor.Chat.LanguageName
                    End If
                    Return ThisChattingVisitor.Location & IIf(sLanguage.Length > 0, " (" & sLanguage & ")", "").ToString
                Else
                    ' Operator tabs reuse this line to show the operator's department and skills.
                    Return ThisChattingVisitor.DepartmentAndSkills
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' VisitorLocation is computed on read, so callers must raise this after the visitor's location
    ''' or language changes, or the binding keeps the old text.
    ''' </summary>
    Public Sub VisitorLocationRefresh()
        FirePropertyChanged("VisitorLocation")
    End Sub

    Public ReadOnly Property CurrentPage As String
        Get
            If ThisChattingVisitor IsNot Nothing Then
                Return ThisChattingVisitor.CurrentPageURL
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' The soft-close button is offered only on an async channel. The chat must also be active, not
    ''' acquired, not monitored by this user and not an operator tab.
    ''' </summary>
    Public ReadOnly Property SoftCloseButtonVisibility As Visibility
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.Chat.IsMonitoredByMe Or ThisChattingVisitor.IsOtherOperator Then
                    Return Visibility.Collapsed
                ElseIf Not ThisChattingVisitor.Chat.IsActive Or ThisChattingVisitor.Chat.IsChatWasAquired Then
                    Return Visibility.Collapsed
                ElseIf ThisChattingVisitor.ChannelIsAsync Then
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
    ''' Transfer is offered for any active, unacquired, unmonitored visitor chat, whatever the
    ''' channel.
    ''' </summary>
    Public ReadOnly Property TransferButtonVisibility As Visibility
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.Chat.IsMonitoredByMe Or ThisChattingVisitor.IsOtherOperator Then
                    Return Visibility.Collapsed
                ElseIf Not ThisChattingVisitor.Chat.IsActive Or ThisChattingVisitor.Chat.IsChatWasAquired Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property BlockButtonVisibility As Visibility
        Get
            Try
                ' Both sides of each And inside the parentheses are evaluated, so a missing Chat
                ' throws. The Catch then hides the button, as it does for a missing site or a
                ' server restriction on blocking.
                If ThisChattingVisitor IsNot Nothing AndAlso (Not ThisChattingVisitor.IsOtherOperator And Not ThisChattingVisitor.Chat.IsMonitoredByMe And ThisChattingVisitor.Chat.IsActive) AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso Not ThisChattingVisitor.Site.ServerRestrictionPreventChatBlock Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            Catch ex As Exception
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    Public ReadOnly Property RecoverButtonVisibility As Visibility
        Get
            Try
                ' Recovery applies only to chats that are already closed on an async visitor.
                If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Chat.IsClosed AndAlso ThisChattingVisitor.IsAsync Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            Catch ex As Exception
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    Public ReadOnly Property LogoutButtonVisibility As Visibility
        Get
            Try
                ' Logging out another operator needs an operator tab with a known operator. The
                ' connected user must be a supervisor, or a team leader whose group name matches
                ' that operator's group.
                If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingOperator IsNot Nothing AndAlso ThisChattingVisitor.IsOtherOperator Then
                    If Globals.MyConnectedUser.IsSupervisor OrElse (Globals.MyConnectedUser.IsTeamLeader AndAlso Globals.MyConnectedUser.GroupName = ThisChattingOperator.UserGroup) Then
                        ' Hidden when the operator on the tab has this user's own connection.
                        If ThisChattingOperator.Connection <> Globals.MyConnectedUser.MyConnection Then
                            Return Visibility.Visible
                        End If
                    End If
                End If
                Return Visibility.Collapsed
            Catch ex As Exception
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    Public ReadOnly Property AquireButtonVisibility As Visibility
        Get
            ' Acquiring a chat is offered only for chats this user is monitoring, and only when
            ' the server flag is set.
            If ThisChattingVisitor IsNot Nothing AndAlso (ThisChattingVisitor.Chat.IsMonitoredByMe And Globals.WhosOnIs18Server) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property UploadButtonVisibility As Visibility
        Get
            ' Operator tabs pass this gate only when the server flag is set. The chat must also be
            ' unmonitored, active and not acquired.
            If ThisChattingVisitor IsNot Nothing AndAlso (Not ThisChattingVisitor.IsOtherOperator Or Globals.WhosOnIs18Server) AndAlso (Not ThisChattingVisitor.Chat.IsMonitoredByMe And ThisChattingVisitor.Chat.IsActive And Not ThisChattingVisitor.Chat.IsChatWasAquired) Then
                If ThisChattingVisitor.Site IsNot Nothing Then
                    If ThisChattingVisitor.Site.ChatDisableFileSend Then
                        Return Visibility.Collapsed
                    Else
                        Return Visibility.Visible
                    End If
                ElseIf ThisChattingVisitor.IsOtherOperator Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property RequestFileButtonVisibility As Visibility
        Get
            ' Uses the same gate as the upload button, but requires a site that allows visitor
            ' file uploads; with no site it is always hidden.
            If ThisChattingVisitor IsNot Nothing AndAlso (Not ThisChattingVisitor.IsOtherOperator Or Globals.WhosOnIs18Server) AndAlso (Not ThisChattingVisitor.Chat.IsMonitoredByMe And ThisChattingVisitor.Chat.IsActive And Not ThisChattingVisitor.Chat.IsChatWasAquired) Then
                If ThisChattingVisitor.Site IsNot Nothing AndAlso ThisChattingVisitor.Site.ChatAllowFileUpload Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property RequestFieldButtonVisibility As Visibility
        Get
            ' Needs the newer-server flag, a visitor (not operator) tab in an active, unmonitored,
            ' unacquired chat, and a site with on-demand fields enabled.
            If (ThisChattingVisitor IsNot Nothing And Globals.WhosOnIs19Server) AndAlso Not ThisChattingVisitor.IsOtherOperator AndAlso (Not ThisChattingVisitor.Chat.IsMonitoredByMe And ThisChattingVisitor.Chat.IsActive And Not ThisChattingVisitor.Chat.IsChatWasAquired) AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso ThisChattingVisitor.Site.ChatOnDemandFieldsEnabled Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property RequestPaymentButtonVisibility As Visibility
        Get
            ' Both the site's payment settings and the connected user's right to ask for payments
            ' must allow it. Chat state is not checked.
            If ThisChattingVisitor IsNot Nothing AndAlso Not ThisChattingVisitor.IsOtherOperator AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso ThisChattingVisitor.Site.Braintree.Enabled AndAlso Globals.MyConnectedUser.Rights.CanAskForPayments Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' The global ShowEmoji switch overrides everything. When it is on, the button stays visible
    ''' unless a known site disallows emoji or the user may send only canned responses. With no
    ''' visitor or no site it is shown.
    ''' </summary>
    Public ReadOnly Property EmojiButtonVisibility As Visibility
        Get
            If Globals.ShowEmoji Then
                If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso (Not ThisChattingVisitor.Site.ChatAllowEmoji Or Globals.MyConnectedUser.ChatOnlyCanned) Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property EmailButtonVisibility As Visibility
        Get
            ' The chat only has to be neither acquired nor monitored, and the tab must be a
            ' visitor tab. Unlike transfer, it is not required to be active, so closed chats can
            ' still be emailed.
            If ThisChattingVisitor IsNot Nothing AndAlso (Not ThisChattingVisitor.IsOtherOperator And Not ThisChattingVisitor.Chat.IsChatWasAquired And Not ThisChattingVisitor.Chat.IsMonitoredByMe) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property SaveButtonVisibility As Visibility
        Get
            ' Saving is hidden for users barred from copying chat text, which matches the copy
            ' blocking in TxtChat_PreviewExecuted.
            If ThisChattingVisitor IsNot Nothing AndAlso Globals.MyConnectedUser IsNot Nothing AndAlso Not Globals.MyConnectedUser.PreventChatTextCopy Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property SaveCRMButtonVisibility As Visibility
        Get
            ' Needs the site's CRM integration enabled and its chat client button option set, on
            ' an unmonitored visitor tab.
            If ThisChattingVisitor IsNot Nothing AndAlso (Not ThisChattingVisitor.IsOtherOperator And Not ThisChattingVisitor.Chat.IsMonitoredByMe) AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso ThisChattingVisitor.Site.CRMSettings.Enabled AndAlso ThisChattingVisitor.Site.CRMSettings.ChatShowClientButton Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property PhoneButtonVisibility As Visibility
        Get
            If (ThisChattingVisitor IsNot Nothing And Globals.WhosOnIs19Server) AndAlso (Not ThisChattingVisitor.IsOtherOperator And Not ThisChattingVisitor.Chat.IsChatWasAquired And Not ThisChattingVisitor.Chat.IsMonitoredByMe) AndAlso ThisChattingVisitor.Site IsNot Nothing Then
                ' Either of the two phone integrations on the site is enough to show the phone
                ' button.
                If ThisChattingVisitor.Site.TwilioCallbackEnabled OrElse ThisChattingVisitor.Site.MitelMicollabPhone Then
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property SpeakTextVisibility As Visibility
        Get
            ' The null-conditional chain yields Nothing when there is no visitor or site, and If
            ' treats Nothing as False, so the button collapses.
            If ThisChattingVisitor?.Site?.TwilioCallbackEnabled Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property TicketButtonVisibility As Visibility
        Get
            If ThisChattingVisitor IsNot Nothing AndAlso (Not ThisChattingVisitor.IsOtherOperator And Not ThisChattingVisitor.Chat.IsChatWasAquired And Not ThisChattingVisitor.Chat.IsMonitoredByMe) AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso ThisChattingVisitor.Site.TicketingActive Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property VideoButtonVisibility As Visibility
        Get
            Try
                ' Hidden once this visitor is already in a video chat. VideoChatVisibility shows
                ' the video area instead.
                If ThisChattingVisitor IsNot Nothing AndAlso (Not ThisChattingVisitor.IsOtherOperator And Not ThisChattingVisitor.Chat.IsMonitoredByMe And ThisChattingVisitor.Chat.IsActive) AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso (ThisChattingVisitor.Site.VideoChatActive And Not ThisChattingVisitor.VideoChatActive) AndAlso Globals.MyConnectedUser.Rights.CanVideoChat Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            Catch ex As Exception
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    Public ReadOnly Property SkillsVisibility As Visibility
        Get
            ' Visible only when the visitor requires at least one skill. A visitor with no skill
            ' IDs hides the skills area.
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.RequiredSkillIDs.Length > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Visibility and enabled state are separate. This one ignores whether the chat is active and
    ''' greys the button out while SomeVideoChatting reports any chat on the list in video.
    ''' </summary>
    Public ReadOnly Property VideoButtonEnabled As Boolean
        Get
            Try
                If ThisChattingVisitor IsNot Nothing AndAlso (Not ThisChattingVisitor.IsOtherOperator And Not ThisChattingVisitor.Chat.IsMonitoredByMe) AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso ThisChattingVisitor.Site.VideoChatActive AndAlso Not WhosOn.ChattingVisitors.SomeVideoChatting Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property VideoChatVisibility As Visibility
        Get
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.VideoChatActive Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property RemoteControlVisibility As Visibility
        Get
            ' Users limited to remote meetings lose this button but keep RemoteMeetingVisibility,
            ' which tests the same right and site setting without that limit.
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso (Globals.MyConnectedUser.Rights.CanRemoteControl And ThisChattingVisitor.Site.RemoteControlActive And Not Globals.MyConnectedUser.RemoteControlMeetingOnly) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property CobrowseVisibility As Visibility
        Get
            ' Co-browsing needs both the user's right and the site's co-browse settings to be
            ' enabled.
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso Globals.MyConnectedUser.Rights.CanUseCobrowse AndAlso ThisChattingVisitor.Site.Upscope.Enabled Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property RemoteMeetingVisibility As Visibility
        Get
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Site IsNot Nothing AndAlso (Globals.MyConnectedUser.Rights.CanRemoteControl And ThisChattingVisitor.Site.RemoteControlActive) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property


#Region "ChatControlsInterface"

    ''' <summary>
    ''' Acts as a one-shot timer: stopping it first means it fires only once each time it is
    ''' restarted elsewhere. On Error Resume Next means a failure in Stop or in the operator refresh
    ''' is ignored.
    ''' </summary>
    Public Sub GravitarGotTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        'stop the timer until we change gravitars again
        On Error Resume Next
        GravitarGotTimer.Stop()

        If (Globals.ApplicationMainWindow IsNot Nothing) Then
            Globals.ApplicationMainWindow.UpdateOperators()
        End If


    End Sub

#End Region

    ''' <summary>
    ''' In preview, Enter or Tab on the suggestion list runs the selected suggestion. Marking it
    ''' handled stops the list box's own key handling, such as Tab moving focus.
    ''' </summary>
    Private Sub ListBoxSuggestions_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles ListBoxSuggestions.PreviewKeyDown

        Try

            If e.Key = Key.Return Or e.Key = Key.Tab Or e.Key = Key.Return Then
                ExecuteSuggestion()
                e.Handled = True
            End If
        Catch ex As Exception

        End Try


    End Sub

#Region "Suggestions Commands"
    ''' <summary>
    ''' Up and Down move the current item of the list's view. When a move runs past either end, it
    ''' is pulled back to the first or last item so the current item never falls off the list.
    ''' </summary>
    Private Sub ListBoxSuggestions_KeyDown(sender As Object, e As KeyEventArgs) Handles ListBoxSuggestions.KeyDown

        Try

            Select Case e.Key
                Case Key.Up
                    If ListBoxSuggestions.Items.MoveCurrentToPrevious = False Then
                        ListBoxSuggestions.Items.MoveCurrentToFirst()
                    End If

                Case Key.Down
                    If ListBoxSuggestions.Items.MoveCurrentToNext = False Then
                        ListBoxSuggestions.Items.MoveCurrentToLast()
                    End If

            End Select

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Every suggestion is cleared first so at most one stays flagged. Only plain text suggestions
    ''' (not files, no action text) get the Selected flag. Skill, operator and file entries stay
    ''' unflagged even when chosen.
    ''' </summary>
    Private Sub ListBoxSuggestions_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListBoxSuggestions.SelectionChanged

        Try
            'first clear all items that are no longer selected
            Dim clsOneItem As clsSuggestionListView

            For Each clsOneItem In Suggestions
                clsOneItem.Selected = False
            Next

            clsOneItem = TryCast(ListBoxSuggestions.SelectedItem, clsSuggestionListView)

            If clsOneItem IsNot Nothing Then
                If clsOneItem.IsFile = False And clsOneItem.ActionText.Length = 0 Then
                    clsOneItem.Selected = True
                End If
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs the highlighted suggestion by kind. A non-empty SkillID is checked first and transfers
    ''' to that skill. An OperatorConnection of 0 means plain text, which goes into the text box
    ''' through SetText. Any other connection transfers to that operator. A file entry sends the
    ''' matching uploaded file.
    ''' </summary>
    Private Sub ExecuteSuggestion()
        Try

            If ListBoxSuggestions.SelectedItem IsNot Nothing Then

                Dim clsOneItem As clsSuggestionListView = TryCast(ListBoxSuggestions.SelectedItem, clsSuggestionListView)

                If clsOneItem IsNot Nothing Then

                    Dim clsSkill As clsSkill

                    If clsOneItem.IsFile = False Then
                        If clsOneItem.SkillID.Length > 0 Then
                            ' After clearing the box, SuggestionsAvailable is raised so the
                            ' suggestion list binding updates.
                            Me.txtChat.Text = ""    'must set text directly or suggestions fires again
                            FirePropertyChanged("SuggestionsAvailable")

                            ' An unknown skill ID quietly does nothing; the typed text has already
                            ' been cleared.
                            clsSkill = Globals.Skills.SkillFromID(clsOneItem.SkillID)

                            If clsSkill IsNot Nothing Then
                                Globals.ApplicationMainWindow.TransferToSkillClicked(ThisChattingVisitor, clsSkill)

                            End If

                        ElseIf clsOneItem.OperatorConnection = 0 Then
                            SetText(clsOneItem.Suggestion, "", False)
                        Else
                            Me.txtChat.Text = ""    'must set text directly or suggestions fires again
                            FirePropertyChanged("SuggestionsAvailable")

                            Dim clsUser As clsConnectedUser
                            ' The operator is looked up again by connection, so one who has
                            ' disconnected since the suggestion was built is skipped.
                            clsUser = WhosOn.ConnectedUsers.ConnectedUserFromConnection(clsOneItem.OperatorConnection)
                            If clsUser IsNot Nothing Then
                                Globals.ApplicationMainWindow.TransferToUserClicked(ThisChattingVisitor, clsUser.Connection)
                            End If

                        End If

                    Else
                        'clsSuggestionListView is a file EXECUTE IT
                        Me.txtChat.Text = ""    'must set text directly or suggestions fires again
                        FirePropertyChanged("SuggestionsAvailable")

                        Dim clsUserFile As clsUserUploadedFile
                        ' Files are matched by hashed file name; when no matching uploaded
                        ' document is found, nothing is sent.
                        clsUserFile = WhosOn.UserUploadedFiles.DocumentFromHashedFileName(clsOneItem.HashedFileName)
                        If clsUserFile IsNot Nothing Then
                            SendFile(clsUserFile.FileName, clsUserFile.URL)
                        End If


                    End If


                End If
            End If
        Catch ex As Exception
            ' Every failure is logged under this method's name and the key that triggered it is
            ' still marked handled by the caller.
            Globals.SystemError("ChatUserControl.ExecuteSuggestion", "")
        End Try

    End Sub


#End Region


    ''' <summary>
    ''' Operator tabs are exempt from both restrictions. Marking a command handled stops the text
    ''' box carrying it out. If the visitor is missing, the exception is swallowed and no
    ''' restriction applies.
    ''' </summary>
    Private Sub TxtChat_PreviewExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            If ThisChattingVisitor.IsOtherOperator = True Then Exit Sub
            'these probably need to be in the parent control, but splitting them out for now.

            If Globals.MyConnectedUser.PreventChatTextCopy Then
                ' Covers copy by keyboard shortcut and by menu alike, because it filters the
                ' routed command and not a key.
                If e.Command Is ApplicationCommands.Copy Then
                    e.Handled = True
                End If
            End If

            If Globals.MyConnectedUser.ChatOnlyCanned Then
                ' Canned-only users cannot paste by any route. This is why the Ctrl+V branch in
                ' txtChat_PreviewKeyDown can leave those users alone.
                If e.Command Is ApplicationCommands.Paste Then
                    e.Handled = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marking drag-over as handled keeps the text box's built-in drag handling from replacing the
    ''' drop effect set on drag enter.
    ''' </summary>
    Private Sub txtChat_PreviewDragOver(sender As Object, e As DragEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Shows the copy cursor only for exactly one dropped path that is not a directory. Several
    ''' files, a folder or non-file data give no effect. An exception, for example from reading
    ''' attributes of a missing path, leaves the effect unchanged.
    ''' </summary>
    Private Sub txtChat_PreviewDragEnter(sender As Object, e As DragEventArgs)
        Try
            'Check the drop item according if you support it

            If e.Data.GetDataPresent(DataFormats.FileDrop) Then

                ' Note that you can have more than one file. 
                Dim dropData As DataObject = TryCast(e.Data, DataObject)


                If dropData IsNot Nothing Then
                    'It is
                    If dropData.ContainsFileDropList Then
                        Dim files As Specialized.StringCollection = dropData.GetFileDropList()
                        If files.Count = 1 Then
                            ' Reads the attribute flags from disk and masks out the directory bit
                            ' to tell files from folders.
                            If (File.GetAttributes(files(0)) And FileAttributes.Directory) <> FileAttributes.Directory Then
                                e.Effects = DragDropEffects.Copy
                                Exit Sub
                            End If
                        End If
                    End If
                End If

            End If

            e.Effects = DragDropEffects.None

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Joins every non-directory path into one tab-separated string for UploadNew. For example
    ''' a.txt, a folder and b.png give "a.txt&lt;tab&gt;b.png". An exception on any path abandons
    ''' the whole drop silently.
    ''' </summary>
    Private Sub txtChat_Drop(sender As Object, e As DragEventArgs)

        Try
            'need to be sure we have just one file drop
            Dim sFileName As String = ""

            Dim dropData As DataObject = TryCast(e.Data, DataObject)

            If dropData IsNot Nothing Then
                'It is
                If dropData.ContainsFileDropList Then
                    Dim files As Specialized.StringCollection = dropData.GetFileDropList()
                    For Each filename As String In files

                        If (File.GetAttributes(filename) And FileAttributes.Directory) <> FileAttributes.Directory Then
                            If sFileName.Length > 0 Then
                                sFileName = sFileName & vbTab
                            End If
                            sFileName = sFileName & filename

                        End If
                    Next
                    ' With no files left after folders are skipped the string stays empty, so no
                    ' upload starts.
                    If sFileName.Length > 1 Then
                        UploadNew(sFileName)
                    End If

                End If
            End If


        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Runs before the text box sees the key, so setting Handled keeps the key out of the text.
    ''' </summary>
    Private Sub txtChat_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtChat.PreviewKeyDown

        Try

            ' Modifiers must be exactly Control to skip sending. Shift+Enter or Ctrl+Shift+Enter
            ' still send, while Ctrl+Enter reaches the Ctrl branch below and is swallowed.
            If (e.Key = Key.Return Or e.Key = Key.Return) AndAlso Keyboard.Modifiers <> ModifierKeys.Control Then
                SendCurrentText()
                e.Handled = True
                Exit Sub
            Else
                ' Tab either runs the open suggestion or, when the watermark shows the box is
                ' empty, calls SendCurrentText. With text and no suggestions it only keeps focus
                ' in the box.
                If e.Key = Key.Tab Then
                    'user hit tab - either send the text if tab suggestions closed or execute current suggestions
                    If SuggestionsOpen Then
                        ExecuteSuggestion()
                        e.Handled = True
                    Else

                        If lblWaterMark.Visibility = Visibility.Visible Then
                            'nothing typed
                            SendCurrentText()
                            e.Handled = True
                        End If
                    End If
                    'stop chat text box from looosing focus
                    If txtChat.Text.Length > 0 Then
                        e.Handled = True
                    End If

                End If

            End If

            'check for ctrl + whatever here
            If Keyboard.Modifiers = ModifierKeys.Control Then

                ' Only a bare Ctrl combination reaches this Select. Ctrl+Shift or Ctrl+Alt keys
                ' fall to the else branch like normal typing. S and T are listed but do nothing
                ' and stay unhandled.
                Select Case e.Key

                    Case Key.R
                        'User is opening Fast Responses via ctrl+r key combo
                        Me.ThisChattingVisitor.CannedResponsesOpen = True
                        Me.ShowCannedResponses(False)
                        e.Handled = True

                    Case Key.U
                        ShowUploadPopup()
                        e.Handled = True


                    Case Key.F
                        ShowUploadNew()
                        e.Handled = True


                    Case Key.S

                    Case Key.T

                    Case Key.Return
                        'ctrl + return - dont send text.
                        e.Handled = True

                    ' Canned-only users and operator tabs skip image pasting. For the rest,
                    ' PasteImage is tried first, and only when it reports an image pasted is the
                    ' key swallowed; otherwise ordinary text paste proceeds.
                    Case Key.V
                        'If in 18 server view prevent chat copy if set for the user
                        'if on 19 serverChatOnlyCanned prevents ctrl_v as well. so preventchatcopy is skipped
                        If Globals.MyConnectedUser.ChatOnlyCanned Or (ThisChattingVisitor.IsOtherOperator = True) Then
                            'do nothing
                        Else
                            'pasting text typically will fire a text changed and we will get suggestions from the text's far reaching text
                            If PasteImage() Then
                                e.Handled = True
                            End If
                        End If

                End Select

            Else

                'user has typed a normal key
                'if the user can only send canned responses we block all normal key presses here
                If Globals.MyConnectedUser.ChatOnlyCanned = True And ThisChattingVisitor.IsOtherOperator = False Then
                    ' For a canned-only user on a visitor tab every non-Ctrl key is swallowed,
                    ' including Tab. Enter was already handled above, so sending still works.
                    e.Handled = True
                End If

                ' The watermark is hidden for every non-Ctrl key, even one swallowed above.
                HideWaterMark()
            End If


        Catch ex As Exception
            ' Errors are logged under the name txtChat_KeyDown rather than this handler's own
            ' name.
            Globals.SystemError("ChatUserControl.txtChat_KeyDown", "")

        End Try

    End Sub

End Class
