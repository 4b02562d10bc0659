' Shows the details of one web visit (a header, label/value rows, the pages viewed and any form
' fields) and offers a popup for sending an invite to a live visitor. A caller sets one of the
' four source fields and then calls FillVisitDetail. If several are set, the previous chat wins,
' then the visit-list entry, then the chatting visitor, then the visitor. FillVisitDetail finds
' the visit detail and site, rebuilds three grids in code and calls Refresh so the XAML bindings
' re-read the computed properties, because the control is its own DataContext. Choosing an invite
' updates a preview image URL, and a two-second timer closes the popup once the mouse leaves it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading
Imports WhosOnClientCore

Public Class VisitDetailControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by FirePropertyChanged so the XAML bindings re-read the computed properties below;
    ''' nothing is pushed to the bindings directly.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Used only by btnInvite_Click to send the invite, so it must be set before that button can be
    ''' pressed.
    ''' </summary>
    Public WhosOn As clsServer
    ''' <summary>
    ''' The live-visitor source: it is the only source that fills the invite combo, and it also
    ''' drives InviteSentVisibility and InviteButtonVisibility.
    ''' </summary>
    Public ThisVisitor As clsVisitor
    Public ThisChattingVisitor As clsChattingVisitor
    ''' <summary>
    ''' A visit-list entry; when this is the source, FillVisitDetail takes the site from
    ''' VisitListView, so that field must be set too.
    ''' </summary>
    Public ThisVisit As clsVisitList
    ''' <summary>
    ''' The previous-chat source. Besides selecting the data, it hides the header, makes the
    ''' background transparent and suppresses the DNS and Chatted rows.
    ''' </summary>
    Public ThisPreviousChat As clsPreviousChat


    ''' <summary>
    ''' Host list controls. btnClose_Click asks whichever is set to close this detail, and tries
    ''' VisitListCurrentView first.
    ''' </summary>
    Public VisitListCurrentView As VisitListCurrentControl
    Public VisitListView As VisitListControl


    ''' <summary>
    ''' Holds the detail resolved by the last FillVisitDetail call, and stays Nothing when no source
    ''' was set; the Pages and Forms visibility properties read it.
    ''' </summary>
    Private ThisVisitDetail As clsVisitDetail = Nothing
    ''' <summary>
    ''' Site resolved by FillVisitDetail from the chosen source. It gates the invite button, the
    ''' invite image and the relative page URL building.
    ''' </summary>
    Private ThisSite As clsSite
    ''' <summary>
    ''' True while FillInviteCombo repopulates the combo, so the SelectionChanged events raised by
    ''' Clear and IsSelected do not each trigger an image URL refresh.
    ''' </summary>
    Private WhileFilling As Boolean
    ''' <summary>
    ''' Either 0 or the selected invite number plus 100; SelectedImageURL sets it and
    ''' InviteImageVisibility reads it.
    ''' </summary>
    Private SelectedInviteID As Integer
    ''' <summary>
    ''' Created once in the constructor and started only while the invite popup is open.
    ''' </summary>
    Private ReadOnly PopupOpenedTimer As DispatcherTimer


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Makes every XAML binding resolve against this control's own properties, which is why the
        ' property-change notifications are needed.
        DataContext = Me
        PopupOpenedTimer = New DispatcherTimer
        AddHandler PopupOpenedTimer.Tick, AddressOf PopupOpenTimer_Tick
        ' Every two seconds while the popup is open, the tick checks whether the mouse has left
        ' it.
        PopupOpenedTimer.Interval = TimeSpan.FromSeconds(2)
        PopupOpenedTimer.Stop()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Any exception thrown by a subscriber is swallowed, so a failing binding handler cannot break
    ''' the fill or click code that raises a notification.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Public ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property

    Public ReadOnly Property BackgroundColor As SolidColorBrush
        Get
            ' A previous chat is shown on a transparent background; every other source uses the
            ' chat survey background.
            If ThisPreviousChat Is Nothing Then
                Return MyTheme.ChatSurveyBackground
            Else
                Return MyTheme.Transparent
            End If
        End Get
    End Property

    Public ReadOnly Property InviteSentVisibility As Visibility
        Get
            Try
                ' Reads Invited live from the visitor, so the badge only changes when something
                ' raises InviteSentVisibility, such as Refresh or btnInvite_Click.
                If Not ThisVisitor Is Nothing Then
                    If ThisVisitor.Invited Then Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            Catch
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    Public ReadOnly Property InviteButtonVisibility As Visibility
        Get
            Try
                ' The button needs all of these at once: a connected user, a live visitor, a
                ' resolved site, dynamic invites on that site and the right to send invites. Any
                ' missing link, or an exception, collapses it.
                If Not MyConnectedUser Is Nothing Then
                    If Not ThisVisitor Is Nothing Then
                        If Not ThisSite Is Nothing Then
                            If ThisSite.DynamicInvitesAvailable Then
                                If MyConnectedUser.Rights.CanSendInvites Then Return Visibility.Visible
                            End If
                        End If
                    End If
                End If
                Return Visibility.Collapsed
            Catch
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    Public ReadOnly Property PagesGridVisibility As Visibility
        Get
            ' Collapsed when no detail was resolved or no pages were recorded, so the pages header
            ' row built by FillVisitDetail stays hidden for an empty list.
            If ThisVisitDetail IsNot Nothing AndAlso ThisVisitDetail.PagesViewed.Count > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property FormsGridVisibility As Visibility
        Get
            If ThisVisitDetail IsNot Nothing AndAlso ThisVisitDetail.FormVariables.Count > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property Header As String
        Get
            ' Uses the same precedence as FillVisitDetail, so the header always describes the
            ' source whose data is shown. For a chatting visitor it reads the DNS from the chat's
            ' own visit detail.
            If ThisPreviousChat IsNot Nothing Then
                Return DefaultTextStrings.Visitor & ": " & ThisPreviousChat.VisitorName
            ElseIf ThisVisit IsNot Nothing Then
                Return DefaultTextStrings.Visitor & ": " & ThisVisit.DNSAndName
            ElseIf ThisChattingVisitor IsNot Nothing Then
                Return DefaultTextStrings.VisitDetailFor & ": (" & ThisChattingVisitor.VisitorName & ") " & ThisChattingVisitor.Chat.ChatVisitDetail.DNS
            ElseIf ThisVisitor IsNot Nothing Then
                Return DefaultTextStrings.Visitor & ": " & ThisVisitor.NameAndDNS
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property HeaderVisibility As Visibility
        Get
            If ThisPreviousChat Is Nothing Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property CloseButtonVisibility As Visibility
        Get
            ' The close button is offered only for the visitor and visit-list sources, which are
            ' the ones hosted by the list controls.
            If ThisVisitor IsNot Nothing Or ThisVisit IsNot Nothing Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property InviteImageVisibility As Visibility
        Get
            Try
                If ThisSite Is Nothing Then
                    Return Visibility.Collapsed
                Else
                    ' Depends on SelectedInviteID, which is only updated when SelectedImageURL is
                    ' read; the image becomes visible once that getter has found a selected
                    ' invite.
                    If SelectedInviteID > 0 Then
                        Return Visibility.Visible
                    Else
                        Return Visibility.Collapsed
                    End If
                End If
            Catch
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    ''' <summary>
    ''' This getter has side effects. Each read recomputes SelectedInviteID from the combo and
    ''' raises InviteImageVisibility, so the image and its visibility stay in step.
    ''' </summary>
    Public ReadOnly Property SelectedImageURL As String
        Get
            Try
                If ThisSite Is Nothing Then
                    FirePropertyChanged("InviteImageVisibility")
                    Return Nothing
                Else
                    Dim SelectedInviteNo As Integer = SelectedInviteNumber()
                    If SelectedInviteNo > 0 Then
                        ' For example, a selected item tagged "3" gives SelectedInviteID 103, and
                        ' the URL ends in "&imagetype=103".
                        SelectedInviteID = SelectedInviteNo + 100
                        FirePropertyChanged("InviteImageVisibility")
                        Return WebChartsURL & "siteimage.aspx?sitekey=" & ThisSite.SiteKey & "&imagetype=" & SelectedInviteID.ToString
                    Else
                        ' With no selection, the ID is reset to 0, which InviteImageVisibility
                        ' turns into Collapsed.
                        SelectedInviteID = 0
                        FirePropertyChanged("InviteImageVisibility")
                        Return Nothing
                    End If
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' The popup and timer are shut first, so no open popup or running tick is left behind
            ' after the host removes this control.
            If PopupInvite.IsOpen Then PopupInvite.IsOpen = False
            PopupOpenedTimer.Stop()
            If Not VisitListCurrentView Is Nothing Then
                VisitListCurrentView.CloseVisitDetail()
            ElseIf Not VisitListView Is Nothing Then
                VisitListView.CloseVisitDetail()
            End If
        Catch
        End Try

    End Sub

    Private Sub btnInvitePopup_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Toggles the popup. The timer runs only while it is open, so the auto-close check
            ' costs nothing when it is shut.
            PopupInvite.IsOpen = Not PopupInvite.IsOpen
            If PopupInvite.IsOpen Then
                PopupOpenedTimer.Start()
            Else
                PopupOpenedTimer.Stop()

            End If
        Catch
        End Try
    End Sub

    Private Sub FillInviteCombo()

        Try
            WhileFilling = True
            ' Clearing first stops invites from piling up across repeated fills for the same
            ' visitor.
            cmboInvite.Items.Clear()
            Dim comboItem As New ComboBoxItem()
            Dim inviteNumber As Integer
            For i As Integer = 0 To ThisSite.DynamicInvites.Count - 1
                If ThisSite.DynamicInvites(i).IsEnabled Then
                    ' inviteNumber is the 1-based position in the full invite list, disabled ones
                    ' included, while the Tag carries the invite's own Number. For example, with
                    ' [disabled, enabled] the second invite gets inviteNumber 2.
                    inviteNumber = i + 1
                    comboItem = New ComboBoxItem()
                    comboItem.Tag = ThisSite.DynamicInvites(i).Number.ToString()
                    comboItem.Content = ThisSite.DynamicInvites(i).InviteName
                    ' When the site has no remembered choice, the first enabled invite becomes the
                    ' site's SelectedInviteNo. The choice is stored on the site object, not on
                    ' this control.
                    If ThisSite.SelectedInviteNo = 0 Then
                        ThisSite.SelectedInviteNo = inviteNumber
                    End If
                    If inviteNumber = ThisSite.SelectedInviteNo Then
                        comboItem.IsSelected = True
                    End If
                    cmboInvite.Items.Add(comboItem)
                End If
            Next
            ' Notifications are raised once, after the fill, to make up for the SelectionChanged
            ' refreshes suppressed while filling.
            WhileFilling = False
            FirePropertyChanged("SelectedImageURL")
            FirePropertyChanged("InviteImageVisibility")
        Catch
        End Try

    End Sub

    Private Sub cmboInvite_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmboInvite.SelectionChanged
        ' A user's choice re-reads SelectedImageURL, which in turn updates the image visibility.
        If Not WhileFilling Then FirePropertyChanged("SelectedImageURL")
    End Sub

    Public Sub PopupOpenTimer_Tick(sender As Object, e As EventArgs)
        ' Any error moves on to the next statement, so the stop check below still runs even if a
        ' mouse-over read fails.
        On Error Resume Next
        If PopupInvite.IsOpen Then
            ' The popup stays open while the pointer is over the popup itself or over BorderTools,
            ' which holds the button that opened it.
            If PopupInvite.IsMouseOver = False And BorderTools.IsMouseOver = False Then
                PopupInvite.IsOpen = False
            End If
        End If
        ' Once the popup is closed, by this tick or elsewhere, the timer stops until the button
        ' opens the popup again.
        If PopupInvite.IsOpen = False Then
            PopupOpenedTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds everything from the current source fields and can be called again after they
    ''' change. Any exception part-way through is logged, and the grids are left with whatever rows
    ''' were already added.
    ''' </summary>
    Public Sub FillVisitDetail()

        Try

            ' All three grids are emptied before the source is resolved, so a fill that ends early
            ' leaves no rows from the previous visitor.
            gridVisitDetail.RowDefinitions.Clear()
            gridVisitDetail.Children.Clear()

            gridVisitPages.RowDefinitions.Clear()
            gridVisitPages.Children.Clear()

            gridVisitForms.RowDefinitions.Clear()
            gridVisitForms.Children.Clear()

            ' Reset so that when no source field is set, the detail stays Nothing and the early
            ' return below collapses the pages and forms grids.
            ThisVisitDetail = Nothing
            If ThisPreviousChat IsNot Nothing Then
                ThisVisitDetail = ThisPreviousChat.Chat.ChatVisitDetail
                ThisSite = ThisPreviousChat.Site
            ElseIf ThisVisit IsNot Nothing Then
                ThisVisitDetail = ThisVisit.VisitDetail
                ' A visit-list entry carries no site of its own here, so the site comes from the
                ' hosting list; a Nothing VisitListView throws and is logged by the outer Catch.
                ThisSite = VisitListView.ThisSite
            ElseIf ThisChattingVisitor IsNot Nothing Then
                ThisVisitDetail = ThisChattingVisitor.Chat.ChatVisitDetail
                ThisSite = ThisChattingVisitor.Site
            ElseIf ThisVisitor IsNot Nothing Then
                ThisVisitDetail = ThisVisitor.VisitDetail
                ThisSite = ThisVisitor.Site
                ' Only the live-visitor source fills the invite combo, since only it can receive
                ' an invite.
                FillInviteCombo()
            End If

            If ThisVisitDetail Is Nothing Then
                ' Still notifies the bindings so the header and visibilities reflect the empty
                ' state.
                Refresh()
                Return
            End If

            With ThisVisitDetail

                ' The DNS row is skipped when it was not resolved, when it merely repeats the IP,
                ' or when a previous chat is shown.
                If .DNS <> "[notfound]" And .DNS <> .IP And ThisPreviousChat Is Nothing Then
                    AddVisitDetailLine(TextString("lblDNS", "DNS"), .DNS)
                End If
                AddVisitDetailLine(TextString("lblIPAddress", "IP Address"), .IP)
                AddVisitDetailLine(TextString("lblStarted", "Started"), .SessionStarted.ToString("G"))
                AddVisitDetailLine(TextString("lblSessionId", "Username"), .UserName)
                AddVisitDetailLine(TextString("lblCountry", "Country"), .Country)
                ' The region is appended in brackets only when present. For example, City "Paris"
                ' with an empty region shows "Paris"; IIf returns Object, hence the ToString.
                AddVisitDetailLine(TextString("lblLocation", "Location"), .City & IIf(.Region.Length > 0, " (" & .Region & ")", "").ToString, GoogleMapsSearch(.City, .Region, .Country))
                AddVisitDetailLine(TextString("lblLanguage", "Language"), .Language)
                AddVisitDetailLine(TextString("lblOrganization", "Organization"), .Organization, GoogleSearch(.Organization))
                ' Shows, for example, "3 of 5" using the localized word. The string is never
                ' empty, so this row always appears.
                AddVisitDetailLine(TextString("lblVisitNumber", "Visit Number"), .VisitNumber.ToString & " " & DefaultTextStrings.OfS & " " & .Visits.ToString)
                AddVisitDetailLine(TextString("lblEntryAlert", "Entry Alert"), .AlertDescription)
                AddVisitDetailLine(TextString("lblSearchEngine", "Search Engine"), .SearchEngine)
                AddVisitDetailLine(TextString("lblReferrer", "Referrer"), .Referrer, .Referrer)
                ' First-visit referrer and alert rows only appear on repeat visits, where they can
                ' differ from the current ones.
                If .VisitNumber > 1 Then
                    AddVisitDetailLine(TextString("txtFirst", "First") & " " & TextString("lblReferrer", "Referrer"), .FirstReferrer, .FirstReferrer)
                    AddVisitDetailLine(TextString("txtFirst", "First") & " " & TextString("lblEntryAlert", "Entry Alert"), .FirstAlertDescription)
                End If
                AddVisitDetailLine(TextString("lblOperatingSystem", "Operating System"), .OperatingSystem)
                AddVisitDetailLine(TextString("lblBrowser", "Browser"), .Browser)
                AddVisitDetailLine(TextString("lblContactName", "Contact Name"), .ContactName)
                ' The mailto link is built only for a non-empty email; an empty email adds no row
                ' anyway, because the value is blank.
                AddVisitDetailLine(TextString("lblEmailAddress", "Email Address"), .ContactEmail, IIf(.ContactEmail.Length > 0, "mailto:" & .ContactEmail, "").ToString)
                ' The company row is skipped when it equals the organization already shown above.
                If .ContactCompany <> .Organization Then AddVisitDetailLine(TextString("lblCompanyName", "Company Name"), .ContactCompany, GoogleSearch(.ContactCompany))
                AddVisitDetailLine(TextString("lblPhone", "Telephone"), .ContactTelephone)
                ' With every address part empty, this is just three spaces, which trims to
                ' nothing, so no row is added.
                AddVisitDetailLine(TextString("lblAddress", "Address"), .ContactStreet & " " & .ContactCity & " " & .ContactZip & " " & .ContactCountry)
                AddVisitDetailLine(TextString("lblWebAddress", "Website"), .ContactWebSite, .ContactWebSite)
                AddVisitDetailLine(TextString("lblNotes", "Notes"), .ContactNotes)
                If .Invited Then AddVisitDetailLine(TextString("lblInvited", "Invited"), DefaultTextStrings.Yes)
                ' The Chatted flag adds no information when the view is itself a previous chat.
                If .Chatted And ThisPreviousChat Is Nothing Then AddVisitDetailLine(TextString("lblChatted", "Chatted"), DefaultTextStrings.Yes)
                If .ProspectTypes.Length > 0 Then AddVisitDetailLine(TextString("lblProspect", "Prospect"), .ProspectTypes)
                If .Customer Then
                    AddVisitDetailLine(TextString("lblCustomer", "Customer"), DefaultTextStrings.Yes)
                    ' Revenue for this visit is shown only for customers and only when positive.
                    If .ThisVisitRevenue > 0 Then AddVisitDetailLine(TextString("lblRevenue", "Revenue"), .ThisVisitRevenue.ToString)
                End If
                If .ThisVisitCost > 0 Then AddVisitDetailLine(TextString("lblThisVisitCost", "This Visit Cost"), .ThisVisitCost.ToString)
                If .TotalCost > 0 Then AddVisitDetailLine(TextString("lblTotalCost", "Total Cost"), .TotalCost.ToString)
                If .TotalRevenue > 0 Then AddVisitDetailLine(TextString("lblTotalRevenue", "Total Revenue"), .TotalRevenue.ToString)

                '***************************************  Visit pages
                Dim Row As Integer
                ' A fixed size for the pages and forms grids, independent of the theme's chat font
                ' size used by the detail rows.
                Dim FontSize As Integer = 11
                ' Row 0 holds the column headers; the header blocks set only a column, so they
                ' fall on the default row 0.
                gridVisitPages.RowDefinitions.Add(New RowDefinition())

                Dim headerBlock As New TextBlock
                headerBlock.Text = TextString("txtNumber", "No")
                headerBlock.FontSize = FontSize
                headerBlock.FontWeight = FontWeights.Medium
                headerBlock.Foreground = MyTheme.ChatTabSelected
                headerBlock.SetValue(Grid.ColumnProperty, 0)
                gridVisitPages.Children.Add(headerBlock)

                headerBlock = New TextBlock
                headerBlock.Text = TextString("txtTime", "Time")
                headerBlock.FontSize = FontSize
                headerBlock.FontWeight = FontWeights.Medium
                headerBlock.Foreground = MyTheme.ChatTabSelected
                headerBlock.HorizontalAlignment = HorizontalAlignment.Center
                headerBlock.SetValue(Grid.ColumnProperty, 1)
                gridVisitPages.Children.Add(headerBlock)

                headerBlock = New TextBlock
                headerBlock.Text = TextString("lblName", "Name")
                headerBlock.FontSize = FontSize
                headerBlock.FontWeight = FontWeights.Medium
                headerBlock.Foreground = MyTheme.ChatTabSelected
                headerBlock.SetValue(Grid.ColumnProperty, 2)
                gridVisitPages.Children.Add(headerBlock)

                For Each VisitDetailPage As clsVisitDetailPage In .PagesViewed
                    gridVisitPages.RowDefinitions.Add(New RowDefinition())
                    ' Row counts pages from 1 and is only used for the displayed number; cells are
                    ' placed by RowDefinitions.Count - 1, the row just added.
                    Row += 1

                    Dim thisBlock As New TextBlock
                    thisBlock.Text = Row.ToString
                    thisBlock.Foreground = MyTheme.TextColorLighter
                    thisBlock.FontSize = FontSize
                    thisBlock.SetValue(Grid.RowProperty, gridVisitPages.RowDefinitions.Count - 1)
                    gridVisitPages.Children.Add(thisBlock)

                    thisBlock = New TextBlock
                    thisBlock.HorizontalAlignment = HorizontalAlignment.Center
                    thisBlock.Text = VisitDetailPage.PageTime.ToString("HH:mm:ss")
                    thisBlock.Foreground = MyTheme.TextColorLighter
                    thisBlock.FontSize = FontSize
                    thisBlock.SetValue(Grid.RowProperty, gridVisitPages.RowDefinitions.Count - 1)
                    thisBlock.SetValue(Grid.ColumnProperty, 1)
                    gridVisitPages.Children.Add(thisBlock)

                    thisBlock = New TextBlock
                    thisBlock.Foreground = MyTheme.TextColorLighter
                    thisBlock.FontSize = FontSize
                    thisBlock.SetValue(Grid.RowProperty, gridVisitPages.RowDefinitions.Count - 1)
                    thisBlock.SetValue(Grid.ColumnProperty, 2)
                    thisBlock.TextTrimming = TextTrimming.CharacterEllipsis

                    ' Pages with a status of 400 or more are shown as plain text in the
                    ' away-status colour instead of as a link.
                    If VisitDetailPage.PageStatus < 400 Then

                        If Not VisitDetailPage.PageURL.Contains("http") AndAlso Not ThisSite Is Nothing Then

                            Dim URL As String = ThisSite.Domain
                            If Mid(URL, 1, 4) <> "http" Then URL = "http://" & URL
                            If Mid(URL, URL.Length, 1) <> "/" Then URL &= "/"
                            URL &= VisitDetailPage.PageName

                            ' The rebuilt URL is written back onto the page object, so later fills
                            ' see the absolute form and skip this step.
                            VisitDetailPage.PageURL = URL
                        End If

                        Try
                            Dim Link As New Documents.Hyperlink
                            ' A URL that cannot be parsed as absolute throws here, and the Catch
                            ' falls back to the page name as plain text.
                            Link.NavigateUri = New System.Uri(VisitDetailPage.PageURL, UriKind.Absolute)
                            Link.TargetName = "_blank"
                            Link.TextDecorations = Nothing
                            Link.Foreground = MyTheme.TextColorLighter
                            Link.Inlines.Add(VisitDetailPage.PageName)
                            AddHandler Link.Click, AddressOf PageLinkClick
                            thisBlock.Inlines.Add(Link)
                        Catch
                            thisBlock.Text = VisitDetailPage.PageName
                        End Try
                    Else
                        thisBlock.Text = VisitDetailPage.PageName
                        thisBlock.Foreground = MyTheme.MyStatusAway
                    End If

                    gridVisitPages.Children.Add(thisBlock)
                Next

                '***************************************  Visit forms
                If .FormVariables.Count > 0 Then
                    ' Both the border and the grid are made visible directly, alongside the bound
                    ' FormsGridVisibility.
                    BorderForms.Visibility = Visibility.Visible
                    gridVisitForms.Visibility = Visibility.Visible
                    gridVisitForms.RowDefinitions.Add(New RowDefinition())

                    headerBlock = New TextBlock
                    headerBlock.Text = TextString("lblFormName", "Form Name")
                    headerBlock.FontSize = FontSize
                    headerBlock.FontWeight = FontWeights.Medium
                    headerBlock.Foreground = MyTheme.ChatTabSelected
                    headerBlock.SetValue(Grid.ColumnProperty, 0)
                    gridVisitForms.Children.Add(headerBlock)

                    headerBlock = New TextBlock
                    headerBlock.Text = TextString("lblFieldName", "Field Name")
                    headerBlock.FontSize = FontSize
                    headerBlock.FontWeight = FontWeights.Medium
                    headerBlock.Foreground = MyTheme.ChatTabSelected
                    headerBlock.SetValue(Grid.ColumnProperty, 1)
                    gridVisitForms.Children.Add(headerBlock)

                    headerBlock = New TextBlock
                    headerBlock.Text = TextString("lblFieldValue", "Value")
                    headerBlock.FontSize = FontSize
                    headerBlock.FontWeight = FontWeights.Medium
                    headerBlock.Foreground = MyTheme.ChatTabSelected
                    headerBlock.SetValue(Grid.ColumnProperty, 2)
                    gridVisitForms.Children.Add(headerBlock)

                    For Each thisFormVar As clsVisitDetailFormVar In .FormVariables

                        gridVisitForms.RowDefinitions.Add(New RowDefinition())
                        ' Row keeps counting on from the pages loop, but only RowDefinitions.Count
                        ' positions the form cells.
                        Row += 1

                        Dim thisBlock As New TextBlock
                        thisBlock.Text = thisFormVar.FormName
                        thisBlock.Foreground = MyTheme.TextColorLighter
                        thisBlock.FontSize = FontSize
                        thisBlock.SetValue(Grid.RowProperty, gridVisitForms.RowDefinitions.Count - 1)
                        gridVisitForms.Children.Add(thisBlock)

                        thisBlock = New TextBlock
                        thisBlock.Text = thisFormVar.FieldName
                        thisBlock.Foreground = MyTheme.TextColorLighter
                        thisBlock.FontSize = FontSize
                        thisBlock.SetValue(Grid.RowProperty, gridVisitForms.RowDefinitions.Count - 1)
                        thisBlock.SetValue(Grid.ColumnProperty, 1)
                        gridVisitForms.Children.Add(thisBlock)

                        thisBlock = New TextBlock
                        thisBlock.Text = thisFormVar.FieldValue
                        thisBlock.TextTrimming = TextTrimming.CharacterEllipsis
                        thisBlock.Foreground = MyTheme.TextColorLighter
                        thisBlock.FontSize = FontSize
                        thisBlock.SetValue(Grid.RowProperty, gridVisitForms.RowDefinitions.Count - 1)
                        thisBlock.SetValue(Grid.ColumnProperty, 2)
                        gridVisitForms.Children.Add(thisBlock)

                    Next

                End If

            End With
            ' Raised once after all the grids are built, so the bindings see the finished state.
            Refresh()

        Catch ex As Exception
            SystemError("VisitDetailControl.FillVisitDetail", "")
        End Try

    End Sub

    Private Sub Refresh()
        FirePropertyChanged("Header")
        FirePropertyChanged("HeaderVisibility")
        FirePropertyChanged("BackgroundColor")
        FirePropertyChanged("PagesGridVisibility")
        FirePropertyChanged("FormsGridVisibility")
        FirePropertyChanged("CloseButtonVisibility")
        FirePropertyChanged("InviteSentVisibility")
        FirePropertyChanged("InviteButtonVisibility")

    End Sub

    ''' <summary>
    ''' Adds one label/value row to gridVisitDetail. Nothing is added when Value is empty or only
    ''' whitespace. A Nothing Value throws on Trim, and the exception is swallowed, so again no row
    ''' is added. A link shows the untrimmed Value, while plain text is trimmed. A URL that is not
    ''' absolute is shown as plain text instead of a link.
    ''' </summary>
    Private Sub AddVisitDetailLine(FieldName As String, Value As String, Optional URL As String = "")

        Try
            ' Value is checked before anything is added, so an empty value adds neither the label
            ' nor the row definition.
            If Value.Trim.Length > 0 Then

                gridVisitDetail.RowDefinitions.Add(New RowDefinition())

                Dim fieldBlock As New TextBlock
                fieldBlock.Text = FieldName & ":"
                fieldBlock.SetValue(Grid.RowProperty, gridVisitDetail.RowDefinitions.Count - 1)
                ' Label and value use the theme chat font size minus 2, so the detail rows follow
                ' the theme, unlike the fixed pages grid.
                fieldBlock.FontSize = MyTheme.ChatFontSize - 2
                fieldBlock.Padding = New Thickness(0, 0, 0, 2)
                fieldBlock.VerticalAlignment = VerticalAlignment.Top
                fieldBlock.TextWrapping = TextWrapping.NoWrap
                gridVisitDetail.Children.Add(fieldBlock)

                Dim ValueBlock As New TextBlock
                ValueBlock.TextTrimming = TextTrimming.CharacterEllipsis
                ValueBlock.Foreground = MyTheme.TextColorLighter
                ValueBlock.FontSize = MyTheme.ChatFontSize - 2
                ValueBlock.FontWeight = FontWeights.Bold
                ValueBlock.TextWrapping = TextWrapping.Wrap
                ValueBlock.VerticalAlignment = VerticalAlignment.Top
                ValueBlock.SetValue(Grid.ColumnProperty, 1)
                ValueBlock.SetValue(Grid.RowProperty, gridVisitDetail.RowDefinitions.Count - 1)

                Dim LinkUri As Uri = Nothing
                ' TryCreate lets a relative or malformed URL fall through to the plain-text branch
                ' instead of throwing.
                If URL.Length > 0 AndAlso Uri.TryCreate(URL, UriKind.Absolute, LinkUri) Then
                    Dim Link As New Documents.Hyperlink
                    Link.NavigateUri = LinkUri
                    Link.TargetName = "_blank"
                    Link.TextDecorations = Nothing
                    Link.Foreground = MyTheme.TextColorLighter
                    Link.FontWeight = FontWeights.Bold
                    Link.Inlines.Add(Value)
                    AddHandler Link.Click, AddressOf PageLinkClick
                    ValueBlock.Inlines.Add(Link)
                Else
                    ValueBlock.Text = Value.Trim
                End If

                gridVisitDetail.Children.Add(ValueBlock)
            End If
        Catch
        End Try
    End Sub

    Private Sub PageLinkClick(Sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim LinkUri As Uri = CType(Sender, Documents.Hyperlink).NavigateUri
            ' Only http, https and mailto URIs are passed to Process.Start, which opens them with
            ' the system's default handler; any other scheme is ignored.
            If LinkUri.Scheme = Uri.UriSchemeHttp OrElse LinkUri.Scheme = Uri.UriSchemeHttps OrElse LinkUri.Scheme = Uri.UriSchemeMailto Then
                Process.Start(LinkUri.ToString)
            End If
        Catch
        End Try
    End Sub

    ' Wired by the XAML's Click only: a Handles clause as well sent each invite twice.
    Private Sub btnInvite_Click(sender As Object, e As RoutedEventArgs)
        Try

            ' Invites go only to a live visitor; the other sources cannot receive one.
            If ThisVisitor Is Nothing Then Return

            Dim inviteNumber As Integer = SelectedInviteNumber()
            If inviteNumber > 0 Then
                ' Sends the selected invite's own Number, taken from the combo Tag, not its
                ' position in the list.
                WhosOn.SendInvite(ThisVisitor, inviteNumber)
            End If
            PopupInvite.IsOpen = False
            PopupOpenedTimer.Stop()
            ' The badge then reads ThisVisitor.Invited, so it appears only if the visitor is
            ' marked invited when it is read.
            FirePropertyChanged("InviteSentVisibility")
        Catch
            SystemError("VisitDetailControl.btnInvite", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the invite Number stored as text in the selected item's Tag. No selection, a
    ''' non-ComboBoxItem, or a Tag that is missing or not numeric all give 0, which callers treat as
    ''' "none".
    ''' </summary>
    Private Function SelectedInviteNumber() As Integer
        Try
            If cmboInvite.SelectedItem Is Nothing Then Return 0
            Return CInt(TryCast(cmboInvite.SelectedItem, ComboBoxItem).Tag.ToString)
        Catch
            Return 0
        End Try
    End Function

End Class
