' Fills the chat control's panels from the chatting visitor's data: new transcript lines, older
' lines for another operator's chat, the visit detail, page and form grids, the follow-page
' browser, canned text for the chat box and the survey grid. Auto-text works in two steps: a fill
' method stores a suggestion in strAutoText and starts AutoTextTimer, and the timer tick later
' shows it as a watermark if the chat box is still empty. Visit detail rebuilds its grids from
' scratch each time, then calls FillBrowser. Most public entry points catch their own exceptions:
' some report them through SystemError, while others swallow them silently.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports WhosOnClientCore

Partial Public Class ChatUserControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Asks the server for more lines of another operator's chat. It only does so when the operator
    ''' has the chat-store right and not all lines are loaded yet.
    ''' </summary>
    Private Sub LoadMore()

        Try
            If Not ThisChattingVisitor.IsOtherOperator Then Exit Sub
            If Not Globals.MyConnectedUser.Rights.CanOperatorChatStore Then Exit Sub
            If ThisChattingVisitor.IsOtherOperatorLoadedAllLines Then Exit Sub
            ' FillComplete is cleared before the request so that the LoadingVisibility binding,
            ' raised next, can show a loading state while the lines are fetched.
            FillComplete = False
            FirePropertyChanged("LoadingVisibility")
            ThisServer.SendGetOperatorChatLines(ThisChattingVisitor)
        Catch
            SystemError("ChatUserControl.btnLoadMore")
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes the transcript after new lines arrive. The order matters: lines are filled first,
    ''' then the preview, then the wrap-up. Scrolling comes last so the view lands on the final
    ''' content.
    ''' </summary>
    Public Sub FillNewLines()
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ChatLines Is Nothing Then Exit Sub
            ChatLines.FillNewLines()
            ' Sentiment is only tracked for visitor chats; an operator-to-operator chat keeps
            ' whatever score it already had.
            If Not ThisChattingVisitor.IsOtherOperator() Then CurrentSentimentScore = ThisChattingVisitor.Chat.SentimentScore()
            ChatLines.ShowPreview()
            ChatLines.FillWrapUp()
            ' Once real lines are shown, any auto-text watermark suggestion is out of date and is
            ' removed.
            HideWaterMark()
            ChatLines.ScrollToEnd()
            Refresh()
        Catch
            SystemError("ChatUserControl.FillNewLines")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the auto-text watermark shown over the empty chat box. The text is reset as well as
    ''' hidden so a stale suggestion cannot reappear when visibility is later set back. Errors are
    ''' ignored through On Error Resume Next.
    ''' </summary>
    Private Sub HideWaterMark()
        On Error Resume Next
        If lblWaterMark.Visibility = Visibility.Visible Then
            lblWaterMark.Visibility = Visibility.Hidden
            lblWaterMark.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Starts building an auto-text suggestion, but only while the operator has typed nothing and
    ''' no earlier suggestion is still waiting on AutoTextTimer.
    ''' </summary>
    Public Sub FillAutoTextThreadStart()
        Try
            If txtChat.Text.Length > 0 Then Exit Sub
            If AutoTextTimer.IsEnabled Then Exit Sub
            ' With a version 19 server the suggestion already sits on the chat, so it is read on
            ' the calling thread. Otherwise the canned-response match runs on a thread-pool task
            ' through Task.Run.
            If WhosOnIs19Server Then
                FillAutoTextFromServerSuggestion()
            Else
                Task.Run(Sub() FillAutoText())
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' One-shot display of the pending suggestion: the timer is stopped first so each suggestion is
    ''' shown at most once.
    ''' </summary>
    Private Sub AutoTextTimer_Tick(sender As Object, e As EventArgs)
        Try
            AutoTextTimer.Stop()
            If strAutoText.Length > 0 Then
                ' The suggestion only appears if the box is still empty when the timer fires. If
                ' the operator started typing in the meantime, the watermark is hidden instead.
                If txtChat.Text.Length = 0 Then

                    lblWaterMark.Text = strAutoText
                    lblWaterMark.Visibility = Visibility.Visible
                Else
                    HideWaterMark()
                End If
                ' strAutoText is consumed here in both branches, so a later tick with nothing new
                ' falls through to hiding the watermark.
                strAutoText = ""
            Else
                HideWaterMark()
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Picks a canned response whose subject matches the visitor's last line and queues it as
    ''' auto-text. Nothing is queued for an inactive chat, when the last line is from the operator
    ''' or the server, or when the match has an empty response.
    ''' </summary>
    Private Sub FillAutoText()
        Try
            If Not ThisChattingVisitor.Chat.IsActive Then Exit Sub
            Dim LastChatLine As clsChatLine = ThisChattingVisitor.LastChatLine
            If LastChatLine IsNot Nothing Then
                If LastChatLine.IsOperator = False And Not LastChatLine.IsServerMessage Then
                    Dim ThisCannedResponse As clsCannedResponse = Globals.CannedResponses.ResponseMatchingSubjectForChatLine(LastChatLine, ThisChattingVisitor.Site)
                    If ThisCannedResponse IsNot Nothing Then
                        If ThisCannedResponse.Response.Length > 0 Then
                            ' Chat text replacements are applied before display, so the watermark
                            ' shows the text as it would be sent.
                            strAutoText = ThisChattingVisitor.ChatTextReplacements(ThisCannedResponse.Response)

                            ' The attachment is held as a hashed file name. It is shown as "
                            ' [FileName]" only if it resolves to a known uploaded document;
                            ' otherwise the suggestion is shown without it.
                            If ThisCannedResponse.Attachments.Length > 0 Then

                                Dim ThisDoc As clsUserUploadedFile = UserUploadedFiles.DocumentFromHashedFileName(ThisCannedResponse.Attachments)
                                If ThisDoc IsNot Nothing Then

                                    strAutoText = strAutoText & " [" & ThisDoc.FileName & "]"

                                End If
                            End If
                            ' Starting the timer delays the display. AutoTextTimer_Tick later
                            ' decides whether the chat box is still empty enough to show it.
                            AutoTextTimer.Start()

                        End If
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as FillAutoText, but the text comes from the suggestion the server last attached
    ''' to the chat rather than from a local canned-response match.
    ''' </summary>
    Private Sub FillAutoTextFromServerSuggestion()
        Try
            If Not ThisChattingVisitor.Chat.IsActive Then Exit Sub
            Dim LastChatLine As clsChatLine = ThisChattingVisitor.LastChatLine
            If LastChatLine IsNot Nothing Then
                If LastChatLine.IsOperator = False And Not LastChatLine.IsServerMessage Then
                    If ThisChattingVisitor.Chat.LastServerSuggestion.Length > 0 Then
                        strAutoText = ThisChattingVisitor.Chat.LastServerSuggestion

                        If ThisChattingVisitor.Chat.LastServerSuggestionAttachment.Length > 0 Then

                            Dim ThisDoc As clsUserUploadedFile = UserUploadedFiles.DocumentFromHashedFileName(ThisChattingVisitor.Chat.LastServerSuggestionAttachment)
                            If ThisDoc IsNot Nothing Then

                                strAutoText = strAutoText & " [" & ThisDoc.FileName & "]"

                            End If
                        End If

                        ' The server suggestion and its attachment are cleared once taken, so the
                        ' same suggestion is not queued again on the next call.
                        ThisChattingVisitor.Chat.LastServerSuggestion = ""
                        ThisChattingVisitor.Chat.LastServerSuggestionAttachment = ""
                        AutoTextTimer.Start()

                    End If
                End If
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the visit detail, pages-viewed and form-variable grids for the visitor. It only
    ''' does so once visit detail has arrived and the chat is not with another operator.
    ''' </summary>
    Public Sub FillVisitDetail()
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ThisChattingVisitor.Chat.VisitDetailReceived And Not ThisChattingVisitor.IsOtherOperator Then
                With ThisChattingVisitor.Chat.ChatVisitDetail
                    ' The contact form is updated only the first time detail is filled for this
                    ' control. VisitDetailUpdatedOnce is never cleared here, so later fills leave
                    ' the form as the operator may have edited it.
                    If Not VisitDetailUpdatedOnce Then
                        VisitorContactForm.Update()
                        VisitDetailUpdatedOnce = True
                    End If
                    lblVisitDetailHeader.Text = DefaultTextStrings.VisitDetailFor & ":" & " (" & ThisChattingVisitor.VisitorName & ") " & ThisChattingVisitor.Chat.ChatVisitDetail.DNS
                    lblVisitDetailHeader.Foreground = MyTheme.TextColorLighter
                    ' All three grids are cleared before rows are added, because each Add call
                    ' appends a RowDefinition and uses its index. Without the clear, a second fill
                    ' would double every row.
                    gridVisitDetail.RowDefinitions.Clear()
                    gridVisitDetail.Children.Clear()

                    gridVisitPages.RowDefinitions.Clear()
                    gridVisitPages.Children.Clear()

                    gridVisitForms.RowDefinitions.Clear()
                    gridVisitForms.Children.Clear()

                    ' DNS is shown only when a lookup succeeded and gave something other than the
                    ' bare IP, to avoid repeating the address.
                    If .DNS <> "[notfound]" And .DNS <> .IP Then _
                        AddVisitDetailLine(TextString("lblDNS", "DNS"), .DNS)

                    ' AddVisitDetailLine drops blank values, so every field below only produces a
                    ' row when it has content.
                    AddVisitDetailLine(TextString("lblIPAddress", "IP Address"), .IP)



                    AddVisitDetailLine(TextString("lblStarted", "Started"), .SessionStarted.ToString("G"))

                    AddVisitDetailLine(TextString("lblUserName", "Username"), .UserName)
                    AddVisitDetailLine(TextString("lblCountry", "Country"), .Country)

                    ' Location is City plus the region in brackets when there is one, for example
                    ' "City (Region)". The value links to a maps search built from city, region
                    ' and country.
                    AddVisitDetailLine(TextString("lblLocation", "Location"), .City & IIf(.Region.Length > 0, " (" & .Region & ")", "").ToString, GoogleMapsSearch(.City, .Region, .Country))
                    AddVisitDetailLine(TextString("lblLanguage", "Language"), .Language)

                    AddVisitDetailLine(TextString("lblOrganization", "Organization"), .Organization, GoogleSearch(.Organization))
                    ' Shown as, for example, "3 Of 5" for the third of five visits.
                    AddVisitDetailLine(TextString("lblVisitNumber", "Visit Number"), .VisitNumber.ToString & " Of " & .Visits.ToString)

                    AddVisitDetailLine(TextString("lblEntryAlert", "Entry Alert"), .AlertDescription)
                    AddVisitDetailLine(TextString("lblSearchEngine", "Search Engine"), .SearchEngine)

                    AddVisitDetailLine(TextString("lblReferrer", "Referrer"), .Referrer, .Referrer)
                    AddVisitDetailLine(TextString("lblKeywords", "Keywords"), .Keywords)
                    ' First referrer and first entry alert only mean something for a returning
                    ' visitor, so they are shown from the second visit on.
                    If .VisitNumber > 1 Then
                        AddVisitDetailLine(TextString("txtFirst", "First") & " " & TextString("lblReferrer", "Referrer"), .FirstReferrer, .FirstReferrer)
                        AddVisitDetailLine(TextString("txtFirst", "First") & " " & TextString("lblEntryAlert", "Entry Alert"), .FirstAlertDescription)
                    End If
                    AddVisitDetailLine(TextString("lblOperatingSystem", "Operating System"), .OperatingSystem)
                    AddVisitDetailLine(TextString("lblBrowser", "Browser"), .Browser)

                    AddVisitDetailLine(TextString("lblContactName", "Contact Name"), .ContactName)
                    AddVisitDetailLine(TextString("lblEmailAddress", "Email Address"), .ContactEmail, IIf(.ContactEmail.Length > 0, "mailto:" & .ContactEmail, "").ToString)
                    ' Company name is skipped when it equals the organization already listed
                    ' above, to avoid a duplicate row.
                    If .ContactCompany <> .Organization Then AddVisitDetailLine(TextString("lblCompanyName", "Company Name"), .ContactCompany, GoogleSearch(.ContactCompany))
                    AddVisitDetailLine(TextString("lblPhone", "Telephone"), .ContactTelephone)
                    ' The address parts are joined with spaces. If every part is empty the result
                    ' is only spaces, which AddVisitDetailLine trims to nothing, so no row
                    ' appears.
                    AddVisitDetailLine(TextString("lblAddress", "Address"), .ContactStreet & " " & .ContactCity & " " & .ContactZip & " " & .ContactCountry)
                    AddVisitDetailLine(TextString("lblWebAddress", "Web Site"), .ContactWebSite, .ContactWebSite)
                    AddVisitDetailLine(TextString("lblNotes", "Notes"), .ContactNotes)
                    If .Invited Then AddVisitDetailLine(TextString("lblInvited", "Invited"), "Yes")
                    If .Chatted Then AddVisitDetailLine(TextString("lblChatted", "Chatted"), "Yes")
                    If .ProspectTypes.Length > 0 Then AddVisitDetailLine(TextString("lblProspect", "Prospect"), .ProspectTypes)
                    If .Customer Then
                        AddVisitDetailLine(TextString("lblCustomer", "Customer"), "Yes")
                        AddVisitDetailLine(TextString("lblRevenue", "Revenue"), .ThisVisitRevenue.ToString)
                    End If
                    If .ThisVisitCost > 0 Then AddVisitDetailLine(TextString("lblThisVisitCost", "This Visit Cost"), .ThisVisitCost.ToString)
                    If .TotalCost > 0 Then AddVisitDetailLine(TextString("lblTotalCost", "Total Cost"), .TotalCost.ToString)
                    If .TotalRevenue > 0 Then AddVisitDetailLine(TextString("lblTotalRevenue", "Total Revenue"), .TotalRevenue.ToString)

                    Dim ThisText As String
                    Dim tb As TextBlock
                    Dim thisPage As clsVisitDetailPage
                    Dim lrc As Integer
                    ' The page and form grids use one point less than the chat font, with a floor
                    ' of 11. For example, a chat font of 14 gives 13, while a chat font of 10
                    ' gives 9, which is raised to 11.
                    Dim FontSize = MyTheme.ChatFontSize - 1

                    If FontSize < 11 Then FontSize = 11
                    ' Row 0 of the pages grid is a header row for number, time and name. Page rows
                    ' therefore start at row 1.
                    gridVisitPages.RowDefinitions.Add(New RowDefinition())

                    tb = New TextBlock
                    tb.Text = TextString("txtNumber", "No")
                    tb.FontSize = FontSize
                    tb.FontWeight = FontWeights.Medium
                    tb.Foreground = MyTheme.ChatTabSelected
                    ' The first header cell sets Grid.Column 0 explicitly. The numbering cells
                    ' below leave it unset, which places them in the same column by default.
                    tb.SetValue(Grid.ColumnProperty, 0)
                    gridVisitPages.Children.Add(tb)

                    tb = New TextBlock
                    tb.Text = TextString("txtTime", "Time")
                    tb.FontSize = FontSize
                    tb.FontWeight = FontWeights.Medium
                    tb.Foreground = MyTheme.ChatTabSelected
                    tb.SetValue(Grid.ColumnProperty, 1)
                    gridVisitPages.Children.Add(tb)

                    tb = New TextBlock
                    tb.Text = TextString("lblName", "Name")
                    tb.FontSize = FontSize
                    tb.FontWeight = FontWeights.Medium
                    tb.Foreground = MyTheme.ChatTabSelected
                    tb.SetValue(Grid.ColumnProperty, 2)
                    gridVisitPages.Children.Add(tb)
                    For lrc = 0 To .PagesViewed.Count - 1
                        thisPage = .PagesViewed.Item(lrc)


                        gridVisitPages.RowDefinitions.Add(New RowDefinition())
                        ' In Visual Basic a local declared without an initializer inside a loop
                        ' keeps its value between iterations. TotalRows therefore counts 1, 2, 3
                        ' across the pages and gives the running page number.
                        Dim TotalRows As Integer
                        TotalRows += 1
                        tb = New TextBlock
                        tb.Text = TotalRows.ToString
                        tb.Foreground = MyTheme.TextColorLighter
                        tb.FontSize = FontSize
                        ' Each cell takes the index of the row just added, so the cells line up
                        ' with that page's row.
                        tb.SetValue(Grid.RowProperty, gridVisitPages.RowDefinitions.Count - 1)
                        gridVisitPages.Children.Add(tb)

                        tb = New TextBlock
                        tb.Text = thisPage.PageTime.ToShortTimeString

                        tb.Foreground = MyTheme.TextColorLighter
                        tb.FontSize = FontSize
                        tb.SetValue(Grid.RowProperty, gridVisitPages.RowDefinitions.Count - 1)
                        tb.SetValue(Grid.ColumnProperty, 1)
                        gridVisitPages.Children.Add(tb)

                        tb = New TextBlock
                        tb.Foreground = MyTheme.TextColorLighter
                        tb.FontSize = FontSize
                        tb.SetValue(Grid.RowProperty, gridVisitPages.RowDefinitions.Count - 1)
                        tb.SetValue(Grid.ColumnProperty, 2)
                        If Not thisPage.PageURL.Contains("http") Then

                            If ThisChattingVisitor.Site IsNot Nothing Then
                                ThisText = ThisChattingVisitor.Site.Domain
                                If Mid(ThisText, 1, 4) <> "http" Then ThisText = "http://" & ThisText

                                ' A trailing slash is added only when missing, so a domain already
                                ' ending in "/" does not get a double slash.
                                If Mid(ThisText, ThisText.Length, 1) <> "/" Then ThisText = ThisText & "/"

                                ThisText = ThisText & thisPage.PageName
                                ' The rebuilt URL is written back to the page record. Later fills
                                ' then see an http URL and skip the rebuild.
                                thisPage.PageURL = ThisText

                            End If

                        End If
                        ' If the URL cannot be parsed as absolute, for example when no site was
                        ' available to rebuild it, the Uri constructor throws. The Catch then
                        ' shows the page name as plain text instead of a link.
                        Try
                            Dim link As New Hyperlink()
                            link.NavigateUri = New Uri(thisPage.PageURL, UriKind.Absolute)
                            link.TargetName = "_blank"
                            link.TextDecorations = Nothing
                            link.Foreground = MyTheme.TextColorLighter
                            link.Inlines.Add(thisPage.PageName)
                            ' Clicks go to PageLinkClick instead of relying on the hyperlink's own
                            ' navigation.
                            AddHandler link.Click, AddressOf PageLinkClick
                            tb.Inlines.Add(link)
                        Catch
                            tb.Text = thisPage.PageName

                        End Try

                        gridVisitPages.Children.Add(tb)
                    Next


                    ' The form grid gets a header row plus one row per form variable. Its border
                    ' is collapsed when the visit has no form data, so an empty table is not
                    ' shown.
                    If .FormVariables.Count > 0 Then
                        gridVisitForms.RowDefinitions.Add(New RowDefinition())
                        tb = New TextBlock
                        tb.Text = TextString("lblFormName", "Form Name")
                        tb.FontSize = FontSize
                        tb.FontWeight = FontWeights.Medium
                        tb.Foreground = MyTheme.ChatTabSelected
                        tb.SetValue(Grid.ColumnProperty, 0)
                        gridVisitForms.Children.Add(tb)

                        tb = New TextBlock
                        tb.Text = TextString("lblFieldName", "Field Name")
                        tb.FontSize = FontSize
                        tb.FontWeight = FontWeights.Medium
                        tb.Foreground = MyTheme.ChatTabSelected
                        tb.SetValue(Grid.ColumnProperty, 1)
                        gridVisitForms.Children.Add(tb)

                        tb = New TextBlock
                        tb.Text = TextString("lblFieldValue", "Value")
                        tb.FontSize = FontSize
                        tb.FontWeight = FontWeights.Medium
                        tb.Foreground = MyTheme.ChatTabSelected
                        tb.SetValue(Grid.ColumnProperty, 2)
                        gridVisitForms.Children.Add(tb)

                        Dim ThisFormVar As clsVisitDetailFormVar
                        For lrc = 0 To .FormVariables.Count - 1
                            ThisFormVar = .FormVariables.Item(lrc)


                            gridVisitForms.RowDefinitions.Add(New RowDefinition())
                            ' Same loop-local counter behavior as in the pages loop. The row
                            ' placement itself uses RowDefinitions.Count - 1.
                            Dim TotalRows As Integer
                            TotalRows += 1
                            tb = New TextBlock
                            tb.Text = ThisFormVar.FormName
                            tb.Foreground = MyTheme.TextColorLighter
                            tb.FontSize = FontSize
                            tb.SetValue(Grid.RowProperty, gridVisitForms.RowDefinitions.Count - 1)
                            gridVisitForms.Children.Add(tb)

                            tb = New TextBlock
                            tb.Text = ThisFormVar.FieldName
                            tb.Foreground = MyTheme.TextColorLighter
                            tb.FontSize = FontSize
                            tb.SetValue(Grid.RowProperty, gridVisitForms.RowDefinitions.Count - 1)
                            tb.SetValue(Grid.ColumnProperty, 1)
                            gridVisitForms.Children.Add(tb)

                            tb = New TextBlock
                            tb.Text = ThisFormVar.FieldValue
                            tb.Foreground = MyTheme.TextColorLighter
                            tb.FontSize = FontSize
                            tb.SetValue(Grid.RowProperty, gridVisitForms.RowDefinitions.Count - 1)
                            tb.SetValue(Grid.ColumnProperty, 2)
                            gridVisitForms.Children.Add(tb)
                        Next
                        BorderForms.Visibility = Visibility.Visible
                    Else
                        BorderForms.Visibility = Visibility.Collapsed
                    End If
                End With
                ' Browser following is refreshed after the detail, since the visitor's current
                ' page may have changed in the same update.
                FillBrowser()
            End If
            ' These bindings are raised even when no detail was filled, so the related panels can
            ' hide while detail is missing or the chat is with another operator.
            FirePropertyChanged("VisitDetailVisibility")
            FirePropertyChanged("CRMTabVisibility")
            FirePropertyChanged("FollowVisibility")
        Catch
            SystemError("ChatUserControl.FillVisitDetail")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the visitor's current page, either in the embedded browser on the Follow tab or in a
    ''' separate pop-out window, depending on FollowBrowserPopout.
    ''' </summary>
    Private Sub FillBrowser()
        Try
            ' With no visitor, an open pop-out is hidden so it does not keep showing the previous
            ' visitor's page.
            If ThisChattingVisitor Is Nothing Then
                If FollowBrowser IsNot Nothing Then
                    FollowBrowser.Hide()
                End If
                Return
            End If
            ' Nothing is navigated before the control is loaded.
            If Not IsLoaded Then Exit Sub
            If Not FollowBrowserPopout Then

                ' The embedded browser is only driven while its tab is selected. An unselected tab
                ' keeps its last page until the tab is shown and this runs again.
                If TabFollow.IsSelected Then
                    If ThisChattingVisitor.CurrentPageURL.Length > 0 Then
                        ' Navigation happens only when the URL differs from the current source.
                        ' Repeated fills then do not reload the same page.
                        If BrowserFollow.Source Is Nothing OrElse String.Compare(BrowserFollow.Source.ToString, ThisChattingVisitor.CurrentPageURL) <> 0 Then
                            BrowserFollow.Source = New Uri(ThisChattingVisitor.CurrentPageURL)
                        End If
                    Else

                        ' With no known current page the browser is blanked rather than left on an
                        ' older page.
                        BrowserFollow.Source = New Uri("about:blank")
                    End If
                    FirePropertyChanged("CurrentPage")
                End If
            Else

                If ThisChattingVisitor.CurrentPageURL.Length > 0 Then
                    ' The pop-out window is created on first use and reused afterwards. It is
                    ' hidden, not closed, when there is nothing to show.
                    If FollowBrowser Is Nothing Then
                        FollowBrowser = New FollowPageWindow
                    End If
                    FollowBrowser.ThisChattingVisitor = ThisChattingVisitor
                    FollowBrowser.Show()
                    FollowBrowser.Refresh()
                    ' Focus is taken back after showing the pop-out so the operator keeps typing
                    ' in the chat control.
                    Focus()
                Else
                    If FollowBrowser IsNot Nothing Then
                        FollowBrowser.Hide()

                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends a label and value row to the visit detail grid, placing the label in column 0 and
    ''' the value in column 1. Values that are empty or only whitespace add no row at all. A
    ''' non-empty URL turns the value into a bold link.
    ''' </summary>
    Private Sub AddVisitDetailLine(FieldName As String, Value As String, Optional URL As String = "")
        Try
            If Value.Trim.Length > 0 Then

                gridVisitDetail.RowDefinitions.Add(New RowDefinition())

                Dim tb As New TextBlock
                tb.Text = FieldName & ":"
                tb.SetValue(Grid.RowProperty, gridVisitDetail.RowDefinitions.Count - 1)
                tb.Foreground = MyTheme.TextColorLighter
                tb.FontWeight = FontWeights.Medium
                tb.FontSize = 12
                tb.FontFamily = MyTheme.TextFont
                tb.Padding = New Thickness(0, 0, 0, 2)

                gridVisitDetail.Children.Add(tb)

                tb = New TextBlock
                tb.Foreground = MyTheme.TextColorLighter
                tb.FontSize = 12
                tb.FontFamily = MyTheme.TextFont
                tb.SetValue(Grid.ColumnProperty, (1))
                tb.SetValue(Grid.RowProperty, gridVisitDetail.RowDefinitions.Count - 1)
                ' An unparsable URL leaves NavigateUri unset but still builds the link. The value
                ' then looks like a link, and the click is left to PageLinkClick.
                If URL.Length > 0 Then
                    Dim link As New Hyperlink()
                    Try
                        link.NavigateUri = New Uri(URL, UriKind.Absolute)
                    Catch
                    End Try
                    link.TargetName = "_blank"
                    link.TextDecorations = Nothing
                    link.Foreground = MyTheme.TextColorLighter
                    link.FontWeight = FontWeights.Bold
                    ' The link shows the value as passed. Only the plain-text branch trims it.
                    link.Inlines.Add(Value)
                    AddHandler link.Click, AddressOf PageLinkClick
                    tb.Inlines.Add(link)
                Else
                    tb.Text = Value.Trim
                End If
                gridVisitDetail.Children.Add(tb)

            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the canned-response selector when canned responses exist. The button visibility
    ''' binding is raised either way, so the button can hide when there are none.
    ''' </summary>
    Public Sub RefreshCannedResponses()
        Try
            If Globals.CannedResponses IsNot Nothing Then
                CannedResponsesSelect.Refresh()
            End If
            FirePropertyChanged("CannedButtonVisibility")
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Opens the canned-response panel. When it was opened by clicking a keyword, the category tree
    ''' is hidden so the matching responses are shown directly.
    ''' </summary>
    Public Sub ShowCannedResponses(Optional KeywordClicked As Boolean = False)
        Try
            FirePropertyChanged("CannedResponsesVisibility")
            CannedResponsesSelect.Update()
            If KeywordClicked Then CannedResponsesSelect.TreeVisible = False
            ChatLines.ScrollToEnd()
        Catch
            SystemError("ChatUserControl.ShowCannedResponses")
        End Try
    End Sub
    ''' <summary>
    ''' Puts text into the chat box, applying the visitor's chat text replacements and an optional "
    ''' [Attachment]" suffix. Any open suggestion list is closed.
    ''' </summary>
    Public Sub SetText(Text As String, Optional Attachment As String = "", Optional Append As Boolean = False)
        Try
            If ThisChattingVisitor IsNot Nothing Then
                Text = ThisChattingVisitor.ChatTextReplacements(Text)
            End If
            If Attachment IsNot Nothing AndAlso Attachment.Length > 0 Then
                Text = Text & " [" & Attachment & "]"
            End If
            SuggestionsOpen = False
            ' In Append mode the text is added after the existing box content with a space. For
            ' example, "Hi" plus "thanks" gives "Hi thanks". If the box already contains the text,
            ' the box is left unchanged so the same canned text is not inserted twice.
            If Append And Text.Length > 0 Then
                If Not txtChat.Text.Contains(Text) Then
                    If txtChat.Text.Length > 0 Then
                        Text = txtChat.Text & " " & Text
                    End If
                Else
                    Text = txtChat.Text
                End If
            End If
            HideWaterMark()
            ' The box is only rewritten when the text actually changes, which avoids moving the
            ' caret needlessly.
            If txtChat.Text <> Text Then
                txtChat.Text = Text
                txtChat.CaretIndex = Text.Length
                txtChat.ScrollToEnd()


                If ThisChattingVisitor IsNot Nothing Then
                    ' The caret position and time are stored on the chat as if the operator had
                    ' typed, so the chat's typing state reflects the inserted text.
                    ThisChattingVisitor.Chat.CurrentOperatorTypedTextCaretPosition = txtChat.CaretIndex
                    ThisChattingVisitor.Chat.CurrentOperatorLastKeyPress = Now
                End If
                FirePropertyChanged("SuggestionsAvailable")
                ' FocusTimer is started so focus can return to the chat box after the text is set.
                FocusTimer.Start()

            End If
        Catch
            SystemError("ChatUserControl.SetText")
        End Try
    End Sub
    ''' <summary>
    ''' Sets the chat box from a canned response and remembers it as LastCannedResponse. Nothing
    ''' happens when canned responses are not loaded or the response text is empty.
    ''' </summary>
    Public Sub SetCannedText(ThisCannedResponse As clsCannedResponse, Optional Attachment As String = "", Optional Append As Boolean = False)
        Try
            If ThisCannedResponse IsNot Nothing And Globals.CannedResponses IsNot Nothing Then
                If ThisCannedResponse.Response IsNot Nothing AndAlso ThisCannedResponse.Response.Length > 0 Then
                    LastCannedResponse = ThisCannedResponse
                    SetText(ThisCannedResponse.Response, Attachment, Append)
                End If
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the survey grid from the pre-chat answers followed by the post-chat answers. The
    ''' grid is cleared before the visitor check, so a missing visitor leaves it empty rather than
    ''' showing the last survey.
    ''' </summary>
    Public Sub FillSurvey()
        Try
            GridSurvey.RowDefinitions.Clear()

            GridSurvey.Children.Clear()

            If ThisChattingVisitor Is Nothing Then Exit Sub
            Dim ThisSurveyResult As clsSurveyResult
            Dim TotalQuestions As Integer

            For lrc = 0 To ThisChattingVisitor.Chat.PreChatSurvey.Count - 1
                ThisSurveyResult = ThisChattingVisitor.Chat.PreChatSurvey.Fields(lrc)

                ' TotalQuestions is passed as the row position before it is incremented. Pre-chat
                ' rows take 0 to n-1 and post-chat rows continue from n.
                AddSurveyRow(ThisSurveyResult, TotalQuestions)
                TotalQuestions += 1
            Next

            If ThisChattingVisitor.Chat.PostChatSurvey.Count > 0 Then

                Dim SeparatorBorder As New Border
                SeparatorBorder.BorderBrush = MyTheme.SeparatorLight
                SeparatorBorder.Height = 1

                For lrc = 0 To ThisChattingVisitor.Chat.PostChatSurvey.Count - 1

                    ThisSurveyResult = ThisChattingVisitor.Chat.PostChatSurvey.Fields(lrc)
                    AddSurveyRow(ThisSurveyResult, TotalQuestions)
                    TotalQuestions += 1
                Next
            End If


            ' The Changed flags are reset once the survey has been drawn, so a later check of
            ' these flags sees no pending update.
            ThisChattingVisitor.Chat.PreChatSurvey.Changed = False
            ThisChattingVisitor.Chat.PostChatSurvey.Changed = False
            ' blnSurveyFilled only becomes True when at least one question was shown. It is never
            ' set back to False here.
            If TotalQuestions > 0 Then blnSurveyFilled = True
            FirePropertyChanged("SurveyVisibility")
        Catch
            SystemError("ChatUserControl.FillSurvey")
        End Try
    End Sub

End Class
