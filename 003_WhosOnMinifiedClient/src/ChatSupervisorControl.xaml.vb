' A WPF user control that gives a supervisor a live view of one chatting visitor: name, site,
' location, status, sentiment, the last line, the listened chat lines and any survey answers.
' Callers set ThisChattingVisitor and call Update. Update snapshots the last listen line and
' sentiment score, appends new chat lines and rebuilds the survey when the full view is shown,
' then raises PropertyChanged so every binding re-reads. The control is its own DataContext, so
' its XAML binds straight to the read-only properties below. While TalkingToConnection is 0, an
' 800 ms DispatcherTimer keeps re-raising the status properties until a connection appears or the
' visitor is cleared.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports WhosOnClientCore

Public Class ChatSupervisorControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The visitor being shown. Most properties fall back to an empty string, zero or a default
    ''' brush while this is Nothing.
    ''' </summary>
    Public ThisChattingVisitor As clsChattingVisitor
    Public WhosOn As clsServer
    Public Removed As Boolean
    ''' <summary>
    ''' Backing field for UsingGrid. Assigning it directly skips the property setter, so no size
    ''' notifications are raised and no lines are filled.
    ''' </summary>
    Public blnUsingGrid As Boolean
    ''' <summary>
    ''' In grid mode, lines and survey are drawn only while this is True. Combined with UsingGrid,
    ''' it also lets BorderHeight size to content.
    ''' </summary>
    Public UsingGridViewingDetail As Boolean
    ''' <summary>
    ''' Ticks while the visitor has no talking connection. Only Update starts it; the tick handler
    ''' or switching to grid mode stops it.
    ''' </summary>
    Private ReadOnly WaitingTimer As DispatcherTimer
    ''' <summary>
    ''' Snapshot of LastListenLine taken in Update. LastChatLine and the status properties read this
    ''' copy, so they change only after the next Update.
    ''' </summary>
    Private LastLine As clsChatLine
    ''' <summary>
    ''' Snapshot of SentimentScore taken in Update. The three sentiment properties read only this
    ''' value.
    ''' </summary>
    Private CurrentSentimentScore As Integer
    ''' <summary>
    ''' Number of survey fields drawn by the last complete FillSurvey. It lets FillSurvey skip work
    ''' and also drives SurveyVisibility.
    ''' </summary>
    Dim intSurveyLinesAdded As Integer
    Dim blnInUpdate As Boolean

    Public Sub New()

        InitializeComponent()

        ' The timer stays stopped here; Update is the only place that starts it.
        WaitingTimer = New DispatcherTimer()
        AddHandler WaitingTimer.Tick, AddressOf WaitingTimer_Tick
        WaitingTimer.Interval = TimeSpan.FromMilliseconds(800)
        WaitingTimer.Stop()

        ' Binding to itself lets the XAML refer to Title, Status and the other properties by plain
        ' name.
        Me.DataContext = Me

    End Sub

    ''' <summary>
    ''' Refreshes the control from ThisChattingVisitor. Call it whenever the visitor's chat data has
    ''' changed.
    ''' </summary>
    Public Sub Update()

        Try

            If ThisChattingVisitor Is Nothing Then Return

            ' Returns at once if an Update is already in progress.
            If blnInUpdate = True Then Return
            blnInUpdate = True

            LastLine = ThisChattingVisitor.LastListenLine
            CurrentSentimentScore = ThisChattingVisitor.SentimentScore

            ' In plain grid view only the summary properties refresh. Lines keep their
            ' IsNewForListen flag, so they are drawn later, when detail is viewed or grid mode is
            ' left.
            If UsingGrid = False Or UsingGridViewingDetail = True Then
                FillLines()
                FillSurvey()
            End If

            ' An empty property name tells WPF that every property changed, so all bindings
            ' re-read in one pass.
            FirePropertyChanged("")

            ' Starting a timer that is already running has no effect, so repeated Updates are
            ' harmless.
            If ThisChattingVisitor.TalkingToConnection = 0 Then
                WaitingTimer.Start()
            End If

        Catch
            ' Errors are reported through SystemError and not rethrown, so a caller's loop over
            ' many controls continues.
            SystemError("ChatSupervisorControl.Update", "")
        Finally
            blnInUpdate = False
        End Try

    End Sub

    ''' <summary>
    ''' Switching mode notifies only the two size properties. Entering grid mode stops the waiting
    ''' timer; leaving it draws any lines and survey fields that built up meanwhile.
    ''' </summary>
    Property UsingGrid() As Boolean
        Get
            Return blnUsingGrid
        End Get
        Set(value As Boolean)

            If value = blnUsingGrid Then Return

            blnUsingGrid = value
            FirePropertyChanged("BorderWidth")
            FirePropertyChanged("BorderHeight")
            If blnUsingGrid = True Then
                WaitingTimer.Stop()
            Else
                FillLines()
                FillSurvey()
            End If

        End Set
    End Property

    ''' <summary>
    ''' The survey block appears only after FillSurvey has drawn at least one field.
    ''' </summary>
    Public ReadOnly Property SurveyVisibility() As Visibility
        Get

            If Not ThisChattingVisitor Is Nothing AndAlso intSurveyLinesAdded > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If

        End Get
    End Property

    Public ReadOnly Property BorderBackground() As SolidColorBrush
        Get
            Return MyTheme.SideViewBackground
        End Get
    End Property

    ''' <summary>
    ''' 0 with no visitor, 78 while TalkingToConnection is 0, NaN (auto size to content) for grid
    ''' detail, otherwise a fixed 360.
    ''' </summary>
    Public ReadOnly Property BorderHeight() As Double
        Get

            If ThisChattingVisitor Is Nothing Then
                Return 0
            ElseIf ThisChattingVisitor.TalkingToConnection = 0 Then
                Return 78
            ElseIf UsingGridViewingDetail = True And UsingGrid = True Then
                Return Double.NaN
            Else
                Return 360
            End If

        End Get

    End Property

    ''' <summary>
    ''' 300 for the card layout and 410 for the grid layout. The UsingGrid setter raises the change
    ''' for this property.
    ''' </summary>
    Public ReadOnly Property BorderWidth() As Double
        Get

            If UsingGrid = False Then
                Return 300
            Else
                Return 410
            End If

        End Get
    End Property


    Public ReadOnly Property Title() As String
        Get

            If ThisChattingVisitor Is Nothing = False Then
                Return ThisChattingVisitor.VisitorName
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Formatted with the current culture's long time pattern.
    ''' </summary>
    Public ReadOnly Property StartTime() As String
        Get

            If ThisChattingVisitor Is Nothing = False Then
                Return ThisChattingVisitor.StartDate.ToLongTimeString
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property LinesCount() As Integer
        Get

            If ThisChattingVisitor Is Nothing = False Then
                Return ThisChattingVisitor.ChatListenLines.Count
            Else
                Return 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' Flattens the last line to one row: each CR and LF becomes a space, so "Hi\r\nthere" becomes
    ''' "Hi  there". The text is then trimmed and prefixed with the operator or visitor name. Any
    ''' exception, for example from a missing Text, yields "".
    ''' </summary>
    Public ReadOnly Property LastChatLine() As String
        Get

            Try
                If LastLine IsNot Nothing Then

                    Dim NewText As String = LastLine.Text.Replace(vbLf, " ")
                    NewText = NewText.Replace(vbCr, " ")
                    If LastLine.IsOperator Then
                        Return LastLine.OperatorName & ": " & NewText.Trim
                    Else
                        Return LastLine.VisitorName & ": " & NewText.Trim
                    End If

                Else
                    Return ""
                End If

            Catch
                Return ""
            End Try

        End Get
    End Property

    Public ReadOnly Property Location() As String
        Get

            If ThisChattingVisitor Is Nothing = False Then
                Return ThisChattingVisitor.Location
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Gives "Country (City)", or just the country when the city is empty. An empty country gives
    ''' "" even when a city is known.
    ''' </summary>
    Public ReadOnly Property LocationGrid() As String
        Get

            Try

                If ThisChattingVisitor Is Nothing = False Then
                    If ThisChattingVisitor.LocationCountry.Length > 0 Then
                        Return ThisChattingVisitor.LocationCountry & IIf(ThisChattingVisitor.LocationCity.Length > 0, " (" & ThisChattingVisitor.LocationCity & ")", "").ToString
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If

            Catch
                Return ""
            End Try

        End Get
    End Property

    Public ReadOnly Property Site() As String
        Get

            If ThisChattingVisitor Is Nothing = False Then
                Return ThisChattingVisitor.SiteName
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Appends the waiting-for-response note when the chat is active and the snapshot line came
    ''' from the visitor. The combined condition stops before reading IsOperator when LastLine is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Status() As String
        Get

            Try

                If ThisChattingVisitor Is Nothing = False Then

                    Dim NewStatus As String = ThisChattingVisitor.ChatStatusDescription
                    If LastLine IsNot Nothing And ThisChattingVisitor.Chat.IsActive = True AndAlso LastLine.IsOperator = False Then
                        NewStatus = NewStatus & " (" & DefaultTextStrings.WaitingForResponse & ")"
                    End If
                    Return NewStatus

                Else
                    Return ""
                End If

            Catch
                Return ""
            End Try

        End Get
    End Property

    ''' <summary>
    ''' A decision tree for grid mode. An inactive chat that started shows either
    ''' waiting-for-wrap-up or its close time and duration; one that never started shows a missed
    ''' time. An active chat with no connection shows WaitedFor. Otherwise it shows the talking
    ''' operator's name, with auto-accept and waiting-for-response notes where they apply.
    ''' </summary>
    Public ReadOnly Property StatusGrid() As String
        Get

            Try

                If ThisChattingVisitor Is Nothing = False Then

                    If ThisChattingVisitor.Chat.IsActive = False Then

                        If ThisChattingVisitor.Chat.HasStartedChatting = True Then
                            If ThisChattingVisitor.Chat.IsWaitingForWrapUp Then
                                Return TextStrings.WaitingForWrapUp
                            Else
                                Return TextStrings.ClosedAt & " " & ThisChattingVisitor.Chat.DateFinished.ToShortTimeString & " " & TextStrings.ChattedFor & ": " & ThisChattingVisitor.Chat.Duration
                            End If
                        Else
                            Return TextStrings.MissedAt & " " & ThisChattingVisitor.Chat.DateFinished.ToShortTimeString
                        End If

                    Else

                        If ThisChattingVisitor.TalkingToConnection = 0 Then
                            Return ThisChattingVisitor.WaitedFor
                        Else
                            Dim NewStatus As String = ThisChattingVisitor.TalkingToName & IIf(ThisChattingVisitor.IsAutoAccepted, " (" & TextStrings.AutoAccept & ")", "").ToString
                            If LastLine IsNot Nothing And ThisChattingVisitor.Chat.IsActive = True AndAlso LastLine.IsOperator = False Then
                                NewStatus = NewStatus & " (" & DefaultTextStrings.WaitingForResponse & ")"
                            End If
                            Return NewStatus
                        End If

                    End If

                Else
                    Return ""
                End If

            Catch
                Return ""
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The waiting brush takes precedence whenever an active chat's snapshot line came from the
    ''' visitor. Otherwise the theme picks a colour from the visitor's state.
    ''' </summary>
    Public ReadOnly Property StatusColor() As SolidColorBrush
        Get

            If Not ThisChattingVisitor Is Nothing Then

                If LastLine IsNot Nothing And ThisChattingVisitor.Chat.IsActive = True AndAlso LastLine.IsOperator = False Then
                    Return MyTheme.ChattingVisitorBorderWaiting
                Else
                    Return MyTheme.ChattingVisitorStatusColor(ThisChattingVisitor)
                End If

            Else
                Return MyTheme.TextColorLighter
            End If

        End Get
    End Property

    ''' <summary>
    ''' A closed chat is greyed out. A connected chat shows finished-by-visitor first, then waiting,
    ''' then the normal tab border. An unconnected chat uses the theme's status colour.
    ''' </summary>
    Public ReadOnly Property StatusBorderColor() As SolidColorBrush
        Get

            If Not ThisChattingVisitor Is Nothing Then

                If ThisChattingVisitor.Chat.IsClosed Then
                    Return MyTheme.TextColorLighter
                ElseIf ThisChattingVisitor.TalkingToConnection > 0 Then
                    If ThisChattingVisitor.Chat.IsFinishedByVisitor = True Then
                        Return MyTheme.ChattingVisitorBorderClosed
                    ElseIf ThisChattingVisitor.Chat.IsWaitingForResponse Then
                        Return MyTheme.ChattingVisitorBorderWaiting
                    Else
                        Return MyTheme.ChatTabBorder
                    End If
                Else
                    Return MyTheme.ChattingVisitorStatusColor(ThisChattingVisitor)
                End If

            Else
                Return MyTheme.TextColorLighter
            End If

        End Get
    End Property

    ''' <summary>
    ''' Hidden for a score of 0 or exactly 50. For example, 30 shows with the negative brush and 70
    ''' with the positive one.
    ''' </summary>
    Public ReadOnly Property SentimentVisibility() As Visibility
        Get

            If CurrentSentimentScore <> 50 And CurrentSentimentScore > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If

        End Get
    End Property

    Public ReadOnly Property SentimentIcon() As String
        Get

            Return MyTheme.SentimentIcon(CurrentSentimentScore)

        End Get
    End Property

    ''' <summary>
    ''' 50 itself counts as positive, although SentimentVisibility hides the icon at that value.
    ''' </summary>
    Public ReadOnly Property SentimentColor() As SolidColorBrush
        Get

            If CurrentSentimentScore >= 50 Then
                Return MyTheme.SentimentPositive
            Else
                Return MyTheme.SentimentNegative
            End If

        End Get
    End Property

#Region "Lines"
    ''' <summary>
    ''' Walks every listen line on each call but draws only those flagged IsNewForListen, so each
    ''' line is appended once and the panel is never cleared. The panel's current ActualWidth is
    ''' passed to each new ChatLineControl. Transfer lines become separators, and the view scrolls
    ''' to the end only if something was added.
    ''' </summary>
    Private Sub FillLines()

        Dim NextLine As ChatLineControl
        Dim ThisLine As clsChatLine
        Dim Count As Integer
        Dim NewLinesAdded As Integer
        Dim AtEndOfChat As Boolean
        Dim ChatListenLinesLength As Double

        Try

            If ThisChattingVisitor Is Nothing Then Exit Sub

            NewLinesAdded = ThisChattingVisitor.ChatListenLines.Count
            ChatListenLinesLength = StackPanelChatLines.ActualWidth

            If NewLinesAdded > 0 Then
                For Count = 0 To NewLinesAdded - 1

                    Try
                        ThisLine = ThisChattingVisitor.ChatListenLines.Item(Count)
                    Catch
                        ' A line that cannot be read is skipped, and the loop carries on.
                        ThisLine = Nothing
                    End Try

                    If ThisLine IsNot Nothing Then
                        If ThisLine.IsNewForListen Then

                            ' The flag is cleared before the control is built, so a line that
                            ' fails to draw is not retried on later fills.
                            ThisLine.IsNewForListen = False

                            If ThisLine.IsTransferLine = False Then
                                NextLine = New ChatLineControl(ThisChattingVisitor, ChatListenLinesLength)
                                NextLine.IsListen = True
                                NextLine.ChatLine = ThisLine
                                StackPanelChatLines.Children.Add(NextLine)
                            Else
                                AddTransferLine(ThisLine)
                            End If

                            AtEndOfChat = True

                        End If
                    End If
                Next
            End If

            If AtEndOfChat Then
                ScrollViewerLines.ScrollToEnd()
            End If

        Catch
            SystemError("ChatSupervisorControl.FillLines", "")
        End Try

    End Sub

    Private Sub AddTransferLine(ThisChatLine As clsChatLine)
        Try

            AddSeparatorLine(ThisChatLine.Text)

        Catch
            SystemError("ChatSupervisorControl.AddTransferLine", "")
        End Try
    End Sub

    ''' <summary>
    ''' Draws a centred caption over a thin horizontal rule. The 1-pixel top border is the rule. The
    ''' -9 top margin lifts the text onto it, and the chat-coloured background hides the rule behind
    ''' the text.
    ''' </summary>
    Private Sub AddSeparatorLine(Text As String)

        Try

            Dim BorderInset As New Border
            Dim LineText As New TextBlock

            BorderInset.BorderThickness = New Thickness(0, 1, 0, 0)
            BorderInset.SnapsToDevicePixels = True
            BorderInset.BorderBrush = MyTheme.SeparatorLight
            BorderInset.Margin = New Thickness(0, 15, 0, 10)

            LineText.Text = Text
            LineText.FontSize = MyTheme.ChatFontSize - 1
            LineText.Padding = New Thickness(20, 0, 20, 0)
            LineText.HorizontalAlignment = HorizontalAlignment.Center
            LineText.Foreground = MyTheme.TextColorGray
            LineText.Background = MyTheme.ChatBackground
            LineText.Margin = New Thickness(0, -9, 0, 0)

            BorderInset.Child = LineText
            StackPanelChatLines.Children.Add(BorderInset)

        Catch
            SystemError("ChatSupervisorControl.AddSeparatorLine", "")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds all rows, but only when the field count has changed. A changed answer with the same
    ''' count is not redrawn. The count is stored only after the loop finishes, so a failure
    ''' part-way leaves it stale and the next call rebuilds.
    ''' </summary>
    Public Sub FillSurvey()

        Try

            Dim NewStackPanel As StackPanel
            Dim TextBlockQuestion As TextBlock
            Dim TextBoxAnswer As TextBox

            If ThisChattingVisitor Is Nothing Then Exit Sub

            If intSurveyLinesAdded = ThisChattingVisitor.ChatListenSurvey.Count Then Exit Sub

            StackSurvey.Children.Clear()

            Dim ThisSurvey As clsSurveyResult

            For Count = 0 To ThisChattingVisitor.ChatListenSurvey.Count - 1
                ThisSurvey = ThisChattingVisitor.ChatListenSurvey.Fields(Count)

                NewStackPanel = New StackPanel
                NewStackPanel.Orientation = Orientation.Horizontal
                NewStackPanel.Background = Brushes.Transparent

                TextBlockQuestion = New TextBlock
                TextBlockQuestion.Text = ThisSurvey.FieldName & ":"
                TextBlockQuestion.Width = 80
                TextBlockQuestion.Padding = New Thickness(0, 0, 5, 0)
                TextBlockQuestion.FontSize = MyTheme.ChatFontSize - 1
                TextBlockQuestion.FontFamily = MyTheme.TextFont
                TextBlockQuestion.Foreground = MyTheme.TextColorLighter
                NewStackPanel.Children.Add(TextBlockQuestion)

                ' A read-only, borderless TextBox, not a TextBlock, so the answer can be selected
                ' and copied while looking like plain text.
                TextBoxAnswer = New TextBox
                TextBoxAnswer.Text = ThisSurvey.FieldValue
                TextBoxAnswer.IsReadOnly = True
                TextBoxAnswer.FontFamily = MyTheme.TextFont
                TextBoxAnswer.FontSize = MyTheme.ChatFontSize - 1
                TextBoxAnswer.BorderThickness = New Thickness(0)
                TextBoxAnswer.Background = Brushes.Transparent
                TextBoxAnswer.FontWeight = FontWeights.DemiBold
                TextBoxAnswer.Foreground = MyTheme.TextColorLighter
                TextBoxAnswer.Margin = New Thickness(0)
                NewStackPanel.Children.Add(TextBoxAnswer)

                StackSurvey.Children.Add(NewStackPanel)
            Next

            intSurveyLinesAdded = ThisChattingVisitor.ChatListenSurvey.Count

        Catch
            SystemError("ChatSupervisorControl.FillSurvey", "")
        End Try

    End Sub

    ''' <summary>
    ''' Exceptions thrown by binding handlers are swallowed here, so a notification never interrupts
    ''' Update.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)

        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Re-raises the status text, colour and background each tick so their bindings re-read. The
    ''' timer stops once a connection is talking to the visitor, or when no visitor is set.
    ''' </summary>
    Public Sub WaitingTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            If ThisChattingVisitor Is Nothing = False Then
                FirePropertyChanged("Status")
                FirePropertyChanged("StatusColor")
                FirePropertyChanged("BorderBackground")
                If ThisChattingVisitor.TalkingToConnection > 0 Then
                    WaitingTimer.Stop()
                End If
            Else
                WaitingTimer.Stop()
            End If
        Catch
        End Try

    End Sub

End Class
