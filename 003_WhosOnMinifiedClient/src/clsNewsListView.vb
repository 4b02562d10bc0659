' Wraps one news article as a WPF binding source for a list row, holding fields copied in by
' colNewsListView.Update and deriving display values from them. Read state drives the two font
' weights, the publish date drives the date label and age in days, and colours come from MyTheme
' on every get. Only FirePropertyChanged raises change notification, and MarkAsRead is the one
' caller here; the plain setters raise nothing.
Imports System.Windows
Imports WhosOnClientCore

Public Class clsNewsListView
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' String fields start empty so getters return no Nothing before a setter runs; dteDate stays
    ''' DateTime.MinValue until PublishedDate is set.
    ''' </summary>
    Private strName As String = "", strTitle As String = "", strEmail As String = "", strSummary As String = "", strCategory As String = "", strURL As String = "", strID As String = "", dteDate As DateTime, blnRead As Boolean, blnSelected As Boolean, strGravitarURL As String = ""

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Exceptions thrown by subscribed handlers are caught and dropped, so a failing binding never
    ''' reaches the caller.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try

    End Sub

#Region "Live Bindings"
    Public Property IsSelected As Boolean
        Get
            Return Me.blnSelected
        End Get
        Set(value As Boolean)
            ' An equal value returns early and leaves the field untouched.
            If value = Me.blnSelected Then Return
            blnSelected = value
        End Set
    End Property
    Public ReadOnly Property DaysOld As Long
        Get
            ' Counts from today's midnight to the published date, so past articles give zero or a
            ' negative number; one stamped at midnight two days ago gives -2.
            Return DateDiff(DateInterval.Day, Now.Date, Me.dteDate)
        End Get
    End Property
    Public Property IsRead As Boolean
        Get
            Return Me.blnRead
        End Get
        Set(value As Boolean)
            Me.blnRead = value
        End Set
    End Property
    ''' <summary>
    ''' Setting IsRead alone does not refresh a bound row; this sets the flag and notifies both
    ''' weight properties so the view re-reads them.
    ''' </summary>
    Public Sub MarkAsRead()
        Me.blnRead = True
        Me.FirePropertyChanged("FontWeightName")
        Me.FirePropertyChanged("FontWeightText")
    End Sub
    Public ReadOnly Property FontWeightName As FontWeight
        Get
            ' Unread rows are one step heavier than read ones: names Bold against DemiBold here,
            ' text DemiBold against Normal below.
            If Me.blnRead = True Then
                Return FontWeights.DemiBold
            End If
            Return FontWeights.Bold
        End Get

    End Property
    Public ReadOnly Property FontWeightText As FontWeight
        Get
            If Me.blnRead = True Then
                Return FontWeights.Normal
            End If
            Return FontWeights.DemiBold
        End Get

    End Property
    Public ReadOnly Property Visibility As Visibility
        Get
            Return System.Windows.Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property TagValue() As String
        Get
            Return strID.ToString
        End Get
    End Property
    Public ReadOnly Property Dated() As String
        Get
            ' Compares calendar dates only. Checks run from newest; any other date in the current
            ' year, a later one included, gets day and short month, and other years get short
            ' month and two-digit year.
            If Me.dteDate.Date = Now.Date Then
                Return DefaultTextStrings.Today
            ElseIf Me.dteDate.Date = Now.Date.AddDays(-1) Then
                Return DefaultTextStrings.Yesterday
            ElseIf Me.dteDate.Date.Year = Now.Date.Year Then
                Return Me.dteDate.ToString("d MMM")
            Else
                Return Me.dteDate.ToString("MMM yy")
            End If
        End Get
    End Property

    Public Property PublishedDate As DateTime
        Get
            Return dteDate
        End Get
        Set(value As DateTime)
            dteDate = value
        End Set
    End Property

    Public Property ID As String
        Get
            Return strID
        End Get
        Set(value As String)
            strID = value
        End Set
    End Property

    Public Property AuthorName() As String
        Get
            Return strName
        End Get
        Set(ByVal value As String)
            If value = Me.strName Then Return
            strName = value
        End Set

    End Property
    Public Property Title() As String
        Get
            Return strTitle
        End Get
        Set(ByVal value As String)
            strTitle = value
        End Set

    End Property
    Public Property Category() As String
        Get
            Return strCategory
        End Get
        Set(ByVal value As String)
            strCategory = value
        End Set

    End Property

    Public Property Summary() As String
        Get
            Return strSummary
        End Get
        Set(ByVal value As String)
            strSummary = value
        End Set

    End Property
    Public Property URL() As String
        Get
            Return strURL
        End Get
        Set(ByVal value As String)
            strURL = value
        End Set

    End Property


    Public ReadOnly Property Foreground As System.Windows.Media.SolidColorBrush
        Get
            ' Read on each get, so the brush follows MyTheme at that moment rather than when the
            ' item was built.
            Return MyTheme.TextColorLighter
        End Get
    End Property

    Public Property Email() As String
        Get
            Return strEmail
        End Get
        Set(ByVal value As String)
            If value = Me.strEmail Then Return
            strEmail = value
        End Set
    End Property


    Public Property GravitarURL() As String
        Get
            Return strGravitarURL
        End Get
        Set(ByVal value As String)
            strGravitarURL = value
        End Set
    End Property

    Public ReadOnly Property Icon As Uri
        Get
            ' GravitarURL must hold an absolute URI; an empty or relative value makes the Uri
            ' constructor throw when Icon is read.
            Return New Uri(strGravitarURL, UriKind.Absolute)
        End Get

    End Property

    Public ReadOnly Property IconFill As Media.SolidColorBrush
        Get
            Return MyTheme.ChatTabHover
        End Get

    End Property

    Public ReadOnly Property IconExists As Visibility
        Get
            Return System.Windows.Visibility.Visible
        End Get

    End Property


    Public ReadOnly Property ItemBackground As Media.SolidColorBrush
        Get
            Return MyTheme.ListViewBackground
        End Get

    End Property

#End Region

End Class
