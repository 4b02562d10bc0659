' The client's modal message box; after ShowDialog, Accepted tells whether OK was chosen.
Public Class MessageBoxWindow

    Public Property MessageHeader As String = ""
    Public Property Message As String = ""
    ''' <summary>False for a message that only informs: OK alone.</summary>
    Public Property ShowCancel As Boolean = True
    ''' <summary>Offers "don't show this again"; DontShowAgain gives the answer.</summary>
    Public Property ShowIgnoreNotification As Boolean
    Public Property Accepted As Boolean

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub MessageBoxWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The callers set the properties after construction and the window raises no change
        ' notification, so the bindings get their source only now.
        DataContext = Me
    End Sub

    Public ReadOnly Property DontShowAgain As Boolean
        Get
            Return chkDontShowAgain.IsChecked.Value
        End Get
    End Property
    Public ReadOnly Property CancelVisibility As Visibility
        Get
            If ShowCancel Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property IgnoreNotificationVisibility As Visibility
        Get
            If ShowIgnoreNotification Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Accepted = True
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Accepted = False
        Close()
    End Sub

    ''' <summary>
    ''' DragMove throws unless the left button is down. It is needed because the window has no
    ''' system title bar.
    ''' </summary>
    Private Sub TitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TitleBar.MouseDown
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub
End Class
