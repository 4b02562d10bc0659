' Builds and drives a WPF panel that moves one visitor chat to another operator, department, skill
' or queue. ShowTransfer fills four bound collections and their default views the first time and
' refreshes them on later calls, while server events add or remove single operators. A background
' loop started in the constructor (and again on Loaded after Unloaded cancelled it) polls queue
' status every 15 seconds into the queue collection. Each selection handler asks for confirmation
' and then hands the transfer to the main window and raises TransferWindowClosed. The shared
' blnFillingTransfer flag keeps fills, selection handling and polling from overlapping.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Net
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Imports Newtonsoft.Json.Linq

Imports WhosOnClientCore

''' <summary>
''' Transfer panel for one chat. WhosOn and ThisChattingVisitor must be set before ShowTransfer is
''' called; a background loop started in New polls queue status while the control is loaded.
''' </summary>
Public Class ChatTransferControl
	Implements INotifyPropertyChanged

	Public WhosOn As clsServer
	Public ThisChattingVisitor As clsChattingVisitor

	Private WithEvents TransferSearch As SearchInputControl
	''' <summary>
	''' True only while ShowTransfer is filling: it stops a nested ShowTransfer call, makes every
	''' SelectionChanged handler ignore events raised by the fill, and makes the queue poll skip its
	''' round.
	''' </summary>
	Dim blnFillingTransfer As Boolean
	Dim blnSkillsTreeVisible As Boolean

	''' <summary>
	''' Skills and queues reuse the department collection type; their names are held in its
	''' Department property and their numbers in ID.
	''' </summary>
	Dim ListViewOperators As colOperatorsListView
	Dim ListViewDepartments As colDepartmentsListView

	Dim ListViewSkills As colDepartmentsListView

	Dim ListViewQueues As colDepartmentsListView

	''' <summary>
	''' Default views over the four collections; sorting and grouping are set on these views, not on
	''' the collections, and the controls see them through ItemsSource.
	''' </summary>
	Dim ListViewOperatorsView As CollectionView
	Dim ListViewDepartmentsView As CollectionView
	Dim ListViewSkillsView As CollectionView
	Dim ListViewQueuesView As CollectionView

#Region "FirePropertyChanged"

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Any exception from a handler is swallowed, so a failing binding listener cannot break the
	''' caller.
	''' </summary>
	Public Sub FirePropertyChanged(ByVal name As String)
		Try
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
		Catch
		End Try
	End Sub

#End Region

#Region "Events"

	Public Event TransferWindowClosed()

#End Region

	Public Sub New()
		Try
			' This call is required by the designer.
			InitializeComponent()

			' Add any initialization after the InitializeComponent() call.
			Me.DataContext = Me

			TransferSearch = New SearchInputControl()
			TransferSearch.ToolTipText = TextString("lblTipSearchTeam", "Search Team", "", "", "")
			ContentTransferSearch.Content = TransferSearch

			' The poll starts here, before the control is loaded; the Loaded handler starts
			' another only if this token source is missing or already cancelled.
			_QueueStatusCancellationToken = New CancellationTokenSource
			_QueueStatusTask = Task.Run(Sub() RefreshQueueStatus(), _QueueStatusCancellationToken.Token)

		Catch ex As Exception
			SystemError("ChatTransferControl.New", "")
		End Try
	End Sub

#Region "Fill the Transfer windows"

	Public Function ShowTransfer() As Boolean
		Try
			If blnFillingTransfer Then Return False

			' Nothing is filled until a visitor is set, and the chat must be active, owned by this
			' operator, not monitored by this operator and not acquired.
			If ThisChattingVisitor Is Nothing Then Return False

			If ThisChattingVisitor.IsOtherOperator = True _
				Or ThisChattingVisitor.Chat.IsMonitoredByMe = True _
				Or ThisChattingVisitor.Chat.IsActive = False _
				Or ThisChattingVisitor.Chat.IsChatWasAquired = True Then

				Return False
			End If
			If WhosOn.ConnectedUsers Is Nothing Then Return False

			' Set before any ItemsSource or tab change below so that selection events raised
			' during setup are ignored; the Finally block clears it on every exit path.
			blnFillingTransfer = True

			' The queue tab appears only when the visitor's site has at least one transfer queue,
			' and the change is pushed to the binding at once.
			_QueueTabVisible = If(ThisChattingVisitor?.Site?.TransferQueues?.Count > 0, Visibility.Visible, Visibility.Collapsed)
			FirePropertyChanged("QueueTabVisible")

			' ListViewOperators doubles as the first-run marker: the collections, views, sorts and
			' starting tab are set up once, and later calls only refresh the data.
			If ListViewOperators Is Nothing Then
				'First time setup

				If Globals.ShowOperatorsForTransferOnlyOnline Then chkTransferShowOnlineOnly.IsChecked = True

				If Globals.ShowAllSkillsForTransfer Then chkSkillsAll.IsChecked = True

				ListViewOperators = New colOperatorsListView(WhosOn)
				ListViewDepartments = New colDepartmentsListView(ThisChattingVisitor)
				ListViewSkills = New colDepartmentsListView(ThisChattingVisitor)
				ListViewQueues = New colDepartmentsListView(ThisChattingVisitor)

				ListViewSkills.ShowAllSkills = Globals.ShowAllSkillsForTransfer

				ListTransferOperators.ItemsSource = ListViewOperators
				ListTransferDepartments.ItemsSource = ListViewDepartments
				ListTransferSkills.ItemsSource = ListViewSkills
				ListTransferQueues.ItemsSource = ListViewQueues

				ListViewOperatorsView = CollectionViewSource.GetDefaultView(ListViewOperators)

				' When all operators are shown, they are grouped by status text and every
				' department is listed; in online-only mode there is no grouping and departments
				' are limited.
				If Not Globals.ShowOperatorsForTransferOnlyOnline Then
					Dim GroupDescription1 As New PropertyGroupDescription("StatusText")
					ListViewOperatorsView.GroupDescriptions.Add(GroupDescription1)

					ListViewDepartments.ShowAllDepartments = True
				Else
					ListViewOperators.ShowOnlineOperatorsOnly = True
					ListViewDepartments.ShowAllDepartments = False
				End If

				' Operators sort by Status first, then by CurrentChats ascending, so within a
				' status the least busy come first.
				Dim StatusSort = New SortDescription("Status", ListSortDirection.Ascending)
				ListViewOperatorsView.SortDescriptions.Add(StatusSort)
				Dim CurrentChatsSort = New SortDescription("CurrentChats", ListSortDirection.Ascending)
				ListViewOperatorsView.SortDescriptions.Add(CurrentChatsSort)

				Dim DepartmentSort = New SortDescription("Department", ListSortDirection.Ascending)

				ListViewDepartmentsView = CollectionViewSource.GetDefaultView(ListViewDepartments)

				ListViewSkillsView = CollectionViewSource.GetDefaultView(ListViewSkills)
				ListViewSkillsView.SortDescriptions.Add(DepartmentSort) 'The skills are stored in the Dept property

				ListViewQueuesView = CollectionViewSource.GetDefaultView(ListViewQueues)
				ListViewQueuesView.SortDescriptions.Add(DepartmentSort)

				' The saved skill-tab preference wins, then the queue tab if the site has queues,
				' else the operators tab.
				If My.Settings.ChatTransferSkillSelected Then
					TabTransferSkills.IsSelected = True
				ElseIf QueueTabVisible = Visibility.Visible Then
					TabTransferQueues.IsSelected = True
				Else
					TabTransferOps.IsSelected = True
				End If
			End If

			' Recreates the search box when the constructor's catch was reached before it was
			' made.
			If TransferSearch Is Nothing Then
				TransferSearch = New SearchInputControl()
				TransferSearch.ToolTipText = TextString("lblTipSearchTeam", "Search Team", "", "", "")
				ContentTransferSearch.Content = TransferSearch
			End If

			' Reloads each collection from the server's current users, departments and skills,
			' then refreshes the views so sorting and grouping are applied again.
			ListViewOperators.Update(True)
			ListViewDepartments.Update(WhosOn.ConnectedUserDepartments)
			ListViewSkills.UpdateForSkills(WhosOn.UserSkills)
			ListViewQueues.UpdateForQueues()

			ListViewOperatorsView.Refresh()
			ListViewDepartmentsView.Refresh()
			ListViewSkillsView.Refresh()

			blnFillingTransfer = False

			Return True
		Catch ex As Exception
			SystemError("ChatTransferControl.ShowTransfer", "")
			Return False
		Finally
			blnFillingTransfer = False
		End Try
	End Function

#End Region

	Private _QueueStatusTask As Task
	Private _QueueStatusCancellationToken As CancellationTokenSource

	Private Sub ChatTransferControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
		' Restarts the poll only after Unloaded cancelled it, so a control that is unloaded and
		' loaded again gets one fresh loop.
		If _QueueStatusCancellationToken Is Nothing OrElse _QueueStatusCancellationToken.IsCancellationRequested Then
			_QueueStatusCancellationToken = New CancellationTokenSource
			_QueueStatusTask = Task.Run(Sub() RefreshQueueStatus(), _QueueStatusCancellationToken.Token)
		End If
	End Sub

	Private Sub ChatTransferControl_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
		' Cancellation is seen only at the top of the poll loop, so a loop in its 15-second wait
		' stops within that wait.
		_QueueStatusCancellationToken?.Cancel()
	End Sub

	Private Sub RefreshQueueStatus()
		' The token is captured once, so this loop keeps obeying its own source even after Loaded
		' replaces the field with a new one.
		Dim Token As CancellationToken = _QueueStatusCancellationToken.Token

		Do Until Globals.IsShuttingDown OrElse Token.IsCancellationRequested
			Try
				' Polling waits until ShowTransfer has created and filled the queue collection,
				' and pauses while a fill is running.
				If ListViewQueues IsNot Nothing AndAlso ListViewQueues.Any AndAlso Not blnFillingTransfer Then

					Dim Result As String
					Using WC As New WebClient
						' Asks the gateway for the queue status of the visitor's domain as plain
						' JSON, in the shape shown below.
						Result = WC.DownloadString($"https://{WhosOnClientCore.Globals.ThisServer.GatewayAddressSSL}/queue.js?domain={ThisChattingVisitor.Domain}&cb=plainjson")
					End Using
					'{ "queues": [ {"name": "Marketing", "status": "ready", "count": 1}
					' , {"name": "Support", "status": "ready", "count": 1}
					' , {"name": "General Queue", "status": "notavailable", "count": 0}
					' ]}
					'Other statuses can include	"queuing" (Online operators but all their chat limits reached), "ready" (at least 1 online operator) "notavailable" (Closed for Queuing)
					If Result.Length > 0 Then
						' Each queue in the reply is matched by name; names with no item in the
						' collection are skipped.
						Dim j As JToken = JObject.Parse(Result)
						Dim QueueList As JToken() = j("queues").ToArray

						For Each Queue As JToken In QueueList

							Dim QueueName As String = Queue("name").ToString
							Dim QueueItem As clsDepartmentListView = ListViewQueues.ItemByName(QueueName)

							If QueueItem IsNot Nothing Then
								Dim QueueStatus As String = Queue("status").ToString

								' For example, "notavailable" gives AwayDND, while "queuing" and
								' "ready" both give Online; any other status leaves the item's
								' status as it was.
								Select Case QueueStatus
									Case "notavailable"
										QueueItem.Status = clsServer.opStatus.AwayDND
									Case "queuing", "ready"
										QueueItem.Status = clsServer.opStatus.Online
								End Select

								' The reply's count goes into OnlineCount, which the queue
								' selection handler compares with ConnectedCount.
								Dim QueueCount As Integer = Queue("count").Value(Of Integer)
								QueueItem.OnlineCount = QueueCount
							End If
						Next
					End If
				End If
			Catch
				' Errors, such as a failed download or malformed JSON, are logged and the loop
				' carries on with the next round.
				SystemError("ChatTransferControl.RefreshQueueStatus", "")
			End Try
			Task.Delay(15000).Wait()
		Loop
	End Sub

	Private Sub TransferSearch_SearchRequested(ByVal Text As String) Handles TransferSearch.SearchRequested
		'Update search result based on text
		ListViewOperators.UpdateForSearch(Text, True)
	End Sub

	Public Sub UpdateSingleTransferOperator(ByVal ThisConnectedUser As clsConnectedUser)
		' Called via the Event from the Server code
		Try
			' Called from server events and may arrive before ShowTransfer has built the
			' collections, in which case it does nothing.
			If ThisConnectedUser Is Nothing Then Return
			If ListViewOperators Is Nothing Then Return
			' Departments and skills are rebuilt only when the operator collection reports a
			' change, and the view is refreshed only when status grouping is on.
			If ListViewOperators.UpdateSingleOperator(ThisConnectedUser, True) Then
				'Pick up any change to departments
				ListViewDepartments.Update(WhosOn.ConnectedUserDepartments)
				ListViewSkills.UpdateForSkills(WhosOn.UserSkills)
				If Not Globals.ShowOperatorsForTransferOnlyOnline Then
					ListViewOperatorsView.Refresh()
				End If
			End If
		Catch
			SystemError("ChatTransferControl.UpdateSingleTransferOperator", "")
		End Try
	End Sub

	Public Sub RemoveSingleTransferOperator(ByVal UserName As String)
		'It is vital the the UserName is the unique UserName and NOT the display name
		Try
			If ListViewOperators Is Nothing Then Return
			' Refreshes the view only when the operator was actually removed and grouping by
			' status is active.
			If ListViewOperators.RemoveSingleOperator(UserName) Then
				If Not Globals.ShowOperatorsForTransferOnlyOnline Then
					ListViewOperatorsView.Refresh()
				End If
			End If
		Catch
			SystemError("ChatTransferControl.RemoveSingleTransferOperator", "")
		End Try
	End Sub

#Region " Toolbars "

	Private Sub ChkTransferShowOnlineOnly_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkTransferShowOnlineOnly.Click
		Try
			' The checkbox is the only place the online-only preference changes after setup, and
			' both the grouping and the collection filters follow it.
			Globals.ShowOperatorsForTransferOnlyOnline = chkTransferShowOnlineOnly.IsChecked.Value

			If Globals.ShowOperatorsForTransferOnlyOnline = False Then

				' Adds a status grouping when the box is unchecked; checking it clears the
				' groupings, so switching back and forth leaves at most one grouping.
				Dim GroupDescription1 As New PropertyGroupDescription("StatusText")
				ListViewOperatorsView.GroupDescriptions.Add(GroupDescription1)

			Else

				'Removes the grouping
				ListViewOperatorsView.GroupDescriptions.Clear()

			End If

			ListViewOperators.ShowOnlineOperatorsOnly = Globals.ShowOperatorsForTransferOnlyOnline
			ListViewDepartments.ShowAllDepartments = Not Globals.ShowOperatorsForTransferOnlyOnline
		Catch
			SystemError("ChatTransferControl.chkTransferShowOnlineOnly", "")
		End Try
	End Sub

	Private Sub ChkSkillsAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkSkillsAll.Click
		'Must set this only in response to the chkSkills.Click or the preference wont be saved!
		Globals.ShowAllSkillsForTransfer = chkSkillsAll.IsChecked.Value
		ListViewSkills.ShowAllSkills = Globals.ShowAllSkillsForTransfer
	End Sub

	''' <summary>
	''' Set again by ShowTransfer, which raises PropertyChanged for QueueTabVisible. A missing
	''' visitor, site or queue list makes the condition Nothing, which gives Collapsed.
	''' </summary>
	Private _QueueTabVisible As Visibility = If(ThisChattingVisitor?.Site?.TransferQueues?.Count > 0, Visibility.Visible, Visibility.Collapsed)

	Public ReadOnly Property QueueTabVisible As Visibility
		Get
			Return _QueueTabVisible
		End Get
	End Property

	''' <summary>
	''' Raises PropertyChanged only when the value actually changes.
	''' </summary>
	Public Property SkillsTreeVisible() As Boolean
		Get
			Return blnSkillsTreeVisible
		End Get
		Set(ByVal value As Boolean)
			If value <> blnSkillsTreeVisible Then
				blnSkillsTreeVisible = value
				FirePropertyChanged("SkillsTreeVisible")
			End If
		End Set
	End Property

	''' <summary>
	''' Shows the label of the view the button switches to: "Users" while the skills tree is
	''' visible, "Skills" otherwise.
	''' </summary>
	Public ReadOnly Property TransferTypeButtonText() As String
		Get
			If blnSkillsTreeVisible Then
				Return TextString("mnuUsers", "Users", "", "", "")
			Else
				Return TextString("mnuSkills", "Skills", "", "", "")
			End If
		End Get
	End Property

	Private Sub btnTransferClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnTransferClose.Click
		RaiseEvent TransferWindowClosed()
	End Sub

