' Builds the filtered list of earlier visits for one day and exposes each visit as a bindable row.
' colPreviousVisitsListView.Update clears the collection and re-adds every clsVisitList from a
' clsVisitListForDate that passes the filters. Those are the site's type, keyword and alert
' filters plus an optional search text, and Update returns how many visits were added. Each
' clsPreviousVisitListView wraps one clsVisitList in Visit and derives its display values, icon
' keys and tooltips from it on every read, so Visit must be set before any property is read.
Imports System.Windows.Media
Imports WhosOnClientCore

Public Class colPreviousVisitsListView
    Inherits ObjectModel.ObservableCollection(Of clsPreviousVisitListView)

    Public ThisSite As clsSite
    Public ForDate As Date
    ''' <summary>
    ''' True while Update rebuilds the list; OnCollectionChanged drops events meanwhile, so
    ''' listeners see none of the individual Clear and Add changes.
    ''' </summary>
    Private blnUpdatingAll As Boolean
    Protected Overrides Sub OnCollectionChanged(e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Not blnUpdatingAll Then
            MyBase.OnCollectionChanged(e)
        End If
    End Sub
    ''' <summary>
    ''' Returns the number of rows added. A missing site or day, or an error, gives False, which
    ''' converts to 0 for this Integer result.
    ''' </summary>
    Public Function Update(ThisSite As clsSite, ThisVisitListDay As clsVisitListForDate, ViewingDate As Date, SearchText As String) As Integer
        Try
            If ThisSite Is Nothing Then Return False
            If ThisVisitListDay Is Nothing Then Return False

            blnUpdatingAll = True
            ' The list is rebuilt from scratch on each call rather than merged.
            Clear()

            Me.ThisSite = ThisSite
            Me.ForDate = ViewingDate

            Dim intCount As Integer

            ' The keyword setting is comma separated; it is split once here so that each visit can
            ' be checked against every entry.
            Dim EnteredTextList As List(Of String) = ThisSite.ShowVisitListContaining.Split(",").ToList

            For Each ThisVisitList As clsVisitList In ThisVisitListDay.Visits
                Dim blnAdd As Boolean = False
                ' Visit-type filter from the site; values outside 0 to 7 leave blnAdd False, so no
                ' visit is added.
                Select Case ThisSite.ShowVisitListOfType
                    Case 0 ' All
                        blnAdd = True
                    Case 1 ' New Visitors
                        ' New and Returning both exclude spiders; a visit count of 1 counts as
                        ' new, and more than 1 as returning.
                        If ThisVisitList.Visits = 1 Then blnAdd = Not ThisVisitList.IsSpider
                    Case 2 ' Returning Visitors
                        If ThisVisitList.Visits > 1 Then blnAdd = Not ThisVisitList.IsSpider
                    Case 3 ' Prospects
                        blnAdd = ThisVisitList.IsProspect
                    Case 4 ' Customers
                        blnAdd = ThisVisitList.IsCustomer
                    Case 5 ' Invited
                        blnAdd = ThisVisitList.IsInvited
                    Case 6 ' Chatted
                        blnAdd = ThisVisitList.IsChatted
                    Case 7 ' Spiders
                        blnAdd = ThisVisitList.IsSpider
                End Select

                ' A match on any non-blank entry keeps the visit. Trace for "a,,b": a misses, so
                ' blnAdd is False; the blank entry is skipped without changing it; b matches and
                ' sets True. If every entry is blank, blnAdd stays True.
                If blnAdd AndAlso ThisSite.ShowVisitListContaining.Length > 0 Then
                    For Each EnteredText As String In EnteredTextList
                        If EnteredText.Trim.Length > 0 Then blnAdd = ThisVisitList.Contains(EnteredText)
                        If blnAdd Then Exit For
                    Next
                End If

                ' An alert filter of 0 means no alert filtering; otherwise the visit's AlertNo
                ' must equal it.
                If blnAdd AndAlso ThisSite.ShowVisitListOfAlertNo > 0 Then
                    If ThisVisitList.AlertNo <> ThisSite.ShowVisitListOfAlertNo Then blnAdd = False
                End If

                ' The free search text applies on top of the site filters.
                If blnAdd AndAlso SearchText.Length > 0 Then
                    blnAdd = ThisVisitList.Contains(SearchText)
                End If

                If blnAdd Then
                    intCount += 1
                    Dim NewListItem As New clsPreviousVisitListView With {.Visit = ThisVisitList}
                    Add(NewListItem)
                End If
            Next

            Return intCount
        Catch
            SystemError("colPreviousVisitsListView.Update", "")
        Finally
            ' Runs on every exit path, so later collection changes are reported again.
            blnUpdatingAll = False
        End Try

        Return False
    End Function

End Class

''' <summary>
''' Bindable row for one previous visit; every property reads through to Visit and is recomputed on
''' each access.
''' </summary>
Public Class clsPreviousVisitListView
    Implements ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Visit As clsVisitList

    ''' <summary>
    ''' Passes the text to Visit.Contains, the same test Update uses for keyword and search
    ''' filtering.
    ''' </summary>
    Public ReadOnly Property Contains(EnteredText As String) As Boolean
        Get
            Return Visit.Contains(EnteredText)
        End Get
    End Property

    Public ReadOnly Property TagValue As Integer
        Get
            Return Visit.VisitID
        End Get
    End Property

    ''' <summary>
    ''' Spiders get the away-status brush; other visits are coloured by whether they chatted.
    ''' </summary>
    Public ReadOnly Property BorderStatus As SolidColorBrush
        Get
            If Not Visit.IsSpider Then
                If Visit.IsChatted Then
                    Return MyTheme.ChattingVisitorBorderChatting
                Else
                    Return MyTheme.ChattingVisitorBorderNotChatting
                End If
            Else
                Return MyTheme.MyStatusAway
            End If
        End Get
    End Property

    Public ReadOnly Property DNS As String
        Get
            Try
                Dim strDNS As String
                ' The host name is preferred, falling back to the IP, and a contact name is put in
                ' front in parentheses. For example, ContactName "Sales" with an empty DNS gives
                ' "(Sales) " followed by the IP.
                If Visit.DNS.Length > 0 Then strDNS = Visit.DNS Else strDNS = Visit.IP
                If Visit.ContactName.Length > 0 Then strDNS = "(" & Visit.ContactName & ") " & strDNS
                Return strDNS
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Number As Integer
        Get
            Return Visit.Number
        End Get
    End Property

    Public ReadOnly Property BrowserToolTip As String
        Get
            Try
                ' The operating system is appended in parentheses only when it is known.
                Return Visit.Browser & IIf(Visit.OperatingSystem.Length > 0, " (" & Visit.OperatingSystem & ")", "").ToString
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Prospect As Boolean
        Get
            Return Visit.IsProspect
        End Get
    End Property

    Public ReadOnly Property Chatted As Boolean
        Get
            Return Visit.IsChatted
        End Get
    End Property

    Public ReadOnly Property Invited As Boolean
        Get
            Return Visit.IsInvited
        End Get
    End Property


    Public ReadOnly Property Browser As String
        Get
            Try
                ' Keeps only the first word: for "Chrome 120", IndexOf gives 6 and Mid(…, 1, 6)
                ' returns "Chrome". A space at position 0, or no space at all, returns the whole
                ' string.
                Dim intPos As Integer = Visit.Browser.IndexOf(" ")
                If intPos > 0 Then
                    Return Mid(Visit.Browser, 1, intPos)
                End If

                Return Visit.Browser
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Icon key chosen from the first word of the browser name, case-insensitively. Safari and
    ''' Chrome on an iPad map to a tablet icon, and on an iPhone or iPod to a mobile one; Chrome
    ''' also treats "ios" as mobile. Unknown names, including "" from a failed Browser read, fall to
    ''' Solid_User.
    ''' </summary>
    Public ReadOnly Property BrowserType As String
        Get
            Select Case Browser.ToLower
                Case "ie"
                    Return "Brands_InternetExplorer"
                Case "safari"
                    Select Case Visit.OperatingSystem.ToLower
                        Case "ipad"
                            Return "Solid_Tablet"
                        Case "iphone", "ipod"
                            Return "Solid_Mobile"
                    End Select
                    Return "Brands_Safari"
                Case "chrome"
                    Select Case Visit.OperatingSystem.ToLower
                        Case "ipad"
                            Return "Solid_Tablet"
                        Case "iphone", "ipod", "ios"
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
                Case "iphone", "ios"
                    Return "Solid_Mobile"
                Case Else
                    Return "Solid_User"
            End Select
        End Get
    End Property

    Public ReadOnly Property VisitorType As String
        Get
            Try
                ' Flags are tested in a fixed order and the first true one picks the icon: spider,
                ' chatted, invited, customer, prospect, then returning versus new by VisitNumber.
                If Visit.IsSpider Then
                    Return "Solid_Server"
                ElseIf Visit.IsChatted Then
                    Return "Regular_Comment"
                ElseIf Visit.IsInvited Then
                    Return "Regular_UserCircle"
                ElseIf Visit.IsCustomer Then
                    Return "Regular_CreditCard"
                ElseIf Visit.IsProspect Then
                    Return "Regular_AddressCard"
                ElseIf Visit.VisitNumber > 1 Then
                    Return "Solid_User"
                Else
                    Return "Regular_User"
                End If
            Catch
                Return "Regular_User"
            End Try
        End Get
    End Property

    Public ReadOnly Property VisitorTypeText As String
        Get
            Try
                ' Spiders short-circuit to the spider text.
                If Visit.IsSpider Then
                    Return DefaultTextStrings.Spider
                Else
                    Dim strType As String
                    If Visit.VisitNumber = 1 Then
                        strType = DefaultTextStrings.NewVisitors
                    Else
                        strType = DefaultTextStrings.ReturningVisitors
                    End If
                    ' Each later flag overwrites the earlier text, so the last true flag wins. A
                    ' prospect who was also invited shows Invited, and Chatted beats all.
                    If Visit.IsProspect Then
                        strType = DefaultTextStrings.Prospects
                    End If
                    If Visit.IsCustomer Then
                        strType = DefaultTextStrings.Customers
                    End If
                    If Visit.IsInvited Then
                        strType = DefaultTextStrings.Invited
                    End If
                    If Visit.IsChatted Then
                        strType = DefaultTextStrings.Chatted
                    End If
                    Return strType
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property VisitorToolTip As String
        Get
            Try
                If Visit.IsSpider Then
                    Return DefaultTextStrings.Spider
                Else
                    Dim strType As String
                    If Visit.VisitNumber = 1 Then
                        strType = DefaultTextStrings.NewVisitors
                    Else
                        strType = DefaultTextStrings.ReturningVisitors
                    End If
                    ' Unlike VisitorTypeText, every true flag is appended. A returning prospect
                    ' who chatted gives the ReturningVisitors text, then the Prospects text in
                    ' parentheses, then the Chatted text in parentheses.
                    If Visit.IsProspect Then
                        strType &= " (" & DefaultTextStrings.Prospects & ")"
                    End If
                    If Visit.IsCustomer Then
                        strType &= " (" & DefaultTextStrings.Customers & ")"
                    End If
                    If Visit.IsInvited Then
                        strType &= " (" & DefaultTextStrings.Invited & ")"
                    End If
                    If Visit.IsChatted Then
                        strType &= " (" & DefaultTextStrings.Chatted & ")"
                    End If
                    Return strType
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property


    Public ReadOnly Property VisitStart As String
        Get
            ' Only the 24-hour time of day is shown; the date is left out because the list covers
            ' a single day.
            Return Visit.VisitDate.ToString("HH:mm:ss")
        End Get
    End Property

    Public ReadOnly Property TimeOnSite As String
        Get
            Return Visit.VisitDuration
        End Get
    End Property

    Public ReadOnly Property SearchEngine As String
        Get
            Return Visit.SearchEngine
        End Get
    End Property

    Public ReadOnly Property Referrer As String
        Get
            Return Visit.Referrer
        End Get
    End Property

    Public ReadOnly Property FirstPage As String
        Get
            Return Visit.FirstPage
        End Get
    End Property

    Public ReadOnly Property VisitNumber As Integer
        Get
            Return Visit.VisitNumber
        End Get
    End Property

    Public ReadOnly Property Pages As Integer
        Get
            Return Visit.PagesSeen
        End Get
    End Property

    Public ReadOnly Property GeoIP As String
        Get
            Return Visit.GeoIP
        End Get
    End Property

End Class
