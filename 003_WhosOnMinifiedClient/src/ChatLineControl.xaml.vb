Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports WhosOnClientCore
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports System.Windows.Threading

''' <summary>
''' Builds the content of one chat line, and the hover toolbar, from ChatLine and the options set on
''' this control.
''' </summary>
Public Class ChatLineControl
    Implements INotifyPropertyChanged

    Public ThisChattingVisitor As clsChattingVisitor
    Public IsPreview, IsListen, IsInLine, IsPrevious As Boolean
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private FontReduction As Integer 'Sets the reduction in font size to allow for it to fit into a single line
    Private MyChatLine As clsChatLine 'Property to hold the chatline associated with this visitor
    Private strSearchHighlight As String = "" 'Stores any text that should be highlighted in the chat.
    Private blnHasSearchTerm As Boolean 'Stores if the chatline contains the value stored in the strSearchHighlight
    Private blnCopyTextEnabled As Boolean '///Stores if the chatline should allow text copying of the chat text within.
    Private ImageView As ChatLineImageViewControl 'Stores a window to show selected images in a chat line.
    Private ReadOnly dblParentWidth As Double 'Holds the size of the parent chatwindow
    Public Sub New(ByVal ForChattingVisitor As WhosOnClientCore.clsChattingVisitor, Optional ByVal ParentWidth As Double = 0)
        ' This call is required by the designer.
        InitializeComponent()
        ' XAML bindings resolve against this control's own properties.
        Me.DataContext = Me
        ThisChattingVisitor = ForChattingVisitor
        dblParentWidth = ParentWidth
    End Sub

    ''' <summary>
    ''' Only these three properties are re-read. Colours, margins and button visibilities keep their
    ''' values until the control is recreated.
    ''' </summary>
    Public Sub Refresh()
        On Error Resume Next
        FirePropertyChanged("LineContent")
        FirePropertyChanged("TwoFactorButtonVisibility")
        FirePropertyChanged("TwoFactorValidatedVisibility")
    End Sub

    Public Property CopyBoxVisible As Boolean
        Set(value As Boolean)
            'Sets if text copying is enabled for this line. Enabling text copying hides the toolbar and shows the text plainly as a text block.
            If (value <> blnCopyTextEnabled) Then
                ' Lines that carry an image file never enter copy mode, because the thumbnail
                ' would be replaced by a text box.
                If (value) Then
                    'disable copy on any image files.
                    If (IsImage(MyChatLine.FileURL)) Then value = False
                End If
                blnCopyTextEnabled = value
                FirePropertyChanged("LineContent")
                FirePropertyChanged("ToolbarVisibility")
            End If

            'close any copy popups that are still open.
            If blnCopyTextEnabled Then If PopupMenu.IsOpen Then PopupMenu.IsOpen = False : If PopupOpenedTimer IsNot Nothing Then PopupOpenedTimer.Stop()
        End Set
        Get
            Return blnCopyTextEnabled
        End Get
    End Property

    Public Property HighlightText As String
        'Sets the text that will be highlighted within this chat line
        Set(value As String)
            strSearchHighlight = value
            blnHasSearchTerm = (value.Length > 0)
        End Set
        Get
            Return strSearchHighlight
        End Get
    End Property

    Public Property ChatLine As clsChatLine
        'Reference to the chatline that we are displaying
        Set(value As clsChatLine)
            MyChatLine = value
        End Set
        Get
            Return MyChatLine
        End Get
    End Property

    Public ReadOnly Property ChatFont As FontFamily
        Get
            Return MyTheme.ChatFontFamily
        End Get
    End Property
    Public ReadOnly Property ChatFontWeight As FontWeight
        Get
            Return MyTheme.ChatFontWeight
        End Get
    End Property
    Public ReadOnly Property ChatFontSize As Integer
        Get
            Return MyTheme.ChatFontSize - FontReduction
        End Get
    End Property

    Public ReadOnly Property Alignment As HorizontalAlignment
        'Aligns the textbox for the textbox to the right for Operator side chat and to the left for visitor side chat
        Get
            If (ChatLine.IsOperator) Then
                Return HorizontalAlignment.Right
            Else
                Return HorizontalAlignment.Left
            End If
        End Get
    End Property

    Public ReadOnly Property BorderBackground As SolidColorBrush
        Get
            If (IsPreview) Then
                If (MyTheme.SelectedTheme = clsTheme.ThemeStyle.Dark) Then
                    Return MyTheme.ListViewBackground
                Else
                    Return MyTheme.ListViewSeparator
                End If
            Else
                If (ChatLine.Whispered) Then Return MyTheme.ChatLineBackgroundWhispered
                If (ChatLine.IsOperator) Then Return MyTheme.ChatLineBackgroundOperator Else Return MyTheme.ChatLineBackgroundVisitor
            End If

        End Get
    End Property

    Public ReadOnly Property TextForeground As SolidColorBrush
        Get
            'Sets the color to use for the main text area
            If (IsPreview) Then
                Return MyTheme.TextColorGray
            Else
                Return MyTheme.ChatText
            End If
        End Get
    End Property

    Public ReadOnly Property TimeForeground As SolidColorBrush
        Get            'Sets the color to use for the main text area
            Return MyTheme.TextColorLighter
        End Get
    End Property
    Public ReadOnly Property ToolbarVisibility As Visibility
        'returns if the toolbar should be visible. They are disabled when the text is copy enabled
        Get
            If (blnCopyTextEnabled) Then Return Visibility.Collapsed Else Return Visibility.Visible
        End Get
    End Property
    Public ReadOnly Property CannedButtonVisibility As Visibility
        'Does not show this button on 17 only server
        Get
            If (Globals.WhosOnIs18Server) Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property CopyButtonVisibility As Visibility
        Get
            Try
                ' If any part of this chain is missing, the exception falls back to showing the
                ' button.
                If (ThisChattingVisitor.MyServer.MyConnectedUser.PreventChatTextCopy = True) Then Return Visibility.Collapsed Else Return Visibility.Visible
            Catch
                Return Visibility.Visible
            End Try
        End Get
    End Property
    Public ReadOnly Property SendButtonVisibility As Visibility
        Get
            If (ChatLine.Whispered) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property TwoFactorButtonVisibility As Visibility
        Get
            ' Only full-size visitor lines qualify.
            If (IsListen = False And IsInLine = False And IsPreview = False And ChatLine.IsOperator = False) Then 'only show to Visitor lines
                If ThisChattingVisitor IsNot Nothing And Globals.WhosOnIs19Server Then
                    ' This line is reached only when ThisChattingVisitor is set. Lines from
                    ' another operator's chat, acquired chats and chats being monitored are
                    ' excluded.
                    If ThisChattingVisitor.IsOtherOperator = False And ThisChattingVisitor.Chat.IsChatWasAquired = False And ThisChattingVisitor.Chat.IsMonitoredByMe = False Then
                        If ChatLine.HasEmails And ChatLine.IsEmailValidated = False Then
                            If WhosOnClientCore.Globals.ThisServer.ServerLicence.EmailSendingEnabled Then Return Visibility.Visible
                        End If
                    End If
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property BotFeedbackButtonVisibility As Visibility
        Get
            If (ThisChattingVisitor.Chat.IsMonitoredByMe = True And Globals.WhosOnIs19Server And ChatLine.IsOperator = True) Then
                If ThisChattingVisitor.TalkingToBot Then
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property TwoFactorValidatedVisibility As Visibility
        Get
            If ChatLine.IsEmailValidated Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property TimeFontSize As Integer
        'Sets the size of the Time from which the chat was sent
        Get
            If (IsListen) Then
                Return 9
            Else
                Return 11
            End If

        End Get
    End Property

    Public ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property

    Public ReadOnly Property LineMargin As Thickness
        Get
            ' Full-size operator lines get a 30 px left inset, which pushes them toward the
            ' right-hand side.
            If IsListen = False And IsPrevious = False Then
                If ChatLine.IsOperator Then
                    Return New Thickness(30, 5, 5, 5)
                Else
                    Return New Thickness(0, 5, 10, 5)
                End If
            Else
                If ChatLine.IsOperator Then
                    Return New Thickness(10, 3, 10, 3)
                Else
                    Return New Thickness(0, 3, 10, 3)
                End If
            End If

        End Get
    End Property

    Public ReadOnly Property LinePadding As Thickness
        'Sets the padding around the line. Smaller if dealing with chat events, quotes or 1 line listen messages
        Get

            If (IsInLine) Then
                Return New Thickness(3, 1, 3, 2)
            Else
                If (IsListen = False And IsPreview = False And IsPrevious = False) Then Return New Thickness(12, 7, 12, 8) Else Return New Thickness(5, 3, 5, 4)
            End If

        End Get
    End Property

    ''' <summary>
    ''' A new StackPanel is built on every read. Raising PropertyChanged("LineContent") makes the
    ''' binding rebuild the whole line.
    ''' </summary>
    Public ReadOnly Property LineContent As StackPanel
        Get
            Try
                'Sets a font reduction depending on the text we have to show
                If IsListen Or IsInLine Or IsPreview Then FontReduction = 1
                If IsPrevious Then FontReduction = 2

                Dim SP As New StackPanel(), ThisTextBlock As New TextBlock(), NameLineWidth As Double
                ' In copy mode the message goes into a TextBox, so this block is left unstyled and
                ' only carries any header runs.
                If blnCopyTextEnabled = False Then
                    ThisTextBlock.FontFamily = MyTheme.ChatFontFamily
                    ThisTextBlock.FontSize = MyTheme.ChatFontSize - FontReduction
                    If (IsPreview = False) Then
                        ThisTextBlock.Foreground = MyTheme.ChatText
                    Else
                        ThisTextBlock.Foreground = MyTheme.TextColorGray
                        ThisTextBlock.FontStyle = FontStyles.Italic
                    End If
                    ThisTextBlock.TextWrapping = TextWrapping.Wrap
                    ' Keyword and URL hyperlinks raise RequestNavigate, which bubbles to this
                    ' handler on the text block.
                    ThisTextBlock.AddHandler(Hyperlink.RequestNavigateEvent, New RequestNavigateEventHandler(AddressOf LinkClicked))
                End If

                If IsPrevious = False Then
                    Dim Names As New TextBlock()
                    If Not ChatLine.IsOperator And ChatLine.VisitorName.Length > 0 And IsPreview = False And IsInLine = False And IsListen = False Then
                        Dim RunVisitorName As New Run()
                        RunVisitorName.Text = ChatLine.VisitorName & "  "
                        RunVisitorName.Foreground = MyTheme.TextColorGray
                        RunVisitorName.FontSize = MyTheme.ChatFontSize - (1 + FontReduction)
                        RunVisitorName.FontWeight = FontWeights.Medium
                        Names.Inlines.Add(RunVisitorName)
                        If ChatLine.IsMarkDown = True Then NameLineWidth = MeasureString(ChatLine.VisitorName & " ")
                    ElseIf ThisChattingVisitor IsNot Nothing And ChatLine.Whispered = False AndAlso (ThisChattingVisitor.Chat.IsMonitoredByMe Or ChatLine.OperatorName <> ThisChattingVisitor.TalkingToName) AndAlso (ChatLine.IsOperator And IsInLine = False) Then
                        Dim RunOperatorName As New Run()
                        RunOperatorName.Text = ChatLine.OperatorName & "  "
                        RunOperatorName.Foreground = MyTheme.TextColorGray
                        RunOperatorName.FontSize = MyTheme.ChatFontSize - (1 + FontReduction)
                        RunOperatorName.FontWeight = FontWeights.Medium
                        Names.Inlines.Add(RunOperatorName)
                        If ChatLine.IsMarkDown = True Then NameLineWidth = MeasureString(ChatLine.OperatorName & " ")
                    End If
                    If (IsInLine = False And IsListen = False) Then
                        Dim RunTime As New Run()
                        ' Reading Chat needs ThisChattingVisitor to be set. An exception here ends
                        ' up in the catch and shows its message as the line.
                        RunTime.Text = ChatLine.LineTime(ThisChattingVisitor.Chat.DateStarted, True)
                        RunTime.Foreground = MyTheme.TextColorGray
                        RunTime.FontSize = MyTheme.ChatFontSize - (1 + FontReduction)
                        RunTime.FontWeight = FontWeights.Normal
                        Names.Inlines.Add(RunTime)
                        If ChatLine.IsMarkDown = True Then NameLineWidth += MeasureString(RunTime.Text)
                    End If
                    If (Names.Inlines.Count > 0) Then SP.Children.Add(Names)
                Else 'is previous chat line
                    Dim PreviousUser As New Run()
                    PreviousUser.Foreground = MyTheme.TextColorGray
                    PreviousUser.FontSize = MyTheme.ChatFontSize - (1 + FontReduction)
                    PreviousUser.FontWeight = FontWeights.Bold
                    If ChatLine.IsOperator = False Then
                        ' IIf returns Object, so ToString is needed before concatenating.
                        PreviousUser.Text = ChatLine.VisitorName & IIf(ChatLine.IsLeftMessage, " " & DefaultTextStrings.LeftAMessage, "").ToString & " @ " & ChatLine.Dated.ToShortTimeString
                    Else
                        PreviousUser.Text = ChatLine.OperatorName & " @ " & ChatLine.Dated.ToShortTimeString
                    End If
                    ThisTextBlock.Inlines.Add(PreviousUser)
                    If ChatLine.IsMarkDown = True Then NameLineWidth = MeasureString(PreviousUser.Text)
                    ' No break is added when an image or copy box follows, because those are
                    ' separate children below this block.
                    If blnCopyTextEnabled = False And IsImage(ChatLine.FileURL) = False Then ThisTextBlock.Inlines.Add(New LineBreak)
                End If
                If ChatLine.Whispered And IsPreview = False Then
                    Dim Whisper As New Run()
                    Whisper.Text = ChatLine.OperatorName & " " & DefaultTextStrings.Whispers & ":"
                    Whisper.Foreground = MyTheme.TextColorGray
                    Whisper.FontSize = MyTheme.ChatFontSize - (1 + FontReduction)
                    Whisper.FontWeight = FontWeights.Medium
                    ThisTextBlock.Inlines.Add(Whisper)
                    If ChatLine.IsMarkDown = True Then
                        ' With markdown, the whisper label gets its own block above the document,
                        ' since the document cannot share this text block.
                        SP.Children.Add(ThisTextBlock)
                        NameLineWidth = NameLineWidth + MeasureString(Whisper.Text)
                    Else
                        ThisTextBlock.Inlines.Add(New LineBreak)
                    End If
                End If

                If ChatLine.IsMarkDown Then
                    ' When the markdown builds successfully, the plain-text steps below are
                    ' skipped.
                    If AddMarkDownDocument(SP, NameLineWidth) Then Return SP
                End If

                If blnCopyTextEnabled And IsPreview = False Then
                    Dim CopyTextBox As New TextBox()
                    CopyTextBox.IsReadOnly = True
                    CopyTextBox.FontFamily = MyTheme.ChatFontFamily
                    CopyTextBox.FontSize = MyTheme.ChatFontSize - FontReduction
                    CopyTextBox.Foreground = MyTheme.ChatText
                    CopyTextBox.Style = CopyTextBoxStyle
                    CopyTextBox.TextWrapping = TextWrapping.Wrap
                    CopyTextBox.Text = ChatLine.Text
                    If ChatLine.IsOperator Then CopyTextBox.Margin = New Thickness(0, 0, 0, 0) Else CopyTextBox.Margin = New Thickness(-2, 0, 0, 0)
                    CopyTextBox.Padding = New Thickness(0, 0, 0, 0)
                    If ThisTextBlock.Inlines.Count > 0 Then SP.Children.Add(ThisTextBlock)
                    SP.Children.Add(CopyTextBox)
                    Return SP
                End If

                If (IsPreview) Then
                    AddRun(ThisTextBlock, ChatLine.Text)
                Else
                    If (ChatLine.IsLink) Then
                        AddLink(SP, ThisTextBlock, ChatLine.Text, ChatLine.FileURL)
                    Else
                        If Not ChatLine.HasEmails And Not ChatLine.HasLinks Then
                            AddRun(ThisTextBlock, ChatLine.Text)
                        Else
                            Dim SplitLines As List(Of String) = ExtractTextBlocksURLsAndEmails(ChatLine.Text)
                            If SplitLines IsNot Nothing Then
                                For Each MoveThrough As String In SplitLines

                                    ' Entries carrying the 10-character "{{link//}}" prefix are
                                    ' links or addresses. Mid from 11 removes the prefix.
                                    If Mid(MoveThrough, 1, 10) = "{{link//}}" Then
                                        'if it is a link
                                        MoveThrough = Mid(MoveThrough, 11)
                                        Dim ThisURL As String = MoveThrough
                                        If MoveThrough.IndexOf("@") > 1 And MoveThrough.IndexOf(".") > 1 Then
                                            'is an email. Just make a mailto link....
                                            ThisURL = "mailto:" & MoveThrough
                                        ElseIf Mid(ThisURL, 1, 7).ToLower <> "http://" And Mid(ThisURL, 1, 8).ToLower <> "https://" Then
                                            ThisURL = "http://" & ThisURL
                                        End If
                                        If (IsImage(ThisURL)) Then
                                            ' An image gets a thumbnail in the panel, and its
                                            ' address stays in the text as plain text.
                                            AddImageFromURL(SP, ThisURL, ThisURL)
                                            AddRun(ThisTextBlock, ThisURL)
                                        Else
                                            AddHyperLink(ThisTextBlock, MoveThrough, ThisURL)
                                        End If
                                    ElseIf MoveThrough = vbCrLf Then
                                        ThisTextBlock.Inlines.Add(New LineBreak)
                                    Else
                                        If (MoveThrough.Length > 0) Then AddRun(ThisTextBlock, MoveThrough)
                                    End If
                                Next
                            Else
                                'If the splitlines is nothing then we get a problem
                                AddRun(ThisTextBlock, ChatLine.Text)
                            End If
                        End If
                    End If
                    ' Any translation follows the original text on its own line.
                    If ChatLine.Translated.Length > 0 Then AddTranslationRun(ThisTextBlock)
                End If

                If ThisTextBlock.Text.Length > 0 Or ThisTextBlock.Inlines.Count > 0 Then
                    ' An element can have only one parent, and AddLink may already have added this
                    ' block above an image, so adding it again would throw.
                    If SP.Children.Contains(ThisTextBlock) = False Then SP.Children.Add(ThisTextBlock)
                End If

                Return SP

            Catch ex As Exception
                ' Any build failure shows the error text in place of the message rather than an
                ' empty line.
                Dim errormessage As New StackPanel(), DisplayIt As New TextBlock()
                DisplayIt.Text = Err.Description
                errormessage.Children.Add(DisplayIt)
                Return errormessage
            End Try
        End Get
    End Property

    Private Sub AddRun(TB As TextBlock, Text As String)
        'Using the main function, this sub adds the text to the main textblock, and highlights any search terms used.
        '(includes display of keywords added by using 'AddRunsWithSearchTerm' and 'AddRunsWithKeyWords' functions)
        Try
            ' A lone LF or CRLF adds nothing, because the caller handles line breaks itself.
            If (Text.Length = 0) Then Exit Sub

            If (Text = Chr(10)) Then Exit Sub 'the string vbLf is a newline (chr(10))
            If (Text = Chr(13) & Chr(10)) Then Exit Sub 'the string vbCrLf is a carriage return newline (chr(13) & chr(10))
            If Not IsListen And Not IsInLine And Not IsPreview And Not IsPrevious Then
                ' Keyword links are only made on full-size visitor lines.
                If Not ChatLine.IsOperator And Text.Length > 1 And ChatLine.Translated.Length = 0 Then 'take out keywords if translated, as the translation will not contain words in the original language
                    If ChatLine.ContainsAnyCannedKeywords = True Then
                        AddRunsWithKeyWords(TB, Text)
                        Exit Sub
                    End If
                End If
            End If


            ' Text without LF becomes one run. Otherwise CR is dropped and each line is added with
            ' a LineBreak between lines but not after the last one. For example, "a\r\nb" gives
            ' "a", break, "b".
            If (Text.IndexOf(vbLf) = -1) Then 'checks if newline character is in the current text
                If (blnHasSearchTerm = False) Then
                    'If no search term is active then write all text to line
                    AddLineRun(TB, Text)
                Else
                    'If a search term is active then add the text and highlight the search term
                    AddRunsWithSearchTerm(TB, Text)
                End If
                Exit Sub 'finish if no newline character present
            End If 'otherwise there are newline characters present and the text needs to be checked

            Text = Text.Replace(Chr(13), "") 'replace any returns - the carriage return may not print properly and mess up the text, and so is removed.
            Dim SplitLines() As String = Text.Split(Chr(10)) 'Splits by line feed (new line) character
            Dim Count As Integer
            For Count = 0 To SplitLines.Count - 1
                If (blnHasSearchTerm = False) Then
                    'If no search term is active then write all text to line
                    AddLineRun(TB, SplitLines(Count))
                Else
                    'If a search term is active then add the text and highlight the search term
                    AddRunsWithSearchTerm(TB, SplitLines(Count))
                End If
                If (Count < SplitLines.Count - 1) Then TB.Inlines.Add(New LineBreak)
            Next

        Catch ex As Exception
            SystemError("ChatLineControl.AddRun", "")
        End Try
    End Sub

    Private Sub AddLineRun(TB As TextBlock, Text As String)
        'Adds the text to the textblock without checking if any words are highlighted.
        Try
            Dim RunLine As New Run()
            RunLine.FontSize = MyTheme.ChatFontSize - FontReduction
            RunLine.Text = Text
            TB.Inlines.Add(RunLine)
        Catch ex As Exception
            SystemError("ChatLineControl.AddLineRun", "")
        End Try
    End Sub

    Private Sub AddRunsWithSearchTerm(TB As TextBlock, Text As String)
        'Adds text to the textblock and will highlight any words marked as search results
        Try
            Dim Position As Integer, NewPosition As Integer = 0, Length As Integer = HighlightText.Length, OtherText As String, SearchText As String
            ' Matching ignores case, but the highlighted run takes its characters from the
            ' message, so the sender's original casing is kept.
            Position = Text.IndexOf(HighlightText, StringComparison.OrdinalIgnoreCase)
            If Position <> -1 Then 'If found earlier than any other text
                Do
                    ' NewPosition stays 0 because Text is cut down after every match. Position is
                    ' always counted from the start of what remains. For "a cat and cat" with
                    ' "cat", the runs are "a ", [cat], " and ", [cat].
                    OtherText = Text.Substring(NewPosition, Position) 'get the first bit of text
                    SearchText = Text.Substring(Position, Length) 'get the searchterm bit of text
                    Text = Text.Substring(Position + Length) 'remove the searched text
                    If OtherText.Length > 0 Then AddLineRun(TB, OtherText) 'adds the first bit of text to the run
                    'Now for the search term - add it with the highlight color and the font from before
                    Dim HighlightRun As New Run()
                    HighlightRun.FontSize = MyTheme.ChatFontSize - FontReduction
                    HighlightRun.Background = MyTheme.HighlightBackground
                    HighlightRun.Foreground = MyTheme.HighlightForeground
                    HighlightRun.Text = SearchText
                    TB.Inlines.Add(HighlightRun)
                    Position = Text.IndexOf(HighlightText, StringComparison.OrdinalIgnoreCase) 'get the next highlight point, if any
                    ' When no further match exists, the rest of the text is written plainly and
                    ' cleared, which ends the loop.
                    If Position = -1 And Text.Length > 0 Then 'no more text to highlight, so write the text and exit
                        AddLineRun(TB, Text)
                        Text = ""
                    End If
                Loop While Text.Length <> 0 'until all text is gone
            Else 'no highlight text found, so add line
                AddLineRun(TB, Text)
            End If


        Catch ex As Exception
            SystemError("ChatLineControl.AddRunWithSearchTerm", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the translation on a new line in parentheses, for example "(Hello)". Keyword links
    ''' apply to it only on full-size visitor lines whose text has canned keywords.
    ''' </summary>
    Private Sub AddTranslationRun(TB As TextBlock)
        Try
            If ChatLine.Translated.Length = 0 Then Exit Sub

            If (ChatLine.Translated = Chr(10)) Then Exit Sub 'the string vbLf is a newline (chr(10))
            If (ChatLine.Translated = Chr(13) & Chr(10)) Then Exit Sub 'the string vbCrLf is a carriage return newline (chr(13) & chr(10))
            If Not IsListen And Not IsInLine And Not IsPreview And Not IsPrevious Then
                If Not ChatLine.IsOperator And ChatLine.Translated.Length > 1 Then
                    If ChatLine.ContainsAnyCannedKeywords Then
                        TB.Inlines.Add(New LineBreak)
                        AddRunsWithKeyWords(TB, "(" & ChatLine.Translated & ")", True)
                        Exit Sub
                    End If
                End If
            End If

            Dim RunLine As New Run()
            RunLine.FontSize = MyTheme.ChatFontSize - FontReduction
            RunLine.Foreground = MyTheme.TextColorTranslated
            RunLine.FontWeight = FontWeights.Normal
            RunLine.Text = "(" & ChatLine.Translated & ")"
            TB.Inlines.Add(New LineBreak) 'new line for the translated text
            TB.Inlines.Add(RunLine)


        Catch ex As Exception
            SystemError("ChatLineControl.AddTranslationRun", "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns canned keywords in Text into links and keeps everything else as plain runs. With
    ''' IsTranslation, the plain runs use the translation colour and size.
    ''' </summary>
    Private Sub AddRunsWithKeyWords(TB As TextBlock, Text As String, Optional IsTranslation As Boolean = False)

        'Check to see if the text contains non latin characters
        Dim blnContainsNonLatin As Boolean

        For Each c As Char In Text
            ' Values above 591 (U+024F) are past Latin Extended-B. One such character sends the
            ' whole text to substring matching. Char.IsLetterOrDigit accepts scripts such as
            ' Chinese or Japanese, so unspaced text would otherwise become a single "word" and its
            ' keywords would never match alone.
            If Convert.ToInt32(c) > 591 Then  ' The characters above 591 are really hard to differentiate automatically.
                blnContainsNonLatin = True
                Exit For
            End If
        Next

        If blnContainsNonLatin Then
            'Handling non-Latin chunks (e.g. Japanese, Chinese, Arabic)

            Dim Keywords As New List(Of String)()
            For Each storedresponse As clsCannedResponse In Globals.CannedResponses.Responses
                If (Not storedresponse.Keywords.Equals("")) Then
                    Dim keys() As String
                    ' Keywords are split on commas without trimming. Any spaces around a keyword
                    ' stay part of it and must appear in the text too. Contains here is
                    ' case-sensitive.
                    keys = storedresponse.Keywords.Split(","c)
                    Keywords.AddRange(keys.Where(Function(keyword) Text.Contains(keyword)))
                End If
            Next

            ' Longest first, duplicates removed.
            Dim SortedList As List(Of String) = Keywords.Distinct() _
                   .OrderByDescending(Function(str) str.Length) _
                   .Select(Function(str) str) _
                   .ToList()

            'first see if there are any keywords that are a sub-set of other keywords
            ' if we have got 2 words that are in each other, then we strip out the smaller one - i.e Absolutely -> Absolute
            Dim CopyArray As New List(Of String)
            ' Any keyword found inside a longer kept keyword is dropped, so "Absolute" goes when
            ' "Absolutely" is present. Otherwise the shorter word would cut the longer one apart
            ' during splitting.
            For c As Integer = 0 To SortedList.Count - 1
                For d As Integer = SortedList.Count - 1 To 0 Step -1
                    If SortedList(c) <> SortedList(d) Then
                        If SortedList(c).Contains(SortedList(d)) = True Then
                            CopyArray.Add(SortedList(d))
                        End If
                    End If
                Next
            Next
            SortedList.RemoveAll(Function(s) CopyArray.Contains(s))

            Dim nonLatinChunksFound As List(Of NonLatinChunk) = SplitNonLatin(Text, SortedList.ToList())

            Try

                Dim chunkString As StringBuilder = New StringBuilder()

                For Each chunk As NonLatinChunk In nonLatinChunksFound
                    Dim chunkText As String = chunk.Text
                    Dim chunkKeyword As Boolean = chunk.Keyword

                    ' Regex.Split returns empty strings where a keyword sits at the start or end
                    ' of a piece. Those strings are skipped here.
                    If chunkText.Length = 0 Then Continue For 'skip empty strings

                    ' A chunk of less than 2 characters could be a left over end symbol of a previous keyword
                    ' so don't treat it as a keyword in that case.
                    If chunkText.Length <= 1 Then
                        chunkString.Append(chunkText)
                        Continue For
                    End If

                    If Not (chunkKeyword) Then
                        chunkString.Append(chunkText)
                        Continue For
                    Else 'if we have a keyword, add the string of text we have built up
                        ' Plain text is gathered and flushed as one run just before each keyword
                        ' link, so links and text keep their order.
                        If chunkString.Length > 0 Then
                            Dim runLog As Run = New Run()
                            If IsTranslation = True Then
                                runLog.FontSize = MyTheme.ChatFontSize - FontReduction
                                runLog.Foreground = MyTheme.TextColorTranslated
                                runLog.FontWeight = FontWeights.Normal
                            End If
                            runLog.Text = chunkString.ToString()
                            TB.Inlines.Add(runLog)
                            chunkString.Clear()
                        End If

                        'add keyword to the line
                        Dim ht = New Hyperlink()
                        ht.Style = KeywordLinkStyle
                        ht.Inlines.Add(chunkText)
                        ' The relative URI "[word]" marks this as a canned keyword. ExecuteLink
                        ' strips the brackets and opens canned responses instead of a web page.
                        ht.NavigateUri = New Uri("[" & chunkText & "]", UriKind.Relative)
                        ht.ToolTip = DefaultTextStrings.CannedResponesAvailable
                        TB.Inlines.Add(ht)
                    End If
                Next

                ' Search highlighting is not applied anywhere on the keyword paths. Only
                ' translation styling is added.
                If chunkString.Length > 0 Then 'add any leftover text
                    Dim runLog As Run = New Run()
                    If IsTranslation = True Then
                        runLog.FontSize = MyTheme.ChatFontSize - FontReduction
                        runLog.Foreground = MyTheme.TextColorTranslated
                        runLog.FontWeight = FontWeights.Normal
                    End If
                    runLog.Text = chunkString.ToString()
                    TB.Inlines.Add(runLog)
                End If


            Catch ex As Exception
                SystemError("ChatLineControl.AddRunsWithKeywordss", "")
            End Try

            Exit Sub
        End If

        Try
            Dim splitLines As List(Of String) = SplitWithDelimiters(Text)
            If splitLines Is Nothing Then Exit Sub

            Dim chunkString As StringBuilder = New StringBuilder()
            For Each chunk As String In splitLines
                ' Entries of one character or fewer (delimiters, empty words and single letters)
                ' are never treated as keywords.
                If chunk.Length <= 1 Then
                    chunkString.Append(chunk)
                ElseIf ChatLine.ContainsCannedKeyword(chunk) Then
                    If chunkString.Length > 0 Then
                        Dim runLog As Run = New Run()

                        If IsTranslation = True Then
                            runLog.FontSize = MyTheme.ChatFontSize - FontReduction
                            runLog.Foreground = MyTheme.TextColorTranslated
                            runLog.FontWeight = FontWeights.Normal
                        End If
                        runLog.Text = chunkString.ToString()
                        TB.Inlines.Add(runLog)
                        chunkString.Clear()
                    End If

                    Dim ht = New Hyperlink()
                    ht.Style = KeywordLinkStyle
                    ht.Inlines.Add(chunk)
                    ht.NavigateUri = New Uri("[" & chunk & "]", UriKind.Relative)
                    ht.ToolTip = DefaultTextStrings.CannedResponesAvailable
                    TB.Inlines.Add(ht)
                Else
                    chunkString.Append(chunk)
                End If
            Next

            If chunkString.Length > 0 Then
                Dim runLog As Run = New Run()

                If IsTranslation = True Then
                    runLog.FontSize = MyTheme.ChatFontSize - FontReduction
                    runLog.Foreground = MyTheme.TextColorTranslated
                    runLog.FontWeight = FontWeights.Normal
                End If
                runLog.Text = chunkString.ToString()
                TB.Inlines.Add(runLog)
            End If
        Catch ex As Exception
            SystemError("ChatLineControl.AddRunsWithKeywords", "")
        End Try

    End Sub

    ''' <summary>
    ''' One piece of split text, with a flag telling whether it is a keyword link.
    ''' </summary>
    Private Structure NonLatinChunk
        Public Text As String
        Public Keyword As Boolean
    End Structure

    ''' <summary>
    ''' Splits text around each keyword and flags the pieces that are keywords. For example,
    ''' "abcXYZabc" with keyword "XYZ" gives "abc", "XYZ" (flagged), "abc".
    ''' </summary>
    Private Function SplitNonLatin(ByVal text As String, ByVal keywords As List(Of String)) As List(Of NonLatinChunk)
        Dim result As List(Of NonLatinChunk) = New List(Of NonLatinChunk)()

        Dim tokens As List(Of String) = New List(Of String)()
        tokens.Add(text)

        For Each keyword In keywords
            Dim newtokens As List(Of String) = New List(Of String)()

            For Each token In tokens
                ' The capture group makes Regex.Split keep the keyword itself as a separate token
                ' between the surrounding pieces.
                newtokens.AddRange(Regex.Split(token, "(" + Regex.Escape(keyword) + ")"))
            Next

            tokens = newtokens
        Next

        For Each token In tokens
            ' A token is flagged only when it equals a kept keyword exactly. A piece that merely
            ' contains one stays plain text.
            result.Add(New NonLatinChunk() With {.Text = token, .Keyword = keywords.Contains(token)})
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns False on any failure so LineContent falls back to plain-text rendering. The name and
    ''' whisper blocks already added stay in place.
    ''' </summary>
    Private Function AddMarkDownDocument(SP As StackPanel, NameLineWidth As Double) As Boolean
        'Adds, if possible, the markdown document to the line in a flowscrollviewer
        Try
            ' The pattern matches [text](target), where text has no "]" and target has no ")".
            Dim MarkDownString As String = ChatLine.Text, Markdowndoubletap As String = "\[([^\]]+)\]\(([^\)]+)\)", ConvertedMarkDown As String
            Dim Width As Double
            ' Only visitor lines get keyword links inside markdown.
            If Not ChatLine.IsOperator AndAlso ChatLine.ContainsAnyCannedKeywords Then
                Dim SplitLines As List(Of String) = SplitWithDelimiters(MarkDownString)
                Dim blnHasCodeSnippet, blnHasQuotedText, blnHasMarkdownLink As Boolean
                Dim sb As StringBuilder = New StringBuilder()
                For Each chunk As String In SplitLines

                    ' Keywords are left alone inside backticks, parentheses or square brackets.
                    ' Backticks toggle. "(" and "[" are not counted for nesting, so the first ")"
                    ' or "]" ends the span.
                    If chunk.Length <= 1 Then  'Checks to see if the chunk is one letter or character
                        If chunk = "`" Then
                            blnHasCodeSnippet = Not blnHasCodeSnippet
                        End If
                        If chunk = "(" Then
                            blnHasQuotedText = True
                        End If
                        If chunk = ")" Then
                            blnHasQuotedText = False
                        End If
                        If chunk = "[" Then
                            blnHasMarkdownLink = True
                        End If
                        If chunk = "]" Then
                            blnHasMarkdownLink = False
                        End If
                        sb.Append(chunk)
                    Else 'this is a word
                        If ChatLine.ContainsCannedKeyword(chunk) And Not blnHasCodeSnippet And Not blnHasQuotedText And Not blnHasMarkdownLink Then
                            ' A keyword becomes a markdown link to itself, for example "price"
                            ' becomes "[price](price)".
                            sb.Append("[" & chunk & "](" & chunk & ")")
                        Else
                            sb.Append(chunk)
                        End If
                    End If
                Next
                MarkDownString = sb.ToString
            End If

            ConvertedMarkDown = Regex.Replace(MarkDownString,
                                              Markdowndoubletap,
                                              Function(m As Match)
                                                  Return String.Format("<a href='{0}'>{1}</a> ({2})",
                                                      HttpUtility.HtmlAttributeEncode(m.Groups(2).Value),
                                                      HttpUtility.HtmlEncode(m.Groups(1).Value),
                                                      HttpUtility.HtmlEncode(m.Groups(2).Value))
                                              End Function)

            'need to add the name width so the whole line wraps
            Width = MeasureString(ConvertedMarkDown) + 20 'MD documents add 2 * 10 px of padding so make sure that we are wide enough to be bigger than this!
            Dim ThisDocument As Documents.FlowDocument = Markdig.Wpf.Markdown.ToFlowDocument(ConvertedMarkDown, MarkDigPipeline(), Nothing)
            Dim FlowDocumentViewer As New FlowDocumentScrollViewer
            ThisDocument.TextAlignment = TextAlignment.Left
            ThisDocument.PagePadding = New Thickness(0)
            FlowDocumentViewer.VerticalContentAlignment = VerticalAlignment.Top
            FlowDocumentViewer.HorizontalContentAlignment = HorizontalAlignment.Left
            FlowDocumentViewer.Document = ThisDocument
            ' The header row may be wider than the message, and the viewer must be at least that
            ' wide so the names and time stay on one line.
            If NameLineWidth > Width Then Width = NameLineWidth
            ' Near the parent width the viewer is left unsized and stretches. When ParentWidth was
            ' left at 0, this test always passes and no width is ever set.
            If Width >= dblParentWidth - 60 Then Width = 0 'if it is really big then don't set a width 
            If Width > 0 Then FlowDocumentViewer.Width = Width

            SP.Children.Add(FlowDocumentViewer)
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the pixel width of the widest line at the full theme font size, ignoring
    ''' FontReduction. Returns 0 on failure.
    ''' </summary>
    Private Function MeasureString(ByVal Text As String) As Double
        'Measures the width of the string on the screen.
        Try
            Dim formattedText As System.Windows.Media.FormattedText, maxwidth As Double
            Text = Text.Replace(Chr(13), "")
            Dim lines() As String = Text.Split(Chr(10))
            For Each Line As String In lines
                formattedText = New System.Windows.Media.FormattedText(Line, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(MyTheme.ChatFontFamily, FontStyles.Normal, MyTheme.ChatFontWeight, FontStretches.Normal), MyTheme.ChatFontSize, Brushes.Black, New NumberSubstitution(), 1)
                If formattedText.Width > maxwidth Then maxwidth = formattedText.Width
            Next
            Return maxwidth
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns words and single delimiter characters in order, and joining the entries gives back
    ''' the input. For example, "Hi, you" gives "Hi", ",", "", " ", "you". An empty word appears
    ''' before each delimiter that follows another delimiter. Empty input gives an empty list. Any
    ''' failure returns Nothing.
    ''' </summary>
    Private Function SplitWithDelimiters(ByVal str As String) As List(Of String)

        Try
            Dim list As List(Of String) = New List(Of String)()
            For c As Integer = 0 To str.Length - 1
                Dim word As String = String.Empty
                Dim i As Integer = c
                Dim continueOuter As Boolean = False
                ' The index is checked before it is advanced, so a word ending at the last
                ' character never reads past the string. continueOuter then ends the outer loop.
                While Char.IsLetterOrDigit(str(i))
                    word &= str(i)
                    If i < str.Length - 1 Then
                        i += 1
                    Else
                        continueOuter = True
                        c = str.Length
                        Exit While
                    End If
                End While
                list.Add(word)
                If Not continueOuter Then
                    ' Jumping c to the delimiter and adding it means the For's own increment moves
                    ' past it, so each character is used once.
                    c = i
                    list.Add(str(i).ToString)
                End If
            Next

            Return list
        Catch ex As Exception
            SystemError("ChatLineControl.SplitWithDelimiters", "")
            Return Nothing
        End Try
    End Function

    Private Sub AddLink(SP As StackPanel, TB As TextBlock, FileName As String, URL As String)
        'if an image, displays the image in the chat line
        Try
            ' A bare file name gets the chat download address in front so it becomes a full URL.
            If Mid(URL.Trim.ToLower, 1, 5) <> "http:" And Mid(URL.Trim.ToLower, 1, 6) <> "https:" Then
                'if the link does not contain a document reference then we need to append it
                URL = ThisChattingVisitor.ChatDownloadURL & URL
            End If

            'strip the timing information if we are not on an 18 server
            If Globals.WhosOnIs18Server = False Then
                Dim pos As Integer = FileName.IndexOf("_")
                ' Drops everything up to and including the first underscore. "123_report.pdf" has
                ' pos 3, and Mid from 5 gives "report.pdf". Nothing is removed when the underscore
                ' is the first character.
                If pos > 0 Then FileName = Mid(FileName, pos + 2)
            End If

            If IsImage(URL) Then
                If TB.Text.Length > 0 Then SP.Children.Add(TB) 'add the textblock if we have some text to add.
                AddImageFromURL(SP, URL, FileName)
            Else
                AddHyperLink(TB, FileName, URL)
            End If

        Catch ex As Exception
            SystemError("ChatLineControl.AddLink", "")
        End Try
    End Sub

    Private Sub AddHyperLink(TB As TextBlock, FileName As String, URL As String)
        'Adds a new hyperlink to the TextBlock for FileName linking to the URL
        Try
            ' Line breaks are removed before the URL is parsed.
            URL = URL.Replace(Chr(10), "")
            URL = URL.Replace(Chr(13), "")
            Dim NewHyperLink As New Hyperlink()

            Dim ThisUploadedFile As clsUserUploadedFile = ThisChattingVisitor.MyServer.UserUploadedFiles.DocumentFromURL(URL)
            Dim AddedString As String = ""
            ' Files found in the uploaded-file list get "&isop=true" added to the link address
            ' only. The tooltip and file name shown do not include it.
            If ThisUploadedFile IsNot Nothing And Globals.WhosOnIs19Server Then AddedString = "&isop=true"

            NewHyperLink.Foreground = MyTheme.ChatTabSelected
            NewHyperLink.IsEnabled = True
            ' A URL that is not absolute makes New Uri throw, and the catch adds the URL as plain
            ' text instead of a link.
            NewHyperLink.NavigateUri = New Uri(URL & AddedString)
            NewHyperLink.TargetName = "_blank"
            NewHyperLink.Style = HyperLinkStyle
            If ThisUploadedFile IsNot Nothing Then
                NewHyperLink.Inlines.Add(FileName & " (" & ThisUploadedFile.SizeString & ")")
                NewHyperLink.ToolTip = DefaultTextStrings.Save & " " & FileName & " (" & DefaultTextStrings.UploadedBy & " " & IIf(ThisUploadedFile.UploadedByVisitor, ThisUploadedFile.UploadedByVisitorName, ThisUploadedFile.UploadedByUser).ToString & " " & DefaultTextStrings.OnS & " " & ThisUploadedFile.Dated.ToString("G") & ")"
            Else
                If URL.Contains("document.aspx?f=") Then
                    NewHyperLink.ToolTip = DefaultTextStrings.FileExpired
                Else
                    NewHyperLink.ToolTip = DefaultTextStrings.Open & " " & URL
                End If
                If blnHasSearchTerm = True Then
                    ' A link is highlighted only when its whole text equals the search term,
                    ' ignoring case.
                    If FileName.ToLower = HighlightText.ToLower Then
                        NewHyperLink.Foreground = MyTheme.HighlightForeground
                        NewHyperLink.Background = MyTheme.HighlightBackground
                    End If
                End If
                NewHyperLink.Inlines.Add(FileName)
            End If
            TB.Inlines.Add(NewHyperLink)
        Catch
            TB.Inlines.Add(URL)
        End Try
    End Sub

    Private Function IsImage(URL As String) As Boolean
        'checks if the file is a valid type of image file to be displayed
        Try
            If URL.Length < 5 Then Return False

            If Mid(URL, 1, 4).ToLower <> "http" Then Return False

            Dim FileName As String = ""

            If (URL.Contains("document.aspx?f=") = False) Then
                'document.aspx has already been conditioned to be correct.
                Dim pos As Integer = URL.IndexOf("?")
                If pos > 0 Then
                    ' pos is zero-based and Mid is one-based, so taking pos characters keeps
                    ' everything before "?".
                    FileName = Mid(URL, 1, pos)
                Else
                    FileName = URL
                End If
            Else
                FileName = URL
            End If

            Return IsImageFileType(FileName)
        Catch
            Return False
        End Try
    End Function

    Private Sub AddImageFromURL(SP As StackPanel, URL As String, FileName As String)
        'Adds the Image contained at URL as an image to the TextBlock, and adds a link and image filename underneath.
        'This thumbnail can be clicked and opened
        Try
            ' The thumbnail sits in row 0, column 0, which is 105 wide. The link spans both
            ' columns in row 1. When no thumbnail can be made, only the link row is shown.
            Dim ThisGrid As New Grid()
            Dim CD As New ColumnDefinition
            Dim CD2 As New ColumnDefinition
            Dim RD1 As New RowDefinition
            Dim RD2 As New RowDefinition

            Dim Text As New TextBlock
            Text.FontSize = MyTheme.ChatFontSize - FontReduction
            Text.TextWrapping = TextWrapping.Wrap
            Text.AddHandler(Hyperlink.RequestNavigateEvent, New RequestNavigateEventHandler(AddressOf LinkClicked))
            AddHyperLink(Text, FileName, URL)
            Grid.SetRow(Text, 1)
            Grid.SetColumnSpan(Text, 2)

            ThisGrid.Children.Add(Text)

            CD.Width = New GridLength(105)
            ThisGrid.RowDefinitions.Add(RD1)
            ThisGrid.RowDefinitions.Add(RD2)
            ThisGrid.ColumnDefinitions.Add(CD)
            ThisGrid.ColumnDefinitions.Add(CD2)

            Dim imageborder As New Border()
            imageborder.Background = MyTheme.WhiteBrush
            imageborder.Padding = New Thickness(2)
            imageborder.Margin = New Thickness(0)
            imageborder.BorderBrush = MyTheme.ListViewSeparator
            imageborder.BorderThickness = New Thickness(1)
            If (MyTheme.CornerRadius > 0) Then imageborder.CornerRadius = New CornerRadius(MyTheme.CornerRadius)
            imageborder.SnapsToDevicePixels = True
            imageborder.HorizontalAlignment = HorizontalAlignment.Left

            Dim ThisImage As New Image()
            ThisImage = GetImageThumbNailFromURL(URL)
            If (ThisImage IsNot Nothing) Then
                If ThisImage.Height > 80 Then
                    imageborder.Height = 82
                Else
                    imageborder.Height = ThisImage.Height + 2
                End If
                imageborder.Width = ThisImage.Width + 2
                imageborder.Child = ThisImage
                ' The tab-separated file name and URL are what the viewer receives on click.
                ThisImage.Tag = FileName & vbTab & URL
                ThisImage.Cursor = Cursors.Hand
                AddHandler ThisImage.MouseLeftButtonDown, AddressOf ThumbImage_Click
                ThisGrid.Children.Add(imageborder)
            End If

            SP.Children.Add(ThisGrid)

        Catch
        End Try
    End Sub

    Private Sub ThumbImage_Click(sender As Object, e As MouseButtonEventArgs)
        'Clicking on an image thumbnail while in line should open it in a viewer.
        Try
            Dim ClickedImage As Image = TryCast(sender, Image)
            If ClickedImage IsNot Nothing Then
                ' One viewer window per line, created on first use and reused afterwards.
                If ImageView Is Nothing Then
                    ImageView = New ChatLineImageViewControl()
                    ImageView.Owner = Globals.ApplicationMainWindow
                End If
                ImageView.ShowImage(ClickedImage.Tag.ToString())
                ImageView.Show()
            End If
        Catch
        End Try
    End Sub

    Private Sub PreviewPDF(ByVal URL As String, ByVal FileName As String)
        'Opens the PDF FileName in the viewer screen
        Try
            If ImageView Is Nothing Then
                ImageView = New ChatLineImageViewControl()
                ImageView.Owner = Globals.ApplicationMainWindow
            End If
            ImageView.ShowPDF(URL, FileName)
            ImageView.Show()
        Catch
        End Try
    End Sub

    Private Sub PreviewDocument(URL As String, FileName As String)
        'Opens the document FileName in the viewer screen
        Try
            If ImageView Is Nothing Then
                ImageView = New ChatLineImageViewControl()
                ImageView.Owner = Globals.ApplicationMainWindow
            End If
            ImageView.ShowDocument(URL, FileName)
            ImageView.Show()
        Catch
        End Try
    End Sub

    Private Function GetImageThumbNailFromURL(URL As String) As Image
        Try
            Dim ThisBitmap As New BitmapImage()
            ThisBitmap.BeginInit()
            ThisBitmap.UriSource = New Uri(URL, UriKind.RelativeOrAbsolute)
            ThisBitmap.CacheOption = BitmapCacheOption.OnLoad
            ' Decoding at 100 pixels wide keeps the thumbnail small in memory. No height is set,
            ' so the aspect ratio is kept, and it fits the 105-wide column.
            ThisBitmap.DecodePixelWidth = 100
            ThisBitmap.EndInit()
            Return New Image With {.Source = ThisBitmap, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub OpenLink(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        'Opens a link via canned responses
        Try
            Dim URL As String = e.Parameter.ToString

            ' Anything that is not http, www or mailto is wrapped in brackets so ExecuteLink
            ' treats it as a canned keyword. For example, "price" becomes "[price]".
            If Mid(URL, 1, 4).ToLower <> "http" And Mid(URL, 1, 4).ToLower <> "www." And Mid(URL, 1, 7).ToLower <> "mailto:" Then
                If Mid(URL, 1, 1) <> "[" Then URL = "[" & URL
                If Mid(URL, URL.Length, 1) <> "]" Then URL = URL & "]"
            End If
            ExecuteLink(URL)
        Catch
        End Try
    End Sub

    Private Sub LinkClicked(sender As Object, e As Navigation.RequestNavigateEventArgs)
        ExecuteLink(e.Uri.ToString)
    End Sub

    Private Sub ExecuteLink(URL As String)
        'Opens a link via the lines built hyperlink
        Try

            ' "[...]" is a keyword link, and the first and last characters are removed. For
            ' example, "[price]" becomes "price".
            If Mid(URL, 1, 1) = "[" Then
                'if a straight keyword then it will appear as a link with a [ and ] around it.
                'check is this is a canned responses or a webpage
                URL = Mid(URL, 2)
                URL = Mid(URL, 1, URL.Length - 1)

                If Mid(URL.ToLower, 1, 7) = "http://" Or Mid(URL.ToLower, 1, 8) = "https://" Then
                    Dim Confirm As New URLConfirmPopup()
                    Confirm.WhosOn = ThisChattingVisitor.MyServer
                    Confirm.Owner = Globals.ApplicationMainWindow
                    Confirm.URL = URL
                    Confirm.ShowDialog()
                Else
                    'We have to deal with a canned response....
                    URL = URL.Trim.ToLower
                    If ThisChattingVisitor.CannedSearchText.Contains(URL) = False Then
                        ThisChattingVisitor.CannedSearchText.Add(URL)
                    End If
                    ThisChattingVisitor.CannedResponsesOpen = True
                    Globals.ApplicationMainWindow.ChatKeywordClicked(ThisChattingVisitor)
                End If
            ElseIf URL.IndexOf("/document.aspx?f=") <> -1 Then
                'this is an image saved on the server.
                Dim FileName As String = "", pos As Integer = URL.IndexOf("="), ForcedOperator As String = ""
                ' pos is zero-based, so Mid from pos + 2 starts just after the first "=".
                If pos > 0 Then FileName = Mid(URL, pos + 2)

                'check whether we are forcing the document to be opened as a operator as visitors aren't allowed to download without permission
                If FileName.Contains("&isop=true") Then
                    ForcedOperator = "&isop=true"
                    ' The marker is removed case-insensitively for the lookup and added back to
                    ' every server request.
                    FileName = Replace(FileName, "&isop=true", "", 1, , CompareMethod.Text)
                End If

                Dim File = ThisChattingVisitor.MyServer.UserUploadedFiles.DocumentFromHashedFileName(FileName)
                'try and keep operator file references just in case the visitor link has expired
                If File Is Nothing Then
                    File = ThisChattingVisitor.MyServer.DocumentGetInfo(FileName & ForcedOperator)
                Else
                    File = ThisChattingVisitor.MyServer.DocumentGetInfo(FileName & ForcedOperator)
                End If

                ' An unknown or expired file shows an information box with OK only.
                If File Is Nothing Then
                    AskForConfirmation(DefaultTextStrings.Chat, DefaultTextStrings.FileExpired, False, MessageBoxImage.Information)
                Else
                    If Globals.WhosOnIs19Server Then
                        ' On version 19 servers, PDFs and the listed text and office types open in
                        ' the viewer. Every other type is downloaded.
                        Select Case File.Extension.ToLower
                            Case "pdf"
                                PreviewPDF(URL, File.FileName)
                            Case "xlsx", "xls", "csv", "txt", "md", "xml", "docx", "rtf"
                                PreviewDocument(URL, File.FileName)
                            Case Else
                                ThisChattingVisitor.MyServer.DocumentGet(FileName & ForcedOperator)
                        End Select
                    Else
                        ThisChattingVisitor.MyServer.DocumentGet(FileName & ForcedOperator)
                    End If
                End If

            ElseIf URL.Contains(".pdf") And Globals.WhosOnIs19Server Then
                PreviewPDF(URL, URL)
            Else

                'otherwise we are just opening a link
                Dim Confirm As New URLConfirmPopup()
                Confirm.WhosOn = ThisChattingVisitor.MyServer
                Confirm.Owner = Globals.ApplicationMainWindow
                Confirm.URL = URL
                Confirm.ShowDialog()
            End If
        Catch
            SystemError("ChatLineControl.ExecuteLink", "")
        End Try
    End Sub

    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnCopy.Click
        ' Copies the raw message only, without names, time or translation.
        Clipboard.SetText(ChatLine.Text)
    End Sub

    Private Sub btnMark_Click(sender As Object, e As RoutedEventArgs) Handles btnMark.Click
        'marks the text as a keyword to be used in a canned response
        Try
            Dim CannedResponseWindow As New CannedResponseNew With {.ThisChattingVisitor = ThisChattingVisitor, .Owner = Application.Current.MainWindow}
            CannedResponseWindow.Update(ChatLine)
            CannedResponseWindow.ShowDialog()
        Catch
            SystemError("ChatLineControl.btnMark", "")
        End Try
    End Sub

    Private Sub btnSend_Click(sender As Object, e As RoutedEventArgs) Handles btnSend.Click
        'sends the line contained in the chatline to the listbox
        On Error Resume Next
        Dim MainWindow As MainWindow = Globals.ApplicationMainWindow
        MainWindow.ChatWhisperSend(ThisChattingVisitor, ChatLine.Text)
    End Sub

    Private Sub btnSpeak_Click(sender As Object, e As RoutedEventArgs) Handles btnSpeak.Click
        On Error Resume Next
        'Converts the text to speech within this line.
        Dim MainWindow As MainWindow = Globals.ApplicationMainWindow
        Dim ThisText As String = ChatLine.Text
        ' Markdown is reduced to plain text so its syntax is not read aloud.
        If ChatLine.IsMarkDown = True Then ThisText = Markdig.Markdown.ToPlainText(ThisText)
        MainWindow.SpeakText(ThisText)
    End Sub

    Private Sub btnValidate_Click(sender As Object, e As RoutedEventArgs) Handles btnValidate.Click
        'Passes the text in the string to the confirm popup
        Try
            ' Only the first email address in the message is used. An empty result does nothing.
            Dim ThisEmailAddress As String = WhosOnClientCore.Globals.ExtractFirstEmailAddress(ChatLine.Text)
            If ThisEmailAddress.Length > 0 Then
                If AskForConfirmation(TextString("txtTwoFactor", "Two Factor Authentication", "", "", ""), TextString("txtTwoFactorConfirm", "Send an email to %VALUE% with a unique code to enter into the chat window?", ThisEmailAddress, "", ""), True) = True Then
                    'send the email to the visitor with the random name
                    Dim RandomBytes(3) As Byte
                    Using ThisRandom As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                        ThisRandom.GetBytes(RandomBytes)
                    End Using
                    Dim ActualString As String
                    ' Four random bytes become an unsigned value reduced to the range 1 to 999998,
                    ' then left-padded to six digits. For example, 4213 gives "0000004213", the
                    ' last six characters are "004213", and the code is "W-004213". The code is
                    ' never "000000" or "999999".
                    ActualString = "000000" & (BitConverter.ToUInt32(RandomBytes, 0) Mod 999998UI + 1UI).ToString
                    ActualString = "W-" & Right(ActualString, 6)

                    Dim SendingMessage As String = TextString("txtTwoFactorMessage", "Please enter the code below into your chat session with %VALUE% to verify", Globals.MyConnectedUser.MyName, "", "")
                    Dim ShowingMessage As String = TextString("txtTwoFactorWaiting", "Verification code %VALUE% sent to %VALUE2%.", ActualString, ThisEmailAddress, "")
                    Dim VisitorMessage As String = TextString("txtTwoFactorWaitingVisitor", "An email has been sent to %VALUE%. Please check the email and enter the code received here.", ThisEmailAddress, "", "")

                    If WhosOnClientCore.Globals.ThisServer.SendTwoFactorAuthRequest(ThisChattingVisitor, ThisEmailAddress, ActualString, SendingMessage, ShowingMessage, VisitorMessage) = True Then
                        ' The code is stored on the line only when the server reports that the
                        ' email was sent, so a failed send leaves no code to match against.
                        ChatLine.TwoFactorCode = ActualString
                    End If
                End If
            End If
        Catch
            SystemError("ChatLineControl.btnValidate", "")
        End Try
    End Sub

    ''' <summary>
    ''' Any click switches the line to copy mode. This class never sets it back to False.
    ''' </summary>
    Private Sub ChatLineControl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        CopyBoxVisible = True
    End Sub

    Private Sub ChatLineControl_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonDown
        CopyBoxVisible = True
    End Sub

    Private Function AskForConfirmation(Heading As String, Message As String, Optional ShowCancel As Boolean = True, Optional UseIcon As MessageBoxImage = MessageBoxImage.None) As Boolean
        Try
            Dim okbutton As MessageBoxButton, DefaultResponse As MessageBoxResult, Result As MessageBoxResult, blnReturn As Boolean = False, Icon As MessageBoxImage
            If ShowCancel = False Then
                Icon = MessageBoxImage.Information
                okbutton = MessageBoxButton.OK
                DefaultResponse = MessageBoxResult.OK
            Else
                Icon = MessageBoxImage.Question
                okbutton = MessageBoxButton.YesNo
                DefaultResponse = MessageBoxResult.Yes
            End If
            ' An explicit icon replaces the default icon for either form.
            If UseIcon <> MessageBoxImage.None Then Icon = UseIcon
            Result = MessageBox.Show(Message, Heading, okbutton, Icon, DefaultResponse)
            ' Yes and Cancel count as confirmation. The OK-only form returns OK, so it gives
            ' False, and callers using it ignore the result.
            If Result = MessageBoxResult.Cancel Or Result = MessageBoxResult.Yes Then blnReturn = True
            Return blnReturn
        Catch
            Return False
        End Try
    End Function

    Private Sub btnBotFeedback_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub LineContentControl_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles LineContentControl.MouseEnter
        ' In copy mode the toolbar is hidden, so no popup is started.
        If Me.CopyBoxVisible = False Then OpenPopup()
    End Sub

    Private PopupOpenedTimer As DispatcherTimer
    ''' <summary>
    ''' The timer keeps ticking every 400 ms while the pointer is over the line or the popup. It
    ''' stops only when the pointer has left both.
    ''' </summary>
    Private Sub OpenPopup()
        'a timer is used to open this popup so that it isn't just jarringly flashing the window open
        Try
            If PopupOpenedTimer Is Nothing Then
                Me.PopupOpenedTimer = New DispatcherTimer()
                AddHandler PopupOpenedTimer.Tick, AddressOf PopupOpenTimer_Tick
                PopupOpenedTimer.Interval = TimeSpan.FromMilliseconds(400)
            End If
            PopupOpenedTimer.Start()
        Catch
        End Try
    End Sub

    Public Sub PopupOpenTimer_Tick(sender As Object, e As EventArgs)
        'If the mouse isn't over the control then close the popup
        On Error Resume Next
        ' The popup counts as hovered too, so moving onto the toolbar does not close it.
        If (LineContentControl.IsMouseOver = False And PopupMenu.IsMouseOver = False) Then
            PopupMenu.IsOpen = False
            PopupOpenedTimer.Stop()
        Else
            If (PopupMenu.IsOpen = False) Then
                PopupMenu.IsOpen = True
            End If
        End If
    End Sub
End Class
