' Keeps an observable list of display rows in step with a ChattingVisitors source, matching rows
' to visitors by ChatUID. Update walks the source in its Ordered sequence and passes each visitor
' to UpdateList, which finds or creates a row and fills it through SetChattingVisitorInList.
' UpdateSingle does the same for one visitor. Both then call UpdateDeleted, which flags rows whose
' chat is gone or removed and hands them to RemoveDeleted. UpdateWaitingTimeOnly is a lighter
' refresh of time-dependent fields on rows that already exist and never adds or removes rows.
Option Explicit On
Imports System.Windows
Imports System.Windows.Media
Imports WhosOnClientCore

Public Class colChattingVisitorsListView
    Inherits ObjectModel.ObservableCollection(Of clsChattingVisitorsListView)

    ''' <summary>
    ''' When True, UpdateList inserts new rows at index 0 instead of appending them. UpdateSingle
    ''' ignores this flag and always appends.
    ''' </summary>
    Private blnIsClosedChats As Boolean

    Private _SearchText As String
    Property IsClosedChats() As Boolean
        Get
            Return blnIsClosedChats
        End Get
        Set(value As Boolean)
            blnIsClosedChats = value
        End Set
    End Property

    Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Finds or creates the row for one visitor, fills it, appends it if new, then prunes the whole
    ''' list against the full source. Unlike UpdateList, it applies no IsOtherOperator or IsRemoved
    ''' filter. A row for a removed visitor is flagged and dropped by the UpdateDeleted call that
    ''' follows, provided the source still reports that visitor.
    ''' </summary>
    Public Sub UpdateSingle(ChattingVisitors As ChattingVisitors, ThisChattingVisitor As clsChattingVisitor, Optional SearchText As String = "")
        Dim ChattingVisitor As clsChattingVisitorsListView
        Dim blnNew As Boolean

        Try

            'Retrieve an exisiting visitor from the list if there is one
            ChattingVisitor = Me.FindChattingVisitor(ThisChattingVisitor.ChatUID)

            'Create a new visitor if we did not retrieve one
            If ChattingVisitor Is Nothing Then
                ChattingVisitor = New clsChattingVisitorsListView
                ChattingVisitor.ChatUID = ThisChattingVisitor.ChatUID
                ChattingVisitor.Chat = ThisChattingVisitor.Chat
                blnNew = True
            End If

            ' The row is filled before Add, so views bound to the collection see a complete row
            ' when the add notification is raised.
            Me.SetChattingVisitorInList(ChattingVisitor, ThisChattingVisitor, SearchText)

            'Add the visitor to the list if is a new visitor
            If blnNew Then Me.Add(ChattingVisitor)

            'Remove anyone who needs to go

            Me.UpdateDeleted(ChattingVisitors)


        Catch ex As Exception
            SystemError("colChattingVisitorsListView.UpdateSingle")
        End Try
    End Sub

    ''' <summary>
    ''' Only rows already in the list are touched, because FindChattingVisitor returns Nothing for
    ''' visitors with no row. Visibility, titles and group membership are left as the last full
    ''' update set them.
    ''' </summary>
    Public Sub UpdateWaitingTimeOnly(ChattingVisitors As ChattingVisitors)
        Dim ChattingVisitor As clsChattingVisitorsListView

        Try

            'If there are no Chatting Visitors then lets leave!
            If ChattingVisitors Is Nothing Then Exit Sub

            'Loop through all the Chatting Visitors and update any that have changed
            For Each P As KeyValuePair(Of String, clsChattingVisitor) In ChattingVisitors.Dictionary

                ChattingVisitor = Me.FindChattingVisitor(P.Value.ChatUID)

                ' Repeats the unclaimed-active-chat branch of SetChattingVisitorInList, so the
                ' wait-based sort keys keep moving between full updates.
                If P.Value.IsOtherOperator = False AndAlso P.Value.IsRemoved = False AndAlso ChattingVisitor IsNot Nothing Then
                    If P.Value.TalkingToConnection = 0 Then
                        If P.Value.Chat.IsActive Then
                            ChattingVisitor.Status = P.Value.ChatStatusDescription
                            ChattingVisitor.StatusColor = MyTheme.ChattingVisitorStatusColor(P.Value)
                            ChattingVisitor.IsStatusWaitingVisible = True

                            If P.Value.QueuePosition = 0 Then
                                ChattingVisitor.GroupStatus = DefaultTextStrings.Waiting
                                ' The key falls as the wait grows. For example, 45 seconds waiting
                                ' gives 10000 - 45 = 9955. Queued chats use the same idea in a
                                ' 20000 band, or a 30000 band for async channels.
                                ChattingVisitor.GroupSort = 10000 - P.Value.WaitedForSeconds
                                ChattingVisitor.ActionText = DefaultTextStrings.Take
                            Else
                                ChattingVisitor.GroupStatus = DefaultTextStrings.Queued
                                ChattingVisitor.GroupSort = If(ChattingVisitor.IsAsyncChannel, 30000, 20000) - P.Value.WaitedForSeconds
                                ChattingVisitor.ActionText = DefaultTextStrings.Take
                            End If

                            If P.Value.Chat.LastVisitorLine IsNot Nothing Then
                                ChattingVisitor.LastVisitorMessage = P.Value.Chat.LastVisitorLine.LocalLanguageText
                            Else
                                ChattingVisitor.LastVisitorMessage = ""
                            End If


                        End If

                    End If
                End If

                ' Chats owned by this operator get a response timer and, while they wait for a
                ' reply, a sort key that shrinks as the wait grows.
                If P.Value.TalkingToMe AndAlso ChattingVisitor IsNot Nothing Then
                    'Change colour of waiting for delayed message from visitor time from blue to red after 1 minute
                    If P.Value.Chat.IsWaitingForResponse Then
                        Dim t1 As System.DateTime = Date.Now
                        Dim t2 As System.DateTime = P.Value.Chat.WaitingSince
                        Dim rTime As TimeSpan = t1.Subtract(t2)
                        ' rTime.Seconds and rTime.Minutes are TimeSpan components, not totals, so
                        ' whole hours never show. For example, 75 seconds gives Minutes 1 and
                        ' Seconds 15, shown as "1 Min 15 Secs " with a trailing space. Zero or one
                        ' second shows as "Sec".
                        Dim tStr As String = $"{rTime.Seconds} Sec{If(rTime.Seconds > 1, "s", String.Empty)}"

                        If rTime.Minutes <= 0 Then
                            ChattingVisitor.WaitingForResponseTime = tStr
                        Else
                            Dim MinStr As String = $"{rTime.Minutes} Min{If(rTime.Minutes > 1, "s", String.Empty)}"
                            ChattingVisitor.WaitingForResponseTime = ($"{MinStr} {tStr} ")
                        End If

                        ' The colour turns IndianRed once a full minute has passed, and is Green
                        ' before that.
                        If rTime.Minutes > 0 Then
                            ChattingVisitor.WaitingForResponseTimeColour = New SolidColorBrush(Colors.IndianRed)
                        Else
                            ChattingVisitor.WaitingForResponseTimeColour = New SolidColorBrush(Colors.Green)
                        End If

                        ' Example: 30 seconds waiting gives 100 - 30 = 70. 2 minutes 10 seconds
                        ' gives 50 - 2 - 10 = 38. These scores stay below the 200 and 1000 base
                        ' keys that SetChattingVisitorInList gives this operator's chats that are
                        ' not waiting.
                        If P.Value.Chat.IsWaitingForResponse Then
                            Dim nScore = 100
                            If rTime.Minutes > 0 Then nScore = 50 - rTime.Minutes
                            ChattingVisitor.GroupSort = nScore - rTime.Seconds

                        End If

                    Else
                        ' While no reply is awaited, WaitingSince is written back into the shared
                        ' chat object on every refresh. A later wait is therefore timed from the
                        ' last refresh before it began.
                        P.Value.Chat.WaitingSince = Date.Now
                    End If

                    ' Overrides any key set above with minus the whole seconds since the chat
                    ' started. A chat started 300 seconds ago gets -300, so newer chats get larger
                    ' keys.
                    If ThisServer.Capabilities.IsOnecallServer = True Then
                        'OneCall env special sorting - top-down = newest-to-oldest
                        Dim t1 As System.DateTime = Date.Now
                        Dim t2 As System.DateTime = P.Value.Chat.DateStarted
                        Dim rTime As TimeSpan = t1.Subtract(t2)
                        ChattingVisitor.GroupSort = Int(rTime.TotalSeconds) * -1
                    End If

                    ChattingVisitor.WaitingForResponse = P.Value.Chat.IsWaitingForResponse
                End If
            Next
        Catch ex As Exception
            SystemError("colChattingVisitorsListView.UpdateWaitingTimeOnly")
        End Try
    End Sub

    ''' <summary>
    ''' Rows are created in the source's Ordered sequence. Rows that already exist keep their
    ''' position in the collection.
    ''' </summary>
    Public Sub Update(ChattingVisitors As ChattingVisitors, Optional SearchText As String = "")

        Try

            'If there are no Chatting Visitors then lets leave!
            If ChattingVisitors Is Nothing Then Exit Sub

            'Loop through all the Chatting Visitors and update any that have changed
            For Each T As KeyValuePair(Of String, clsChattingVisitor) In ChattingVisitors.Ordered
                Me.UpdateList(T.Value, SearchText)
            Next

            'Remove anyone who needs to go
            Me.UpdateDeleted(ChattingVisitors)

        Catch ex As Exception
            SystemError("colChattingVisitorsListView.Update")
        End Try

    End Sub


    ''' <summary>
    ''' Other operators' entries and removed visitors are skipped, so no row is created or refreshed
    ''' for them.
    ''' </summary>
    Private Sub UpdateList(P As clsChattingVisitor, Optional SearchText As String = "")
        Dim ChattingVisitor As clsChattingVisitorsListView
        Dim blnNew As Boolean

        Try

            'If the current Chatting Visitor has been removed then lets leave!
            If P Is Nothing Then Exit Sub

            If P.IsOtherOperator = False And P.IsRemoved = False Then
                'Retrieve an exisiting visitor from the list if there is one
                ChattingVisitor = Me.FindChattingVisitor(P.ChatUID)

                'Create a new visitor if we did not retrieve one
                If ChattingVisitor Is Nothing Then
                    ChattingVisitor = New clsChattingVisitorsListView
                    ChattingVisitor.ChatUID = P.ChatUID
                    ChattingVisitor.Chat = P.Chat
                    blnNew = True
                Else
                    blnNew = False
                End If

                Me.SetChattingVisitorInList(ChattingVisitor, P, SearchText)

                'Add the visitor to the list if is a new visitor
                If blnNew Then
                    ' With closed-chat mode on, each new row goes to the top. New rows from one
                    ' Update pass therefore end up in reverse Ordered sequence.
                    If Not IsClosedChats Then
                        Me.Add(ChattingVisitor)
                    Else
                        Me.Insert(0, ChattingVisitor)
                    End If
                End If
            End If

        Catch ex As Exception
            SystemError("ChattingVisitorsControl.UpdateList")
        End Try
    End Sub

    ''' <summary>
    ''' Marks first and removes afterwards, because removing items from the collection while For
    ''' Each enumerates it raises an InvalidOperationException. A row is flagged when the source has
    ''' no visitor for its ChatUID or reports it removed.
    ''' </summary>
    Public Sub UpdateDeleted(ChattingVisitors As ChattingVisitors)
        Dim Visitor As clsChattingVisitor
        Dim ChattingVisitorListView As clsChattingVisitorsListView
        Dim blnRemoveDeleted As Boolean
        'Remove anyone who needs to go
        'Make sure that the collection has been populated before we attempt to delete anything from it.

        Try
            If ChattingVisitors Is Nothing Then Exit Sub

            For Each ChattingVisitorListView In Me
                Visitor = ChattingVisitors.ChattingVisitorFromChatUID(ChattingVisitorListView.ChatUID)
                If Visitor Is Nothing Then
                    ChattingVisitorListView.Removed = True
                    blnRemoveDeleted = True
                ElseIf Visitor.IsRemoved Then
                    ChattingVisitorListView.Removed = True
                    blnRemoveDeleted = True
                End If
            Next

            'Go through the list and remove anyone who has the removed flag set
            If blnRemoveDeleted Then Me.RemoveDeleted()

        Catch ex As Exception

            SystemError("ChattingVisitorsControl.UpdatedDeleted")
        End Try
    End Sub

    ''' <summary>
    ''' Copies display fields from the visitor, then picks a group, sort key, action text and
    ''' visibility. The sort bands are: this operator's chats 200 (1000 if async) or a response-wait
    ''' score of 100 or less; waiting 10000 minus seconds; queued 20000 or 30000 minus seconds;
    ''' inactive chats 30000; other operators' chats 40000; wrap-up 100000 plus SortIndex; closed
    ''' 110000 plus SortIndex.
    ''' </summary>
    Private Sub SetChattingVisitorInList(ByVal ChattingVisitor As clsChattingVisitorsListView, ByVal P As clsChattingVisitor, Optional SearchText As String = "")
        Try
            ChattingVisitor.Title = P.VisitorName
            ChattingVisitor.Site = P.SiteName
            ChattingVisitor.Location = P.Location
            ChattingVisitor.Status = P.ChatStatusDescription
            ChattingVisitor.StatusColor = MyTheme.ChattingVisitorStatusColor(P)
            ChattingVisitor.StatusMonitoring = P.MonitoredBy
            ChattingVisitor.BorderStatus = MyTheme.ChattingVisitorBorderStatusColor(P)
            ChattingVisitor.Closed = P.Chat.IsClosed
            ChattingVisitor.IsVideoActive = P.VideoChatActive
            ChattingVisitor.IsWaitingForWrapUp = P.Chat.IsWaitingForWrapUp
            ChattingVisitor.Channel = P.Channel
            ChattingVisitor.IsAsyncChannel = P.ChannelIsAsync

            ' The last visitor message is kept only for active chats no connection has taken, and
            ' is cleared otherwise.
            If P.TalkingToConnection = 0 And P.Chat.IsActive Then
                ChattingVisitor.IsStatusWaitingVisible = True
                If P.Chat.LastVisitorLine IsNot Nothing Then
                    ChattingVisitor.LastVisitorMessage = P.Chat.LastVisitorLine.LocalLanguageText
                Else
                    ChattingVisitor.LastVisitorMessage = ""
                End If

            Else
                ChattingVisitor.IsStatusWaitingVisible = False
                ChattingVisitor.LastVisitorMessage = ""
            End If

            If Not P.Chat.IsClosed Then
                ChattingVisitor.IsChattingToMe = P.TalkingToMe
                ChattingVisitor.IsTyping = P.Chat.IsVisitorTyping
            Else
                ChattingVisitor.IsChattingToMe = False
                ChattingVisitor.IsTyping = False
            End If

            ' Selection is recomputed on every fill from SelectedChat, so only the row whose
            ' ChatUID matches it stays selected.
            If SelectedChat IsNot Nothing Then
                If SelectedChat.ChatUID = ChattingVisitor.ChatUID Then
                    ChattingVisitor.IsSelected = True
                Else
                    ChattingVisitor.IsSelected = False
                End If
            Else
                ChattingVisitor.IsSelected = False
            End If

            ' Closed is tested first, so a closed chat never falls into the waiting or queued
            ' bands, even when TalkingToConnection is 0.
            If P.Chat.IsClosed Then
                If P.Chat.IsWaitingForWrapUp Then
                    ChattingVisitor.GroupStatus = DefaultTextStrings.WrapUpWaiting
                    ChattingVisitor.GroupSort = 100000 + ChattingVisitor.SortIndex
                Else
                    ChattingVisitor.GroupStatus = DefaultTextStrings.ClosingChats
                    ChattingVisitor.GroupSort = 110000 + ChattingVisitor.SortIndex
                End If
                ChattingVisitor.ActionText = DefaultTextStrings.View
                ' A closed chat shows only if this operator has talked to the visitor or other
                ' users' chats are shown. It then also has to match SearchText through P.Contains.
                If P.HasTalkedToMe Or ShowOtherUsersActiveChats Then ChattingVisitor.IsVisible = P.Contains(SearchText) Else ChattingVisitor.IsVisible = False
            ElseIf Not P.Chat.IsActive Then
                ChattingVisitor.GroupStatus = DefaultTextStrings.ClosingChats
                ChattingVisitor.GroupSort = 30000
                ChattingVisitor.ActionText = ""
                If P.HasTalkedToMe OrElse ShowOtherUsersActiveChats Then ChattingVisitor.IsVisible = P.Contains(SearchText) Else ChattingVisitor.IsVisible = False

            ElseIf P.TalkingToConnection = 0 Then
                ' Unclaimed active chats are always listed, subject only to the search filter.
                ChattingVisitor.IsVisible = P.Contains(SearchText)
                If P.QueuePosition = 0 Then
                    ChattingVisitor.GroupStatus = DefaultTextStrings.Waiting
                    ChattingVisitor.GroupSort = 10000 - P.WaitedForSeconds
                    ChattingVisitor.ActionText = DefaultTextStrings.Take
                Else
                    ChattingVisitor.GroupStatus = DefaultTextStrings.Queued
                    ChattingVisitor.GroupSort = If(ChattingVisitor.IsAsyncChannel, 30000, 20000) - P.WaitedForSeconds
                    ChattingVisitor.ActionText = DefaultTextStrings.Take
                End If
            Else

                If P.TalkingToMe Then
                    ChattingVisitor.GroupStatus = DefaultTextStrings.MyChats
                    ChattingVisitor.GroupSort = If(ChattingVisitor.IsAsyncChannel, 1000, 200)

                    ' rTime is computed here but used only when a reply is awaited, with the same
                    ' scoring as UpdateWaitingTimeOnly.
                    Dim t1 As System.DateTime = Date.Now
                    Dim t2 As System.DateTime = ChattingVisitor.Chat.WaitingSince
                    Dim rTime As TimeSpan = t1.Subtract(t2)

                    If ChattingVisitor.Chat.IsWaitingForResponse Then
                        Dim nScore = 100
                        If rTime.Minutes > 0 Then nScore = 50 - rTime.Minutes
                        ChattingVisitor.GroupSort = nScore - rTime.Seconds
                    End If

                    ChattingVisitor.ActionText = DefaultTextStrings.SelectS
                    ChattingVisitor.IsVisible = True
                Else
                    ChattingVisitor.GroupStatus = DefaultTextStrings.Chatting
                    ChattingVisitor.GroupSort = 40000
                    ChattingVisitor.IsVisible = ShowOtherUsersActiveChats AndAlso P.Contains(SearchText)
                    If P.HasTalkedToMe OrElse ShowOtherUsersActiveChats Then ChattingVisitor.IsVisible = P.Contains(SearchText) Else ChattingVisitor.IsVisible = False
                    ' Monitoring is offered when this operator already monitors the chat or nobody
                    ' does. Otherwise the row shows that someone else is monitoring it.
                    If P.MonitoredByMe OrElse P.MonitoredBy.Length = 0 Then
                        ChattingVisitor.ActionText = DefaultTextStrings.Monitor
                    Else
                        ChattingVisitor.ActionText = DefaultTextStrings.AlreadyMonitored
                    End If
                End If

                ' Same newest-first override as in UpdateWaitingTimeOnly, applied only to this
                ' operator's chats.
                If P.TalkingToMe = True AndAlso ThisServer.Capabilities.IsOnecallServer = True Then
                    'OneCall env special sorting - newest chats first
                    Dim t1 As System.DateTime = Date.Now
                    Dim t2 As System.DateTime = ChattingVisitor.Chat.DateStarted
                    Dim rTime As TimeSpan = t1.Subtract(t2)
                    ChattingVisitor.GroupSort = Int(rTime.TotalSeconds) * -1
                End If
            End If
        Catch ex As Exception
            SystemError("colChattingVisitorsListView.SetChattingVisitorInList")
        End Try
    End Sub

    ''' <summary>
    ''' Removes one flagged row per pass and then rescans from the start, because removing inside
    ''' the indexed loop would shift later items. It stops after a pass that finds nothing, or after
    ''' 101 passes. Any flagged rows left over stay in the list.
    ''' </summary>
    Private Sub RemoveDeleted()
        Dim blnRemoved As Boolean
        Dim ChattingVisitor As clsChattingVisitorsListView
        Dim index As Integer
        Dim count As Integer

        Try
            If Me.Count = 0 Then Exit Sub

            Do
                blnRemoved = False
                count += 1

                For index = 0 To Me.Count - 1
                    ChattingVisitor = Me.Item(index)
                    If ChattingVisitor.Removed Then
                        blnRemoved = True
                        Me.Remove(ChattingVisitor)
                        Exit For
                    End If
                Next
            Loop Until blnRemoved = False Or count > 100


        Catch ex As Exception
            SystemError("colChattingVisitorsListView.RemoveDeleted")
        End Try
    End Sub

    ''' <summary>
    ''' Linear search that returns the first row with an equal ChatUID. It returns Nothing when no
    ''' row matches, because Chat starts as Nothing, and also on any error.
    ''' </summary>
    Private Function FindChattingVisitor(ChatUID As String) As clsChattingVisitorsListView

        Dim Chat As clsChattingVisitorsListView

        Try

            For Each T As clsChattingVisitorsListView In Me
                If T.ChatUID = ChatUID Then
                    Chat = T
                    Exit For
                End If
            Next
            Return Chat
        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Counts rows not marked Closed, including rows currently hidden through IsVisible. It returns
    ''' 0 if enumeration fails.
    ''' </summary>
    ReadOnly Property CountActive As Integer
        Get
            Dim iCount As Integer

            Try
                For Each V As clsChattingVisitorsListView In Me
                    If Not V.Closed Then iCount += 1
                Next

                Return iCount
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property


End Class
