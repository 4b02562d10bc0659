' Maintains the rows of the live visitor grid and their grid presentation. colVisitorsListView
' mirrors a dctVisitors. Update and UpdateVisitor create or refresh one clsVisitorListView per
' visitor key, kept both in the collection and in a key dictionary for lookup; Update marks rows
' whose key has gone, and RemoveDeleted removes them. Each clsVisitorListView stores visitor
' values and raises PropertyChanged for some of them, including the icon and a short page-change
' highlight driven by a DispatcherTimer. clsFlexGridVisitorsCellFactory styles group rows, and
' clsFlexGridVisitorsGroupHeaderConverter writes the group header text with a visitor count.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports WhosOnClientCore
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows.Media
Imports C1.WPF.FlexGrid

Public Class clsVisitorListView
    Implements INotifyPropertyChanged
    Private strKey As String = ""
    Private strFullName As String = ""
    Private strPage As String = ""
    Private strLocation As String = ""
    Private strOrganisation As String = ""
    Private ReadOnly strOS As String = ""
    Private strBrowser As String = ""
    Private strBrowserToolTip As String = ""
    Private strHeading As String = ""
    Private strReferer As String = ""
    Private intPageViews As Integer
    Private intVisitNumber As Integer
    Private intVisitCount As Integer
    ''' <summary>
    ''' -1 marks a row whose status has not been set yet; UpdateVisitor assigns one of the
    ''' VisitorStatus values.
    ''' </summary>
    Private intStatus As Integer = -1
    Private intSort As Integer
    Private blnRemoved As Boolean
    Private dteLastTime As Date
    Private dteStartTime As Date
    Private blnProspect As Boolean
    Private blnCustomer As Boolean
    Private blnInvited As Boolean
    Private blnChatted As Boolean
    Private blnSpider As Boolean
    Private blnWaitingCallBack As Boolean
    Private strAlertType As String = ""
    ''' <summary>
    ''' True while the 700 ms page-change highlight is showing; read by PageBackground.
    ''' </summary>
    Private blnPageChanged As Boolean
    Private blnNameBold As Boolean
    ''' <summary>
    ''' False until Page has been set once, so the first page value of a new row does not flash.
    ''' </summary>
    Private blnNewPage As Boolean
    ''' <summary>
    ''' Set for rows updated while more than 120 rows exist, which turns off the page flash for
    ''' large lists.
    ''' </summary>
    Private blnDontFlash As Boolean
    ''' <summary>True picks the list template, False the card one (clsVisitorTemplateSelector); nothing sets it yet.</summary>
    Public Property ListView As Boolean

    Private PageChangeTimer As DispatcherTimer
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub Refresh()
        ' An empty property name tells WPF bindings that every property may have changed.
        FirePropertyChanged("")
    End Sub
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Icon key picked by the first true flag in this order: spider, chatted, invited, waiting for
    ''' callback, customer, prospect, then returning (VisitNumber above 1) or new. The flag setters
    ''' raise PropertyChanged for this property.
    ''' </summary>
    Public ReadOnly Property VisitorIcon() As String
        Get
            Try
                If blnSpider Then Return "Solid_Server"
                If blnChatted Then Return "Regular_Comment"
                If blnInvited Then Return "Regular_UserCircle"
                If blnWaitingCallBack Then Return "Solid_Phone"
                If blnCustomer Then Return "Regular_CreditCard"
                If blnProspect Then Return "Regular_AddressCard"
                If Me.intVisitNumber > 1 Then Return "Solid_User"
                Return "Regular_User"
            Catch
                Return "Regular_User"
            End Try
        End Get
    End Property

    Public Property Status As Integer
        Get
            Return intStatus
        End Get

        Set
            ' Raises no change notification of its own.
            If Value <> intStatus Then
                intStatus = Value
            End If
        End Set
    End Property

    Public ReadOnly Property VisitorToolTip() As String
        Get
            Try
                If blnSpider Then Return DefaultTextStrings.Spider
                Dim STR As String
                If intVisitNumber = 1 Then
                    STR = DefaultTextStrings.NewVisitors
                Else
                    STR = DefaultTextStrings.ReturningVisitors
                End If
                ' Every true flag adds its text in parentheses, with callback waiting last.
                If blnProspect Then STR &= " (" & DefaultTextStrings.Prospects & ")"
                If blnCustomer Then STR &= " (" & DefaultTextStrings.Customers & ")"
                If blnInvited Then STR &= " (" & DefaultTextStrings.Invited & ")"
                If blnChatted Then STR &= " (" & DefaultTextStrings.Chatted & ")"
                If blnWaitingCallBack Then STR &= " (" & DefaultTextStrings.CallbackWaiting & ")"
                Return STR
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public Property IsProspect As Boolean
        Get
            Return blnProspect
        End Get

        Set(value As Boolean)
            ' Each flag setter notifies only when the value changes, and it notifies VisitorIcon
            ' rather than its own name, because the icon is what depends on the flag.
            If value <> blnProspect Then
                blnProspect = value
                FirePropertyChanged("VisitorIcon")
            End If
        End Set
    End Property
    Public Property IsCustomer As Boolean
        Get
            Return blnCustomer
        End Get

        Set(value As Boolean)
            If value <> blnCustomer Then
                blnCustomer = value
                FirePropertyChanged("VisitorIcon")
            End If
        End Set
    End Property

    Public Property IsChatting As Boolean
        Get
            Return blnChatted
        End Get
        Set(value As Boolean)
            If value <> blnChatted Then
                blnChatted = value
                FirePropertyChanged("VisitorIcon")
            End If
        End Set
    End Property

    Public Property IsWaitingForCallBack As Boolean
        Get
            Return blnWaitingCallBack
        End Get
        Set(value As Boolean)
            If value <> blnWaitingCallBack Then
                blnWaitingCallBack = value
                FirePropertyChanged("VisitorIcon")
            End If
        End Set
    End Property

    Public Property IsInvited As Boolean
        Get
            Return blnInvited
        End Get
        Set(value As Boolean)
            If value <> blnInvited Then
                blnInvited = value
                FirePropertyChanged("VisitorIcon")
            End If
        End Set
    End Property

    Public Property IsSpider As Boolean
        Get
            Return blnSpider
        End Get

        Set(value As Boolean)
            If value <> blnSpider Then
                blnSpider = value
                FirePropertyChanged("VisitorIcon")
            End If
        End Set
    End Property
    Public Property Key As String
        Get
            Return strKey
        End Get

        Set
            strKey = Value
        End Set
    End Property

    Public Property FullName As String
        Get
            Return strFullName
        End Get

        Set(value As String)
            Try
                If value <> strFullName Then
                    strFullName = value
                    ' A name starting with "(" turns on the medium font weight; nothing in this
                    ' class turns it back off.
                    If Mid(strFullName, 1, 1) = "(" Then
                        blnNameBold = True
                        FirePropertyChanged("FullNameFontWeight")
                    End If
                    FirePropertyChanged("FullName")
                End If
            Catch
            End Try
        End Set
    End Property

    Public ReadOnly Property FullNameFontWeight() As System.Windows.FontWeight
        Get
            If blnNameBold Then
                Return FontWeights.Medium
            Else
                Return FontWeights.Normal
            End If
        End Get
    End Property

    Public ReadOnly Property PageBackground() As SolidColorBrush
        Get
            If blnPageChanged Then
                Return Globals.MyTheme.SeparatorLight
            Else
                Return Globals.MyTheme.Transparent
            End If
        End Get
    End Property

    Public Property Page As String
        Get
            Return strPage
        End Get
        Set
            ' Example: a new row gets its first page while blnNewPage is False, so it does not
            ' flash; a later, different page flashes unless DontFlash was set.
            If Value <> strPage Then
                strPage = Value
                FirePropertyChanged("Page")
                If blnNewPage And blnDontFlash = False Then
                    FlashPage()
                End If
                blnNewPage = True
            End If
        End Set
    End Property

    WriteOnly Property DontFlash As Boolean
        Set(value As Boolean)
            blnDontFlash = value
        End Set
    End Property

    Private Sub FlashPage()
        Try

            ' Starts a highlight only when none is running and the visitor has fewer than 25 page
            ' views; a page change during a running highlight does not extend it.
            If PageChangeTimer Is Nothing And intPageViews < 25 Then
                blnPageChanged = True
                FirePropertyChanged("PageBackground")
                PageChangeTimer = New DispatcherTimer()
                ' The highlight lasts one 700 ms tick; the tick handler stops the timer and drops
                ' it so that the next page change can start a new one.
                PageChangeTimer.Interval = TimeSpan.FromMilliseconds(700)
                AddHandler PageChangeTimer.Tick, AddressOf PageChangeTimer_Tick
                PageChangeTimer.Start()
            End If
        Catch
        End Try

    End Sub

    Public Sub PageChangeTimer_Tick(sender As Object, e As EventArgs)
        Try
            PageChangeTimer.Stop()
            blnPageChanged = False
            FirePropertyChanged("PageBackground")
            ' Clearing the field is what lets FlashPage start a new timer.
            PageChangeTimer = Nothing
        Catch
        End Try
    End Sub

    Public Property AlertType As String
        Get
            Return strAlertType
        End Get

        Set
            strAlertType = Value
        End Set
    End Property

    Public Property Location As String
        Get
            Return strLocation
        End Get

        Set
            If Value <> strLocation Then
                strLocation = Value
            End If
        End Set
    End Property

    Public Property Organization As String
        Get
            Return strOrganisation
        End Get

        Set
            If Value <> strOrganisation Then
                strOrganisation = Value
            End If
        End Set
    End Property

    Public Property Browser As String
        Get
            Return strBrowser
        End Get

        Set
            If Value <> strBrowser Then
                strBrowser = Value
            End If
        End Set
    End Property

    Public ReadOnly Property BrowserIcon() As String
        Get
            ' Spiders get the spider icon unless strBrowser is "Google", which falls through to
            ' the Google icon.
            If blnSpider = True AndAlso strBrowser <> "Google" Then Return "Solid_Spider"
            ' The browser name is compared in lower case; strOS is compared as stored.
            Select Case strBrowser.ToLower
                Case "ie"
                    Return "Brands_InternetExplorer"
                Case "safari"
                    Select Case strOS
                        Case "ipad"
                            Return "Solid_Tablet"
                        Case "iphone", "ipod"
                            Return "Solid_Mobile"
                        Case Else
                            Return "Brands_Safari"
                    End Select
                Case "chrome"
                    Select Case strOS
                        Case "ipad"
                            Return "Solid_Tablet"
                        Case "iphone", "ipod"
                            Return "Solid_Mobile"
                        Case Else
                            Return "Brands_Chrome"
                    End Select
                Case "firefox"
                    Return "Brands_Firefox"
                Case "opera"
                    Return "Brands_Opera"
                Case "edge"
                    Return "Brands_Edge"
                Case "google"
                    Return "Brands_Google"
                Case "iphone"
                    Return "Solid_Mobile"
                Case Else
                    Return "Solid_User"
            End Select
        End Get
    End Property

    Public Property BrowserToolTip As String
        Get
            Return strBrowserToolTip
        End Get

        Set
            If Value <> strBrowserToolTip Then
                strBrowserToolTip = Value
            End If
        End Set
    End Property

    Public Property Referrer As String
        Get
            Return strReferer
        End Get

        Set
            If Value <> strReferer Then
                strReferer = Value
            End If
        End Set
    End Property

    Public Property PageViews As Integer
        Get
            Return Me.intPageViews
        End Get

        Set
            If Value <> Me.intPageViews Then
                Me.intPageViews = Value
                FirePropertyChanged("PageViews")
            End If
        End Set
    End Property
    Public Property VisitNumber As Integer
        Get
            Return intVisitNumber
        End Get

        Set
            If Value <> intVisitNumber Then
                intVisitNumber = Value
            End If
        End Set
    End Property

    Public Property VisitCount As Integer
        Get
            Return Me.intVisitCount
        End Get

        Set
            If Value <> Me.intVisitCount Then
                Me.intVisitCount = Value
            End If
        End Set
    End Property

    Public Property LastDateTime As Date
        Get
            Return dteLastTime
        End Get

        Set
            If Value <> dteLastTime Then
                dteLastTime = Value
                ' Raises a change for "LastTime" rather than for this property's name.
                FirePropertyChanged("LastTime")
            End If
        End Set
    End Property

    Public Property StartDateTime As Date
        Get
            Return dteStartTime
        End Get

        Set
            If dteStartTime <> Value Then
                dteStartTime = Value
            End If
        End Set
    End Property

    Public Property Removed As Boolean
        Get
            Return blnRemoved
        End Get

        Set
            blnRemoved = Value
        End Set
    End Property

    Public Property GroupHeading As String
        Get
            Return strHeading
        End Get

        Set
            ' Read by the grid's PropertyGroupDescription in VisitListCurrentControl to group
            ' rows.
            If Value <> strHeading Then
                strHeading = Value
            End If
        End Set
    End Property

    Public Property GroupSort As Integer
        Get
            Return intSort
        End Get

        Set
            ' Sort key for the grid view, in ascending order.
            intSort = Value
        End Set
    End Property
