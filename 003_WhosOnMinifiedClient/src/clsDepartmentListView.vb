' Wraps one skill, queue, department or transfer-to-all entry as a bindable row for a WPF list.
' Setters that affect the display raise PropertyChanged under the name of the derived property the
' view reads, not under their own name. So Status raises BorderStatus, both counts raise
' CountsText, IsVisible raises Visibility, and IsRequired raises FontWeight and
' RequiredVisibility, which lets bound elements re-read the computed brush, text, weight and
' visibility. These notifying setters fire only when the value actually changes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports WhosOnClientCore
Public Class clsDepartmentListView
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Kept as the raw status; BorderStatus turns it into a theme brush.
    ''' </summary>
    Private _status As clsServer.opStatus
    Private strName As String = ""
    Private strID As String = ""
    Private blnIsSkill As Boolean
    Private blnIsAll As Boolean
    Private blnIsRequired As Boolean
    Private blnOnline As Boolean
    Private blnVisible As Boolean = True
    Private blnDisabled As Boolean = False
    Private intOnline As Integer
    Private intConnected As Integer

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Any exception thrown by a handler is swallowed, so a failing binding cannot break the setter
    ''' that raised it.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored name as it was set, without the %20 replacement or the empty-name
    ''' fallback that Department applies.
    ''' </summary>
    Public ReadOnly Property TagValue As String
        Get
            TagValue = strName
        End Get
    End Property
    ''' <summary>
    ''' Setting this raises no change notice, so a bound Width is not refreshed if it changes after
    ''' binding.
    ''' </summary>
    Public Property All As Boolean
        Get
            All = blnIsAll
        End Get
        Set(value As Boolean)
            blnIsAll = value
        End Set
    End Property
    Public Property ID As String
        Get
            ID = strID
        End Get
        Set(value As String)
            strID = value
        End Set
    End Property
    Public Property IsSkill As Boolean
        Get
            IsSkill = blnIsSkill
        End Get
        Set(value As Boolean)
            blnIsSkill = value
        End Set
    End Property
    ''' <summary>
    ''' The getter shows DefaultTextStrings.None for an empty name and turns each %20 into a space,
    ''' e.g. Sales%20Desk reads as Sales Desk. The setter compares against the raw stored name, not
    ''' the displayed text.
    ''' </summary>
    Public Property Department As String
        Get
            If strName.Length = 0 Then
                Department = DefaultTextStrings.None
            Else
                Department = strName.Replace("%20", " ")
            End If
        End Get
        Set(value As String)
            If value <> strName Then
                strName = value
                FirePropertyChanged("Department")
            End If
        End Set
    End Property

    Public Property Status As clsServer.opStatus
        Get
            Status = _status
        End Get
        Set(value As clsServer.opStatus)
            If value <> _status Then
                _status = value
                FirePropertyChanged("BorderStatus")
            End If
        End Set
    End Property
    Public Property OnlineCount As Integer
        Get
            OnlineCount = intOnline
        End Get
        Set(value As Integer)
            If intOnline <> value Then
                intOnline = value
                FirePropertyChanged("CountsText")
            End If
        End Set
    End Property
    Public Property ConnectedCount As Integer
        Get
            ConnectedCount = intConnected
        End Get
        Set(value As Integer)
            If value <> intConnected Then
                intConnected = value
                FirePropertyChanged("CountsText")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Formats as online/connected, e.g. 3 online and 7 connected give 3/7; both count setters
    ''' notify this name.
    ''' </summary>
    Public ReadOnly Property CountsText As String
        Get
            CountsText = intOnline.ToString & "/" & intConnected.ToString
        End Get
    End Property

    ''' <summary>
    ''' Online maps to the online brush and Busy to the busy brush; every other status, Offline
    ''' included, gets the away brush.
    ''' </summary>
    Public ReadOnly Property BorderStatus As SolidColorBrush
        Get
            If _status = clsServer.opStatus.Online Then
                BorderStatus = MyTheme.MyStatusOnline
            ElseIf _status = clsServer.opStatus.Busy Then
                BorderStatus = MyTheme.MyStatusBusy
            Else
                BorderStatus = MyTheme.MyStatusAway
            End If
        End Get
    End Property
    Public Property IsVisible As Boolean
        Get
            IsVisible = blnVisible
        End Get
        Set(value As Boolean)
            If value <> blnVisible Then
                blnVisible = value
                FirePropertyChanged("Visibility")
            End If
        End Set
    End Property
    Public Property IsRequired As Boolean
        Get
            IsRequired = blnIsRequired
        End Get
        Set(value As Boolean)
            If value <> blnIsRequired Then
                blnIsRequired = value
                FirePropertyChanged("FontWeight")
                FirePropertyChanged("RequiredVisibility")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Required rows are bold and all others medium; RequiredVisibility likewise shows its element
    ''' only for required rows.
    ''' </summary>
    Public ReadOnly Property FontWeight As FontWeight
        Get
            If blnIsRequired = True Then
                FontWeight = System.Windows.FontWeights.Bold
            Else
                FontWeight = System.Windows.FontWeights.Medium
            End If
        End Get
    End Property
    Public ReadOnly Property RequiredVisibility As Visibility
        Get
            If blnIsRequired = True Then
                RequiredVisibility = Visibility.Visible
            Else
                RequiredVisibility = Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property Visibility As Visibility
        Get
            If blnVisible = True Then
                Visibility = System.Windows.Visibility.Visible
            Else
                Visibility = System.Windows.Visibility.Collapsed
            End If
        End Get
    End Property
    ''' <summary>
    ''' The transfer-to-all row is 235 wide and all other rows are 115.
    ''' </summary>
    Public ReadOnly Property Width As Double
        Get
            If blnIsAll = False Then
                Width = 115
            Else
                Width = 235
            End If
        End Get
    End Property


End Class