#End Region

#Region "Selection of transfer options"

	Private Sub ListTransferDepartments_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ListTransferDepartments.SelectionChanged
		Try
			If ThisChattingVisitor Is Nothing Then Return
			If blnFillingTransfer = True Then Return

			If ListTransferDepartments.SelectedItem IsNot Nothing Then
				Dim DeptListViewItem As clsDepartmentListView = TryCast(ListTransferDepartments.SelectedItem, clsDepartmentListView)
				If DeptListViewItem IsNot Nothing Then
					' The visitor name and the department fill the two values of the confirmation
					' text.
					Dim ans = AskForConfirmation(TextString("txtTransferChat", "Transfer Chat", "", "", ""), TextString("txtTransferChatConfirm", "Transfer the chat with %VALUE% to department: %VALUE2%?", ThisChattingVisitor.VisitorName, DeptListViewItem.Department, ""), True, MessageBoxImage.None)

					If ans = True Then
						Globals.ApplicationMainWindow.TransferDepartmentClicked(ThisChattingVisitor, DeptListViewItem.Department)
						RaiseEvent TransferWindowClosed()
					Else
						' Clearing the selection on a No answer lets the same department be picked
						' again; the SelectionChanged this raises is ignored because SelectedItem
						' is Nothing.
						ListTransferDepartments.SelectedItem = Nothing
					End If
				End If
			End If
		Catch
			SystemError("ChatTransferControl.ListTransferDepartments_SelectionChanged", "")
		End Try
	End Sub

	Private Sub ListTransferQueues_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ListTransferQueues.SelectionChanged
		Try
			If ThisChattingVisitor Is Nothing Then Return
			If blnFillingTransfer = True Then Return

			If ListTransferQueues.SelectedItem Is Nothing Then Return

			Dim QueueListViewItem As clsDepartmentListView = TryCast(ListTransferQueues.SelectedItem, clsDepartmentListView)

			If QueueListViewItem Is Nothing Then Return

			' A queue whose polled OnlineCount is at least its ConnectedCount is ignored without
			' asking; for example, OnlineCount 1 with ConnectedCount 1 does nothing.
			If QueueListViewItem.OnlineCount >= QueueListViewItem.ConnectedCount Then Return

			Dim ans = AskForConfirmation(TextString("txtTransferChat", "Transfer Chat", "", "", ""), TextString("txtTransferChatSkillConfirm", "Transfer the chat with %VALUE% to queue: %VALUE2%?", ThisChattingVisitor.VisitorName, QueueListViewItem.Department, ""), True, MessageBoxImage.None)

			If Not ans = True Then Return

			' Matches the selected item's ID against the site's queue Number to find the queue to
			' pass on.
			Dim queue As TransferQueue = ThisChattingVisitor.Site.TransferQueues.FirstOrDefault(Function(X) X.Number = QueueListViewItem.ID)

			Globals.ApplicationMainWindow.TransferToQueueClicked(ThisChattingVisitor, queue)
			RaiseEvent TransferWindowClosed()
		Catch
			SystemError("ChatTransferControl.ListTransferQueues_SelectionChanged", "")
		End Try
	End Sub

	Private Sub ListTransferSkills_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ListTransferSkills.SelectionChanged
		Try
			If ThisChattingVisitor Is Nothing Then Return
			If blnFillingTransfer = True Then Return

			If ListTransferSkills.SelectedItem IsNot Nothing Then
				Dim DeptListViewItem As clsDepartmentListView = TryCast(ListTransferSkills.SelectedItem, clsDepartmentListView)
				If DeptListViewItem IsNot Nothing Then
					Dim ans = AskForConfirmation(TextString("txtTransferChat", "Transfer Chat", "", "", ""), TextString("txtTransferChatSkillConfirm", "Transfer the chat with %VALUE% to Skill: %VALUE2%?", ThisChattingVisitor.VisitorName, DeptListViewItem.Department, ""), True, MessageBoxImage.None)

					If ans = True Then
						' The skill is looked up again by ID in the server's skill list; if none
						' is found, the panel stays open and the selection stays as it is.
						Dim ChosenSkill As clsSkill = WhosOn.UserSkills.SkillFromID(DeptListViewItem.ID)
						If ChosenSkill IsNot Nothing Then
							Globals.ApplicationMainWindow.TransferToSkillClicked(ThisChattingVisitor, ChosenSkill)
							RaiseEvent TransferWindowClosed()
						End If
					Else
						ListTransferSkills.SelectedItem = Nothing
					End If
				End If
			End If
		Catch
			SystemError("ChatTransferControl.ListTransferSkills_SelectionChanged", "")
		End Try
	End Sub

	Private Sub ListTransferOperators_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ListTransferOperators.SelectionChanged
		Try
			If ThisChattingVisitor Is Nothing Then Return
			If blnFillingTransfer = True Then Return

			If ListTransferOperators.SelectedItem IsNot Nothing Then
				Dim ConnectedUser As clsOperatorListView = TryCast(ListTransferOperators.SelectedItem, clsOperatorListView)
				If ConnectedUser IsNot Nothing Then
					Dim ans = AskForConfirmation(TextString("txtTransferChat", "Transfer Chat", "", "", ""), TextString("txtTransferChatUserConfirm", "Transfer the chat with %VALUE% to %VALUE2%?", ThisChattingVisitor.VisitorName, ConnectedUser.FullName, ""), True, MessageBoxImage.None)

					If ans = True Then
						' The transfer goes to the operator's Connection, not to the full name
						' shown in the confirmation text.
						Globals.ApplicationMainWindow.TransferToUserClicked(ThisChattingVisitor, ConnectedUser.Connection)
						RaiseEvent TransferWindowClosed()
					Else
						ListTransferOperators.SelectedItem = Nothing
					End If

				End If
			End If

		Catch
			SystemError("ChatTransferControl.ListTransferOperators_SelectionChanged", "")
		End Try
	End Sub

