' The popup in the corner of the screen; a click hands its ActionID to ApplicationMainWindow.NotificationClicked.
Imports System.Windows.Threading
Imports WhosOnClientCore

''' <summary>
''' Popups stack upwards from the bottom right of the main window's screen, one slot for each popup
''' open (Globals.NotificationsActive, which the callers compare with NotificationsMax), and close by
''' themselves after ShowSeconds unless the mouse is over them.
''' </summary>
Public Class Notification

    Public Property Heading As String = ""
    Public Property Message As String = ""
    ''' <summary>"CHAT:", "MONITOR:" or "MISSED:" and an id; empty for a popup that opens nothing.</summary>
    Public Property ActionID As String = ""
    Public Property PopupType As clsEventNotification.ePopupType = clsEventNotification.ePopupType.NotStated
    ''' <summary>A whispered line: the message shows in italics.</summary>
    Public Property Whisper As Boolean
    ''' <summary>A new line of a chat: it takes the place of an earlier line's popup of the same chat.</summary>
    Public Property NewChatLine As Boolean

    Private Const ShowSeconds As Integer = 10
    Private Const Gap As Integer = 4
    Private WithEvents CloseTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(ShowSeconds)}

    ''' <summary>
    ''' The popup is placed on the main window's screen (Position). It is not made an owned window
    ''' here, so it also shows while the main window is minimized or in the tray.
    ''' </summary>
    Public Sub New(ByVal ForWindow As MainWindow, ByVal Position As clsWindowPosition)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim Slot As Integer = NotificationsActive
        NotificationsActive += 1
        Left = Position.WorkingAreaRight - Width - Gap
        Top = Position.WorkingAreaBottom - (Slot + 1) * (Height + Gap)
    End Sub

    Public ReadOnly Property PopupBackground As SolidColorBrush
        Get
            Select Case PopupType
                Case clsEventNotification.ePopupType.ChatRequest, clsEventNotification.ePopupType.Chat, clsEventNotification.ePopupType.Queued
                    Return MyTheme.NotificationChatBackground
                Case clsEventNotification.ePopupType.WaitChat30
                    Return MyTheme.NotificationChat30Background
                Case clsEventNotification.ePopupType.WaitChat60
                    Return MyTheme.NotificationChat60Background
                Case clsEventNotification.ePopupType.MonitorRequest, clsEventNotification.ePopupType.TransferRequest
                    Return MyTheme.NotificationChatMonitorOrTransferBackground
                Case clsEventNotification.ePopupType.MissedChat, clsEventNotification.ePopupType.MissedChatCallBack, clsEventNotification.ePopupType.TimeoutMessage
                    Return MyTheme.NotificationMissedChatBackground
                Case Else
                    Return MyTheme.NotificationBackground
            End Select
        End Get
    End Property
    Public ReadOnly Property MessageFontStyle As FontStyle
        Get
            If Whisper Then Return FontStyles.Italic Else Return FontStyles.Normal
        End Get
    End Property

    Private Sub Notification_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' The callers set the properties after construction and the window raises no change
            ' notification, so the bindings get their source only now.
            DataContext = Me
            If NewChatLine AndAlso ActionID.Length > 0 Then
                For Each OtherWindow As Window In Application.Current.Windows
                    Dim Other As Notification = TryCast(OtherWindow, Notification)
                    If Other IsNot Nothing AndAlso Other IsNot Me AndAlso Other.NewChatLine AndAlso Other.ActionID = ActionID Then Other.Close()
                Next
            End If
            ' The sound the options pick for chats (MyTheme.ChatSoundType; Nothing for none).
            If PopupType = clsEventNotification.ePopupType.ChatRequest AndAlso MyTheme.ChatSound IsNot Nothing Then MyTheme.ChatSound.Play()
            CloseTimer.Start()
        Catch
            SystemError("Notification.Loaded", "")
        End Try
    End Sub

    Private Sub CloseTimer_Tick(sender As Object, e As EventArgs) Handles CloseTimer.Tick
        ' Stays while the operator is reading it; tries again a period later.
        If Not IsMouseOver Then Close()
    End Sub

    Private Sub PopupBorder_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles PopupBorder.MouseLeftButtonUp
        Try
            Close()
            If ActionID.Length > 0 AndAlso ApplicationMainWindow IsNot Nothing Then ApplicationMainWindow.NotificationClicked(ActionID)
        Catch
            SystemError("Notification.Click", "")
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        ' The button marks its mouse-up handled, so this click does not reach the border.
        Close()
    End Sub

    Private Sub Notification_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CloseTimer.Stop()
        NotificationsActive -= 1
    End Sub
End Class
