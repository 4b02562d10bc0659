Imports WhosOnClientCore
Imports System
Imports System.Text
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Net
Imports System.Net.Cache
Imports WhosOnFastviewer

''' <summary>
''' Status text lives in strStatus and reaches the UI through FirePropertyChanged; Fastviewer events
''' only start one-shot DispatcherTimers, whose ticks then do the chat, status and cleanup work on
''' the window's dispatcher.
''' </summary>
Public Class RemoteSessionWindow
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public WhosOn As clsServer
    Public ThisChattingVisitor As clsChattingVisitor
    Public MyChatWindow As ChatUserControl
    Public IsMeeting As Boolean
    Private strStatus As String = ""
    Private WithEvents WhosOnRemote As Fastviewer
    Private ThisSession As WhosOnFastviewer.Model.FastviewerConnection
    Private SessionID As String = ""
    ''' <summary>
    ''' Each of these first two timers stops itself on its first tick, so it acts as a single
    ''' deferred call after a Fastviewer event.
    ''' </summary>
    Private ReadOnly SessionStartedTimer As DispatcherTimer
    Private ReadOnly SessionStoppedTimer As DispatcherTimer
    ''' <summary>
    ''' Repeats every 500 ms once the link has been sent, copying the session's StatusMessage into
    ''' the status until CloseSession stops it.
    ''' </summary>
    Private ReadOnly SessionActiveTimer As DispatcherTimer

    Public Sub New()
        InitializeComponent()
        Me.DataContext = Me

        SessionStartedTimer = New DispatcherTimer()
        AddHandler SessionStartedTimer.Tick, AddressOf SessionStartedTimer_Tick 'Check for completed events after completed event set
        SessionStartedTimer.Interval = TimeSpan.FromMilliseconds(50)
        SessionStartedTimer.Stop()

        SessionStoppedTimer = New DispatcherTimer()
        AddHandler SessionStoppedTimer.Tick, AddressOf SessionStoppedTimer_Tick 'Check for completed events after completed event set
        SessionStoppedTimer.Interval = TimeSpan.FromMilliseconds(50)
        SessionStoppedTimer.Stop()

        SessionActiveTimer = New DispatcherTimer()
        AddHandler SessionActiveTimer.Tick, AddressOf SessionActiveTimer_Tick
        SessionActiveTimer.Interval = TimeSpan.FromMilliseconds(500)
        SessionActiveTimer.Stop()

    End Sub

    ''' <summary>
    ''' Exceptions thrown by binding listeners are swallowed, so a status update can never abort the
    ''' caller's flow.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Public ReadOnly Property VisitorName As String
        Get
            If ThisChattingVisitor IsNot Nothing Then Return ThisChattingVisitor.VisitorName
            Return ""
        End Get
    End Property

    Public ReadOnly Property SessionStatus As String
        Get
            Return strStatus
        End Get
    End Property

    ''' <summary>
    ''' The button stays disabled during the attempt; CloseSession or the failure branches in
    ''' StartSession re-enable it.
    ''' </summary>
    Private Sub BtnStart_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        strStatus = ""
        Me.btnStart.IsEnabled = False
        StartSession()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        strStatus = ""
        FirePropertyChanged("")
        CloseSession()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Blocking sequence on the UI thread: validate the site's remote server, open a Fastviewer
    ''' session, download the operator client named by MasterURL and launch it. Any failure puts a
    ''' message in the status and tears the session down through CloseSession.
    ''' </summary>
    Public Sub StartSession()
        Try
            strStatus = Globals.TextString("lblRemoteSessionStarting", "Starting Remote Session", "", "", "")
            FirePropertyChanged("")
            ' Pumps the dispatcher so the "starting" text is painted before the blocking server
            ' calls below.
            DoEvents()

            Dim Mac As Boolean

            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ThisChattingVisitor.Site Is Nothing Then Exit Sub

            If Not WhosOn.GetRemoteSessionServer(ThisChattingVisitor.Site) Then
                strStatus = ThisChattingVisitor.Site.RemoteControlSessionError
                FirePropertyChanged("")
                Me.btnStart.IsEnabled = True
                Exit Sub
            End If
            If ThisChattingVisitor.Site.RemoteControlSessionServer.Length = 0 Then
                strStatus = "No remote session server configured."
                FirePropertyChanged("")
                Me.btnStart.IsEnabled = True
                Exit Sub
            End If

            SessionID = ThisChattingVisitor.ChatUID
            Dim v As clsVisitor = ThisChattingVisitor.Site.Visitors.VisitorFromIP(ThisChattingVisitor.IPAddress, ThisChattingVisitor.VisitorUsername)
            ' OpSys is matched case-insensitively on "mac"; with no matching visitor record the
            ' session is started as non-Mac.
            If v IsNot Nothing Then If v.OpSys.ToLower().Contains("mac") Then Mac = True

            Dim RemoteSessionServer As String = ThisChattingVisitor.Site.RemoteControlSessionServer
            If Not RemoteSessionServer.Contains(":") Then
                RemoteSessionServer &= ":5100"
            End If
            If Mid(RemoteSessionServer.ToLower, 1, 4) <> "http" Then RemoteSessionServer = "https://" & RemoteSessionServer
            WhosOnRemote = New WhosOnFastviewer.Fastviewer(RemoteSessionServer, ThisChattingVisitor.Site.RemoteControlSessionSerial, Globals.MyConnectedUser.RemoteControlPassword, Globals.MyConnectedUser.MyName, False)
            ThisSession = WhosOnRemote.StartSession(SessionID, ThisChattingVisitor.VisitorName, IsMeeting, Mac)

            If Not ThisSession.Success Then
                strStatus = ThisSession.StatusMessage
                FirePropertyChanged("")
                CloseSession()
                Exit Sub
            End If

            strStatus = Globals.TextString("lblRemoteSessionDownloading", "Downloading Operator Session Client", "", "", "")
            FirePropertyChanged("")
            DoEvents()

            Dim vFileName As String = ""
            Dim MasterURL As String = ThisSession.MasterURL
            If MasterURL IsNot Nothing Then
                Dim li As Integer = MasterURL.LastIndexOf("/")
                ' LastIndexOf is zero-based and Mid is one-based, so li + 2 starts just after the
                ' last slash: for "/a/b.exe", li is 2 and Mid from 4 gives "b.exe". A slash at
                ' index 0 or none at all leaves the name empty.
                If li > 0 Then vFileName = Mid(MasterURL, li + 2)
            End If

            If vFileName.Length = 0 Then
                strStatus = "Could not download remote session client."
                FirePropertyChanged("")
                CloseSession()
                Exit Sub
            End If

            ' The client is saved under the user's application data folder; any old copy is
            ' deleted first so the FileExists check below reflects only this download.
            vFileName = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & vFileName
            If My.Computer.FileSystem.FileExists(vFileName) Then My.Computer.FileSystem.DeleteFile(vFileName)
            Using WebClient As New WebClient()
                Dim cachepolicy As New RequestCachePolicy(RequestCacheLevel.Default)
                WebClient.UseDefaultCredentials = True
                WebClient.Encoding = Encoding.UTF8
                WebClient.CachePolicy = cachepolicy
                WebClient.DownloadFile(MasterURL, vFileName)
            End Using
            If My.Computer.FileSystem.FileExists(vFileName) Then
                Try
                    ' Opens the downloaded file with the shell; when this succeeds the method
                    ' returns with the session still open, waiting for SessionStarted.
                    System.Diagnostics.Process.Start(vFileName)
                Catch
                    strStatus = "Could Not start remote session client: " & Err.Description
                    FirePropertyChanged("")
                    CloseSession()
                End Try
            Else
                strStatus = "Could Not start remote session client."
                FirePropertyChanged("")
                CloseSession()
            End If

        Catch ex As Exception
            Globals.SystemError("RemoteSessionWndow.StartSession", "")
            strStatus = "Could not start remote session: " & ex.Message
            FirePropertyChanged("")
            CloseSession()
        End Try
    End Sub
    ''' <summary>
    ''' Every step runs under On Error Resume Next, so cleanup continues past failures. Assigning
    ''' Nothing to the WithEvents field also detaches its handlers, so later events from the old
    ''' Fastviewer instance no longer reach this window, and SessionActive turns False.
    ''' </summary>
    Private Sub CloseSession()
        On Error Resume Next
        ' ThisSession is only set from WhosOnRemote.StartSession, so a non-null session implies
        ' the Fastviewer object still exists.
        If ThisSession IsNot Nothing Then WhosOnRemote.StopSession(ThisSession.SessionID)
        SessionActiveTimer.Stop()
        SessionStartedTimer.Stop()
        SessionStoppedTimer.Stop()
        ThisSession = Nothing
        WhosOnRemote = Nothing
        Me.btnStart.IsEnabled = True
    End Sub

    Private Sub SessionStartedTimer_Tick(sender As Object, e As EventArgs)
        Try
            SessionStartedTimer.Stop()
            ' Operators get the ClientURL for remote control, while meetings send the
            ' WebClientURL; both are posted into the visitor's chat and the chat view is
            ' refreshed.
            If Not IsMeeting Then
                WhosOn.SendChatMessage(ThisChattingVisitor, String.Format("{0}{1} {2}", Globals.TextString("lblRemoteSessionURL", "Please click the link to start a remote control session.", "", "", ""), vbNewLine, ThisSession.ClientURL))
            Else
                WhosOn.SendChatMessage(ThisChattingVisitor, String.Format("{0}{1} {2}", Globals.TextString("lblRemoteSessionMeetingURL", "Please click the link to start a remote meeting session.", "", "", ""), vbNewLine, ThisSession.WebClientURL))
            End If
            MyChatWindow.FillNewLines()
            strStatus = Globals.TextString("txtWaitingForResponse", "Waiting for response", "", "", "")
            FirePropertyChanged("")
            ' From here the 500 ms poll takes over the status text until the session stops.
            SessionActiveTimer.Start()
        Catch
            Globals.SystemError("RemoteSessionWindow.SessionStarted", "")
        End Try
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged first so the final status set by the finished or error handler is
    ''' shown before cleanup and hiding.
    ''' </summary>
    Private Sub SessionStoppedTimer_Tick(sender As Object, e As EventArgs)
        Try
            SessionStoppedTimer.Stop()
            FirePropertyChanged("")
            CloseSession()
            Me.Hide()
        Catch
            Globals.SystemError("RemoteSessionWindow.SessionStopped", "")
        End Try
    End Sub

    Private Sub SessionActiveTimer_Tick(sender As Object, e As EventArgs)
        If ThisSession IsNot Nothing Then
            strStatus = ThisSession.StatusMessage
            FirePropertyChanged("")
        End If
    End Sub

    ''' <summary>
    ''' Only schedules the work; the tick handler sends the link and starts polling.
    ''' </summary>
    Private Sub WhosOnRemote_SessionStarted(sender As Object, e As WhosOnFastviewer.Model.FastviewerStatusEventArgs) Handles WhosOnRemote.SessionStarted
        SessionStartedTimer.Start()
    End Sub

    ''' <summary>
    ''' The status stored here is what SessionStoppedTimer_Tick publishes before the window hides.
    ''' </summary>
    Private Sub WhosOnRemote_SessionFinished(sender As Object, e As WhosOnFastviewer.Model.FastviewerStatusEventArgs) Handles WhosOnRemote.SessionFinished
        SessionStoppedTimer.Start()
        strStatus = e.Status.StatusMessage
    End Sub

    ''' <summary>
    ''' Treated like a finished session: the error text becomes the status and the same stop path
    ''' closes and hides the window.
    ''' </summary>
    Private Sub WhosOnRemote_Error(sender As Object, e As WhosOnFastviewer.Model.FastviewerStatusEventArgs) Handles WhosOnRemote.Error
        On Error Resume Next
        strStatus = e.Status.StatusMessage
        SessionStoppedTimer.Start()
    End Sub

    Public ReadOnly Property SessionActive As Boolean
        Get
            If ThisSession IsNot Nothing Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Queues ExitFrame at Background priority and pushes a nested frame, so all pending
    ''' higher-priority work such as rendering runs before the frame ends and control returns.
    ''' </summary>
    Private Sub DoEvents()
        Try
            Dim frame = New DispatcherFrame()
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrame), frame)
            Dispatcher.PushFrame(frame)
        Catch
        End Try
    End Sub

    Private Function ExitFrame(f As Object) As Object
        Try
            CType(f, DispatcherFrame).Continue = False
        Catch
        End Try
        Return Nothing
    End Function

    Private Sub btnWindowClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Me.CloseSession()
            Me.Hide()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Double left click toggles maximized and normal; a single left press drags the borderless
    ''' window.
    ''' </summary>
    Private Sub TtitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TitleBar.MouseDown
        On Error Resume Next
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            If e.ClickCount = 2 Then
                If WindowState = Windows.WindowState.Maximized Then
                    WindowState = Windows.WindowState.Normal
                Else
                    WindowState = Windows.WindowState.Maximized
                End If
            Else
                Me.DragMove()
            End If
        End If
    End Sub

End Class