#End Region

#Region "Private utilities"

	''' <summary>
	''' Every caller passes ShowCancel True, so the box shows Yes and No with Yes as the default
	''' button, and the result is True only for Yes.
	''' </summary>
	Private Function AskForConfirmation(ByVal Heading As String, ByVal Message As String, Optional ByVal ShowCancel As Boolean = True, Optional ByVal UseIcon As MessageBoxImage = MessageBoxImage.None) As Boolean
		Try
			Dim ans As MessageBoxResult

			Dim Response As Boolean = False
			Dim DefaultIcon As MessageBoxImage
			Dim MsgBoxStyle As MessageBoxButton
			Dim DefaultButton As MessageBoxResult

			If ShowCancel = False Then
				DefaultIcon = MessageBoxImage.Information
				MsgBoxStyle = MessageBoxButton.OK
				DefaultButton = MessageBoxResult.OK
			Else
				DefaultIcon = MessageBoxImage.Question
				MsgBoxStyle = MessageBoxButton.YesNo
				DefaultButton = MessageBoxResult.Yes
			End If

			' An explicit icon overrides the one chosen from the button style.
			If UseIcon <> MessageBoxImage.None Then DefaultIcon = UseIcon

			ans = MessageBox.Show(Message, Heading, MsgBoxStyle, DefaultIcon, DefaultButton)
			If ans = MessageBoxResult.Cancel Or ans = MessageBoxResult.Yes Then Response = True

			Return Response
		Catch
			' Any failure to show the box counts as a refusal, so no transfer starts.
			Return False
		End Try
	End Function

#End Region
End Class
