' Handles the chat control's request buttons, the in-line side chat with another operator, the
' on-demand field popup and the uploaded-files list for the visitor in ThisChattingVisitor. Most
' handlers check ThisChattingVisitor, call a WhosOn request and, on success, add a chat line and
' call FillNewLines so it appears. The in-line panel is driven by two flags on the visitor,
' OperatorInLineChatWith and OperatorInLineChatActive; after changing them, RefreshInLine must be
' called so the bound In-Line properties are read again. The fields, files and emoji popups close
' each other when one opens, and the file list is built lazily by FillFiles before the search
' handlers can use it.
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Navigation
Imports WhosOnClientCore
Imports System.ComponentModel

Partial Public Class ChatUserControl
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged

#Region "Properties and fields"

#End Region

#Region "Requests Popup"

    ''' <summary>
    ''' Preview runs as a tunnelling event, so it sees a left click anywhere in the control before
    ''' any child does. When the transfer grid is open and the click lands outside it, the grid is
    ''' collapsed. The event is not marked handled, so the click still reaches its target.
    ''' </summary>
    Private Sub ChatUserControl_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        Try

            If GridPopupTransfer.Visibility = Visibility.Visible Then
                If GridPopupTransfer.IsMouseOver = False Then
                    GridPopupTransfer.Visibility = Visibility.Collapsed
                End If
            End If

        Catch

        End Try
    End Sub

#End Region

#Region "Requets operator monitor"

    ''' <summary>
    ''' Closes any open popup, asks the server to monitor this visitor, then draws any new chat
    ''' lines. With no visitor selected it does nothing.
    ''' </summary>
    Private Sub btnRequestMonitor_Click(sender As Object, e As RoutedEventArgs) Handles btnRequestMonitor.Click
        Try
            If ThisChattingVisitor IsNot Nothing Then
                ClosePopups()
                WhosOn.RequestMonitor(ThisChattingVisitor)
                FillNewLines()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Shares DoRequestFile with RequestFileCmdExecuted so the button and the command behave the
    ''' same.
    ''' </summary>
    Private Sub btnRequestFile_Click(sender As Object, e As RoutedEventArgs) Handles btnRequestFile.Click
        DoRequestFile()
    End Sub

    ''' <summary>
    ''' Only runs for a real visitor, not another operator. The "Requested upload" note is added to
    ''' the chat only when WhosOn.RequestFile returns True, so a refused request leaves the
    ''' transcript unchanged.
    ''' </summary>
    Private Sub DoRequestFile()
        Try
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.IsOtherOperator = False Then
                    If WhosOn.RequestFile(ThisChattingVisitor) Then
                        ThisChattingVisitor.Chat.AddLine(Globals.TextString("txtChatFileRequested", "Requested upload of a file.", "", "", ""), True)
                        FillNewLines()
                    End If
                End If
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The open flag is stored on the visitor before the panel is shown.
    ''' </summary>
    Private Sub btnCanned_Click(sender As Object, e As RoutedEventArgs) Handles btnCanned.Click
        If ThisChattingVisitor IsNot Nothing Then
            ThisChattingVisitor.CannedResponsesOpen = True
            ShowCannedResponses(False)
        End If
    End Sub

    ''' <summary>
    ''' The canned button stays collapsed until WhosOn exists and its canned responses have been
    ''' received.
    ''' </summary>
    Public ReadOnly Property CannedButtonVisibility As Windows.Visibility
        Get
            If WhosOn IsNot Nothing Then
                If WhosOn.CannedResponses.Received = True Then
                    Return Windows.Visibility.Visible
                Else
                    Return Windows.Visibility.Collapsed
                End If
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property


    ''' <summary>
    ''' Popups are closed before the modal box is shown. The block request and the "IP Address
    ''' Blocked" line only happen when the user answers Yes, which AskForConfirmation reports as
    ''' True. Any exception is reported through SystemError under this handler's name.
    ''' </summary>
    Private Sub btnBlock_Click(sender As Object, e As RoutedEventArgs) Handles btnBlock.Click
        Try
            ClosePopups()
            If AskForConfirmation(Globals.TextString("lblTipChatBlock", "Block Visitor", "", "", ""), Globals.TextString("txtBlockVisitorMessage", "This will terminate the chat session and block the visitor's IP address from connecting for 24 hours. Are you sure?", "", "", ""), True, MessageBoxImage.Exclamation) Then
                WhosOn.BlockVisitor(ThisChattingVisitor)
                ThisChattingVisitor.Chat.AddLine(Globals.TextString("txtVisitorBLocked", "Visitor IP Address Blocked", "", "", ""), True)
                FillNewLines()
            End If
        Catch
            SystemError("ChatUserControl.btnBlock", "")
        End Try
    End Sub

    ''' <summary>
    ''' The sender must be a Hyperlink. Its NavigateUri is passed to Process.Start so the shell
    ''' opens it with the default handler. Failures are ignored.
    ''' </summary>
    Private Sub PageLinkClick(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        Try
            System.Diagnostics.Process.Start(DirectCast(Sender, Hyperlink).NavigateUri.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Newer servers keep the translation state themselves. The check is WhosOnIs19Server and a
    ''' revision above 411, so revision 412 sends it to the server while 411 only sets the local
    ''' Chat.Translation flag. In both cases TranslationCaption is raised so its binding updates.
    ''' </summary>
    Private Sub chkTranslating_Checked(sender As Object, e As RoutedEventArgs) Handles chkTranslating.Checked
        Try
            If ThisChattingVisitor IsNot Nothing Then
                If WhosOnIs19Server And WhosOnServerRevision > 411 Then
                    WhosOn.SendChatTranslation(ThisChattingVisitor, True)
                Else
                    ThisChattingVisitor.Chat.Translation = True
                End If
                FirePropertyChanged("TranslationCaption")
            End If
        Catch

            SystemError("ChatUserControl.chkTranslating", "")
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of chkTranslating_Checked with False. Both report errors under the same SystemError
    ''' name.
    ''' </summary>
    Private Sub chkTranslating_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkTranslating.Unchecked
        Try
            If ThisChattingVisitor IsNot Nothing Then
                If WhosOnIs19Server And WhosOnServerRevision > 411 Then
                    WhosOn.SendChatTranslation(ThisChattingVisitor, False)
                Else
                    ThisChattingVisitor.Chat.Translation = False
                End If
                FirePropertyChanged("TranslationCaption")
            End If
        Catch

            SystemError("ChatUserControl.chkTranslating", "")
        End Try
    End Sub

    ''' <summary>
    ''' Popups are closed first so the transfer view is not covered.
    ''' </summary>
    Private Sub TransferCmdExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ClosePopups()
        ShowTransfer()
    End Sub

    Private Sub CloseCmdExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ClosePopups()
        CloseChat()
    End Sub

    Private Sub UploadNewCmdExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ShowUploadNew()
    End Sub

    ''' <summary>
    ''' The command is gated on the button's visibility, so it does nothing while the request-file
    ''' button is hidden.
    ''' </summary>
    Private Sub RequestFileCmdExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If RequestFileButtonVisibility = Visibility.Visible Then
            DoRequestFile()
        End If
    End Sub

    ''' <summary>
    ''' Same gating as RequestFileCmdExecuted, using the field button's visibility.
    ''' </summary>
    Private Sub RequestFieldCmdExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If RequestFieldButtonVisibility = Visibility.Visible Then
            ShowDynamicFieldPopup()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' One handler serves three kinds of suggestion button, told apart by their Content text.
    ''' SendFile buttons carry a hashed file name in Tag, TransferTo buttons carry a skill id, and
    ''' any other button carries an operator connection number. The typed chat text is cleared first
    ''' and SuggestionsAvailable is raised so bindings re-read it.
    ''' </summary>
    Private Sub btnSuggestionAction_Click(sender As Object, e As RoutedEventArgs)
        Try
            txtChat.Text = ""

            FirePropertyChanged("SuggestionsAvailable")

            Dim btn As Button = TryCast(sender, Button)
            ' The hash is resolved through UserUploadedFiles, and nothing is sent when no file
            ' matches it.
            If btn.Content.ToString() = DefaultTextStrings.SendFile Then
                Dim hash As String = btn.Tag.ToString()
                Dim file As clsUserUploadedFile = WhosOn.UserUploadedFiles.DocumentFromHashedFileName(hash)
                If file IsNot Nothing Then
                    SendFile(file.FileName, file.URL)
                End If
            ElseIf btn.Content.ToString() = DefaultTextStrings.TransferTo Then
                ' The transfer is handed to the main window only when the id matches a known
                ' skill.
                Dim skillid As String = btn.Tag.ToString()
                Dim skill As clsSkill = Skills.SkillFromID(skillid)
                If skill IsNot Nothing Then
                    ApplicationMainWindow.TransferToSkillClicked(ThisChattingVisitor, skill)
                End If
            Else
                ' Tag is converted from string to Integer by Visual Basic's implicit conversion.
                ' The active flag is cleared before the lookup, so if no operator or chat is found
                ' the in-line panel ends up hidden.
                Dim connection As Integer = btn.Tag.ToString()
                ThisChattingVisitor.OperatorInLineChatActive = False

                If connection > 0 Then
                    Dim connectedUser As clsConnectedUser = WhosOn.ConnectedUsers.ConnectedUserFromConnection(connection)
                    If connectedUser IsNot Nothing Then
                        ' Operator chats are keyed by a caret plus the connection number, for
                        ' example connection 42 is looked up as "^42". When no such chat exists,
                        ' AddChatWithOperator creates one.
                        Dim chatVisitor As clsChattingVisitor = WhosOn.ChattingVisitors("^" & connection.ToString)
                        If chatVisitor Is Nothing Then
                            chatVisitor = WhosOn.ChattingVisitors.AddChatWithOperator(connectedUser, True)
                        End If

                        If chatVisitor IsNot Nothing Then
                            ThisChattingVisitor.OperatorInLineChatWith = chatVisitor
                            ThisChattingVisitor.OperatorInLineChatActive = True
                        End If
                    End If
                End If

                ' RefreshInLine runs whether or not a partner was found, so the panel shows or
                ' hides to match the flags set above.
                RefreshInLine()

                If ThisChattingVisitor.OperatorInLineChatActive Then
                    Me.txtInLine.Focus()
                End If
            End If
        Catch
            SystemError("ChatUserControl.btnSuggestionAction_Click", "")
        End Try
    End Sub

    ''' <summary>
    ''' Tag holds the target connection number. The transfer only goes ahead when that connection
    ''' still belongs to a connected user, and a value of zero or less is ignored.
    ''' </summary>
    Private Sub btnSuggestionTransfer_Click(sender As Object, e As RoutedEventArgs)
        Try
            txtChat.Text = ""

            FirePropertyChanged("SuggestionsAvailable")

            Dim connection As Integer = (TryCast(sender, Button)).Tag.ToString()
            If connection > 0 Then
                Dim connectedUser As clsConnectedUser = WhosOn.ConnectedUsers.ConnectedUserFromConnection(connection)
                If connectedUser IsNot Nothing Then
                    ApplicationMainWindow.TransferToUserClicked(ThisChattingVisitor, connectedUser.Connection)
                End If
            End If
        Catch
            SystemError("ChatUserControl.btnSuggestionTransfer", "")
        End Try
    End Sub


    ''' <summary>
    ''' Transfers the visitor to whichever operator the in-line chat is currently with.
    ''' </summary>
    Private Sub btnTransferInLine_Click(sender As Object, e As RoutedEventArgs) Handles btnTransferInLine.Click
        If ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing Then
            'transfer to the operator
            ApplicationMainWindow.TransferToUserClicked(ThisChattingVisitor, ThisChattingVisitor.OperatorInLineChatWith.Connection)
        End If
    End Sub

#Region "Operator in-line Chat"
    ''' <summary>
    ''' Raises a change for every in-line property so the panel's bindings re-read them. Call it
    ''' after changing OperatorInLineChatWith or OperatorInLineChatActive.
    ''' </summary>
    Public Sub RefreshInLine()
        FirePropertyChanged("InLineChatVisibility")
        FirePropertyChanged("InLineName")
        FirePropertyChanged("InLineInitials")
        FirePropertyChanged("InLineIcon")
        FirePropertyChanged("InLineIconExists")
        FirePropertyChanged("InLineNotIconExists")
        FirePropertyChanged("InLineStatusColor")
    End Sub

    ''' <summary>
    ''' Visible only when the active flag is set and a partner is assigned. Either one alone keeps
    ''' the panel collapsed.
    ''' </summary>
    Public ReadOnly Property InLineChatVisibility As System.Windows.Visibility
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.OperatorInLineChatActive Then
                    If ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing Then
                        Return Windows.Visibility.Visible
                    End If
                End If
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Prefixes the partner's VisitorName with the localised "Ask" text. It returns an empty string
    ''' when there is no partner.
    ''' </summary>
    Public ReadOnly Property InLineName As String
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing Then
                    Return Globals.DefaultTextStrings.Ask & " " & ThisChattingVisitor.OperatorInLineChatWith.VisitorName
                End If
            End If
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Checks ContactGravitarExists rather than the file name. Visible only when the partner has an
    ''' avatar image.
    ''' </summary>
    Public ReadOnly Property InLineIconExists As Visibility
        Get
            'Can't just check the string exists because a default image uri gets returned
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing Then
                    If ThisChattingVisitor.OperatorInLineChatWith.ContactGravitarExists Then
                        Return Visibility.Visible
                    End If
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Always the opposite of InLineIconExists, so exactly one of the image and the initials
    ''' fallback is shown. With no partner the fallback is Visible.
    ''' </summary>
    Public ReadOnly Property InLineNotIconExists As Visibility
        Get
            'Can't just check the string exists because a default image uri gets returned
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing Then
                    If ThisChattingVisitor.OperatorInLineChatWith.ContactGravitarExists Then
                        Return Visibility.Collapsed
                    End If
                End If
            End If
            Return Visibility.Visible
        End Get
    End Property

    ''' <summary>
    ''' Returns the partner's avatar file as an absolute URI when ContactGravitarExists. Otherwise
    ''' it returns the relative default avatar resource.
    ''' </summary>
    Public ReadOnly Property InLineIcon As Uri
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing Then
                    If ThisChattingVisitor.OperatorInLineChatWith.ContactGravitarExists Then
                        Return New Uri(ThisChattingVisitor.OperatorInLineChatWith.ContactGravitarFileName, UriKind.Absolute)
                    End If
                End If
            End If


            Return New Uri("resources/defaultAvatar.png", UriKind.Relative)
        End Get
    End Property


    ''' <summary>
    ''' The status colour comes from the live connected-user record found by the partner's
    ''' connection, not from the chat object itself. With no partner the brush is gray.
    ''' </summary>
    Public ReadOnly Property InLineStatusColor As SolidColorBrush
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing Then
                    Dim user As clsConnectedUser = WhosOn.ConnectedUsers.ConnectedUserFromConnection(ThisChattingVisitor.OperatorInLineChatWith.Connection)
                    Return MyTheme.OperatorStatusColor(user)
                End If
            End If

            Return MyTheme.GrayBrush
        End Get
    End Property

    ''' <summary>
    ''' Any exception while reading Initials yields an empty string instead of breaking the binding.
    ''' </summary>
    Public ReadOnly Property InLineInitials As String
        Get
            Try
                If ThisChattingVisitor IsNot Nothing Then
                    If ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing Then
                        Return ThisChattingVisitor.OperatorInLineChatWith.Initials
                    End If
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Clears both in-line flags but raises only InLineChatVisibility, which is enough to hide the
    ''' panel.
    ''' </summary>
    Private Sub btnInLineClose_Click(sender As Object, e As RoutedEventArgs) Handles btnInLineClose.Click
        Try
            If ThisChattingVisitor IsNot Nothing Then
                ThisChattingVisitor.OperatorInLineChatWith = Nothing
                ThisChattingVisitor.OperatorInLineChatActive = False
            End If
            FirePropertyChanged("InLineChatVisibility")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Key.Return and Key.Enter are the same key value. Empty text exits without handling the key.
    ''' After sending, the box is cleared and the transcript is rebuilt. Marking the event handled
    ''' stops the Enter from going any further.
    ''' </summary>
    Private Sub txtInLine_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtInLine.PreviewKeyDown
        Try
            If e.Key = Key.Return Or e.Key = Key.Enter Then
                Dim text As String = txtInLine.Text
                If text.Length = 0 Then
                    Exit Sub
                End If
                WhosOn.SendChatMessage(ThisChattingVisitor.OperatorInLineChatWith, text)
                txtInLine.Text = ""
                txtInLine.Focus()
                FillInlineChat()

                e.Handled = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole in-line transcript from scratch on each call. The panel is cleared first,
    ''' so any early exit (no visitor, no partner, or inactive) leaves it empty. Each of the
    ''' partner's chat lines gets its own ChatLineControl marked IsInLine, and the viewer then
    ''' scrolls to the newest line.
    ''' </summary>
    Public Sub FillInlineChat()
        Try
            OperatorInLineStackPanel.Children.Clear()
            If ThisChattingVisitor Is Nothing Then
                Exit Sub
            End If
            If ThisChattingVisitor.OperatorInLineChatWith Is Nothing Then
                Exit Sub
            End If
            If ThisChattingVisitor.OperatorInLineChatActive = False Then
                Exit Sub
            End If


            Dim cl As clsChatLine
            Dim ctrl As ChatLineControl
            For item = 0 To ThisChattingVisitor.OperatorInLineChatWith.Chat.ChatLines.Count - 1
                cl = ThisChattingVisitor.OperatorInLineChatWith.Chat.ChatLines(item)

                '*** this relies on the chat layer running before the instant message layer
                '*** the chat layer resets the isnew flag
                cl.IsNew = False


                ctrl = New ChatLineControl(ThisChattingVisitor.OperatorInLineChatWith, 0)
                ctrl.IsInLine = True
                ctrl.ChatLine = cl
                OperatorInLineStackPanel.Children.Add(ctrl)

            Next
            OperatorInLineChatScrollViewer.ScrollToEnd()
        Catch
            SystemError("ChatUserControl.FillInLineChat", "")
        End Try
    End Sub

    ''' <summary>
    ''' Lets the UI catch up without returning to the message loop. It queues ExitFrame at
    ''' Background priority and then pushes a nested frame. That frame keeps pumping higher-priority
    ''' work, such as input and rendering, until ExitFrame runs and ends it.
    ''' </summary>
    Public Sub DoEvents()
        Try
            Dim f As New DispatcherFrame
            Dispatcher.CurrentDispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrame), f)
            Dispatcher.PushFrame(f)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Setting Continue to False makes Dispatcher.PushFrame return.
    ''' </summary>
    Public Function ExitFrame(ByVal f As Object) As Object
        Try
            DirectCast(f, Windows.Threading.DispatcherFrame).Continue = False
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' With ShowCancel True the box offers Yes and No with a Question icon and Yes as the default.
    ''' Otherwise it offers OK with an Information icon. Any UseIcon other than None replaces the
    ''' chosen icon. True is returned for a Yes answer, and any exception returns False.
    ''' </summary>
    Private Function AskForConfirmation(ByVal Heading As String, ByVal Message As String, Optional ByVal ShowCancel As Boolean = True, Optional ByVal UseIcon As MessageBoxImage = MessageBoxImage.None) As Boolean
        Try
            Dim res As MessageBoxResult
            Dim ret As Boolean = False
            Dim icon As MessageBoxImage
            Dim btns As MessageBoxButton
            Dim detres As MessageBoxResult

            If ShowCancel = False Then
                icon = MessageBoxImage.Information
                btns = MessageBoxButton.OK
                detres = MessageBoxResult.OK
            Else
                icon = MessageBoxImage.Question
                btns = MessageBoxButton.YesNo
                detres = MessageBoxResult.Yes
            End If
            If UseIcon <> MessageBoxImage.None Then
                icon = UseIcon
            End If

            res = MessageBox.Show(Message, Heading, btns, icon, detres)
            If res = MessageBoxResult.Cancel Or res = MessageBoxResult.Yes Then
                ret = True
            End If

            Return ret
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a mailto: link from the visitor's ContactEmail and hands it to the shell. Failures
    ''' are ignored.
    ''' </summary>
    Private Sub VisitorEmail_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        Try
            System.Diagnostics.Process.Start("mailto:" & ThisChattingVisitor.ContactEmail)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens the telephone call view only when the visitor has a site and that site has
    ''' TwilioEnabled set. Otherwise the click does nothing.
    ''' </summary>
    Private Sub VisitorPhone_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        Try
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.Site IsNot Nothing Then
                    If ThisChattingVisitor.Site.TwilioEnabled Then
                        ShowTelephoneCall()
                    End If
                End If
            End If

        Catch
        End Try
    End Sub

#Region "On Demand Fields"
    Private Sub btnRequestField_Click(sender As Object, e As RoutedEventArgs) Handles btnRequestField.Click
        ShowDynamicFieldPopup()
    End Sub

    ''' <summary>
    ''' Toggles the fields popup. When it opens, the emoji and files popups are closed so only one
    ''' is open at a time, and PopupOpenedTimer is started. ShowUploadPopup does the mirror of this.
    ''' </summary>
    Private Sub ShowDynamicFieldPopup()
        Try
            PopupFields.IsOpen = Not PopupFields.IsOpen
            If PopupFields.IsOpen Then
                PopupEmoji.IsOpen = False
                PopupFiles.IsOpen = False
                PopupOpenedTimer.Start()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' SelectedIndex is used directly as an index into Site.ChatOnDemandFields, so the combo items
    ''' must be in the same order as that collection. At -1 (no selection) the prompt text is left
    ''' alone.
    ''' </summary>
    Private Sub cmboDynamicFields_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmboDynamicFields.SelectionChanged
        Try
            'when the selection changes we need to show the text if it has one
            If cmboDynamicFields.SelectedIndex <> -1 Then
                Dim fld As clsChatSurveyField = ThisChattingVisitor.Site.ChatOnDemandFields(cmboDynamicFields.SelectedIndex)
                txtDynamicFieldText.Text = fld.Prompt
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The combo text is cut back to the part before the first "(". For example "Email (required)"
    ''' has "(" at index 6, and Mid from 1 for 6 characters gives "Email ", which is trimmed to
    ''' "Email". The popup closes only after the request has been passed to SendFieldRequest.
    ''' </summary>
    Private Sub btnDynamicFieldSend_Click(sender As Object, e As RoutedEventArgs) Handles btnDynamicFieldSend.Click
        Try

            'send the request then close the fields popup 
            Dim fieldname As String = cmboDynamicFields.Text
            Dim p As Integer = fieldname.IndexOf("(")
            fieldname = Mid(fieldname, 1, p).Trim()

            SendFieldRequest(fieldname, txtDynamicFieldText.Text)

            PopupFields.IsOpen = False

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Finds the on-demand field named between the first "&lt;" and the "&gt;" after it, for real
    ''' visitors whose site has on-demand fields enabled. For example, in "Please fill &lt;Email&gt;
    ''' now" the "&lt;" is at index 12. Mid from position 14 gives "Email&gt; now", and cutting at
    ''' "&gt;" (index 5) leaves "Email". That name is matched against FieldName ignoring case, and
    ''' the first match wins.
    ''' </summary>
    Private ReadOnly Property FindInlineOnDemandField(ByVal Text As String) As clsChatSurveyField
        Get
            Try
                If ThisChattingVisitor.IsOtherOperator = False Then
                    If ThisChattingVisitor.Site IsNot Nothing Then
                        If ThisChattingVisitor.Site.ChatOnDemandFieldsEnabled Then
                            If Text.Contains("<") And Text.Contains(">") Then
                                'work out an inline field
                                Dim p As Integer = Text.IndexOf("<")
                                Dim t As String = Mid(Text, p + 2)
                                p = t.IndexOf(">")
                                t = Mid(t, 1, p)
                                If t.Length > 0 Then
                                    For Each f As clsChatSurveyField In ThisChattingVisitor.Site.ChatOnDemandFields
                                        If f.FieldName.ToLower = t.ToLower Then
                                            Return f
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
                Return Nothing
            Catch
                SystemError("ChatUserControl.FindInlineOnDemandField", "")
                Return Nothing
            End Try
        End Get
    End Property


    ''' <summary>
    ''' The prompt goes through the visitor's ChatTextReplacements before it is sent, so the sent
    ''' text and the echoed line are the same. Both lines, the request note with %VALUE% set to the
    ''' field name and the prompt itself, are added only when the server request succeeds.
    ''' </summary>
    Private Sub SendFieldRequest(ByVal FieldName As String, ByVal Prompt As String)
        Try
            Prompt = ThisChattingVisitor.ChatTextReplacements(Prompt)
            If WhosOn.RequestDynamicField(ThisChattingVisitor, FieldName, Prompt) Then
                ThisChattingVisitor.Chat.AddLine(Globals.TextString("txtChatFieldRequested", "Requested completion of field: %VALUE%", FieldName, "", ""), True)
                ThisChattingVisitor.Chat.AddLine(Prompt, True)
                FillNewLines()
            End If
        Catch

            SystemError("ChatUserControl.SendFieldRequest", "")
        End Try
    End Sub

    Private Sub btnDynamicFieldCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnDynamicFieldCancel.Click
        PopupFields.IsOpen = False
    End Sub

#End Region

#Region "Screen Capture and Upload"

    ''' <summary>
    ''' On the first call it creates the file collection and its default view, sorted pinned-first
    ''' and then newest-first. Later calls reuse both, which keeps the stored SearchText. The search
    ''' box shows that stored text, or the placeholder when it is empty. It then reloads from the
    ''' server when WhosOnIs18Server, or from the site for non-operator chats otherwise.
    ''' </summary>
    Public Sub FillFiles()
        Try
            If ThisChattingVisitor Is Nothing Then
                Exit Sub
            End If
            If ThisChattingVisitor.IsOtherOperator = True And WhosOnIs18Server = False Then
                'files not supported for other 19 operators (ever)
                Exit Sub
            End If

            If ListViewUploadedFiles Is Nothing Then
                ListViewUploadedFiles = New colUploadedFilesListView

                ListFilesView = DirectCast(CollectionViewSource.GetDefaultView(ListViewUploadedFiles), CollectionView)
                Dim lvSortPinned As New SortDescription("Pinned", System.ComponentModel.ListSortDirection.Descending)
                Dim lvSortCreatedDate As New SortDescription("DateCreated", System.ComponentModel.ListSortDirection.Descending)
                ListFilesView.SortDescriptions.Clear()
                ListFilesView.SortDescriptions.Add(lvSortPinned)
                ListFilesView.SortDescriptions.Add(lvSortCreatedDate)

            End If

            If ListViewUploadedFiles.SearchText.Length > 0 Then
                txtSearchFiles.Text = ListViewUploadedFiles.SearchText
            Else
                txtSearchFiles.Text = Globals.DefaultTextStrings.Search
            End If

            If WhosOnIs18Server Then
                ListViewUploadedFiles.Update(WhosOn, ThisChattingVisitor, "")
            Else
                If ThisChattingVisitor.IsOtherOperator = False Then
                    If ThisChattingVisitor.Site IsNot Nothing Then
                        ListViewUploadedFiles.UpdateOldStyle(ThisChattingVisitor.Site)
                    End If
                    'don't let other operators see the site files?
                End If
            End If

            ListFiles.ItemsSource = ListViewUploadedFiles
            ListFilesView.Refresh()

        Catch

            SystemError("ChatUserControl.FillFiles", "")
        End Try
    End Sub

    ''' <summary>
    ''' The placeholder text is treated as an empty search. It does nothing until FillFiles has
    ''' created the list. It reloads by the same server or site rules as FillFiles, then refreshes
    ''' the sorted view.
    ''' </summary>
    Private Sub DoSearchFiles()
        If ListViewUploadedFiles IsNot Nothing Then
            If txtSearchFiles.Text = DefaultTextStrings.Search Then
                ListViewUploadedFiles.SearchText = ""
            Else
                ListViewUploadedFiles.SearchText = txtSearchFiles.Text
            End If
            If WhosOnIs18Server Then
                ListViewUploadedFiles.Update(WhosOn, ThisChattingVisitor, "")
            Else
                If ThisChattingVisitor.IsOtherOperator = False Then
                    If ThisChattingVisitor.Site IsNot Nothing Then
                        ListViewUploadedFiles.UpdateOldStyle(ThisChattingVisitor.Site)
                    End If
                    'don't let other operators see the site files?
                End If
            End If

            ListFilesView.Refresh()
        End If
    End Sub

    Private Sub btnSearchFiles_Click(sender As Object, e As RoutedEventArgs) Handles btnSearchFiles.Click
        DoSearchFiles()
    End Sub

    ''' <summary>
    ''' Only records the search text as it is typed. The list is not reloaded until Enter or the
    ''' search button calls DoSearchFiles.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearchFiles.TextChanged
        Try
            If ListViewUploadedFiles IsNot Nothing Then
                If txtSearchFiles.Text <> DefaultTextStrings.Search Then
                    ListViewUploadedFiles.SearchText = txtSearchFiles.Text
                Else
                    ListViewUploadedFiles.SearchText = ""
                End If
            End If
        Catch

            SystemError("ChatUserControl.txtSearch", "")
        End Try
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchFiles.KeyDown
        If e.Key = Key.Return Or e.Key = Key.Enter Then
            'actually search for it now
            DoSearchFiles()
        End If
    End Sub


    ''' <summary>
    ''' MouseDown, GotFocus and PreviewKeyDown all clear the placeholder, so typing never appends to
    ''' it.
    ''' </summary>
    Private Sub txtSearch_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles txtSearchFiles.MouseDown
        If txtSearchFiles.Text = DefaultTextStrings.Search Then
            txtSearchFiles.Text = ""
        End If
    End Sub

    Private Sub txtSearch_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtSearchFiles.GotFocus
        If txtSearchFiles.Text = DefaultTextStrings.Search Then
            txtSearchFiles.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Puts the placeholder back when the box is left empty, which the search handlers then treat
    ''' as no search.
    ''' </summary>
    Private Sub txtSearch_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtSearchFiles.LostFocus
        If txtSearchFiles.Text.Length = 0 Then
            txtSearchFiles.Text = DefaultTextStrings.Search
        End If
    End Sub

    Private Sub txtSearch_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearchFiles.PreviewKeyDown
        If txtSearchFiles.Text = DefaultTextStrings.Search Then
            txtSearchFiles.Text = ""
        End If
    End Sub

    Private Sub btnUpload_Click(sender As Object, e As RoutedEventArgs) Handles btnUpload.Click
        ShowUploadPopup()
    End Sub


    ''' <summary>
    ''' Toggles the files popup and, when opening, closes the emoji and fields popups and starts
    ''' PopupOpenedTimer. The file selection is cleared on every toggle, whether opening or closing.
    ''' </summary>
    Private Sub ShowUploadPopup()
        Try
            PopupFiles.IsOpen = Not PopupFiles.IsOpen
            If PopupFiles.IsOpen Then
                PopupEmoji.IsOpen = False
                PopupFields.IsOpen = False
                PopupOpenedTimer.Start()
            End If
            ListFiles.SelectedItem = Nothing
        Catch

        End Try
    End Sub
#End Region

End Class
