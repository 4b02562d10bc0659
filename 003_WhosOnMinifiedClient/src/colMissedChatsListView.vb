' The missed chats and call backs of MissedChatsControl, kept in step with WhosOn.MissedChats.
Imports System.Collections.ObjectModel
Imports WhosOnClientCore

''' <summary>
''' One clsMissedChatsListView per missed chat, found by ChatUID. MissedChatsControl groups the
''' view by GroupHeading and sorts it by GroupOrder, then GroupSort.
''' </summary>
Public Class colMissedChatsListView
    Inherits ObservableCollection(Of clsMissedChatsListView)

    ''' <summary>Rows that are call backs; Count, which includes them, gives all rows.</summary>
    Public ReadOnly Property CountCallbacks As Integer
        Get
            Return Me.Where(Function(L) L.WantsCallback).Count
        End Get
    End Property

    Public Sub Update(ByVal MissedChats As dctMissedChats)
        Try
            If MissedChats Is Nothing Then Exit Sub
            For Each M As clsChatMissed In MissedChats.Dictionary.Values
                UpdateChat(M)
            Next
            UpdateDeleted(MissedChats)
        Catch ex As Exception
            SystemError("colMissedChatsListView.Update", "")
        End Try
    End Sub

    Public Sub UpdateSingle(ByVal MissedChats As dctMissedChats, ByVal ThisMissedChat As clsChatMissed)
        Try
            If ThisMissedChat IsNot Nothing Then UpdateChat(ThisMissedChat)
            UpdateDeleted(MissedChats)
        Catch ex As Exception
            SystemError("colMissedChatsListView.UpdateSingle", "")
        End Try
    End Sub

    ''' <summary>Drops the rows whose chat is no longer among the missed chats.</summary>
    Public Sub UpdateDeleted(ByVal MissedChats As dctMissedChats)
        Try
            If MissedChats Is Nothing Then Exit Sub
            ' ToList, because rows are removed from the collection being searched.
            For Each L As clsMissedChatsListView In Me.Where(Function(R) MissedChats.MissedChatFromChatUID(R.ChatUID) Is Nothing).ToList
                Me.Remove(L)
            Next
        Catch ex As Exception
            SystemError("colMissedChatsListView.UpdateDeleted", "")
        End Try
    End Sub

    ''' <summary>An unknown UID is ignored.</summary>
    Public Sub DeleteChat(ByVal ChatUID As String)
        Dim L As clsMissedChatsListView = FindChat(ChatUID)
        If L IsNot Nothing Then Me.Remove(L)
    End Sub

    Private Function FindChat(ByVal ChatUID As String) As clsMissedChatsListView
        For Each L As clsMissedChatsListView In Me
            If L.ChatUID = ChatUID Then Return L
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the chat's row, adding one if none. Groups: call backs nobody has started (by their
    ''' time), then missed chats nobody has answered, then those someone has started to answer
    ''' or call back (both by when they were missed).
    ''' </summary>
    Private Sub UpdateChat(ByVal M As clsChatMissed)
        Dim L As clsMissedChatsListView = FindChat(M.ChatUID)
        Dim blnNew As Boolean = L Is Nothing
        If blnNew Then
            L = New clsMissedChatsListView
            L.ChatUID = M.ChatUID
        End If

        L.VisitorName = M.VisitorName
        L.Dated = M.Dated
        L.SiteName = If(M.Site Is Nothing, "", M.Site.SiteName)
        L.Department = M.DepartmentAndSkills
        L.Location = M.CountryAndCity
        L.EmailAddress = M.EmailAddress
        L.PhoneNumber = M.PhoneNumber
        L.MessageDigest = M.MessageDigest
        L.WantsCallback = M.WantsCallback
        L.CallbackTime = M.CallbackTime

        If M.ResponseStarted Or M.CallbackStarted Then
            L.StatusText = DefaultTextStrings.ResponseStarted & If(M.ResponseStartedBy.Length > 0, " (" & M.ResponseStartedBy & ")", "")
            L.StatusColor = MyTheme.ChattingVisitorBorderClosed
            L.GroupHeading = DefaultTextStrings.ResponseStarted
            L.GroupOrder = 2
            L.GroupSort = M.Dated
        ElseIf M.WantsCallback Then
            ' The call back is due from its time on; until then it waits.
            L.StatusText = If(M.CallbackTime <= Now, DefaultTextStrings.CallbackNow, DefaultTextStrings.CallbackWaiting)
            L.StatusColor = MyTheme.MyStatusBeRightBack
            L.GroupHeading = DefaultTextStrings.CallBacks
            L.GroupOrder = 0
            L.GroupSort = M.CallbackTime
        Else
            L.StatusText = DefaultTextStrings.NotResponsed
            L.StatusColor = MyTheme.MissedChatBackground
            L.GroupHeading = DefaultTextStrings.MissedChats
            L.GroupOrder = 1
            L.GroupSort = M.Dated
        End If

        ' Filled before it is added, so the row enters the collection complete.
        If blnNew Then Me.Add(L)
    End Sub

End Class