End Class

Public Class colVisitorsListView
    Inherits ObservableCollection(Of clsVisitorListView)
    ''' <summary>
    ''' Row count kept by UpdateVisitor, RemoveVisitor and RemoveDeleted, and reset to 0 at the
    ''' start of Update. It decides the 300-row cap on new rows and the 120-row cut-off for the page
    ''' flash.
    ''' </summary>
    Public VisitorsCount As Integer
    ''' <summary>
    ''' Key-to-row map kept in step with the collection by AddLookup and RemoveLookup, so
    ''' FindVisitor does not scan the list.
    ''' </summary>
    Private ReadOnly Lookup As New Dictionary(Of String, clsVisitorListView)
    ''' <summary>
    ''' While True, OnCollectionChanged swallows events, so a full Update raises none;
    ''' VisitListCurrentControl refreshes its CollectionView afterwards.
    ''' </summary>
    Private blnUpdatingAll As Boolean

    Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        If Not blnUpdatingAll Then MyBase.OnCollectionChanged(e)
    End Sub

    Public Overloads Sub Update(Visitors As dctVisitors)

        Try

            blnUpdatingAll = True
            VisitorsCount = 0
            ' First refresh or add a row for every current visitor, then mark rows whose key the
            ' dictionary no longer has.
            For Each kvp As KeyValuePair(Of String, clsVisitor) In Visitors.Dictionary
                UpdateVisitor(kvp.Value)
            Next

            For Each V As clsVisitorListView In Me
                ' A Nothing result from Item marks the row as gone. Rows are only flagged here,
                ' because removing them inside a For Each over Me would break the enumeration.
                If Visitors.Item(V.Key) Is Nothing Then
                    V.Removed = True
                End If
            Next

            RemoveDeleted()

        Catch
            SystemError("colVisitorsListView.Update", "")
        Finally
            blnUpdatingAll = False
        End Try
    End Sub

    Public Sub UpdateVisitor(P As clsVisitor)

        Dim V As clsVisitorListView
        Try
            V = FindVisitor(P.GridKey)
            If V Is Nothing Then
                ' Once more than 300 rows have been counted, visitors without a row are skipped;
                ' existing rows are still updated.
                If VisitorsCount > 300 Then
                    Exit Sub
                End If
                V = New clsVisitorListView
                V.Key = P.GridKey

                If P.AlertNumber > 0 Then
                    ' The alert text is taken only when the row is created; an empty description
                    ' shows the None text.
                    V.AlertType = P.Site.AlertDescription(P.AlertNumber)
                    If V.AlertType.Length = 0 Then V.AlertType = DefaultTextStrings.None
                End If
                ' Added to the collection and the lookup together, so FindVisitor finds the row on
                ' the next update.
                Me.Add(V)
                AddLookup(V)
                VisitorsCount += 1
            End If
            If VisitorsCount > 120 Then V.DontFlash = True
            V.FullName = P.NameAndDNS
            V.PageViews = P.Pages
            ' Setting Page may start the highlight (see Page); it comes after PageViews so that
            ' the 25-view cap uses the current count.
            V.Page = P.LastPageWithoutQueryString
            V.StartDateTime = P.SessionStarted
            V.LastDateTime = P.LastPageDateTime
            V.Location = P.Location
            V.VisitNumber = P.VisitNumber
            V.VisitCount = P.Number
            If P.Company.Length > 0 Then
                V.Organization = P.Company
            Else
                V.Organization = P.OrganisationName
            End If
            V.Browser = P.Browser
            ' Browser "Chrome", version "120" and an empty OpSys give "Chrome 120". A non-empty
            ' OpSys adds a space, DefaultTextStrings.OnS, a space and the OpSys.
            V.BrowserToolTip = P.Browser & " " & P.BrowserVersion & IIf(P.OpSys.Length > 0, " " & DefaultTextStrings.OnS & " " & P.OpSys, "").ToString
            V.IsProspect = P.Prospect
            V.IsCustomer = P.Customer
            V.IsChatting = P.Chatting
            V.IsWaitingForCallBack = P.WaitingForCallBack
            V.IsInvited = P.Invited
            V.IsSpider = P.Spider
            V.Referrer = P.Referrer

            ' Rows are sorted by the visitor's Number, the same value stored as VisitCount.
            V.GroupSort = P.Number

            ' Status takes the first match: not moving beats chatting, which beats prospect, then
            ' returning (VisitNumber above 1), else new.
            If P.NotMoving Then
                V.Status = VisitorStatus.NotMoving
            ElseIf P.Chatting Then
                V.Status = VisitorStatus.Chatting
            ElseIf P.Prospect Then
                V.Status = VisitorStatus.Prospects
            ElseIf P.VisitNumber > 1 Then
                V.Status = VisitorStatus.Returned
            Else
                V.Status = VisitorStatus.New
            End If

            ' The heading text follows the site's grouping setting, so a change to
            ' ShowVisitorsGroupBy reaches a row only on its next update. Other settings leave the
            ' heading empty, which puts all rows in one group.
            Select Case P.Site.ShowVisitorsGroupBy
                Case GroupBy.Status
                    V.GroupHeading = P.VisitorTypeName
                Case GroupBy.Page
                    V.GroupHeading = V.Page
                Case GroupBy.Location
                    V.GroupHeading = P.CountryName
                Case GroupBy.Browser
                    V.GroupHeading = P.Browser
                Case GroupBy.Alert
                    V.GroupHeading = V.AlertType
                Case Else
                    V.GroupHeading = ""
            End Select

        Catch
            SystemError("colVisitorsListView.UpdateVisitor", "")
        End Try
    End Sub

    Public Sub RemoveVisitor(Key As String)
        Try
            Dim V As clsVisitorListView = FindVisitor(Key)
            If V IsNot Nothing Then
                Me.Remove(V)
                VisitorsCount -= 1
            End If
            ' The lookup entry is removed even when no row was found.
            RemoveLookup(Key)
        Catch
            SystemError("colVisitorsListView.RemoveVisitor", "")
        End Try
    End Sub

    Private Sub RemoveDeleted()
        Try
            Dim I As Integer
            Dim V As clsVisitorListView
            Dim blnFound As Boolean
            ' Each removal shifts the items after it, so the scan restarts from index 0 after each
            ' removed row and stops only when a full pass finds no marked row.
            Do
                blnFound = False
                For I = 0 To Me.Count - 1
                    V = Item(I)
                    If V.Removed Then
                        blnFound = True
                        VisitorsCount -= 1
                        Me.Remove(V)
                        RemoveLookup(V.Key)
                        Exit For
                    End If
                Next
            Loop While blnFound
        Catch
            SystemError("colVisitorsListView.RemoveDeleted", "")
        End Try
    End Sub

    Private Function AddLookup(ThisVisitor As clsVisitorListView) As Boolean
        Try
            ' Dictionary.Add throws on a duplicate key; the Catch turns that into False, and the
            ' existing entry stays.
            Lookup.Add(ThisVisitor.Key, ThisVisitor)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function RemoveLookup(key As String) As Boolean
        Try
            Return Lookup.Remove(key)
        Catch
            Return False
        End Try
    End Function

    Public Function FindVisitor(Key As String) As clsVisitorListView
        Dim V As clsVisitorListView
        Try
            V = Nothing
            ' Unknown keys return Nothing; a Nothing key makes TryGetValue throw, which also ends
            ' in Nothing.
            If Lookup.TryGetValue(Key, V) Then
                Return V
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function
End Class


Public Class clsFlexGridVisitorsCellFactory

    Inherits CellFactory

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Group rows get padding, a 28-pixel height, the theme's chat background and bold text; data
    ''' rows are left alone.
    ''' </summary>
    Public Overrides Sub CreateCellContent(grid As C1FlexGrid, bdr As Border, rng As CellRange)
        Try
            Dim R As Row = grid.Rows(rng.Row)
            Dim oGroupRow As GroupRow = Nothing
            If TypeOf R Is C1.WPF.FlexGrid.GroupRow Then
                oGroupRow = R
            End If
            If oGroupRow Is Nothing = False Then
                bdr.Padding = New Thickness(3, 3, 3, 3)
                oGroupRow.Height = 28
                oGroupRow.Background = Globals.MyTheme.ChatBackground
                oGroupRow.CellStyle.FontWeight = FontWeights.Bold
            End If
        Catch
        Finally
            ' Runs in Finally so that the base cell content is created even if the group styling
            ' throws.
            MyBase.CreateCellContent(grid, bdr, rng)
        End Try
    End Sub
End Class

Public Class clsFlexGridVisitorsGroupHeaderConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try

            ' The grid passes the GroupRow as the converter parameter. Anything else leaves GrRow
            ' Nothing; the next line then throws, and the Catch returns value unchanged.
            Dim GrRow As GroupRow = TryCast(parameter, GroupRow)
            Dim grp As System.Windows.Data.CollectionViewGroup = GrRow.Group
            If grp Is Nothing = False AndAlso Not GrRow Is Nothing AndAlso targetType Is GetType(String) Then
                ' The group level picks which PropertyGroupDescription to read, and its property
                ' name is mapped to a short label.
                Dim gd As PropertyGroupDescription = TryCast(GrRow.Grid.CollectionView.GroupDescriptions(GrRow.Level), PropertyGroupDescription)
                If gd Is Nothing = False Then
                    Dim FieldName As String = gd.PropertyName
                    Select Case FieldName
                        Case "VisitorTypeText"
                            FieldName = "Type"
                        Case "TimeOnSite"
                            FieldName = "Mins"
                        Case "VisitStart"
                            FieldName = "Time"
                        Case "Pages"
                            FieldName = "Views"
                        Case "GeoIP"
                            FieldName = "Location"
                        Case "SearchEngine"
                            FieldName = "Referrer"
                        Case "GroupHeading"
                            ' GroupHeading already holds a readable heading, so no label prefix is
                            ' added.
                            FieldName = ""
                    End Select
                    ' A "Pages" group named 5 with 3 items gives "Views: 5 (3 ", then
                    ' TextStrings.Visitors and ")"; a count of 1 uses TextStrings.Visitor instead.
                    Dim strGroupHeader As String = IIf(FieldName.Length > 0, FieldName & ": ", "").ToString & grp.Name.ToString
                    strGroupHeader &= " (" & grp.ItemCount.ToString & " "
                    If grp.ItemCount > 1 Then
                        strGroupHeader &= TextStrings.Visitors
                    Else
                        strGroupHeader &= TextStrings.Visitor
                    End If
                    strGroupHeader &= ")"
                    Return strGroupHeader
                End If
                Return value
            Else
                Return value
            End If
        Catch
            Return value
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        On Error Resume Next
        ' The header is display-only, so the value passes back unchanged.
        Return value
    End Function

End Class
