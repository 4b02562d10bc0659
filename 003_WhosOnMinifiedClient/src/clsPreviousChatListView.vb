' One row of the previous-chats and chat-search lists (colPreviousChatsListView).
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Windows.Media

''' <summary>
''' Bindable row for one previous chat. Key is the ChatUID the screens select by. Setters raise a
''' change notice only when the value changes, because UpdateChat rewrites rows in place.
''' </summary>
Public Class clsPreviousChatListView
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Holds one previous chat as a bindable row and tells the bindings when any of its values
    ''' changes. Each setter passes its field to SetValue, which stores the value and raises a
    ''' notice only when it differs. VisitorName and StartDate have no fields of their own: they
    ''' read strFullName and dteDated. The FullName and Dated setters therefore use SetValue's
    ''' result to raise a second notice for those names. Refresh raises one notice that covers every
    ''' property at once.
    ''' </summary>
    Private strKey As String = ""
    Private strFullName As String = ""
    Private strLocation As String = ""
    Private strOrganization As String = ""
    Private strDNS As String = ""
    Private strTakenByUser As String = ""
    Private strTakenByDept As String = ""
    Private strMessageEmail As String = ""
    Private strMessagePhone As String = ""
    Private strMessageText As String = ""
    Private strSummary As String = ""
    ''' <summary>
    ''' Read by both Dated and StartDate. Until Dated is first set it holds Date's default value,
    ''' and setting that same default raises no notice.
    ''' </summary>
    Private dteDated As Date
    Private strStartEnd As String = ""
    Private blnInvited As Boolean
    Private blnMissed As Boolean
    Private blnMissedCallback As Boolean
    Private blnMissedChatHandled As Boolean
    Private intWaitedFor As Integer
    ''' <summary>
    ''' Rating and intSentimentScore start at 0, so assigning 0 to a new row raises nothing.
    ''' Bindings still read 0 when they first attach.
    ''' </summary>
    Private intRating As Integer
    Private intSentimentScore As Integer
    Private strWrapUpValue As String = ""
    Private strWaitedForDuration As String = ""
    Private strChattedForDuration As String = ""
    Private strTags As String = ""
    Private strFirstVisitorMessage As String = ""
    Private strGroupHeading As String = ""
    Private intGroupSort As Integer
    ''' <summary>
    ''' Compared by reference in SetValue, because WPF dependency objects such as brushes use
    ''' reference equality. A new brush of the same color therefore counts as a change and raises a
    ''' notice.
    ''' </summary>
    Private scbStatusColor As SolidColorBrush

    ''' <summary>True picks the list template, False the card one (the two template selectors); nothing sets it yet.</summary>
    Public Property ListView As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Any exception thrown by a handler is caught and dropped. SetValue assigns the field before
    ''' it calls this, so a failing binding never leaves the stored value unset.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' An empty property name tells the bindings that every property has changed.
    ''' </summary>
    Public Sub Refresh()
        FirePropertyChanged("")
    End Sub

    ''' <summary>
    ''' Compares with the shared two-argument Object.Equals, so two Nothing values count as equal
    ''' and value types are compared by value. Nothing and "" count as different, so setting Nothing
    ''' on a field that starts at "" raises a notice. For example, setting FullName to "Ann" twice
    ''' returns True the first time and False the second, and nothing is raised the second time.
    ''' </summary>
    Private Function SetValue(Of T)(ByRef Field As T, ByVal Value As T, ByVal Name As String) As Boolean
        If Equals(Field, Value) Then Return False
        Field = Value
        FirePropertyChanged(Name)
        Return True
    End Function

    Public Property Key As String
        Get
            Return strKey
        End Get
        Set(value As String)
            ' Changing Key raises only "Key". Anything that finds rows by ChatUID sees the new
            ' value on its next search.
            SetValue(strKey, value, "Key")
        End Set
    End Property

    Public Property FullName As String
        Get
            Return strFullName
        End Get
        Set(value As String)
            ' VisitorName has no setter, so its notice has to come from here. It is raised only
            ' when SetValue returns True, after the field is stored, so the search grid reads the
            ' new name.
            If SetValue(strFullName, value, "FullName") Then FirePropertyChanged("VisitorName")
        End Set
    End Property

    ''' <summary>FullName under the name the chat-search grid (SiteControl's FlexGridChatSearch) binds.</summary>
    Public ReadOnly Property VisitorName As String
        Get
            Return strFullName
        End Get
    End Property

    Public Property Location As String
        Get
            Return strLocation
        End Get
        Set(value As String)
            SetValue(strLocation, value, "Location")
        End Set
    End Property

    Public Property Organization As String
        Get
            Return strOrganization
        End Get
        Set(value As String)
            SetValue(strOrganization, value, "Organization")
        End Set
    End Property

    Public Property DNS As String
        Get
            Return strDNS
        End Get
        Set(value As String)
            SetValue(strDNS, value, "DNS")
        End Set
    End Property

    Public Property TakenByUser As String
        Get
            Return strTakenByUser
        End Get
        Set(value As String)
            SetValue(strTakenByUser, value, "TakenByUser")
        End Set
    End Property

    Public Property TakenByDept As String
        Get
            Return strTakenByDept
        End Get
        Set(value As String)
            SetValue(strTakenByDept, value, "TakenByDept")
        End Set
    End Property

    Public Property MessageEmail As String
        Get
            Return strMessageEmail
        End Get
        Set(value As String)
            SetValue(strMessageEmail, value, "MessageEmail")
        End Set
    End Property

    Public Property MessagePhone As String
        Get
            Return strMessagePhone
        End Get
        Set(value As String)
            SetValue(strMessagePhone, value, "MessagePhone")
        End Set
    End Property

    Public Property MessageText As String
        Get
            Return strMessageText
        End Get
        Set(value As String)
            SetValue(strMessageText, value, "MessageText")
        End Set
    End Property

    Public Property Summary As String
        Get
            Return strSummary
        End Get
        Set(value As String)
            SetValue(strSummary, value, "Summary")
        End Set
    End Property

    Public Property Dated As Date
        Get
            Return dteDated
        End Get
        Set(value As Date)
            ' Same pairing as FullName. StartDate is raised only on a real change, after dteDated
            ' already holds the new date.
            If SetValue(dteDated, value, "Dated") Then FirePropertyChanged("StartDate")
        End Set
    End Property

    ''' <summary>Dated under the name the chat-search grid binds.</summary>
    Public ReadOnly Property StartDate As Date
        Get
            Return dteDated
        End Get
    End Property

    Public Property StartEnd As String
        Get
            Return strStartEnd
        End Get
        Set(value As String)
            SetValue(strStartEnd, value, "StartEnd")
        End Set
    End Property

    Public Property Invited As Boolean
        Get
            Return blnInvited
        End Get
        Set(value As Boolean)
            SetValue(blnInvited, value, "Invited")
        End Set
    End Property

    Public Property Missed As Boolean
        Get
            Return blnMissed
        End Get
        Set(value As Boolean)
            SetValue(blnMissed, value, "Missed")
        End Set
    End Property

    Public Property MissedCallback As Boolean
        Get
            Return blnMissedCallback
        End Get
        Set(value As Boolean)
            SetValue(blnMissedCallback, value, "MissedCallback")
        End Set
    End Property

    Public Property MissedChatHandled As Boolean
        Get
            Return blnMissedChatHandled
        End Get
        Set(value As Boolean)
            SetValue(blnMissedChatHandled, value, "MissedChatHandled")
        End Set
    End Property

    ''' <summary>Seconds the visitor waited for an answer.</summary>
    Public Property WaitedFor As Integer
        Get
            Return intWaitedFor
        End Get
        Set(value As Integer)
            ' WaitedFor holds raw seconds and is stored separately from WaitedForDuration. Setting
            ' one neither changes nor raises the other, so the caller must set both.
            SetValue(intWaitedFor, value, "WaitedFor")
        End Set
    End Property

    Public Property Rating As Integer
        Get
            Return intRating
        End Get
        Set(value As Integer)
            SetValue(intRating, value, "Rating")
        End Set
    End Property

    Public Property SentimentScore As Integer
        Get
            Return intSentimentScore
        End Get
        Set(value As Integer)
            SetValue(intSentimentScore, value, "SentimentScore")
        End Set
    End Property

    Public Property WrapUpValue As String
        Get
            Return strWrapUpValue
        End Get
        Set(value As String)
            SetValue(strWrapUpValue, value, "WrapUpValue")
        End Set
    End Property

    ''' <summary>
    ''' Text supplied by the caller. Nothing here derives it from WaitedFor, and ChattedForDuration
    ''' below works the same way.
    ''' </summary>
    Public Property WaitedForDuration As String
        Get
            Return strWaitedForDuration
        End Get
        Set(value As String)
            SetValue(strWaitedForDuration, value, "WaitedForDuration")
        End Set
    End Property

    Public Property ChattedForDuration As String
        Get
            Return strChattedForDuration
        End Get
        Set(value As String)
            SetValue(strChattedForDuration, value, "ChattedForDuration")
        End Set
    End Property

    ''' <summary>The chat's tags, comma-separated.</summary>
    Public Property Tags As String
        Get
            Return strTags
        End Get
        Set(value As String)
            ' Stored as given. The comma-separated text is neither split nor checked here.
            SetValue(strTags, value, "Tags")
        End Set
    End Property

    Public Property FirstVisitorMessage As String
        Get
            Return strFirstVisitorMessage
        End Get
        Set(value As String)
            SetValue(strFirstVisitorMessage, value, "FirstVisitorMessage")
        End Set
    End Property

    Public Property GroupHeading As String
        Get
            Return strGroupHeading
        End Get
        Set(value As String)
            SetValue(strGroupHeading, value, "GroupHeading")
        End Set
    End Property

    Public Property GroupSort As Integer
        Get
            Return intGroupSort
        End Get
        Set(value As Integer)
            ' An Integer, unlike the Date sort key of the missed-chats rows. A change raises only
            ' "GroupSort", and any regrouping is left to whatever view sorts on it.
            SetValue(intGroupSort, value, "GroupSort")
        End Set
    End Property

    Public Property StatusColor As SolidColorBrush
        Get
            Return scbStatusColor
        End Get
        Set(value As SolidColorBrush)
            ' Passing the brush currently held raises nothing. Passing Nothing over a set brush
            ' raises a notice and leaves the binding with no brush.
            SetValue(scbStatusColor, value, "StatusColor")
        End Set
    End Property

End Class
