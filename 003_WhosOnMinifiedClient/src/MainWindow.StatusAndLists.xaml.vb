' Routes live changes from the WhosOn client object into the main window and handles clicks that
' start, pick up, monitor or transfer chats. Status changes go from ListBoxStatus_SelectionChanged
' through SetMyStatus to ShowStatus. ShowStatus repaints and re-selects the list item while
' WhileLoading is set, so the selection handler ignores those programmatic selections. The list
' updaters refresh whichever views exist, then raise property changes for the badge and tray
' bindings and refresh the taskbar overlay. Removing chats can also push closed chats to Office
' 365. Transfer handlers close the chat window when the transfer starts, otherwise they refill
' that chat's lines.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Imports WhosOnClientCore
Imports WhosOnOffice365

Partial Public Class MainWindow
	Inherits Window

#Region " Event Handlers "

	''' <summary>
	''' Refreshes only this visitor's list entry. The open chat view is refreshed only when it holds
	''' this same object, since Is compares references.
	''' </summary>
	Private Sub WhosOn_ChattingVisitorUpdated(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChattingVisitorUpdated
		Try
			UpdateChattingVisitors(e)

			If SelectedChatView IsNot Nothing Then
				If SelectedChatView.ThisChattingVisitor Is e Then
					SelectedChatView.Refresh()
				End If
			End If
		Catch
			SystemError("MainWindow.WhosOn_ChattingVisitorUpdated")
		End Try
	End Sub

	''' <summary>
	''' The integer argument is not read; the lists are rebuilt from the client's current state
	''' instead.
	''' </summary>
	Private Sub WhosOn_ChattingVisitorRemoved(sender As Object, e As Integer) Handles WhosOn.ChattingVisitorRemoved
		Try
			RemoveChattingVisitors()

		Catch
			SystemError("MainWindow.WhosOn_ChattingVisitorRemoved")

		End Try
	End Sub

	Private Sub ListBoxStatus_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListBoxStatus.SelectionChanged
		Try
			If ListBoxStatus.SelectedItem Is Nothing Then
				Return
			End If

			' ShowStatus sets WhileLoading while it selects an item in code, so returning here
			' stops SetMyStatus and ShowStatus from re-entering each other.
			If WhileLoading Then Return

			' Instant updates
			SetMyStatus(ListBoxStatus.SelectedIndex)

			HideStatusMenu()

			' Index 0 is the one choice that clears the manual-change record. Any other index
			' records itself; for example, picking index 2 stores 2 in intStatusChangedManuallyTo
			' and resets blnStatusChangedBackOnUnlockHandled.
			If ListBoxStatus.SelectedIndex <> 0 Then
				blnStatusChangedManually = True
				blnStatusChangedBackOnUnlockHandled = False
				intStatusChangedManuallyTo = ListBoxStatus.SelectedIndex

				If MyConnectedUser IsNot Nothing Then
					' Disable auto busy when status is manually changed
					If MyConnectedUser.AutoBusyActive Then
						MyConnectedUser.AutoBusyActive = False
					End If
				End If
			Else
				blnStatusChangedManually = False
				intStatusChangedManuallyTo = 0
			End If

			SelectCurrentTab()
		Catch
			SystemError("MainWndow.SelectionChanged")
		Finally

		End Try
	End Sub

	''' <summary>
	''' Receives the ListBoxStatus index and assigns it directly as the operator status, so the item
	''' order must match the clsServer.opStatus numbering.
	''' </summary>
	Private Sub SetMyStatus(ByVal ToStatus As Integer)
		Try
			WhosOn.OperatorStatus = ToStatus

			' Reset the auto away flag
			If (ToStatus = clsServer.opStatus.Online) Then
				AutoAwayActive = False
			End If

			' ShowStatus reads MyConnectedUser.MyStatus back rather than ToStatus, so the display
			' shows whatever status the client object now holds.
			ShowStatus()

		Catch
			SystemError("MainWindow.SetMyStatus")

		End Try
	End Sub

	Private Sub btnStatusMessage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStatusMessage.Click
		If Not WhosOn Is Nothing Then
			' The description is sent only when the text differs from the current one, so an
			' unchanged text raises no update.
			If Not txtStatus.Text = WhosOn.MyConnectedUser.MyStatusDescription Then WhosOn.OperatorStatusDescription = txtStatus.Text
			HideStatusMenu()
			SelectCurrentTab()
		End If
	End Sub

#End Region

#Region " Status Menu "

	Public ReadOnly Property StatusText As String
		Get
			' Returns an empty string until WhosOn is assigned, so the binding can be read before
			' connecting.
			If WhosOn IsNot Nothing Then
				Return WhosOn.MyConnectedUser.MyStatusDescription
			Else
				Return ""
			End If
		End Get
	End Property

	Private Sub HideStatusMenu()
		CanvasStatus.Visibility = Windows.Visibility.Collapsed
		' Clearing the flag together with the collapse keeps blnStatusPopupOpen in step with what
		' is shown.
		blnStatusPopupOpen = False
	End Sub

	Private Sub ShowStatus()
		' With On Error Resume Next, a failing statement (for example a missing theme resource) is
		' skipped, so WhileLoading is still reset at the end.
		On Error Resume Next
		WhileLoading = True

		' A status outside these four cases leaves the circle colour and list selection as they
		' were.
		Select Case WhosOn.MyConnectedUser.MyStatus
			Case clsServer.opStatus.Online
				miMeStatusCircle.Fill = MyTheme.Resource("ThemeMyStatusOnline")
				statOnline.IsSelected = True

			Case clsServer.opStatus.Busy
				miMeStatusCircle.Fill = MyTheme.Resource("ThemeMyStatusBusy")
				statBusy.IsSelected = True

			Case clsServer.opStatus.BRB
				miMeStatusCircle.Fill = MyTheme.Resource("ThemeMyStatusBeRightBack")
				statBRB.IsSelected = True

			Case clsServer.opStatus.Away
				miMeStatusCircle.Fill = MyTheme.Resource("ThemeMyStatusAway")
				statAway.IsSelected = True
		End Select

		' Swaps the literal "(Invisible)" marker in the server's title for the localized word; for
		' example "Anna (Invisible)" becomes "Anna (" plus DefaultTextStrings.Invisible plus ")".
		WindowTitle.Text = WhosOn.WindowTitle.Replace("(Invisible)", "(" & DefaultTextStrings.Invisible & ")")

		TabStatus.ToolTip = WhosOn.MyConnectedUser.MyStatusText

		TaskBarOverlay()

		FirePropertyChanged("SystemTrayToolTip")

		WhileLoading = False
	End Sub

#End Region

#Region " Chatting Visitors "

	''' <summary>
	''' Always drops entries that are gone first, then refreshes one visitor when one is given, or
	''' every chat list when none is given.
	''' </summary>
	Public Sub UpdateChattingVisitors(Optional ThisChattingVisitor As clsChattingVisitor = Nothing)

		Try
			If Not ChattingVisitorsListView Is Nothing Then
				ChattingVisitorsListView.RemoveChattingVisitors()

			End If

			If ThisChattingVisitor IsNot Nothing Then
				' Update single visitor
				If Not ChattingVisitorsListView Is Nothing Then
					ChattingVisitorsListView.UpdateSingleChattingVisitor(ThisChattingVisitor)
				End If

			Else
				' Update all

				If Not ChattingVisitorsListView Is Nothing Then
					ChattingVisitorsListView.Update()
				End If

				If ClosedChatsListView IsNot Nothing Then
					ClosedChatsListView.Update()
				End If

			End If

			' The supervisor view is kept in step only in listen mode, and its full refresh is
			' skipped unless its tab is showing.
			If ListenModeActive And SupervisorView IsNot Nothing Then
				If ThisChattingVisitor IsNot Nothing Then
					SupervisorView.UpdateSingleChattingVisitor(ThisChattingVisitor)
				Else
					If TabSupervisor.IsSelected Then SupervisorView.Update()
				End If
			End If

			' These notifications make bindings re-read computed badge and tooltip properties that
			' depend on the chat collections.
			FirePropertyChanged("ChatCircleVisibility")
			FirePropertyChanged("ChatCircleFill")
			FirePropertyChanged("ChatWrapUpWaitingCircleVisibility")
			FirePropertyChanged("SystemTrayToolTip")

			TaskBarOverlay()

		Catch
			SystemError("MainWindow.UpdateChattingVisitors")
		Finally

		End Try
	End Sub

	Public Sub RemoveChattingVisitors()
		Try
			If Not ChattingVisitorsListView Is Nothing Then
				ChattingVisitorsListView.RemoveChattingVisitors()

			End If

			If Not ClosedChatsListView Is Nothing Then
				' Chats that leave the active list may now appear among closed chats, so that list
				' is refreshed too.
				ClosedChatsListView.Update()
			End If

			If ListenModeActive Then
				If Not SupervisorView Is Nothing Then
					SupervisorView.Remove()
				End If
			End If

			FirePropertyChanged("ChatCircleVisibility")
			FirePropertyChanged("ChatCircleFill")
			FirePropertyChanged("ChatWrapUpWaitingCircleVisibility")
			FirePropertyChanged("SystemTrayToolTip")

			TaskBarOverlay()

			' Saving to Office 365 runs after the views are refreshed and only when both settings
			' are on.
			If Office365Enabled And Office365SaveChats Then Office365SaveClosed()

		Catch
			SystemError("MainWindow.RemoveChattingVisitors")

		Finally

		End Try
	End Sub

	''' <summary>
	''' Walks every closed chat not yet flagged Office365Saved and files its transcript in an Office
	''' 365 folder, creating the client on first use.
	''' </summary>
	Private Sub Office365SaveClosed()
		Try
			Dim Chat As clsChattingVisitor
			For Each ChatEntry As KeyValuePair(Of String, clsChattingVisitor) In WhosOn.ClosedChats.Dictionary
				Chat = ChatEntry.Value
				If Chat.Office365Saved Then Continue For

				' Mark so we do not attempt again
				Chat.Office365Saved = True
				If Office365 Is Nothing Then
					Office365 = New clsWhosOnOffice365
				End If

				' Login to Office 365
				If Office365.Login(Office365URL, Office365Username, Office365Password) = "OK" Then
					' Create folder for chats if not yet known
					If Office365SaveChatsToFolderID.Length = 0 Then
						Office365SaveChatsToFolderID = Office365.CreateFolder("WhosOn Chat History")
						' Compares the first six characters of the result with the "Error:"
						' prefix. On a match, saving is disabled and the stored ID is cleared,
						' which ends the loop.
						If Mid(Office365SaveChatsToFolderID, 1, 6) = "Error:" Then
							' Couldn't create folder
							AskForConfirmation("Office 365", "Could not create WhosOn Chat History folder.", ShowYesNo:=False)
							Office365Enabled = False
							My.Settings.Office365Enabled = False
							Office365SaveChatsToFolderID = ""
						End If
						My.Settings.Office365SaveChatsToFolderID = Office365SaveChatsToFolderID
						If Office365SaveChatsToFolderID.Length = 0 Then Exit For
					End If
					If Office365SaveChatsToFolderID.Length > 0 Then
						' Falls back to the operator's own email address; when both are empty, the
						' chat is skipped but stays flagged as saved.
						Dim Address As String = Chat.ContactEmail
						If Address.Length = 0 Then
							Address = MyConnectedUser.MyEmailAddress
						End If
						If Address.Length > 0 Then
							' A failed add disables the setting, but this loop still goes on to
							' try the remaining chats in this pass.
							If Mid(Office365.AddChat(Office365SaveChatsToFolderID, Chat.VisitorName, Address, Office365Username, Chat.TranscriptSubject, Chat.Chat.ChatHTML), 1, 6) = "Error:" Then
								AskForConfirmation("Office 365", "Could not add chat to WhosOn Chat History folder.", ShowYesNo:=False)
								Office365Enabled = False
								My.Settings.Office365Enabled = False
							End If
						End If
					End If
				End If

			Next
		Catch
			SystemError("MainWindow.Office365SaveClosed")

		Finally

		End Try
	End Sub

#End Region

#Region " Operators "

	''' <summary>
	''' The open chat view is refreshed as well when it holds a chat.
	''' </summary>
	Public Sub UpdateOperators()
		Try
			If Not OperatorsListView Is Nothing Then
				OperatorsListView.Update()
			End If

			If SelectedChatView IsNot Nothing Then
				If SelectedChatView.ThisChattingVisitor IsNot Nothing Then
					SelectedChatView.Refresh()
				End If
			End If

			FirePropertyChanged("OperatorCircleVisibility")

			TaskBarOverlay()

		Catch
			SystemError("MainWindow.UpdateOperators")

		Finally

		End Try
	End Sub

	''' <summary>
	''' Single-operator path. The open chat view updates that operator's transfer entry, and
	''' refreshes its status too when the chat is with another operator.
	''' </summary>
	Public Sub UpdateOperator(ByVal ThisConnectedUser As clsConnectedUser)
		Try
			If Not OperatorsListView Is Nothing Then OperatorsListView.UpdateSingleOperator(ThisConnectedUser)

			If SelectedChatView IsNot Nothing Then
				If SelectedChatView.ThisChattingVisitor IsNot Nothing Then
					SelectedChatView.UpdateSingleTransferOperator(ThisConnectedUser)
					' Operator status
					If SelectedChatView.ThisChattingVisitor.IsOtherOperator Then
						SelectedChatView.UpdateStatus()
					End If
				End If
			End If

			FirePropertyChanged("OperatorCircleVisibility")
		Catch
			SystemError("MainWindow.UpdateOperator")

		Finally

		End Try
	End Sub

	Public Sub RemoveOperator(UserName As String)
		Try

			' Operators are removed by user name, both from the list and from the open chat view's
			' transfer choices.
			If Not OperatorsListView Is Nothing Then OperatorsListView.RemoveSingleOperator(UserName)
			If SelectedChatView IsNot Nothing Then
				SelectedChatView.RemoveSingleTransferOperator(UserName)
			End If
			FirePropertyChanged("OperatorCircleVisibility")

		Catch
			SystemError("MainWindow.RemoveOperator")

		Finally

		End Try

	End Sub

#End Region

#Region " Sites "

	Public Sub UpdateSites()
		Try
			If Not SitesListView Is Nothing Then
				SitesListView.Update()
			End If
		Catch
			SystemError("MainWindow.UpdateSites")
		Finally
		End Try
	End Sub

	''' <summary>
	''' Raises a paused-site notice first, then refreshes the site list. The site view is refreshed
	''' only when this object is the selected site.
	''' </summary>
	Private Sub UpdateSite(ByVal ThisSite As clsSite)
		Try
			If ThisSite.Paused Then
				HandleSitePaused(ThisSite)
			End If

			If Not SitesListView Is Nothing Then
				SitesListView.UpdateSite(ThisSite)

				If SelectedSite IsNot Nothing Then
					If ThisSite Is SelectedSite Then
						' When viewing today in site time, stats more than 5 seconds old reload
						' fully; for example, last updated 10:00:00 and now 10:00:07 gives 7, so
						' FillSite runs, while at 10:00:03 only StatsRefresh runs. Any other
						' viewing date always reloads.
						If SiteView.ViewingDate = ThisSite.SiteCurrentTime.Date Then
							If DateDiff(DateInterval.Second, SelectedSite.StatsLastUpdated, Now) > 5 Then
								SiteView.FillSite()
							Else
								SiteView.StatsRefresh()
							End If
						Else
							SiteView.FillSite()
						End If
					End If
				End If
			End If
		Catch
			SystemError("MainWindow.UpdateSite")
		End Try
	End Sub

	Private Sub HandleSitePaused(ByVal ThisSite As clsSite)
		' A notification is raised on every call, keyed "SITE:" plus the site key.
		ShowNotification("Site Paused", ThisSite.Domain & " is currently paused, please contact the support team", "SITE:" & ThisSite.SiteKey, clsEventNotification.ePopupType.SitePaused)

		' The message bar appears only once, because PausedSiteTopMessageShown is never cleared in
		' this code.
		If PausedSiteTopMessageShown = False Then
			ShowApplicationMessageBar("One or more sites are currently paused", False)

		End If

		PausedSiteTopMessageShown = True
	End Sub

#End Region

#Region " Missed Chats "

	''' <summary>
	''' The three notifications make the missed-chats tab visibility and badge re-evaluate after the
	''' list changes.
	''' </summary>
	Public Sub UpdateMissedChats()
		Try
			If Not MissedChatsListView Is Nothing Then MissedChatsListView.Update()
			FirePropertyChanged("TabMissedChatsVisibility")
			FirePropertyChanged("MissedChatsCircleVisibility")
			FirePropertyChanged("MissedChatsCircleFill")
		Catch
			SystemError("MainWindow.UpdateMissedChats")

		Finally

		End Try
	End Sub

	Public Sub UpdateMissedChat(ByVal ThisMissedChat As clsChatMissed)
		Try
			If Not MissedChatsListView Is Nothing AndAlso Not ThisMissedChat Is Nothing Then
				MissedChatsListView.UpdateSingleMissedChat(ThisMissedChat)
			End If
			FirePropertyChanged("TabMissedChatsVisibility")
			FirePropertyChanged("MissedChatsCircleVisibility")
			FirePropertyChanged("MissedChatsCircleFill")
		Catch
			SystemError("MainWindow.UpdateMissedChat")

		Finally

		End Try
	End Sub
	Public Sub RemoveMissedChat(ByVal ChatUID As String)
		Try
			' A null or empty UID skips the list update, but the bindings are still notified.
			If Not MissedChatsListView Is Nothing AndAlso Not String.IsNullOrEmpty(ChatUID) Then
				MissedChatsListView.UpdateDeletedChat(ChatUID)
			End If
			FirePropertyChanged("TabMissedChatsVisibility")
			FirePropertyChanged("MissedChatsCircleVisibility")
			FirePropertyChanged("MissedChatsCircleFill")
		Catch
			SystemError("MainWindow.RemoveMissedChat")

		Finally

		End Try
	End Sub

#End Region

#Region " Transfer"

	Public Sub SkillSelected(SkillId As Integer)
		Try
			' Skill IDs are looked up as strings. An unknown ID returns without showing the pane,
			' and the ID itself is not passed on.
			If WhosOn.UserSkills.SkillFromID(SkillId.ToString()) Is Nothing Then Return

			ShowSkillPane()
		Catch
			SystemError($"MainWindow.SkillSelected({SkillId})")
		End Try
	End Sub

	Public Sub ChatClicked(Optional ChatUID As String = "")
		Try
			Dim Chat As clsChattingVisitor

			' An empty UID means "take the oldest waiting chat". When none is waiting, the list is
			' only refreshed.
			If ChatUID.Length = 0 Then
				Chat = WhosOn.ChattingVisitors.ChattingVisitorFromOldestWaiting()
				If Chat Is Nothing Then
					UpdateChattingVisitors()
					Exit Sub
				End If
			Else
				Chat = WhosOn.ChattingVisitors.Item(ChatUID)
			End If

			HideGridPopupList()

			If Not Chat Is Nothing Then
				' Clicking again on a chat already selected and with this operator just brings its
				' pane forward.
				If SelectedChat Is Chat Then
					If SelectedChat.TalkingToMe Then
						ShowChatPane()
						Exit Sub
					End If
				End If

			End If


			SelectedChat = Chat

			' A UID missing from the active chats is looked up among closed chats and shown
			' read-only through the chat pane.
			If SelectedChat Is Nothing Then
				SelectedChat = WhosOn.ClosedChats.Item(ChatUID)
				If Not SelectedChat Is Nothing Then
					ShowChatPane()
					Exit Sub

				End If
			End If

			UpdateChattingVisitors()

			If SelectedChat Is Nothing Then Exit Sub

			' TalkingToConnection 0 on an active chat means no operator has it, so this operator
			' picks it up.
			If SelectedChat.TalkingToConnection = 0 And SelectedChat.Chat.IsActive Then
				' A queued chat asks for confirmation unless the user chose not to be asked again.
				' Cancelling leaves the chat selected but not started.
				If SelectedChat.QueuePosition > 0 AndAlso My.Settings.HideQueuePopup = False Then

					Dim QueueMessageBox As New MessageBoxWindow
					QueueMessageBox.MessageHeader = TextString("txtDequeueChat", "Dequeue Chat")
					QueueMessageBox.Message = TextString("txtDequeueChatConfirm", "The chat with %VALUE% is currently queued. Do you want to pick it up out of the queue?", SelectedChat.VisitorName)
					QueueMessageBox.Owner = Application.Current.MainWindow
					QueueMessageBox.WindowStartupLocation = WindowStartupLocation.CenterOwner
					QueueMessageBox.ShowIgnoreNotification = True
					QueueMessageBox.ShowDialog()

					If QueueMessageBox.Accepted Then
						My.Settings.HideQueuePopup = QueueMessageBox.DontShowAgain
					Else
						Exit Sub
					End If

				End If

				WhosOn.StartChat(SelectedChat)

			Else
				If SelectedChat.TalkingToMe Then
					ShowChatPane()

				Else
					' Another operator's chat can be monitored only when monitoring is allowed and
					' that operator's name is known. Otherwise the selection is cleared.
					If SelectedChat.CanMonitor And SelectedChat.TalkingToName.Length > 0 Then
						' Ask for confirmation to monitor
						If SelectedChat.MonitoredByMe = False Then

							If AskForConfirmation(TextString("txtMonitorChat", "Monitor Chat"), TextString("txtMonitorChatConfirm", "Do you want to monitor the chat with %VALUE% and %VALUE2%?", SelectedChat.VisitorName, SelectedChat.TalkingToName)) Then
								' Yes
								WhosOn.StartMonitor(SelectedChat)
								ClearLinesForSelectedChatViewControl()

							Else
								' Declining clears the selection so the list no longer highlights
								' the chat.
								SelectedChat = Nothing
								UpdateChattingVisitors()

							End If
						Else
							ShowChatPane()

						End If

					Else
						SelectedChat = Nothing
						UpdateChattingVisitors()

					End If

				End If

			End If

		Catch
			SystemError("MainWindow.ChatClicked")

		Finally

		End Try
	End Sub

	''' <summary>
	''' Pushes a nested dispatcher frame and queues ExitFrame at Background priority. Work queued at
	''' higher priority, such as input and rendering, runs before the frame ends, and errors are
	''' swallowed.
	''' </summary>
	Public Sub DoEvents()
		Try
			Dim f As New DispatcherFrame()
			Dispatcher.CurrentDispatcher.BeginInvoke(
			  DispatcherPriority.Background,
			  New DispatcherOperationCallback(AddressOf ExitFrame), f)
			Dispatcher.PushFrame(f)

		Catch
		End Try
	End Sub

	Public Function ExitFrame(ByVal f As Object) As Object

		Try
			' Setting Continue to False lets PushFrame return; an argument that is not a
			' DispatcherFrame just returns Nothing.
			CType(f, DispatcherFrame).Continue = False
			Return Nothing


		Catch
			Return Nothing
		End Try


	End Function

	''' <summary>
	''' With ShowYesNo False, only OK counts as positive and the caller gets True on OK. With
	''' Yes/No, any answer other than Yes returns False, as does any exception.
	''' </summary>
	Private Function AskForConfirmation(Heading As String, Message As String, Optional ShowYesNo As Boolean = True) As Boolean
		Try
			Dim result As MessageBoxResult
			Dim ButtonType As MessageBoxButton
			Dim IconType As MessageBoxImage
			Dim Ok As Boolean = False
			Dim PositiveResult As MessageBoxResult

			If ShowYesNo = False Then
				IconType = MessageBoxImage.Information
				ButtonType = MessageBoxButton.OK
				PositiveResult = MessageBoxResult.OK
			Else
				IconType = MessageBoxImage.Question
				ButtonType = MessageBoxButton.YesNo
				PositiveResult = MessageBoxResult.Yes
			End If

			result = MessageBox.Show(Message, Heading, ButtonType, IconType, PositiveResult)

			If result = PositiveResult Then
				Ok = True
			End If

			Return Ok

		Catch
			Return False

		End Try
	End Function

	Public Sub OperatorClicked(ByVal Connection As Integer)
		Try
			' Without the operator-to-operator chat right, the click is ignored.
			If MyConnectedUser.Rights.CanOperatorToOperatorChat = False Then Exit Sub

			SelectedOperator = WhosOn.ConnectedUsers.ConnectedUserFromConnection(Connection)
			If SelectedOperator Is Nothing Then
				Exit Sub
			End If

			' Operator chats are keyed by "^" plus the connection number; for example, connection
			' 17 looks up "^17", and a new chat is added when none exists.
			SelectedChat = WhosOn.ChattingVisitors.Item("^" & Connection.ToString)

			If SelectedChat Is Nothing Then SelectedChat = WhosOn.ChattingVisitors.AddChatWithOperator(SelectedOperator, False)

			If Not SelectedChat Is Nothing Then ShowChatPane()
			HideGridPopupList()

		Catch
			SystemError("MainWindow.OperatorClicked")

		Finally

		End Try
	End Sub

#End Region

	Public Sub MissedChatClicked(ByVal ChatUID As String)
		Try
			' Switching to the missed tab first makes the list visible before selecting; errors
			' here are ignored silently.
			If CurrentTab <> "TabMissed" Then
				TabMissed.IsSelected = True
				If ChatUID.Length > 0 Then
					MissedChatsListView.SelectMissedChat(ChatUID)
				End If
			Else
				If ChatUID.Length > 0 Then
					MissedChatsListView.SelectMissedChat(ChatUID)
				End If
			End If

		Catch
		End Try

	End Sub

#Region " Settings Menu "

	Public Sub SettingsMenuClicked(ByVal ID As String)
		Try

			Select Case ID
				Case "cannedresponses"
					If NeedToSetPublic() Then Exit Sub

					' Each settings view is created once and cached, then reused on later clicks.
					' The server view is updated every time it is shown.
					If CannedResponsesEditView Is Nothing Then
						CannedResponsesEditView = New CannedResponsesEditControl
						CannedResponsesEditView.WhosOn = WhosOn
						CannedResponsesEditView.FillCannedTree()
					End If

					PanelChat.Content = CannedResponsesEditView

				Case "server"
					If ServerStatusView Is Nothing Then
						ServerStatusView = New ServerStatusControl()
						ServerStatusView.WhosOn = WhosOn
					End If

					ServerStatusView.Update()

					PanelChat.Content = ServerStatusView

				' IDs other than these two do nothing.
				Case Else

			End Select
		Catch
			SystemError("MainWindow.SettingsMenuClicked")

		Finally

		End Try

	End Sub

	Private Function NeedToSetPublic() As Boolean
		Try
			If WhosOnServer <> "127.0.0.1" And WhosOnServer <> "localhost" Then
				If WebChartsURL.Contains("127.0.0.1") Or WebChartsURL.Contains("localhost") Then
					AskForConfirmation("Settings Portal/Web Charts", "You need to configure the " & AppName & " Server Public IP/DNS name before accessing the Settings Portal or Web Charts remotely. Use the Public IP Setup Wizard option in the " & AppName & " Service Manager to configure the external address and then restart the Client.", False)
					Return True
				End If
			End If

			Return False
		Catch
			Return False
		End Try
	End Function


#End Region

	Public Sub TransferDepartmentClicked(ThisChattingVisitor As clsChattingVisitor, Department As String)
		Try
			Dim Started As Boolean
			' Choosing the TransferToAll entry sends the chat to all operators; any other text is
			' treated as a department name.
			If Department = DefaultTextStrings.TransferToAll Then
				Started = WhosOn.TransferChatToAll(ThisChattingVisitor)

			Else
				Started = WhosOn.TransferChatToDepartment(ThisChattingVisitor, Department)

			End If

			If Started Then
				' A started transfer closes this chat's window. On failure, the chat control
				' refills its new lines instead.
				StartCloseChatWindow(ThisChattingVisitor, True)

			Else
				Dim CVC As ChatUserControl = FindChatViewControl(ThisChattingVisitor)
				If CVC IsNot Nothing Then
					CVC.FillNewLines()
				End If
			End If

		Catch
			SystemError("MainWindow.TransferDepartmentClicked")

		Finally

		End Try
	End Sub

	Public Sub TransferToUserClicked(ByVal ThisChattingVisitor As clsChattingVisitor, ByVal Connection As Integer)
		Try
			Dim ThisConnectedUser As clsConnectedUser = WhosOn.ConnectedUsers.ConnectedUserFromConnection(Connection)

			If ThisConnectedUser Is Nothing Then Exit Sub

			Dim Transferred As Boolean

			Transferred = WhosOn.TransferChat(ThisChattingVisitor, ThisConnectedUser)

			If Transferred Then
				' Successful operator and queue transfers clear ChatTransferSkillSelected, while
				' department transfers leave it as it is.
				My.Settings.ChatTransferSkillSelected = False

				StartCloseChatWindow(ThisChattingVisitor, True)

			Else
				Dim CVC As ChatUserControl = FindChatViewControl(ThisChattingVisitor)

				If CVC IsNot Nothing Then
					CVC.FillNewLines()

				End If
			End If

		Catch
			SystemError("MainWindow.TransferToUserClicked")

		End Try
	End Sub

	Public Sub TransferToQueueClicked(ByVal ThisChattingVisitor As clsChattingVisitor, ByVal ThisQueue As TransferQueue)
		Try
			Dim Transferred As Boolean

			' The queue is identified to the server only by its Number.
			Transferred = WhosOn.TransferChatToQueue(ThisChattingVisitor, ThisQueue.Number)
			If Transferred Then
				My.Settings.ChatTransferSkillSelected = False

				StartCloseChatWindow(ThisChattingVisitor, True)

			Else
				Dim CVC As ChatUserControl = FindChatViewControl(ThisChattingVisitor)
				If CVC IsNot Nothing Then
					CVC.FillNewLines()

				End If
			End If
		Catch
			SystemError("MainWindow.TransferToQueueClicked")
		End Try

	End Sub


End Class
