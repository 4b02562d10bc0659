' A borderless WPF window that hosts a SiteTrackingCodeControl and supplies its own title-bar
' buttons for maximise, minimise, close and drag. Fill must run after WhosOn, and optionally
' ThisSite, are set: it picks the site, passes the site and server to the hosted control,
' refreshes it and places it in the window. The window is its own DataContext, so Fill raises a
' change for every property, which updates Header. The hide checkbox writes its state into the
' application settings.
Imports System.Windows
Imports WhosOnClientCore

''' <summary>
''' Interaction logic for SiteTrackingCodeWindow.xaml
''' </summary>
Partial Public Class SiteTrackingCodeWindow
    Inherits Window
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public ThisSite As clsSite
    Public WhosOn As clsServer

    ''' <summary>
    ''' It is created once in the constructor and reused by every call to Fill.
    ''' </summary>
    Private TrackingCodeControl As SiteTrackingCodeControl

    Public Sub New()
        InitializeComponent()
        Me.DataContext = Me
        TrackingCodeControl = New WhosOnMinifiedClient.SiteTrackingCodeControl()
    End Sub
    Public Sub Fill()
        On Error Resume Next

        ' When no site was given, the server's first site that has no tracking code is shown.
        If ThisSite Is Nothing Then
            ThisSite = WhosOn.Sites.FirstSiteWithoutTrackingCode
        End If
        TrackingCodeControl.ThisSite = ThisSite
        TrackingCodeControl.WhosOn = WhosOn
        ' Refresh runs after both fields are assigned, so the control's bindings read the new site
        ' and server.
        TrackingCodeControl.Refresh()

        ' The control is placed in the content area only after its data is in place.
        ContentTracking.Content = TrackingCodeControl
        ' An empty name refreshes every binding on the window, including Header.
        Call Me.FirePropertyChanged("")
    End Sub
    Public ReadOnly Property Header As String
        Get
            Return TextString("lblWelcomeTo", "Welcome To", "", "", "") & " " & AppName
        End Get
    End Property
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub
    Private Sub btnWindowMaximize_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next

        ' The button toggles between the maximised and normal states.
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
    End Sub

    Private Sub btnWindowMinimize_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    ''' <summary>
    ''' A left double-click toggles maximise, and a single left press drags the window. DragMove is
    ''' valid only while the left button is down. Other buttons do nothing.
    ''' </summary>
    Private Sub WindowTitle_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = Input.MouseButton.Left Then
            If e.ClickCount = 2 Then
                If Me.WindowState = Windows.WindowState.Maximized Then
                    Me.WindowState = Windows.WindowState.Normal
                Else
                    Me.WindowState = Windows.WindowState.Maximized
                End If
            Else
                Me.DragMove()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The handler behaves the same as WindowTitle_MouseDown, for presses on the rest of the title
    ''' bar.
    ''' </summary>
    Private Sub TitleBar_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = Input.MouseButton.Left Then
            If e.ClickCount = 2 Then
                If Me.WindowState = Windows.WindowState.Maximized Then
                    Me.WindowState = Windows.WindowState.Normal
                Else
                    Me.WindowState = Windows.WindowState.Maximized
                End If
            Else
                Me.DragMove()
            End If
        End If
    End Sub

    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub chkHide_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        ' IsChecked is a nullable Boolean, and an unset value counts as unchecked here, so the
        ' setting becomes False.
        If chkHide.IsChecked Then
            My.Settings.HideTrackingPopup = True
        Else
            My.Settings.HideTrackingPopup = False
        End If
    End Sub

End Class
