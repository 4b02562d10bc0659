' Renders one visitor's chat into a vertical panel inside a scroll viewer and manages the wrap-up
' form shown below it. Fill builds the panel from every chat line. FillNewLines later appends
' lines flagged IsNew and refreshes lines flagged IsUpdated. FillPreviousOperatorLines inserts
' earlier operator lines at the top. Date-change, finish and transfer lines become separator
' borders between the line controls. A read receipt sits after the last operator line and follows
' the server's read event, while mouse and focus activity report the chat as read. The wrap-up
' form lives in BorderWrapup, and once a value is picked FillWrapUpComplete swaps it for a
' summary.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ChatLinesControl
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Backing field for Visible. It is changed only through the Visible setter, which also raises
    ''' StackPanelVisibility.
    ''' </summary>
    Private blnVisible As Boolean
    ''' <summary>
    ''' The visitor whose Chat supplies the lines, the wrap-up settings and the read state. It is
    ''' fixed at construction.
    ''' </summary>
    Private ReadOnly ThisChattingVisitor As WhosOnClientCore.clsChattingVisitor
    ''' <summary>
    ''' Used only in FillWrapUpComplete, to send the wrap-up for a closed chat. If it is not
    ''' assigned, that call fails inside the Try and is reported through SystemError.
    ''' </summary>
    Public WhosOn As WhosOnClientCore.clsServer
    ''' <summary>
    ''' Created in the "list" wrap-up case and read back by WrapUpComboClick.
    ''' </summary>
    Private WrapUpCombo As ComboBox
    Private WrapUpLink As Documents.Hyperlink
    ''' <summary>
    ''' Guards FillWrapUp against building the form twice and drives WrapupVisibility. Clear resets
    ''' it to False.
    ''' </summary>
    Private WrapUpAdded As Boolean
    ''' <summary>
    ''' These styles are looked up once per instance at construction. FindResource throws if a key
    ''' is missing, so construction fails in that case.
    ''' </summary>
    Private ReadOnly WrapUpLinkStyle As Style = Application.Current.FindResource("ChatHyperlink")
    Private ReadOnly WrapUpButtonStyle As Style = Application.Current.FindResource("ThemeButton")
    Private ReadOnly WrapUpComboStyle As Style = Application.Current.FindResource("ThemeComboBox")
    ''' <summary>
    ''' The preview control and its line are created only in Fill, so ShowPreview returns early
    ''' until Fill has run.
    ''' </summary>
    Private PreviewLineControl As ChatLineControl
    Private PreviewLine As WhosOnClientCore.clsChatLine
    ''' <summary>
    ''' The panel's ActualWidth, captured at each fill and passed to every new ChatLineControl. It
    ''' is 0 if the panel has not been laid out yet.
    ''' </summary>
    Private SPWidth As Double
    ''' <summary>
    ''' The read-receipt control currently in the panel. InsertRead replaces it, and it stays
    ''' Nothing until some operator line has a control.
    ''' </summary>
    Public Read As Read

    Public Sub New(ByVal ForChattingVisitor As WhosOnClientCore.clsChattingVisitor)
        InitializeComponent()
        ThisChattingVisitor = ForChattingVisitor
        DataContext = Me
        ' Each instance subscribes to the shared server event while it is loaded.
        AddHandler Loaded, Sub()
                               ' Removing before adding means a control that is loaded more than
                               ' once never holds two subscriptions. Two subscriptions would run
                               ' the handler twice per event.
                               RemoveHandler WhosOnClientCore.Globals.ThisServer.ReadRecieved, AddressOf OnReadRecieved
                               AddHandler WhosOnClientCore.Globals.ThisServer.ReadRecieved, AddressOf OnReadRecieved
                               ' Runs the handler once on load, so the receipt catches up with a
                               ' read state that changed while the control was unloaded.
                               OnReadRecieved(Me, "")
                           End Sub
        ' Unsubscribing on unload stops the shared server from keeping a reference to this control
        ' and calling it.
        AddHandler Unloaded, Sub() RemoveHandler WhosOnClientCore.Globals.ThisServer.ReadRecieved, AddressOf OnReadRecieved
    End Sub
    ''' <summary>
    ''' The chatId argument is ignored, so every loaded instance re-checks its own chat's
    ''' HasBeenRead on each event. The receipt is only ever switched to read here, never back.
    ''' </summary>
    Private Sub OnReadRecieved(sender As Object, chatId As String)
        ' Invoke runs the check on the control's UI thread, whatever thread raised the event, and
        ' the raising thread waits until it finishes.
        Dispatcher.Invoke(Sub()
                              If Not Read Is Nothing Then
                                  If ThisChattingVisitor.Chat.HasBeenRead Then
                                      Read.SetAsRead(True)
                                  End If
                              End If
                          End Sub)
    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#Region "Wraup"
    ''' <summary>
    ''' Empties the line panel and hides the wrap-up area through the flag and WrapupVisibility. It
    ''' does not touch BorderWrapup's child, the preview objects or the Read field.
    ''' </summary>
    Public Sub Clear()
        Try
            WrapUpAdded = False
            StackPanelChat.Children.Clear()
            FirePropertyChanged("WrapupVisibility")
        Catch 'ignore error
        End Try
    End Sub

    ''' <summary>
    ''' Bound from XAML through DataContext = Me. FirePropertyChanged("WrapupVisibility") must
    ''' follow every change to WrapUpAdded for the binding to update.
    ''' </summary>
    Public ReadOnly Property WrapupVisibility As Windows.Visibility
        Get
            If WrapUpAdded Then Return Windows.Visibility.Visible
            Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' These scroll helpers act on the viewer that wraps StackPanelChat.
    ''' </summary>
    Public Sub ScrollToEnd()
        ScrollViewerChat.ScrollToEnd()
    End Sub

    Public Sub ScrollToStart()
        ScrollViewerChat.ScrollToHome()
    End Sub

    Public Sub PageUp()
        ScrollViewerChat.PageUp()
    End Sub

    Public Sub PageDown()
        ScrollViewerChat.PageDown()
    End Sub

    Public ReadOnly Property VerticalOffset As Double
        Get
            Return ScrollViewerChat.VerticalOffset
        End Get
    End Property

    ''' <summary>
    ''' Appends to the panel without clearing it, so a rebuild needs Clear first. It also creates
    ''' the preview objects that ShowPreview relies on.
    ''' </summary>
    Public Sub Fill()
        Try
            SPWidth = StackPanelChat.ActualWidth
            PreviewLineControl = New ChatLineControl(ThisChattingVisitor, SPWidth)
            PreviewLineControl.IsPreview = True
            ' The preview line is stamped with the visitor's CurrentTime once and reused;
            ' ShowPreview changes only its Text.
            PreviewLine = New WhosOnClientCore.clsChatLine(ThisChattingVisitor.CurrentTime)
            PreviewLineControl.ChatLine = PreviewLine
            For Linei = 0 To ThisChattingVisitor.Chat.ChatLines.Count - 1
                Dim ThisChatLine = ThisChattingVisitor.Chat.ChatLines(Linei)
                ' Clearing IsNew here stops FillNewLines from adding the same line a second time.
                ThisChatLine.IsNew = False

                ' Transfer lines become a separator with their text. Finish lines become a
                ' separator with a time. Any other line gets a ChatLineControl.
                If ThisChatLine.IsTransferLine = False Then
                    If ThisChatLine.IsFinish = False Then
                        'If not first line, then check if need to add a date change line
                        If Linei > 0 Then
                            ' Compares calendar dates only, against the previous chat line of any
                            ' kind. A line just after midnight following one just before it gets a
                            ' date separator. The first line never gets one.
                            If DateTime.Compare(ThisChatLine.Dated.Date, ThisChattingVisitor.Chat.ChatLines(Linei - 1).Dated.Date) <> 0 Then
                                AddDateChangeLine(ThisChatLine)
                            End If
                        End If
                        Dim ThisChatLineControl As New ChatLineControl(ThisChattingVisitor, SPWidth)
                        ThisChatLineControl.ChatLine = ThisChatLine
                        StackPanelChat.Children.Add(ThisChatLineControl)
                    Else
                        AddFinishLine(ThisChatLine)
                    End If
                Else
                    AddTransferLine(ThisChatLine)
                End If
            Next
            ' The lowercased Show setting skips the wrap-up when it is "session start". FillWrapUp
            ' applies its own further conditions.
            If ThisChattingVisitor.Chat.WrapUp.Show.ToLower <> "session start" Then FillWrapUp()
            ' Until this runs, StackPanelVisibility is Hidden rather than Collapsed, so the panel
            ' still takes part in layout and has a width.
            Visible = True
        Catch
            ' Controls added before a failure stay in the panel.
            Globals.SystemError("ChatLinesControl.Fill", "")
        End Try
    End Sub
    Public Sub InsertRead()
        ' read receipt
        Try
            If Not Read Is Nothing Then
                StackPanelChat.Children.Remove(Read)
            End If
            ' The last operator line is taken from the chat data, not from the panel.
            Dim lastOperatorMessage As WhosOnClientCore.clsChatLine = ThisChattingVisitor.Chat.ChatLines.LastOrDefault(Function(x) x.IsOperator)
            If lastOperatorMessage Is Nothing Then Exit Sub
            Dim ReadIndex As Integer = -1
            ' The loop keeps the last match. It compares by reference, so only a control bound to
            ' that exact line object counts.
            For Childi = 0 To StackPanelChat.Children.Count - 1
                Dim ThisChatLineControl = TryCast(StackPanelChat.Children(Childi), ChatLineControl)
                If Not ThisChatLineControl Is Nothing AndAlso ThisChatLineControl.ChatLine Is lastOperatorMessage Then ReadIndex = Childi
            Next
            ' If the operator line has no control yet, no receipt is added. Read then still points
            ' at the control that was just removed.
            If ReadIndex < 0 Then Exit Sub
            ' For example, if the operator line's control is at index 4, the receipt goes to index
            ' 5, ahead of any later visitor lines.
            Dim ReadControl As New Read With {
               .HorizontalAlignment = HorizontalAlignment.Right,
               .HorizontalContentAlignment = HorizontalAlignment.Right,
               .Width = 100,
               .Margin = New Thickness(0, 0, 15, 0)
            }
            ' Sets the starting state from HasBeenRead; later changes arrive through
            ' OnReadRecieved.
            ReadControl.SetAsRead(ThisChattingVisitor.Chat.HasBeenRead)
            Me.Read = ReadControl
            ' The old receipt was removed above, so at most one Read control is in the panel. The
            ' position comes from the operator line's control index in the panel, plus one.
            StackPanelChat.Children.Insert(ReadIndex + 1, Me.Read)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Works incrementally. It refreshes changed lines, appends new ones and then rebuilds the read
    ''' receipt.
    ''' </summary>
    Public Sub FillNewLines()
        Try
            ' A missing visitor, chat or line list makes the method return without changes.
            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ThisChattingVisitor.Chat Is Nothing Then Exit Sub
            If ThisChattingVisitor.Chat.ChatLines Is Nothing Then Exit Sub
            SPWidth = StackPanelChat.ActualWidth

            Dim Linei, ControlIndex As Integer
            For Linei = 0 To ThisChattingVisitor.Chat.ChatLines.Count - 1
                Dim ThisChatLine = ThisChattingVisitor.Chat.ChatLines(Linei)

                ' Refreshes every control bound to the updated line, which may be none. The flag
                ' is then cleared, so each update causes only one refresh.
                If ThisChatLine.IsUpdated Then
                    For ControlIndex = 0 To StackPanelChat.Children.Count - 1
                        Dim ThisChatLineControl = TryCast(StackPanelChat.Children(ControlIndex), ChatLineControl)
                        If Not ThisChatLineControl Is Nothing AndAlso ThisChatLineControl.ChatLine Is ThisChatLine Then
                            ThisChatLineControl.Refresh()
                        End If
                    Next
                    ThisChatLine.IsUpdated = False
                End If

                ' Same per-kind handling as Fill. New lines are always appended at the end of the
                ' panel.
                If ThisChatLine.IsNew Then
                    ThisChatLine.IsNew = False
                    If ThisChatLine.IsTransferLine = False Then
                        If ThisChatLine.IsFinish = False Then
                            'If not first line, then check if need to add a date change line
                            If Linei > 0 Then
                                If DateTime.Compare(ThisChatLine.Dated.Date, ThisChattingVisitor.Chat.ChatLines(Linei - 1).Dated.Date) <> 0 Then
                                    AddDateChangeLine(ThisChatLine)
                                End If
                            End If
                            Dim ThisChatLineControl As New ChatLineControl(ThisChattingVisitor, SPWidth)
                            ThisChatLineControl.ChatLine = ThisChatLine
                            StackPanelChat.Children.Add(ThisChatLineControl)
                        Else
                            AddFinishLine(ThisChatLine)
                        End If
                    Else
                        AddTransferLine(ThisChatLine)
                    End If

                End If
            Next
            ' Runs on every call, even when nothing was new, so the receipt follows the latest
            ' operator line.
            InsertRead()
        Catch
            Globals.SystemError("ChatLinesControl.FillNewLines", "")
        End Try
    End Sub

    ''' <summary>
    ''' Hides the copy box on every line control. Separators and other non-line children are skipped
    ''' by TryCast.
    ''' </summary>
    Public Sub CloseCopyPopups()
        Try
            Dim Childi As Integer
            For Childi = 0 To StackPanelChat.Children.Count - 1
                Dim ThisChatLineControl = TryCast(StackPanelChat.Children(Childi), ChatLineControl)
                If Not ThisChatLineControl Is Nothing AndAlso ThisChatLineControl.CopyBoxVisible Then
                    ThisChatLineControl.CopyBoxVisible = False
                End If
            Next
        Catch 'ignore error
        End Try
    End Sub

    ''' <summary>
    ''' Inserts new previous-operator lines at the top of the panel, in chat order. InsertAt starts
    ''' at 0 and grows with each inserted element. For example, two lines where the second starts a
    ''' new day end up as line, separator, line at indexes 0, 1 and 2.
    ''' </summary>
    Public Sub FillPreviousOperatorLines() 'For additional previous operators
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub
            SPWidth = StackPanelChat.ActualWidth
            'Add only operator lines from existing chat lines
            Dim InsertAt As Integer
            For Linei = 0 To ThisChattingVisitor.Chat.ChatLines.Count - 1
                Dim ThisChatLine = ThisChattingVisitor.Chat.ChatLines(Linei)
                ' And evaluates both flags. Only lines that are both previous-operator lines and
                ' still new are inserted.
                If ThisChatLine.IsPreviousOperatorLine And ThisChatLine.IsNew Then
                    ThisChatLine.IsNew = False
                    'If not first line, then check if need to add a date change line
                    If Linei > 0 Then
                        ' The previous chat line may be one that this method never inserts, so a
                        ' separator can appear ahead of the first inserted line.
                        If DateTime.Compare(ThisChatLine.Dated.Date, ThisChattingVisitor.Chat.ChatLines(Linei - 1).Dated.Date) <> 0 Then
                            AddDateChangeLine(ThisChatLine, InsertAt)
                            InsertAt += 1
                        End If
                    End If
                    Dim ThisChatLineControl As New ChatLineControl(ThisChattingVisitor, SPWidth)
                    ThisChatLineControl.ChatLine = ThisChatLine
                    StackPanelChat.Children.Insert(InsertAt, ThisChatLineControl)
                    InsertAt += 1
                End If
            Next
        Catch 'ignore error
        End Try
    End Sub

    ''' <summary>
    ''' Shows or removes the typing-preview line from Chat.PreviewMessage. This is skipped for chats
    ''' handled by another operator, and before Fill has created the preview objects.
    ''' </summary>
    Public Sub ShowPreview()
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ThisChattingVisitor.IsOtherOperator Then Exit Sub
            If PreviewLine Is Nothing Then Exit Sub
            If PreviewLineControl Is Nothing Then Exit Sub
            ' When there is text, the shared preview control is refreshed and appended once. If it
            ' is already in the panel, it keeps its current position.
            If ThisChattingVisitor.Chat.PreviewMessage.Length > 0 Then
                PreviewLine.Text = ThisChattingVisitor.Chat.PreviewMessage
                PreviewLineControl.Refresh()
                If PreviewLineAdded() = False Then
                    StackPanelChat.Children.Add(PreviewLineControl)
                End If
            Else

                If PreviewLineAdded() Then
                    'Remove if displayed
                    Dim Childi As Integer
                    ' Removes the first preview control found and exits at once, so the loop never
                    ' runs on after an index shift.
                    For Childi = 0 To StackPanelChat.Children.Count - 1
                        Dim Child = StackPanelChat.Children(Childi)
                        Dim ThisChatLineControl = PreviewLineControlFromChild(Child)
                        If Not ThisChatLineControl Is Nothing Then
                            If ThisChatLineControl.IsPreview Then
                                StackPanelChat.Children.RemoveAt(Childi)
                                Exit For
                            End If
                        End If
                    Next
                End If

            End If
        Catch
            Globals.SystemError("ChatLinesControl.ShowPreview", "")
        End Try
    End Sub

    ''' <summary>
    ''' TryCast returns Nothing for children that are not line controls, such as separator borders
    ''' and the read receipt.
    ''' </summary>
    Private Function PreviewLineControlFromChild(ByVal Element As Object) As ChatLineControl
        Try
            Return TryCast(Element, ChatLineControl)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Detects the preview by the IsPreview flag of any line control, not by comparing against
    ''' PreviewLineControl.
    ''' </summary>
    Private Function PreviewLineAdded() As Boolean
        Try
            For Each Child In StackPanelChat.Children
                Dim ThisChatLineControl = PreviewLineControlFromChild(Child)
                If Not ThisChatLineControl Is Nothing Then
                    If ThisChatLineControl.IsPreview Then
                        Return True
                    End If
                End If
            Next
            Return False
        Catch
            Globals.SystemError("ChatLinesControl.PreviewLineAdded", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drops one trailing period and then appends the line time. For example, "Chat ended." on a
    ''' line from today with LineTime "10:30" becomes "Chat ended" plus the At string plus "10:30".
    ''' </summary>
    Private Sub AddFinishLine(ByVal ThisChatLine As WhosOnClientCore.clsChatLine)
        Try
            Dim Text As String = ThisChatLine.Text
            ' Empty text yields a separator with no text and no time.
            If Text.Length > 0 Then
                If Mid(Text, Text.Length, 1) = "." Then Text = Mid(Text, 1, Text.Length - 1)
                ' LineTime's raw "Yesterday" is swapped for the configured Yesterday text.
                Dim LineTime As String = ThisChatLine.LineTime(ThisChattingVisitor.Chat.DateStarted, True)
                If LineTime = "Yesterday" Then LineTime = Globals.DefaultTextStrings.Yesterday
                ' IIf returns Object, hence the ToString. For a line dated today the At word sits
                ' between text and time; on other days there is only a space.
                Text = Text & IIf(DateTime.Compare(ThisChatLine.Dated.Date, Now.Date) = 0, " " & Globals.DefaultTextStrings.At & " ", " ").ToString & LineTime
            End If
            AddSeparatorLine(Text)
            ' Finishing a chat also hides the follow browser when one exists.
            If Not Globals.FollowBrowser Is Nothing Then
                Globals.FollowBrowser.Hide()
            End If
        Catch
            Globals.SystemError("ChatLinesControl.AddFinishLine", "")
        End Try
    End Sub

    ''' <summary>
    ''' The label is relative to the local clock when the separator is built: Today, Yesterday, or
    ''' the full date. It is not updated afterwards.
    ''' </summary>
    Private Sub AddDateChangeLine(ByVal ThisChatLine As WhosOnClientCore.clsChatLine, Optional InsertAt As Integer = -1)
        Try
            Dim DateString As String = ""
            If ThisChatLine.Dated.Date = Now.Date.AddDays(-1) Then
                DateString = Globals.DefaultTextStrings.Yesterday
            ElseIf ThisChatLine.Dated.Date = Now.Date Then
                DateString = Globals.DefaultTextStrings.Today
            Else
                ' Day, full month name and year, formatted with the current culture's month names.
                DateString = ThisChatLine.Dated.ToString("d MMMM yyyy")
            End If
            AddSeparatorLine(DateString, InsertAt)
        Catch
            Globals.SystemError("ChatLinesControl.AddDateChangeLine", "")
        End Try
    End Sub

    Private Sub AddTransferLine(ByVal ThisChatLine As WhosOnClientCore.clsChatLine)
        Try
            AddSeparatorLine(ThisChatLine.Text)
        Catch
            Globals.SystemError("ChatLinesControl.AddTransferLine", "")
        End Try
    End Sub

    ''' <summary>
    ''' Draws a 1-pixel top rule with centred text. InsertAt is passed through from the date-change
    ''' path only.
    ''' </summary>
    Private Sub AddSeparatorLine(ByVal Text As String, Optional ByVal InsertAt As Integer = -1)
        Try
            Dim Border As New Border
            Dim Textblock As New TextBlock
            Border.BorderThickness = New Thickness(0, 1, 0, 0)
            Border.SnapsToDevicePixels = True
            Border.BorderBrush = Globals.MyTheme.SeparatorLight
            Border.Margin = New Thickness(0, 15, 0, 10)

            Textblock.Text = Text
            Textblock.Padding = New Thickness(20, 0, 20, 0)
            Textblock.HorizontalAlignment = HorizontalAlignment.Center
            Textblock.Foreground = Globals.MyTheme.TextColorGray
            ' The chat-background fill hides the rule behind the text, so the text appears to
            ' break the line.
            Textblock.Background = Globals.MyTheme.ChatBackground
            ' The negative top margin lifts the text up onto the rule.
            Textblock.Margin = New Thickness(0, -9, 0, 0)

            Border.Child = Textblock

            ' A negative InsertAt appends to the end; any other value inserts at that index.
            If InsertAt < 0 Then
                StackPanelChat.Children.Add(Border)
            Else
                StackPanelChat.Children.Insert(InsertAt, Border)
            End If
        Catch
            Globals.SystemError("ChatLinesControl.AddSeparatorLine", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the wrap-up form in BorderWrapup from Chat.WrapUp: a prompt, then controls chosen by
    ''' the lowercased Type ("list", "buttons", "hyperlink" or "menu").
    ''' </summary>
    Public Sub FillWrapUp()
        Try
            If WrapUpAdded Then Exit Sub
            If ThisChattingVisitor Is Nothing Then Exit Sub
            ' Or evaluates every operand. The form is skipped when wrap-up is disabled, when
            ' another operator has the chat, or when this user monitors, acquired or transferred
            ' out the chat.
            If ThisChattingVisitor.Chat.WrapUp.Enabled = False Or ThisChattingVisitor.IsOtherOperator Or ThisChattingVisitor.Chat.IsMonitoredByMe Or ThisChattingVisitor.Chat.IsChatWasAquired Or ThisChattingVisitor.Chat.IsTransferredOut Then Exit Sub
            ' An already completed wrap-up shows the summary instead of the form.
            If ThisChattingVisitor.Chat.WrapUp.Done Then
                FillWrapUpComplete()
                Exit Sub
            End If
            ' For Show values tied to the end of a session, the form waits until the chat is no
            ' longer active. Any other value shows it at once.
            Select Case ThisChattingVisitor.Chat.WrapUp.Show.ToLower
                Case "session end", "window close", "when chat session ends", "when operator closes window"
                    If ThisChattingVisitor.Chat.IsActive Then Exit Sub
            End Select
            ' Set before building, so a later call returns early even if building fails partway.
            WrapUpAdded = True
            Dim Border As New Border
            Dim StackPanel As New StackPanel
            Dim TextBlockWrapUpMessage As New TextBlock
            ' The list and buttons cases skip empty entries, so "A|B|" gives two choices. In the
            ' hyperlink case, element 0 is the URL template and element 1 the link text.
            Dim WrapUpValues() As String = ThisChattingVisitor.Chat.WrapUp.Options.Split("|"c)
            Dim Val As String = ""
            StackPanel.Name = "StackPanelWrapUp"

            Border.BorderThickness = New Thickness(1)
            Border.SnapsToDevicePixels = True
            Border.BorderBrush = Globals.MyTheme.ChatTabHover
            Border.Background = Globals.MyTheme.ChatLineBackgroundOperator
            Border.Padding = New Thickness(10)
            Border.Margin = New Thickness(0, 0, 5, 10)
            If Globals.MyTheme.CornerRadius > 0 Then Border.CornerRadius = New CornerRadius(Globals.MyTheme.CornerRadius)

            Border.Name = "BorderStackPanel"
            TextBlockWrapUpMessage.Text = ThisChattingVisitor.Chat.WrapUp.Message
            TextBlockWrapUpMessage.Foreground = Globals.MyTheme.TextColorLighter
            TextBlockWrapUpMessage.FontSize = Globals.MyTheme.ChatFontSize
            TextBlockWrapUpMessage.FontWeight = FontWeights.Medium
            TextBlockWrapUpMessage.Padding = New Thickness(0, 0, 0, 10)
            StackPanel.Children.Add(TextBlockWrapUpMessage)

            Select Case ThisChattingVisitor.Chat.WrapUp.Type.ToLower
                Case "list"
                    Dim StackPanelInner As New StackPanel
                    StackPanelInner.Orientation = Orientation.Horizontal
                    WrapUpCombo = New ComboBox
                    WrapUpCombo.Style = WrapUpComboStyle
                    For Each Val In WrapUpValues
                        If Val.Length > 0 Then
                            WrapUpCombo.Items.Add(Val)
                        End If
                    Next
                    ' The first option is preselected, so Select always has a value when any
                    ' option exists.
                    If WrapUpCombo.Items.Count > 0 Then WrapUpCombo.SelectedIndex = 0
                    StackPanelInner.Children.Add(WrapUpCombo)
                    Dim Button As New Button
                    Button.Content = Globals.DefaultTextStrings.SelectS
                    Button.Margin = New Thickness(10, 0, 0, 0)
                    Button.Style = WrapUpButtonStyle
                    Button.IsEnabled = ThisChattingVisitor.Chat.WrapUp.Done = False
                    AddHandler Button.Click, AddressOf WrapUpComboClick
                    StackPanelInner.Children.Add(Button)
                    StackPanel.Children.Add(StackPanelInner)
                Case "buttons"
                    Dim StackPanelInner As New StackPanel
                    StackPanelInner.Orientation = Orientation.Horizontal
                    For Each Val In WrapUpValues
                        If Val.Length > 0 Then
                            Dim Button As New Button
                            Button.Margin = New Thickness(0, 0, 10, 0)
                            Button.Content = Val
                            Button.Style = WrapUpButtonStyle
                            Button.IsEnabled = ThisChattingVisitor.Chat.WrapUp.Done = False
                            AddHandler Button.Click, AddressOf WrapUpButtonClick
                            StackPanelInner.Children.Add(Button)
                        End If
                    Next
                    StackPanel.Children.Add(StackPanelInner)
                Case "hyperlink"
                    Dim StackPanelInner As New TextBlock
                    ' Placeholders are matched case-sensitively. Visitor-supplied values go
                    ' through EscapeLinkValue, so a name "A B" becomes "A%20B".
                    Dim Link As String = WrapUpValues(0)
                    Link = Replace(Link, "{ip}", EscapeLinkValue(ThisChattingVisitor.IPAddress))
                    Link = Replace(Link, "{username}", EscapeLinkValue(ThisChattingVisitor.VisitorUsername))
                    Link = Replace(Link, "{domain}", EscapeLinkValue(ThisChattingVisitor.Domain))
                    Link = Replace(Link, "{sitekey}", ThisChattingVisitor.Site.SiteKey)
                    Link = Replace(Link, "{name}", EscapeLinkValue(ThisChattingVisitor.VisitorName))
                    Link = Replace(Link, "{chatuid}", ThisChattingVisitor.ChatUID)
                    Link = Replace(Link, "{operatorname}", Globals.MyConnectedUser.MyName)
                    Link = Replace(Link, "{operatorusername}", Globals.MyConnectedUser.UserName)
                    ' If Options has no "|", this index throws. The Catch below reports it, no
                    ' form appears, and WrapUpAdded stays True.
                    Dim Text As String = WrapUpValues(1)
                    WrapUpLink = New Documents.Hyperlink
                    ' New Uri throws for a relative or malformed result, which is reported in the
                    ' same way.
                    WrapUpLink.NavigateUri = New Uri(Link)
                    WrapUpLink.Inlines.Add(Text)
                    WrapUpLink.TargetName = "_blank"
                    WrapUpLink.IsEnabled = ThisChattingVisitor.Chat.WrapUp.Done = False
                    WrapUpLink.Style = WrapUpLinkStyle
                    AddHandler WrapUpLink.Click, AddressOf WrapUpLinkClick
                    StackPanelInner.Inlines.Add(WrapUpLink)
                    StackPanel.Children.Add(StackPanelInner)
                Case "menu"
                    Dim Button As New Button
                    Button.Margin = New Thickness(0, 0, 10, 0)

                    Button.IsEnabled = ThisChattingVisitor.Chat.WrapUp.Done = False
                    Button.Style = WrapUpButtonStyle
                    ' When enabled, a click opens the context menu built from the XML in Options.
                    ' When disabled, the button just shows the stored value.
                    If Button.IsEnabled Then
                        AddHandler Button.Click, AddressOf WrapUpMenuButtonClick
                        Dim Text As String
                        ' Or evaluates both sides. An empty MenuName or one equal to "select" in
                        ' any case gets the localized Select caption.
                        If ThisChattingVisitor.Chat.WrapUp.MenuName.Length = 0 Or ThisChattingVisitor.Chat.WrapUp.MenuName.ToLower = "select" Then
                            Text = Globals.TextString("txtSelect", "Select", "", "", "")
                        Else
                            Text = ThisChattingVisitor.Chat.WrapUp.MenuName
                        End If
                        Button.Content = Text

                        Dim WrapUpMenu As New ContextMenu
                        FillWrapUpMenu(WrapUpMenu)
                        Button.ContextMenu = WrapUpMenu
                    Else
                        Button.Content = ThisChattingVisitor.Chat.WrapUp.Value
                    End If
                    StackPanel.Children.Add(Button)
            End Select
            Border.Child = StackPanel
            ' The form goes into BorderWrapup, not into the line panel, so Clear on the lines does
            ' not remove it.
            BorderWrapup.Child = Border
            FirePropertyChanged("WrapupVisibility")
        Catch
            Globals.SystemError("ChatLinesControl.FillWrapUp", "")
        End Try
    End Sub

    ''' <summary>
    ''' Null or empty input gives "". Anything else is percent-encoded, so "a b&amp;c" becomes
    ''' "a%20b%26c".
    ''' </summary>
    Private Shared Function EscapeLinkValue(ByVal Value As String) As String
        If String.IsNullOrEmpty(Value) Then Return ""
        Return Uri.EscapeDataString(Value)
    End Function

    ''' <summary>
    ''' Reads Options as XML and makes a top-level item for each node under /WrapUp/Menu/Items that
    ''' has a Name. Nested Items nodes are added through FillWrapUpMenuItem. If the path is missing,
    ''' Menu is Nothing, the error is reported, and the menu stays empty.
    ''' </summary>
    Private Sub FillWrapUpMenu(ByVal ThisMenu As ContextMenu)
        Dim MenuItem As MenuItem
        Try
            Dim Doc As New Xml.XmlDocument
            Doc.LoadXml(ThisChattingVisitor.Chat.WrapUp.Options)
            Dim Menu = Doc.SelectSingleNode("/WrapUp/Menu/Items")
            For Each MenuItemNode As Xml.XmlNode In Menu.ChildNodes
                If Not MenuItemNode.SelectSingleNode("Name") Is Nothing Then
                    MenuItem = New MenuItem()
                    MenuItem.Header = MenuItemNode.SelectSingleNode("Name").InnerText
                    AddHandler MenuItem.Click, AddressOf WrapUpMenuItemClick
                    ThisMenu.Items.Add(MenuItem)
                    If Not MenuItemNode.SelectSingleNode("Items") Is Nothing Then
                        For Each SubItemNode As Xml.XmlNode In MenuItemNode.SelectSingleNode("Items").ChildNodes
                            FillWrapUpMenuItem(MenuItem, SubItemNode)
                        Next
                    End If
                End If
            Next
        Catch
            Globals.SystemError("ChatLinesControl.FillWraupUpMenu", "")
        End Try
    End Sub

    ''' <summary>
    ''' Recursive: each node with a Name becomes a child item with the same click handler. A node
    ''' without a Name is skipped together with all its children.
    ''' </summary>
    Private Sub FillWrapUpMenuItem(ByVal Item As MenuItem, ByVal Node As Xml.XmlNode)
        Dim MenuItem As MenuItem
        Try
            MenuItem = New MenuItem()
            If Not Node.SelectSingleNode("Name") Is Nothing Then
                MenuItem.Header = Node.SelectSingleNode("Name").InnerText
                AddHandler MenuItem.Click, AddressOf WrapUpMenuItemClick
                Item.Items.Add(MenuItem)
                If Not Node.SelectSingleNode("Items") Is Nothing Then
                    For Each SubItemNode As Xml.XmlNode In Node.SelectSingleNode("Items").ChildNodes
                        FillWrapUpMenuItem(MenuItem, SubItemNode)
                    Next
                End If
            End If
        Catch
            Globals.SystemError("ChatLinesControl.FillWrapUpMenuItem", "")
        End Try
    End Sub

    ''' <summary>
    ''' Anchors the context menu to the button and opens it, so a left click shows the menu.
    ''' </summary>
    Private Sub WrapUpMenuButtonClick(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim Button As Button = CType(Sender, Button)
            Button.ContextMenu.PlacementTarget = Button
            Button.ContextMenu.IsOpen = True
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Joins the clicked item's path from root to leaf. For example, clicking "Refund" under
    ''' "Billing" collects ["Refund","Billing"]. The reversed join gives "Billing &gt; Refund &gt;
    ''' ", and trimming the last three characters leaves "Billing &gt; Refund".
    ''' </summary>
    Private Sub WrapUpMenuItemClick(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' Once wrap-up is done, further menu clicks are ignored.
            If ThisChattingVisitor.Chat.WrapUp.Done Then Exit Sub
            Dim Item As MenuItem = CType(Sender, MenuItem)
            Dim Text As New List(Of String)

            WrapUpGetMenuText(Item, Text)
            Dim i As Integer
            Dim Result As String = ""
            For i = Text.Count - 1 To 0 Step -1
                Result = Result & Text(i) & " > "
            Next
            If Result.Length > 0 Then Result = Mid(Result, 1, Result.Length - 3).Trim
            ThisChattingVisitor.Chat.WrapUp.Value = Result
            ThisChattingVisitor.Chat.WrapUp.Done = True
            FillWrapUpComplete()
        Catch
        End Try
    End Sub

    Private Sub WrapUpGetMenuText(ByVal Item As MenuItem, ByVal Text As List(Of String))
        Try
            Text.Add(Item.Header.ToString)
            ' Climbs parents while each is exactly a MenuItem. It stops at the ContextMenu root.
            If Not Item.Parent Is Nothing AndAlso Item.Parent.GetType Is GetType(MenuItem) Then
                Dim ParentItem As MenuItem = Item.Parent
                WrapUpGetMenuText(ParentItem, Text)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the form in BorderWrapup with a summary of WrapUp.Value. An open chat gets a Close
    ''' button. A closed chat whose wrap-up is not yet marked Sent has it sent through WhosOn.
    ''' </summary>
    Public Sub FillWrapUpComplete()
        Try
            Dim Border As New Border
            Dim StackPanel As New StackPanel
            StackPanel.Name = "StackPanelWrapUpDone"

            Border.BorderThickness = New Thickness(1)
            Border.SnapsToDevicePixels = True
            Border.BorderBrush = Globals.MyTheme.ChatTabHover
            Border.Background = Globals.MyTheme.ChatLineBackgroundOperator
            Border.Padding = New Thickness(10)
            Border.Margin = New Thickness(0, 0, 5, 10)
            If Globals.MyTheme.CornerRadius > 0 Then Border.CornerRadius = New CornerRadius(Globals.MyTheme.CornerRadius)

            Border.Name = "BorderStackPanelDone"
            Dim TextBlockWrapUpMessage As New TextBlock
            TextBlockWrapUpMessage.Text = Globals.DefaultTextStrings.WrapUpComplete & " (" & Globals.DefaultTextStrings.WrapUpDone & ")"
            TextBlockWrapUpMessage.Foreground = Globals.MyTheme.TextColorLighter
            TextBlockWrapUpMessage.FontSize = Globals.MyTheme.ChatFontSize
            TextBlockWrapUpMessage.FontWeight = FontWeights.Medium
            TextBlockWrapUpMessage.Padding = New Thickness(0, 0, 0, 10)
            Dim TextBlockWrapUpDone As New TextBlock
            TextBlockWrapUpDone.Text = ThisChattingVisitor.Chat.WrapUp.Value
            TextBlockWrapUpDone.Foreground = Globals.MyTheme.TextColorLighter
            TextBlockWrapUpDone.FontSize = Globals.MyTheme.ChatFontSize
            TextBlockWrapUpDone.FontWeight = FontWeights.Bold
            TextBlockWrapUpDone.Margin = New Thickness(0, 0, 0, 10)

            Dim ButtonClose As New Button
            ButtonClose.Content = Globals.DefaultTextStrings.Close
            ButtonClose.Style = WrapUpButtonStyle
            ButtonClose.Margin = New Thickness(0, 0, 0, 10)
            AddHandler ButtonClose.Click, AddressOf WrapUpCloseChatClick

            StackPanel.Children.Add(TextBlockWrapUpMessage)
            StackPanel.Children.Add(TextBlockWrapUpDone)
            If ThisChattingVisitor.Chat.IsClosed = False Then
                StackPanel.Children.Add(ButtonClose)
            ElseIf ThisChattingVisitor.Chat.WrapUp.Sent = False Then
                ' WhosOn must already be set at this point.
                WhosOn.SendChatWrapUp(ThisChattingVisitor)
            End If
            Border.Child = StackPanel
            ' Exit For right after Remove ends the enumeration before the changed collection is
            ' read again.
            For Each Child As FrameworkElement In StackPanelChat.Children
                If Child.Name = "BorderStackPanel" Then
                    StackPanelChat.Children.Remove(Child)
                    Exit For

                End If
            Next
            BorderWrapup.Child = Border
            ' Also marks the wrap-up as added, so a later FillWrapUp returns at once.
            WrapUpAdded = True
            FirePropertyChanged("WrapupVisibility")
            ' A chat that is closing proceeds to close its window once the summary is shown.
            If ThisChattingVisitor.Chat.IsClosing Then
                Globals.ApplicationMainWindow.StartCloseChatWindow(ThisChattingVisitor, False)
            End If
        Catch
            Globals.SystemError("ChatLinesControl.FillWrapUpComplete", "")
        End Try
    End Sub

    Private Sub WrapUpComboClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The combo holds plain strings, so the selected string becomes the wrap-up value.
        ThisChattingVisitor.Chat.WrapUp.Value = WrapUpCombo.SelectedValue.ToString
        ThisChattingVisitor.Chat.WrapUp.Done = True
        FillWrapUpComplete()
    End Sub

    Private Sub WrapUpButtonClick(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        Dim Button As Button = CType(Sender, Button)
        ' The clicked button's caption is the recorded value.
        ThisChattingVisitor.Chat.WrapUp.Value = Button.Content.ToString
        ThisChattingVisitor.Chat.WrapUp.Done = True
        FillWrapUpComplete()
    End Sub

    Private Sub WrapUpLinkClick(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        Dim Link As Documents.Hyperlink = CType(Sender, Documents.Hyperlink)
        ' Records the full URL with its substitutions, then shows the summary before opening the
        ' link.
        ThisChattingVisitor.Chat.WrapUp.Value = Link.NavigateUri.ToString
        ThisChattingVisitor.Chat.WrapUp.Done = True
        FillWrapUpComplete()
        ' Opens the URL with the system's default handler.
        Process.Start(Link.NavigateUri.AbsoluteUri) 'Just in case link not opened automatically
    End Sub

    Private Sub WrapUpCloseChatClick(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        'close chat
        On Error Resume Next
        If Not ThisChattingVisitor Is Nothing Then
            Globals.ApplicationMainWindow.StartCloseChatWindow(ThisChattingVisitor, False)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Raises StackPanelVisibility only when the value actually changes.
    ''' </summary>
    Public Property Visible As Boolean
        Get
            Return blnVisible
        End Get
        Set(value As Boolean)
            If value <> blnVisible Then
                blnVisible = value
                FirePropertyChanged("StackPanelVisibility")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hidden keeps the panel's layout space, unlike Collapsed.
    ''' </summary>
    Public ReadOnly Property StackPanelVisibility As Windows.Visibility
        Get
            If blnVisible Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Hidden
            End If
        End Get
    End Property

    ''' <summary>
    ''' Exceptions thrown by PropertyChanged handlers are swallowed here.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Every mouse move, focus change and wheel event over the control calls SendRead for this
    ''' chat. No throttling happens here.
    ''' </summary>
    Private Sub UserControl_MouseMove(sender As Object, e As MouseEventArgs)
        WhosOnClientCore.Globals.ThisServer.SendRead(ThisChattingVisitor.Chat)
    End Sub

    Private Sub UserControl_GotFocus(sender As Object, e As RoutedEventArgs)
        WhosOnClientCore.Globals.ThisServer.SendRead(ThisChattingVisitor.Chat)
    End Sub

    Private Sub UserControl_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        WhosOnClientCore.Globals.ThisServer.SendRead(ThisChattingVisitor.Chat)
    End Sub
End Class
