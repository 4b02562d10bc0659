' One row of the missed-chats list (colMissedChatsListView), shown by MissedChatsControl.
Imports System.ComponentModel
Imports System.Windows.Media

''' <summary>
''' Bindable row for one missed chat or call back. colMissedChatsListView fills it and rewrites it
''' in place, so the setters raise a change notice when the value changes. The grid view shows the
''' public properties as columns.
''' </summary>
Public Class clsMissedChatsListView
    Implements INotifyPropertyChanged

    Private strChatUID As String = ""
    Private strVisitorName As String = ""
    Private dteDated As Date
    Private strSiteName As String = ""
    Private strDepartment As String = ""
    Private strLocation As String = ""
    Private strEmailAddress As String = ""
    Private strPhoneNumber As String = ""
    Private strMessageDigest As String = ""
    Private blnWantsCallback As Boolean
    Private dteCallbackTime As Date
    Private strStatusText As String = ""
    Private scbStatusColor As SolidColorBrush
    Private strGroupHeading As String = ""
    Private intGroupOrder As Integer
    Private dteGroupSort As Date

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Private Sub SetValue(Of T)(ByRef Field As T, ByVal Value As T, ByVal Name As String)
        If Equals(Field, Value) Then Return
        Field = Value
        FirePropertyChanged(Name)
    End Sub

    ''' <summary>
    ''' The search filter: a case-insensitive match on the visitor, contact, site, department,
    ''' location or message.
    ''' </summary>
    Public Function HasText(ByVal SearchText As String) As Boolean
        If String.IsNullOrEmpty(SearchText) Then Return True
        For Each Text As String In {strVisitorName, strEmailAddress, strPhoneNumber, strSiteName, strDepartment, strLocation, strMessageDigest}
            If Text IsNot Nothing AndAlso Text.IndexOf(SearchText, StringComparison.CurrentCultureIgnoreCase) >= 0 Then Return True
        Next
        Return False
    End Function

    Public ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property

    Public Property ChatUID As String
        Get
            Return strChatUID
        End Get
        Set(value As String)
            SetValue(strChatUID, value, "ChatUID")
        End Set
    End Property

    Public Property VisitorName As String
        Get
            Return strVisitorName
        End Get
        Set(value As String)
            SetValue(strVisitorName, value, "VisitorName")
        End Set
    End Property

    ''' <summary>When the chat was missed.</summary>
    Public Property Dated As Date
        Get
            Return dteDated
        End Get
        Set(value As Date)
            SetValue(dteDated, value, "Dated")
        End Set
    End Property

    Public Property SiteName As String
        Get
            Return strSiteName
        End Get
        Set(value As String)
            SetValue(strSiteName, value, "SiteName")
        End Set
    End Property

    ''' <summary>Department and skills.</summary>
    Public Property Department As String
        Get
            Return strDepartment
        End Get
        Set(value As String)
            SetValue(strDepartment, value, "Department")
        End Set
    End Property

    ''' <summary>Country and city.</summary>
    Public Property Location As String
        Get
            Return strLocation
        End Get
        Set(value As String)
            SetValue(strLocation, value, "Location")
        End Set
    End Property

    Public Property EmailAddress As String
        Get
            Return strEmailAddress
        End Get
        Set(value As String)
            SetValue(strEmailAddress, value, "EmailAddress")
        End Set
    End Property

    Public Property PhoneNumber As String
        Get
            Return strPhoneNumber
        End Get
        Set(value As String)
            SetValue(strPhoneNumber, value, "PhoneNumber")
        End Set
    End Property

    ''' <summary>The visitor's message, shortened by the server.</summary>
    Public Property MessageDigest As String
        Get
            Return strMessageDigest
        End Get
        Set(value As String)
            SetValue(strMessageDigest, value, "MessageDigest")
        End Set
    End Property

    Public Property WantsCallback As Boolean
        Get
            Return blnWantsCallback
        End Get
        Set(value As Boolean)
            SetValue(blnWantsCallback, value, "WantsCallback")
        End Set
    End Property

    Public Property CallbackTime As Date
        Get
            Return dteCallbackTime
        End Get
        Set(value As Date)
            SetValue(dteCallbackTime, value, "CallbackTime")
        End Set
    End Property

    ''' <summary>Call back now / waiting, not responded, or response started.</summary>
    Public Property StatusText As String
        Get
            Return strStatusText
        End Get
        Set(value As String)
            SetValue(strStatusText, value, "StatusText")
        End Set
    End Property

    Public Property StatusColor As SolidColorBrush
        Get
            Return scbStatusColor
        End Get
        Set(value As SolidColorBrush)
            SetValue(scbStatusColor, value, "StatusColor")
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

    ''' <summary>Orders the groups: call backs, then missed chats, then those being answered.</summary>
    Public Property GroupOrder As Integer
        Get
            Return intGroupOrder
        End Get
        Set(value As Integer)
            SetValue(intGroupOrder, value, "GroupOrder")
        End Set
    End Property

    ''' <summary>Orders the rows in a group: call backs by their time, the others by when they were missed.</summary>
    Public Property GroupSort As Date
        Get
            Return dteGroupSort
        End Get
        Set(value As Date)
            SetValue(dteGroupSort, value, "GroupSort")
        End Set
    End Property

End Class
