' Builds the list of suggestions shown while an operator types into a chat, and defines the
' bindable item that each suggestion row displays. Update reads the chat's current typed text and
' the leading character picks which sources are searched: common messages and uploaded files for
' plain text, operators after "@", skills after "+", canned responses after "$" or "#" (or after "
' $" in the text), typed-in-full responses after "_", and on-demand fields after "<". Items found
' are added to this ObservableCollection, so a bound list view refreshes as they arrive. The last
' typed text and result are cached, so repeated calls with unchanged text do no work.
Imports System.Collections.ObjectModel
Imports WhosOnClientCore

Public Class colSuggestionsView
    Inherits ObservableCollection(Of clsSuggestionListView)

    ''' <summary>
    ''' Typed text seen by the previous Update call; compared first so unchanged text returns the
    ''' cached result without rebuilding the list.
    ''' </summary>
    Private strLastText As String = ""
    ''' <summary>
    ''' Result returned by the previous Update call, handed back again when the typed text has not
    ''' changed.
    ''' </summary>
    Private blnLastResult As Boolean

    ''' <summary>
    ''' Rebuilds the suggestions for the chat's typed text and returns True when at least one
    ''' suggestion was added. ThisSite may be Nothing, which disables the site filters below. Any
    ''' exception is reported through SystemError and gives False.
    ''' </summary>
    Public Function Update(ThisChat As WhosOnClientCore.clsChat, ThisSite As WhosOnClientCore.clsSite, Operators As WhosOnClientCore.dctConnectedUsers) As Boolean
        Try
            'New style suggestions, for operator to operator messages and canned responses, as well as getting suggestions from commonly used messages 

            If ThisChat Is Nothing Then
                ' With no chat, the cache is reset so the next real chat always rebuilds.
                blnLastResult = False
                strLastText = ""
                Update = False
                Exit Function
            End If

            ' The cache check comes before Clear, so when the text is unchanged the items already
            ' in the list are left in place along with the old result.
            If strLastText = ThisChat.CurrentOperatorTypedText Then
                'no point updating, just reuse old result
                Update = blnLastResult
                Exit Function
            Else
                strLastText = ThisChat.CurrentOperatorTypedText
            End If

            ' Cleared before the length check, so text shorter than three characters leaves an
            ' empty list. For example, "@j" gives intLen 2 and returns False with no items.
            Me.Clear()
            Dim AddedSuggestion As Boolean
            Dim intLen As Integer = ThisChat.CurrentOperatorTypedText.Length

            If intLen < 3 Then
                blnLastResult = False
                Return False
            End If

            ' The first character selects the mode. With three or more characters already
            ' required, Substring(0, 1) cannot fail here.
            Dim strFirstChar As String = ThisChat.CurrentOperatorTypedText.Substring(0, 1)

            ' Stays empty when there is no site; an empty key lets every file and canned response
            ' pass the site checks further down.
            Dim strSiteKey As String = ""
            If ThisSite IsNot Nothing Then strSiteKey = ThisSite.SiteKey

            ' Only text that starts with none of the six prefix characters is treated as an
            ' ordinary message that may match common messages or file names.
            If strFirstChar <> "@" And strFirstChar <> "$" And strFirstChar <> "#" And strFirstChar <> "+" And strFirstChar <> "_" And strFirstChar <> "<" Then
                'may be a message starting the same way - show some commonly typed messages, if enabled
                If ShowSuggestions Then
                    If ThisChat.Suggestions IsNot Nothing Then
                        For Each message As String In ThisChat.Suggestions
                            Dim SuggestionItem As New clsSuggestionListView
                            SuggestionItem.Suggestion = message
                            Add(SuggestionItem)
                            AddedSuggestion = True
                        Next
                    End If
                End If

                'and file sends
                Dim blnFileSendEnabled As Boolean
                ' Without a site there is no setting to disable file sending, so it defaults to
                ' enabled.
                If ThisSite IsNot Nothing Then
                    blnFileSendEnabled = Not ThisSite.ChatDisableFileSend
                Else
                    blnFileSendEnabled = True
                End If

                If blnFileSendEnabled Then
                    If ThisServer.UserUploadedFiles.Count > 0 Then
                        For Each File As clsUserUploadedFile In ThisServer.UserUploadedFiles.List
                            ' The file name must be strictly longer than the typed text, so a name
                            ' exactly equal to the typed text is not offered.
                            If File.FileName.Length > intLen Then
                                ' Prefix match of the first intLen characters, ignoring case. For
                                ' example, typed "rep" gives intLen 3, Mid("Report.pdf", 1, 3) =
                                ' "Rep", which matches.
                                If String.Equals(Mid(File.FileName, 1, intLen), ThisChat.CurrentOperatorTypedText, StringComparison.OrdinalIgnoreCase) Then
                                    ' The file is kept when its site key matches this chat's site,
                                    ' when there is no site, or when the file's site key is 0.
                                    If File.SiteKey.ToString = strSiteKey Or strSiteKey.Length = 0 Or File.SiteKey = 0 Then
                                        'strangely, .net regards German esset (eszet) as equivalent to double s (ss).
                                        'using OrdinalIgnoreCase here ignores this so we don't get a false match when entering dollars which get translated into ss
                                        Dim SuggestionItem As New clsSuggestionListView
                                        SuggestionItem.Suggestion = File.FileName
                                        SuggestionItem.ActionText = DefaultTextStrings.SendFile & ":"
                                        SuggestionItem.ActionButtonVisible = False
                                        ' The hashed name is what ActionButtonTag returns for a
                                        ' file item, identifying the file to send.
                                        SuggestionItem.HashedFileName = File.HashedFileName
                                        SuggestionItem.IsFile = True
                                        Me.Add(SuggestionItem)
                                        AddedSuggestion = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' Reused by each section below. If the operator section is skipped, it stays empty
            ' until the skill section resets it.
            Dim strSearchText As String = "" 'the portion of the entered text we will search for

            'first, operator to operator chat
            If MyConnectedUser.Rights.CanOperatorToOperatorChat And ThisChat.IsOtherOperator = False And ThisChat.IsPrevious = False Then
                ' "@" makes the whole remaining text the name search. For example, "@jo" gives
                ' "jo".
                If strFirstChar = "@" Then
                    'entire message is the search text
                    strSearchText = Mid(ThisChat.CurrentOperatorTypedText, 2)
                Else 'if we have an @ with a space before it somewhere in the text treat the rest of the text from there as a search
                    ' Otherwise a " @" anywhere in the text starts a search for the rest of the
                    ' text. For example, "hi @bob" has " @" at index 2, so Substring(4) gives
                    ' "bob". A leading "@" with no space before it is handled only by the branch
                    ' above.
                    Dim intLocationOfAt As Integer = ThisChat.CurrentOperatorTypedText.IndexOf(" @")
                    If intLocationOfAt <> -1 Then
                        strSearchText = ThisChat.CurrentOperatorTypedText.Substring(intLocationOfAt + 2)
                    End If
                End If

                ' At least two characters are needed. For example, "@j" never gets here, and "@jo"
                ' searches "jo".
                If strSearchText.Length >= 2 Then
                    For Each ThisUser As clsConnectedUser In Operators.Dictionary.Values
                        If Not ThisUser.Rights.Invisible Then 'we have to check users currently invisible - we no longer get them as they go invisible - so we get them when they change status for the first time while we are invisible ourself
                            ' Skips the operator's own connection so they are never offered
                            ' themselves.
                            If ThisUser.Connection <> MyConnectedUser.MyConnection Then
                                If ThisUser.Contains(strSearchText, True) Then
                                    'add to the top of the list
                                    Dim SuggestionItem As New clsSuggestionListView
                                    ' The row text is full name, status in brackets, and
                                    ' department and skills after " - " when there are any.
                                    SuggestionItem.Suggestion = ThisUser.FullName & " (" & ThisUser.StatusText & ")" & IIf(ThisUser.DepartmentAndSkills.Length > 0, " - " & ThisUser.DepartmentAndSkills, "").ToString
                                    SuggestionItem.ActionText = DefaultTextStrings.TransferTo & ":"
                                    ' Setting the connection number makes
                                    ' ActionTransferButtonVisibility show when it is above 0.
                                    ' Because no SkillID and no IsFile are set, ActionButtonTag
                                    ' returns this number as a string.
                                    SuggestionItem.OperatorConnection = ThisUser.Connection
                                    SuggestionItem.ActionButtonVisible = True
                                    ' Each match is inserted at index 0, so operators appear above
                                    ' the common messages and files, in reverse of dictionary
                                    ' order.
                                    Me.Insert(0, SuggestionItem)
                                    AddedSuggestion = True
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            'skills (we just have + here which is weird)
            If MyConnectedUser.Rights.CanOperatorToOperatorChat And ThisChat.IsOtherOperator = False And ThisChat.IsPrevious = False Then
                ' Skill search is entered only by a leading "+". Unlike "@", there is no mid-text
                ' form. For example, "+sales" searches "sales".
                If strFirstChar = "+" Then
                    'entire message is the search text
                    strSearchText = Mid(ThisChat.CurrentOperatorTypedText, 2)
                Else
                    strSearchText = ""
                End If

                If strSearchText.Length >= 2 Then
                    For Each ThisSkill As clsSkill In Skills.Dictionary.Values
                        Dim strDepartmentDotSkill As String = ""
                        If ThisSkill.Contains(strSearchText) Then
                            ' A skill whose parent exists and is not the root is shown as "Parent
                            ' - skill". Otherwise the skill's own detailed name is used alone.
                            If ThisSkill.Parent IsNot Nothing Then
                                If Not ThisSkill.Parent.IsRoot Then
                                    strDepartmentDotSkill = ThisSkill.Parent.Name & " - " & ThisSkill.NameAndCountsDetailed
                                Else
                                    strDepartmentDotSkill = ThisSkill.NameAndCountsDetailed
                                End If
                            Else
                                strDepartmentDotSkill = ThisSkill.NameAndCountsDetailed
                            End If
                            'add to the top of the list
                            Dim SuggestionItem As New clsSuggestionListView
                            SuggestionItem.Suggestion = strDepartmentDotSkill
                            SuggestionItem.ActionText = DefaultTextStrings.TransferTo & " " & DefaultTextStrings.Skill & ":"
                            ' A non-empty SkillID makes ActionButtonText return the transfer text
                            ' and ActionButtonTag return this ID.
                            SuggestionItem.SkillID = ThisSkill.ID
                            SuggestionItem.ActionButtonVisible = True
                            ' Inserted at index 0 after the operator pass, so skill matches end up
                            ' above operator matches.
                            Me.Insert(0, SuggestionItem)
                            AddedSuggestion = True
                        End If
                    Next
                End If
            End If

            'canned responses
            If strFirstChar = "$" Or strFirstChar = "#" Then
                ' Both "$" and "#" use the rest of the text as a keyword search. For example,
                ' "$abc" gives "abc".
                strSearchText = Mid(ThisChat.CurrentOperatorTypedText, 2)
            Else 'find a dollar preceded by a space somewhere in the text
                ' Otherwise " $" inside the text starts the search. For example, "see $ref" has "
                ' $" at index 3, so Substring(5) gives "ref".
                Dim intLocationOfDollar As Integer = ThisChat.CurrentOperatorTypedText.IndexOf(" $")
                If intLocationOfDollar <> -1 Then
                    strSearchText = ThisChat.CurrentOperatorTypedText.Substring(intLocationOfDollar + 2)
                Else
                    strSearchText = ""
                End If
            End If

            ' More than two characters are required here, so "$ab" (search "ab") adds nothing,
            ' while "$abc" does.
            If strSearchText.Length > 2 Then
                Dim cannedList As List(Of clsCannedResponse) = CannedResponses.ListContainingKeywordsBeginningWith(strSearchText)
                If cannedList IsNot Nothing Then
                    For Each canned In cannedList
                        ' A response is kept when it is available for this site, or when there is
                        ' no site at all.
                        If canned.AvailableForSite(strSiteKey) Or strSiteKey.Length = 0 Then
                            Dim SuggestionItem As New clsSuggestionListView
                            SuggestionItem.Suggestion = canned.Response
                            SuggestionItem.ActionText = DefaultTextStrings.CannedResponse & ":"
                            SuggestionItem.ActionButtonVisible = False
                            ' Canned responses are appended after any file and common-message
                            ' items, below anything inserted at the top.
                            Me.Add(SuggestionItem)
                            AddedSuggestion = True
                        End If
                    Next
                End If
            End If

            'responses which must be typed in full
            If strFirstChar = "_" Then
                ' "_" responses are looked up with ListStartingWith, passing the prefix character
                ' as well as the search text, rather than by keyword.
                strSearchText = Mid(ThisChat.CurrentOperatorTypedText, 2)

                ' As with "$", more than two characters are needed after the prefix. For example,
                ' "_abc" searches "abc".
                If strSearchText.Length > 2 Then
                    Dim cannedList As List(Of clsCannedResponse) = CannedResponses.ListStartingWith(strFirstChar, strSearchText)
                    For Each canned In cannedList
                        If canned.AvailableForSite(strSiteKey) Or strSiteKey.Length = 0 Then
                            Dim SuggestionItem As New clsSuggestionListView
                            SuggestionItem.Suggestion = canned.Response
                            SuggestionItem.ActionText = DefaultTextStrings.CannedResponse & ":"
                            SuggestionItem.ActionButtonVisible = False
                            Me.Add(SuggestionItem)
                            AddedSuggestion = True
                        End If
                    Next
                End If
            End If

            'lastly on-demand field requests
            If strFirstChar = "<" Then
                ' On-demand field requests are only offered in a live chat with a visitor, and
                ' only when the site has them enabled.
                If Not ThisChat.IsOtherOperator And ThisChat.IsPrevious = False Then
                    If ThisSite IsNot Nothing Then
                        If ThisSite.ChatOnDemandFieldsEnabled Then
                            strSearchText = Mid(ThisChat.CurrentOperatorTypedText, 2)

                            ' Only two characters are needed after "<", a lower threshold than the
                            ' other modes. For example, "<em" searches "em".
                            If strSearchText.Length > 1 Then
                                For Each field As clsChatSurveyField In ThisSite.ChatOnDemandFields
                                    If field.Enabled Then
                                        ' Matches anywhere in the field name, ignoring case, and
                                        ' the suggestion wraps the name in angle brackets.
                                        If field.FieldName.IndexOf(strSearchText, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                            Dim SuggestionItem As New clsSuggestionListView
                                            SuggestionItem.Suggestion = "<" & field.FieldName & ">"
                                            SuggestionItem.ActionText = DefaultTextStrings.RequestField & ":"
                                            SuggestionItem.ActionButtonVisible = False
                                            Me.Add(SuggestionItem)
                                            AddedSuggestion = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If

            ' Cached together with strLastText so an unchanged next call returns the same answer.
            blnLastResult = AddedSuggestion
            Update = AddedSuggestion
        Catch
            SystemError("colSuggestionsView.Update", "")
            Update = False
        End Try
    End Function

    Public ReadOnly Property SuggestionsAvailable As Boolean
        Get
            ' True whenever the list holds any items, including items left from an earlier call
            ' when the typed text has not changed.
            If Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class

''' <summary>
''' Data for one suggestion row. Setters raise PropertyChanged only when the value actually changes,
''' and several derived read-only properties turn the stored fields into visibility values and
''' button text for binding.
''' </summary>
Public Class clsSuggestionListView
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Starts as "" rather than Nothing, so the comparison in the setter and the string uses stay
    ''' defined.
    ''' </summary>
    Private strSuggestion As String = "" 'the actual message to be sent
    Private strActionText As String = "" 'text as to what will happen for an operator @message
    Private strHashedFileName As String = ""
    ''' <summary>
    ''' The operator connection for a transfer suggestion; 0 means none, which hides the transfer
    ''' button.
    ''' </summary>
    Private intOperator As Integer
    ''' <summary>
    ''' Empty means the item is not a skill; ActionButtonText and ActionButtonTag test its length.
    ''' </summary>
    Private strSkillID As String = ""
    Private blnIsFile As Boolean
    Private blnIsSelected As Boolean 'for white border
    Private blnActionButtonVisible As Boolean
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property Selected As Boolean
        Get
            Return blnIsSelected
        End Get
        Set(value As Boolean)
            ' Raises a change for SelectedVisibility, the property bound for the border, rather
            ' than for Selected itself.
            If value <> blnIsSelected Then
                blnIsSelected = value
                FirePropertyChanged("SelectedVisibility")
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedVisibility As Windows.Visibility
        Get
            If blnIsSelected Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property Suggestion As String
        Get
            Return strSuggestion
        End Get
        Set(value As String)
            If value <> strSuggestion Then
                strSuggestion = value
                FirePropertyChanged("Suggestion")
            End If
        End Set
    End Property

    Public Property IsFile As Boolean
        Get
            Return blnIsFile
        End Get
        Set(value As Boolean)
            If value <> blnIsFile Then
                blnIsFile = value
                ' The button text depends on IsFile, so that is the name raised.
                FirePropertyChanged("ActionButtonText")
            End If
        End Set
    End Property

    Public Property HashedFileName As String
        Get
            Return strHashedFileName
        End Get
        Set(value As String)
            ' Setting this raises no change notification.
            strHashedFileName = value
        End Set
    End Property

    Public Property ActionText As String
        Get
            Return strActionText
        End Get
        Set(value As String)
            If value <> strActionText Then
                strActionText = value
                FirePropertyChanged("ActionText")
                ' ActionTextVisibility is derived from the action text, so it is raised too,
                ' letting an empty text collapse the label.
                FirePropertyChanged("ActionTextVisibility")
            End If
        End Set
    End Property

    Public Property ActionButtonVisible As Boolean
        Get
            Return blnActionButtonVisible
        End Get
        Set(value As Boolean)
            If value <> blnActionButtonVisible Then
                blnActionButtonVisible = value
                FirePropertyChanged("ActionButtonVisibility")
            End If
        End Set
    End Property

    ''' <summary>
    ''' File items read as send file, skill items (non-empty SkillID) as transfer, and everything
    ''' else as get assistance.
    ''' </summary>
    Public ReadOnly Property ActionButtonText As String
        Get
            If blnIsFile = False Then
                If strSkillID.Length = 0 Then
                    Return DefaultTextStrings.GetAssistance
                Else
                    Return DefaultTextStrings.TransferTo
                End If
            Else
                Return DefaultTextStrings.SendFile
            End If
        End Get
    End Property

    ''' <summary>
    ''' Setting this raises no change notification, so ActionTransferButtonVisibility and
    ''' ActionButtonTag are read at their current values only when bindings next fetch them.
    ''' </summary>
    Public Property OperatorConnection As Integer
        Get
            Return intOperator
        End Get
        Set(value As Integer)
            intOperator = value
        End Set
    End Property

    Public Property SkillID As String
        Get
            Return strSkillID
        End Get
        Set(value As String)
            ' Setting this raises no change notification.
            strSkillID = value
        End Set
    End Property

    ''' <summary>
    ''' Identifies what the action button acts on, in the same order as ActionButtonText: the hashed
    ''' file name for a file, the skill ID for a skill, and otherwise the operator connection as
    ''' text (for example, connection 12 gives "12").
    ''' </summary>
    Public ReadOnly Property ActionButtonTag As String
        Get
            If blnIsFile = False Then
                If strSkillID.Length > 0 Then
                    Return strSkillID
                Else
                    Return intOperator.ToString()
                End If
            Else
                Return strHashedFileName
            End If
        End Get
    End Property

    Public ReadOnly Property ActionTextVisibility As Windows.Visibility
        Get
            If strActionText.Length > 0 Then Return Windows.Visibility.Visible Else Return Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property ActionButtonVisibility As Windows.Visibility
        Get
            If blnActionButtonVisible Then Return Windows.Visibility.Visible Else Return Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property ActionTransferButtonVisibility As Windows.Visibility
        Get
            If intOperator > 0 Then Return Windows.Visibility.Visible Else Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Any exception thrown by a handler is swallowed, so a failing binding cannot break a property
    ''' setter.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

End Class
