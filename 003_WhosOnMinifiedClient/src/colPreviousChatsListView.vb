' Holds the rows of a previous-chats list and fills them from clsPreviousChat records. Update
' rebuilds the whole list and keeps only chats that pass the default IncludeChat property. That
' property checks the viewing date, the own-chats option, and the operator, department, visitor,
' rating, sentiment and tag filters held in the public fields. UpdateFromSearch and
' UpdateForSingleVisitor rebuild the list without filtering. UpdateChat copies one chat into a new
' or existing row, matched by ChatUID stored as Key, and works out its heading, sort value and
' status colour. RefreshChat and DeleteChat change single rows in place.
Option Explicit On
Option Strict On

Imports WhosOnClientCore

Public Class colPreviousChatsListView : Inherits ObjectModel.ObservableCollection(Of clsPreviousChatListView)

    ''' <summary>
    ''' When True, only chats whose taken-by names include OwnChatsName pass IncludeChat.
    ''' </summary>
    Public OwnChatsOnly As Boolean
    Public OwnChatsName As String = ""
    ''' <summary>
    ''' A chat passes IncludeChat only if its StartDate falls on this calendar day; the time part is
    ''' ignored.
    ''' </summary>
    Public ViewingDate As Date
    ' ------ filters
    Public ForOperator As String = ""
    ''' <summary>
    ''' Like ForOperator, each of these filters is off while empty. Operator and department match as
    ''' substrings, the visitor name must match exactly, and the rating is compared after converting
    ''' it to a number.
    ''' </summary>
    Public ForDepartment As String = ""
    Public ForVisitorName As String = ""
    Public ForRating As String = ""
    ''' <summary>
    ''' Compared with the band worked out from the chat's SentimentScore: None, Neutral, Positive or
    ''' Negative.
    ''' </summary>
    Public ForSentiment As String = ""
    ' ------------------ multiple check but default
    Public ForTags As New List(Of String)
    ' ------------------------------------------------
    Public ThisSite As clsSite

    ''' <summary>
    ''' Clears the list and re-adds every chat in the dictionary that passes IncludeChat. Passing an
    ''' empty ChatUID makes UpdateChat create a new row for each chat.
    ''' </summary>
    Public Sub Update(pListOfChats As dctPreviousChats)
        ' ----------------------------------------------------
        ' update all current previous chats to the list
        ' ----------------------------------------------------

        Try
            Me.Clear()

            With pListOfChats
                For Each item As KeyValuePair(Of String, clsPreviousChat) In .Dictionary
                    If Me(item.Value) Then UpdateChat(item.Value, "")
                Next

            End With

        Catch
            SystemError("colPreviousChatsListView.Update", "")
        End Try

    End Sub

    Public Sub UpdateSingle(ThisPreviousChat As clsPreviousChat)
        ' -----------------------------------------------------------------
        ' update single
        ' -----------------------------------------------------------------

        Try
            ' Passing the chat's own ChatUID updates its existing row in place, or adds a row if
            ' no row has that Key. A chat that fails the filters leaves the list untouched.
            If Me(ThisPreviousChat) Then UpdateChat(ThisPreviousChat, ThisPreviousChat.ChatUID)
        Catch
            SystemError("colPreviousChatsListView.UpdateSingle", "")
        End Try

    End Sub

    ''' <summary>
    ''' This is the default property, so Me(chat) elsewhere calls it. A chat passes only if it falls
    ''' on ViewingDate, is taken by OwnChatsName when OwnChatsOnly is set, matches every non-empty
    ''' filter and meets the tag rule. Any exception, such as a ForRating that is not a number, is
    ''' logged and gives False.
    ''' </summary>
    Default Friend ReadOnly Property IncludeChat(ThisPreviousChat As clsPreviousChat) As Boolean
        Get
            Try
                Dim Status As String = ""
                Dim Include As Boolean = False

                If ThisPreviousChat.StartDate.Date = ViewingDate.Date Then
                    ' valid date
                    Dim TakenByMe As Boolean = If(Me.OwnChatsOnly = False, True, ThisPreviousChat.ContainsTakenByName(OwnChatsName))
                    If TakenByMe Then
                        Include = True

                        If ForOperator.Length > 0 Then
                            If ThisPreviousChat.TakenByUser.Contains(ForOperator) = False Then
                                Include = False

                            End If

                        End If

                        If ForDepartment.Length > 0 Then
                            If ThisPreviousChat.DepartmentAndSkills.Contains(ForDepartment) = False Then
                                Include = False

                            End If

                        End If

                        If ForVisitorName.Length > 0 Then
                            If ThisPreviousChat.VisitorName <> ForVisitorName Then
                                Include = False

                            End If

                        End If

                        If ForRating.Length > 0 Then
                            If ThisPreviousChat.Rating <> CInt(ForRating) Then
                                Include = False

                            End If

                        End If

                        If ForSentiment.Length > 0 Then
                            ' A score of 0 is None, 50 to 59 is Neutral, 60 to 100 is Positive,
                            ' and any other value is Negative. For example, 55 gives Neutral and
                            ' 42 gives Negative.
                            Select Case ThisPreviousChat.SentimentScore
                                Case 0
                                    Status = "None"
                                Case 50 To 59
                                    Status = "Neutral"
                                Case 60 To 100
                                    Status = "Positive"
                                Case Else
                                    Status = "Negative"
                            End Select

                            If Status <> ForSentiment Then
                                Include = False

                            End If

                        End If

                        ' Tags are checked last, and only when the other filters have passed.
                        If Include Then
                            If ContainsTags(ThisPreviousChat) = False Then
                                Include = False

                            End If

                        End If

                    Else
                        Include = False

                    End If

                End If

                ' return
                Return Include

            Catch
                SystemError("colPreviousChatsListView.Include", "")
                Return False
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Every selected tag must be on the chat. With no tags selected every chat passes, and a chat
    ''' also passes if an exception occurs.
    ''' </summary>
    Private Function ContainsTags(ThisPreviousChat As clsPreviousChat) As Boolean

        Try
            If ForTags.Count > 0 Then
                ' tags needed

                If (ThisPreviousChat.Tags IsNot Nothing) AndAlso ThisPreviousChat.Tags.Count > 0 Then
                    ' has some tags

                    For Each T In ForTags
                        If ThisPreviousChat.Tags.Contains(T) = False Then
                            ' does not have one is in list
                            Return False
                        End If
                    Next

                    Return True

                Else
                    ' An untagged chat passes only the "no tags" entry, whose tag is "".
                    Return ForTags.Contains("")

                End If

            Else
                Return True

            End If

        Catch
            Return True
        End Try


    End Function

    ''' <summary>
    ''' Shows the search results exactly as given, with no date or filter checks.
    ''' </summary>
    Public Sub UpdateFromSearch(pListOfChatsSearched As List(Of clsPreviousChat))
        ' ----------------------------------------------------
        ' update all current previous chats to the list
        ' ----------------------------------------------------

        Try
            Me.Clear()

            For Each item As clsPreviousChat In pListOfChatsSearched
                UpdateChat(item)
            Next

        Catch
            SystemError("colPreviousChatsListView.UpdateFromSearch", "")
        End Try

    End Sub

    ''' <summary>
    ''' Shows every chat in the dictionary without applying IncludeChat.
    ''' </summary>
    Public Sub UpdateForSingleVisitor(pListOfChats As dctPreviousChats)
        ' ----------------------------------------------------
        ' update all current previous chats to the list
        ' ----------------------------------------------------

        Try
            Me.Clear()

            With pListOfChats
                For Each item As KeyValuePair(Of String, clsPreviousChat) In .Dictionary
                    UpdateChat(item.Value)
                Next

            End With

        Catch
            SystemError("colPreviousChatsListView.UpdateSingleVisitor", "")
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing if no row has this Key.
    ''' </summary>
    Public Sub DeleteChat(ChatUID As String)
        ' ----------------------------------------
        ' locate chat in list and remove it
        ' ----------------------------------------

        Try
            Dim P As clsPreviousChatListView = FindChat(ChatUID)
            If P IsNot Nothing Then Me.Remove(P)
        Catch
            SystemError("colPreviousChatsListView.DeleteChat", "")
        End Try

    End Sub

    ''' <summary>
    ''' Searches the rows in order by Key, which UpdateChat sets to the ChatUID, and returns the
    ''' first match or Nothing.
    ''' </summary>
    Private Function FindChat(ChatUID As String) As clsPreviousChatListView
        Try
            For Each P In Me
                If P.Key = ChatUID Then Return P
            Next

            Return Nothing

        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills a row from P. An empty ExistingChatUID always makes a new row; otherwise the matching
    ''' row is reused. Only new rows are appended, so a reused row is updated where it already sits.
    ''' </summary>
    Public Sub UpdateChat(P As clsPreviousChat, Optional ExistingChatUID As String = "")
        Dim L As clsPreviousChatListView
        Dim IsNew As Boolean

        Try
            If ExistingChatUID.Length = 0 Then
                L = New clsPreviousChatListView
                IsNew = True
            Else
                L = FindChat(ExistingChatUID)
                If L Is Nothing Then
                    L = New clsPreviousChatListView
                    IsNew = True
                End If
            End If

            ' set stuff for taken chat

            L.Key = P.ChatUID
            L.FullName = P.VisitorName

            ' Shows the channel when one is set, otherwise the visitor's location.
            L.Location = If(P.Channel.ChannelIsEmptyOrDefault, P.Location, P.Channel)

            L.Organization = P.OrganisationName
            L.DNS = P.DNS

            ' A taken chat shows its operator and a missed chat shows who saw it. If neither
            ' applies, TakenByUser keeps its previous value, which matters when an existing row is
            ' reused.
            If P.TakenByUser.Length > 0 Then
                L.TakenByUser = P.TakenByUser

            ElseIf P.Missed Or P.MissedSeen Then
                L.TakenByUser = P.MissedSeenByName

            End If

            L.TakenByDept = P.DepartmentAndSkills
            L.MessageEmail = P.ContactEmail
            L.MessagePhone = P.ContactTelephone
            L.MessageText = P.MessageText
            L.Summary = P.Summary

            L.Dated = P.StartDate
            L.StartEnd = P.FromAndToDate

            L.Invited = P.Invited
            L.Missed = P.Missed
            L.MissedCallback = P.MissedWantsCallback
            L.MissedChatHandled = P.MissedChatHandled
            L.WaitedFor = P.WaitedForSeconds
            L.Rating = P.Rating

            L.SentimentScore = P.SentimentScore
            L.WrapUpValue = P.WrapUpValue
            L.WaitedForDuration = P.WaitedForDuration
            L.ChattedForDuration = P.ChattedForDuration
            If P.Tags IsNot Nothing Then L.Tags = String.Join(",", P.Tags)

            ' Chats without an index number use the seconds since midnight of StartDate instead;
            ' for example, 09:30:00 gives 34200.
            Dim IndexNumber As Integer
            If P.IndexNumber = 0 Then
                IndexNumber = CInt(P.StartDate.TimeOfDay.TotalSeconds)
            Else
                IndexNumber = P.IndexNumber
            End If

            ' The preview text falls back from the summary to the message text, then to the
            ' contact email or phone.
            If String.IsNullOrEmpty(P.Summary) = False Then
                L.FirstVisitorMessage = P.Summary

            ElseIf String.IsNullOrEmpty(P.MessageText) = False Then
                L.FirstVisitorMessage = P.MessageText

            Else
                L.FirstVisitorMessage = P.ContactEmailOrPhone

            End If

            ' GroupSort puts chats into bands: unhandled missed chats use the index alone, handled
            ' missed chats add 100000, and taken chats add 200000. A taken chat at 09:30 with no
            ' index number therefore gets 234200. Time-based values stay under 86400, so they
            ' never cross into the next band.
            If P.Missed Then
                If P.MissedChatHandled Then
                    ' only show if agent took it (100000)
                    If P.MissedWantsCallback Then
                        L.GroupHeading = DefaultTextStrings.CallBacks
                    Else
                        L.GroupHeading = DefaultTextStrings.MissedChats
                    End If
                    L.GroupSort = 100000 + IndexNumber

                Else
                    If P.MissedWantsCallback Then
                        L.GroupHeading = DefaultTextStrings.CallbackWaiting
                    Else
                        L.GroupHeading = DefaultTextStrings.MissedChats & " (" & DefaultTextStrings.NotRead & ")"
                    End If
                    L.GroupSort = IndexNumber

                End If

            Else
                L.GroupHeading = DefaultTextStrings.TakenChats
                L.GroupSort = 200000 + IndexNumber

            End If

            ' Chats not flagged MissedChat start with the closed colour. They switch to the
            ' warning colour and then the error colour as WaitedForSeconds passes each site SLA
            ' threshold, so ThisSite must be set. The error check comes second and wins when both
            ' apply: with thresholds of 30 and 60, a 75-second wait gives the error colour.
            If P.MissedChat = False Then
                ' not a missed chat or callback
                L.StatusColor = MyTheme.ChattingVisitorBorderClosed

                If P.WaitedForSeconds > ThisSite.ChatSLAWarning Then L.StatusColor = MyTheme.ChattingVisitorBorderNotChatting30
                If P.WaitedForSeconds > ThisSite.ChatSLAError Then L.StatusColor = MyTheme.ChattingVisitorBorderNotChatting60

                ' A chat marked Missed but not flagged MissedChat ends with the callback or missed
                ' colour, which replaces the SLA colour.
                If P.Missed Then
                    ' handled this visitor

                    If P.MissedWantsCallback Then
                        L.StatusColor = MyTheme.MyStatusBeRightBack

                    Else
                        L.StatusColor = MyTheme.MissedChatBackground

                    End If

                End If

            Else
                ' missed chat not yet handled
                If P.MissedWantsCallback Then
                    L.StatusColor = MyTheme.MyStatusBeRightBack

                Else
                    L.StatusColor = MyTheme.MissedChatBackground

                End If

            End If

            ' The heading is set again here from PossiblePreviousChat, so the row ends with one of
            ' these two texts. GroupSort keeps the missed or taken band set above.
            If P.PossiblePreviousChat Then
                L.GroupHeading = "Possible previous chats from same IP as visitor"

            Else
                L.GroupHeading = "Previous chats"

            End If

            ' Reused rows are already in the collection, so only new rows are added.
            If IsNew Then Me.Add(L)

        Catch
            SystemError("colPreviousChatsListView.UpdateChat", "")
        End Try

    End Sub

    ''' <summary>
    ''' Finds the first row with the chat's Key and copies its handled flag. For missed chats only,
    ''' it also recomputes the heading and sort band from the seconds since midnight rather than
    ''' IndexNumber, then refreshes the row. Nothing changes if no row matches.
    ''' </summary>
    Public Sub RefreshChat(P As clsPreviousChat)
        ' only updates the missed status of chat
        Dim L As clsPreviousChatListView

        Try
            For Each L In Me
                If L.Key = P.ChatUID Then
                    L.MissedChatHandled = P.MissedChatHandled
                    If P.MissedChat = False Then Exit For

                    If P.MissedChatHandled Then
                        L.GroupHeading = DefaultTextStrings.MissedChats
                        L.GroupSort = 100000 + CInt(P.StartDate.TimeOfDay.TotalSeconds)
                    Else
                        L.GroupHeading = DefaultTextStrings.MissedChats & " (" & DefaultTextStrings.NotRead & ")"
                        L.GroupSort = 0 + CInt(P.StartDate.TimeOfDay.TotalSeconds)
                    End If

                    L.Refresh()
                    Exit For
                End If
            Next

        Catch
            SystemError("colPreviousChatsListView.RefreshChat", "")
        End Try

    End Sub

End Class
