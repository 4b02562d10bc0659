' One row of the chat list (colChattingVisitorsListView), shown by ChattingVisitorsControl.
Imports System.ComponentModel
Imports System.Windows.Media
Imports WhosOnClientCore

''' <summary>
''' Bindable row for one chat. colChattingVisitorsListView keeps the row in step with its
''' clsChattingVisitor by ChatUID and rewrites it in place, so the setters raise a change notice
''' whenever the value changes.
''' </summary>
Public Class clsChattingVisitorsListView
    Implements INotifyPropertyChanged

    ' Numbers the rows in the order they were made, for the closing-chat bands of GroupSort.
    Private Shared intNextSortIndex As Integer
    ''' <summary>
    ''' Set once, in the constructor, from the shared counter and never changed afterwards. Because
    ''' colChattingVisitorsListView rewrites a row in place, the row keeps the place it was given
    ''' when it was made, however often its other values change.
    ''' </summary>
    Private ReadOnly intSortIndex As Integer

    ''' <summary>
    ''' The string fields start as "" rather than Nothing, so a binding or a Length check on a row
    ''' that has not been filled yet reads an empty text.
    ''' </summary>
    Private strChatUID As String = ""
    Private strStatus As String = ""
    ''' <summary>
    ''' The brush fields stay Nothing until the list first assigns them.
    ''' </summary>
    Private scbStatusColor As SolidColorBrush
    Private blnIsStatusWaitingVisible As Boolean
    Private strGroupStatus As String = ""
    Private intGroupSort As Integer
    Private strActionText As String = ""
    Private blnIsAsyncChannel As Boolean
    Private strLastVisitorMessage As String = ""
    Private strWaitingForResponseTime As String = ""
    Private scbWaitingForResponseTimeColour As SolidColorBrush
    Private blnWaitingForResponse As Boolean
    Private strTitle As String = ""
    Private strSite As String = ""
    Private strLocation As String = ""
    Private strStatusMonitoring As String = ""
    Private scbBorderStatus As SolidColorBrush
    Private blnClosed As Boolean
    Private blnIsVideoActive As Boolean
    Private blnIsWaitingForWrapUp As Boolean
    Private strChannel As String = ""
    Private blnIsChattingToMe As Boolean
    Private blnIsTyping As Boolean
    Private blnIsSelected As Boolean
    ''' <summary>
    ''' True at the start, so a new row shows until the search or operator filter sets it False.
    ''' </summary>
    Private blnIsVisible As Boolean = True

    ''' <summary>Set by UpdateDeleted; RemoveDeleted takes the flagged rows out afterwards.</summary>
    Public Removed As Boolean

    ''' <summary>The chat the row was made for; the my-chats sort reads its waiting state.</summary>
    Public Chat As clsChat

    ''' <summary>
    ''' Every setter below raises this event through SetValue, with the property's own name as the
    ''' argument.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The shared counter is only ever increased here, so each row gets a number one higher than
    ''' the row made before it. For example, with rows 1 and 2 already made, the next new row gets
    ''' SortIndex 3.
    ''' </summary>
    Public Sub New()
        intNextSortIndex += 1
        intSortIndex = intNextSortIndex
    End Sub

    ''' <summary>
    ''' Any exception thrown by a handler is swallowed. The writes to a row therefore carry on even
    ''' if one bound handler fails, and a caller can raise a notice for a name no setter covers.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shared by all the setters. It writes the field and raises the notice only when the value
    ''' really differs, so a refresh that writes the same values again causes no redraw. For
    ''' example, setting Status from "Waiting" to "Waiting" does nothing, while setting it to
    ''' "Chatting" stores the new value and raises "Status".
    ''' </summary>
    Private Sub SetValue(Of T)(ByRef Field As T, ByVal Value As T, ByVal Name As String)
        ' Object.Equals treats two Nothing values as equal and compares strings by their text.
        ' Brushes are DependencyObjects, whose Equals is reference equality, so a new brush of the
        ' same colour still counts as a change.
        If Equals(Field, Value) Then Return
        ' The field is written before the event is raised, so handlers that read the property back
        ' see the new value.
        Field = Value
        FirePropertyChanged(Name)
    End Sub

    ''' <summary>
    ''' Read by the grouping sort to order the closing-chat bands by the time each row was made.
    ''' </summary>
    Public ReadOnly Property SortIndex As Integer
        Get
            Return intSortIndex
        End Get
    End Property

    ''' <summary>
    ''' colChattingVisitorsListView matches rows to their chats by this value, so it should stay the
    ''' same for the life of the row.
    ''' </summary>
    Public Property ChatUID As String
        Get
            Return strChatUID
        End Get
        Set(value As String)
            SetValue(strChatUID, value, "ChatUID")
        End Set
    End Property

    Public Property Status As String
        Get
            Return strStatus
        End Get
        Set(value As String)
            SetValue(strStatus, value, "Status")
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

    Public Property IsStatusWaitingVisible As Boolean
        Get
            Return blnIsStatusWaitingVisible
        End Get
        Set(value As Boolean)
            SetValue(blnIsStatusWaitingVisible, value, "IsStatusWaitingVisible")
        End Set
    End Property

    ''' <summary>The group heading (Waiting, Queued, My Chats, …).</summary>
    Public Property GroupStatus As String
        Get
            Return strGroupStatus
        End Get
        Set(value As String)
            SetValue(strGroupStatus, value, "GroupStatus")
        End Set
    End Property

    ''' <summary>
    ''' The number that orders the groups, as distinct from GroupStatus, which is the text shown as
    ''' the group's heading.
    ''' </summary>
    Public Property GroupSort As Integer
        Get
            Return intGroupSort
        End Get
        Set(value As Integer)
            SetValue(intGroupSort, value, "GroupSort")
        End Set
    End Property

    Public Property ActionText As String
        Get
            Return strActionText
        End Get
        Set(value As String)
            SetValue(strActionText, value, "ActionText")
        End Set
    End Property

    Public Property IsAsyncChannel As Boolean
        Get
            Return blnIsAsyncChannel
        End Get
        Set(value As Boolean)
            SetValue(blnIsAsyncChannel, value, "IsAsyncChannel")
        End Set
    End Property

    Public Property LastVisitorMessage As String
        Get
            Return strLastVisitorMessage
        End Get
        Set(value As String)
            SetValue(strLastVisitorMessage, value, "LastVisitorMessage")
        End Set
    End Property

    ''' <summary>
    ''' Kept as ready-formatted text; WaitingForResponseTimeColour and WaitingForResponse are stored
    ''' separately and are not worked out from it.
    ''' </summary>
    Public Property WaitingForResponseTime As String
        Get
            Return strWaitingForResponseTime
        End Get
        Set(value As String)
            SetValue(strWaitingForResponseTime, value, "WaitingForResponseTime")
        End Set
    End Property

    Public Property WaitingForResponseTimeColour As SolidColorBrush
        Get
            Return scbWaitingForResponseTimeColour
        End Get
        Set(value As SolidColorBrush)
            SetValue(scbWaitingForResponseTimeColour, value, "WaitingForResponseTimeColour")
        End Set
    End Property

    Public Property WaitingForResponse As Boolean
        Get
            Return blnWaitingForResponse
        End Get
        Set(value As Boolean)
            SetValue(blnWaitingForResponse, value, "WaitingForResponse")
        End Set
    End Property

    ''' <summary>The visitor's name.</summary>
    Public Property Title As String
        Get
            Return strTitle
        End Get
        Set(value As String)
            SetValue(strTitle, value, "Title")
        End Set
    End Property

    Public Property Site As String
        Get
            Return strSite
        End Get
        Set(value As String)
            SetValue(strSite, value, "Site")
        End Set
    End Property

    Public Property Location As String
        Get
            Return strLocation
        End Get
        Set(value As String)
            SetValue(strLocation, value, "Location")
        End Set
    End Property

    ''' <summary>Who monitors the chat, "" when nobody.</summary>
    Public Property StatusMonitoring As String
        Get
            Return strStatusMonitoring
        End Get
        Set(value As String)
            SetValue(strStatusMonitoring, value, "StatusMonitoring")
        End Set
    End Property

    Public Property BorderStatus As SolidColorBrush
        Get
            Return scbBorderStatus
        End Get
        Set(value As SolidColorBrush)
            SetValue(scbBorderStatus, value, "BorderStatus")
        End Set
    End Property

    ''' <summary>
    ''' Flags the row as closed without removing it; only rows marked Removed are taken out of the
    ''' list.
    ''' </summary>
    Public Property Closed As Boolean
        Get
            Return blnClosed
        End Get
        Set(value As Boolean)
            SetValue(blnClosed, value, "Closed")
        End Set
    End Property

    Public Property IsVideoActive As Boolean
        Get
            Return blnIsVideoActive
        End Get
        Set(value As Boolean)
            SetValue(blnIsVideoActive, value, "IsVideoActive")
        End Set
    End Property

    Public Property IsWaitingForWrapUp As Boolean
        Get
            Return blnIsWaitingForWrapUp
        End Get
        Set(value As Boolean)
            SetValue(blnIsWaitingForWrapUp, value, "IsWaitingForWrapUp")
        End Set
    End Property

    Public Property Channel As String
        Get
            Return strChannel
        End Get
        Set(value As String)
            SetValue(strChannel, value, "Channel")
        End Set
    End Property

    Public Property IsChattingToMe As Boolean
        Get
            Return blnIsChattingToMe
        End Get
        Set(value As Boolean)
            SetValue(blnIsChattingToMe, value, "IsChattingToMe")
        End Set
    End Property

    Public Property IsTyping As Boolean
        Get
            Return blnIsTyping
        End Get
        Set(value As Boolean)
            SetValue(blnIsTyping, value, "IsTyping")
        End Set
    End Property

    ''' <summary>
    ''' Selection is kept on the row itself, so it survives the list rewriting the row's other
    ''' values in place.
    ''' </summary>
    Public Property IsSelected As Boolean
        Get
            Return blnIsSelected
        End Get
        Set(value As Boolean)
            SetValue(blnIsSelected, value, "IsSelected")
        End Set
    End Property

    ''' <summary>False hides the row (search, other operators' chats) through the view's filter; the list keeps it.</summary>
    Public Property IsVisible As Boolean
        Get
            Return blnIsVisible
        End Get
        Set(value As Boolean)
            SetValue(blnIsVisible, value, "IsVisible")
        End Set
    End Property

End Class
