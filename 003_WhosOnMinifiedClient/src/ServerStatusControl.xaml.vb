' Shows a server's status and licence details, taken from the `WhosOn` field's ServerStatus and
' ServerLicence, in labels. It also turns newline-separated server log text into rows of a
' two-column grid. `Update` copies every value into the labels and then starts a one-minute timer.
' Each tick asks the server for fresh status and calls `Update` again, so `WhosOn` must be
' assigned before the first `Update`. Selecting the log tab asks the server for its log. The
' buttons either open licence URLs with `Process.Start` or send restart and reload requests after
' a confirmation box.
Imports WhosOnClientCore
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Public Class ServerStatusControl : Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every method here reads this without assigning it, so the owner must set it first; the tick
    ''' handler stops the timer once it is Nothing.
    ''' </summary>
    Public WhosOn As WhosOnClientCore.clsServer

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A DispatcherTimer ticks on the dispatcher thread, so the tick can call `Update` and set
    ''' label text directly.
    ''' </summary>
    Private ReadOnly RefreshTimer As DispatcherTimer

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The timer is created stopped and is started only at the end of a successful `Update`, so
        ' refreshing begins after the first full render.
        RefreshTimer = New DispatcherTimer
        AddHandler RefreshTimer.Tick, AddressOf RefreshTimer_Tick
        RefreshTimer.Interval = TimeSpan.FromMinutes(1)
        RefreshTimer.Stop()

    End Sub

    Public Sub RefreshTimer_Tick(sender As Object, e As EventArgs)
        ' A Nothing server stops the timer instead of letting `Update` fail every minute.
        If WhosOn Is Nothing = False Then
            WhosOn.SuperAdminRequestServerStatus()
            Update()
        Else
            RefreshTimer.Stop()
        End If
    End Sub

    Public Sub Update()
        Try
            ' For an evaluation server, the serial text is built up as "serial (Evaluation Expires
            ' On <long date> In N Days) (Maximum Client Users M)". The parentheses around the
            ' expiry part are added only when a serial number exists.
            Dim SerialNumberText As String = WhosOn.ServerStatus.SerialNumber
            If WhosOn.ServerStatus.IsEvaluation = True Then
                If SerialNumberText.Length > 0 Then SerialNumberText &= " ("
                SerialNumberText &= "Evaluation Expires On " & WhosOn.ServerStatus.EvaluationExpires.ToLongDateString
                ' DateDiff counts calendar days from today's date to the expiry. For example,
                ' expiry three days ahead gives " In 3 Days", while an expiry of today or earlier
                ' gives 0 or less and shows " Expired".
                Dim ExpiresInDays As Long = DateDiff(DateInterval.Day, Now.Date, WhosOn.ServerStatus.EvaluationExpires)
                If ExpiresInDays > 0 Then
                    SerialNumberText &= " In " & ExpiresInDays.ToString & " Days"
                Else
                    SerialNumberText &= " Expired"
                End If
                If WhosOn.ServerStatus.SerialNumber.Length > 0 Then SerialNumberText &= ")"
                SerialNumberText = SerialNumberText & " (Maximum Client Users " & WhosOn.ServerStatus.LicencedUsers.ToString & ")"
                lblSerial.Foreground = MyTheme.RedBrush
            End If
            lblServer.Text = WhosOn.ServerStatus.Application
            lblVersion.Text = WhosOn.ServerStatus.Build
            lblGeoIPVersion.Text = WhosOn.ServerLicence.BuildNoGeoIP
            lblStarted.Text = WhosOn.ServerStatus.StartedDate.ToLongDateString & " " & WhosOn.ServerStatus.StartedDate.ToShortTimeString & " (" & WhosOn.ServerStatus.UpTime & ")"
            lblSerial.Text = SerialNumberText
            lblRegisteredTo.Text = WhosOn.ServerLicence.RegisteredUser & IIf(WhosOn.ServerStatus.RegisteredContact.Length > 0, " (" & WhosOn.ServerStatus.RegisteredContact & ")", "").ToString
            lblChatHost.Text = WhosOn.ServerStatus.HostNameChat
            lblClientHost.Text = WhosOn.ServerStatus.HostNameClients
            lblChartsURL.Text = WhosOn.ServerLicence.WebChartsURL
            lblSettingsURL.Text = WhosOn.ServerLicence.SettingsPortalURL
            lblGateway.Text = WhosOn.ServerLicence.GatewayAddress & ":" & WhosOn.ServerLicence.GatewayPort.ToString
            lblChatURL.Text = WhosOn.ServerLicence.ChatURL
            lblClients.Text = WhosOn.ServerStatus.UsersConnected.ToString & " (Peak Today " & WhosOn.ServerStatus.UsersPeakToday.ToString & ")"
            lblCurrentVisitors.Text = WhosOn.ServerStatus.CurrentVisitors.ToString & " (Peak Today " & WhosOn.ServerStatus.PeakVisitors.ToString & ")"
            lblChats.Text = WhosOn.ServerStatus.ChatsToday.ToString
            lblPageViews.Text = WhosOn.ServerStatus.PageViews.ToString
            lblPendingDNS.Text = WhosOn.ServerStatus.PendingDNS.ToString
            lblBytesServed.Text = WhosOn.ServerStatus.BytesServed.ToString
            lblDBSize.Text = WhosOn.ServerStatus.DatabaseSize
            lblDiskSpace.Text = WhosOn.ServerStatus.FreeDiskSpace
            lblDebug.Text = IIf(WhosOn.ServerStatus.DebugLogModeOn, "On", "Off").ToString
            lblGatewayService.Text = WhosOn.ServerStatus.GatewayServiceStatus
            lblQueryService.Text = WhosOn.ServerStatus.QueryServiceStatus
            lblMonitoredSites.Text = WhosOn.ServerStatus.Sites.Count.ToString

            ' A restart button is enabled only when its service reports a non-empty status other
            ' than "Not Installed". "Restarting" therefore keeps the button enabled.
            If (WhosOn.ServerStatus.GatewayServiceStatus.Length > 0 And WhosOn.ServerStatus.GatewayServiceStatus <> "Not Installed") Then
                btnRestartGateway.IsEnabled = True
            Else
                btnRestartGateway.IsEnabled = False
            End If

            If (WhosOn.ServerStatus.QueryServiceStatus.Length > 0 And WhosOn.ServerStatus.QueryServiceStatus <> "Not Installed") Then
                btnRestartQuery.IsEnabled = True
            Else
                btnRestartQuery.IsEnabled = False
            End If

            ' This is reached only if every label was set without error, so a failure above leaves
            ' a stopped timer stopped.
            If Not RefreshTimer.IsEnabled Then RefreshTimer.Start()
        Catch ex As Exception
            ' Any failure, including a Nothing `WhosOn`, is passed to SystemError, and labels set
            ' before the failure keep their new values.
            SystemError("ServerStatusControl.Update")
        End Try
    End Sub

    ''' <summary>
    ''' With FirstLog True, existing rows and children are cleared first; otherwise the new lines
    ''' are appended below the existing ones.
    ''' </summary>
    Public Sub AddToLog(Data As String, Optional FirstLog As Boolean = False)
        Try
            Dim Lines As New List(Of String)
            Dim CurrentLine As String = ""
            Dim CurrentDate As String = ""
            Dim CurrentTime As DateTime = Now
            Dim CurrentText As String = ""

            If FirstLog = True Then
                GridLog.RowDefinitions.Clear()
                GridLog.Children.Clear()
            End If
            ' The text is split on line feeds only, so a trailing carriage return stays on each
            ' line until the Trim calls below remove it from the text part.
            Lines = Data.Split(vbLf).ToList
            For Each CurrentLine In Lines
                If CurrentLine.Length > 0 Then

                    'work out line details
                    Dim iSpace As Integer = CurrentLine.IndexOf(" ")
                    ' The first space divides the timestamp token from the message. For "x y",
                    ' iSpace is 1, Mid(…,1,1) gives "x", and Mid(…,2) gives " y", which Trim turns
                    ' into "y". A line with no space, or one that starts with a space, becomes all
                    ' message, stamped with the current time.
                    If iSpace > 0 Then
                        CurrentDate = Mid(CurrentLine, 1, iSpace)
                        CurrentText = Mid(CurrentLine, iSpace + 1).Trim
                        CurrentTime = GetLineDate(CurrentDate)
                    Else
                        CurrentText = CurrentLine.Trim
                        CurrentTime = Now
                    End If

                    'add a new row
                    Dim Row As New RowDefinition : Row.Height = New GridLength(20)
                    GridLog.RowDefinitions.Add(Row)
                    Dim RowNo As Integer = GridLog.RowDefinitions.Count - 1

                    'add text box for row
                    Dim TbDate As New TextBlock
                    Dim TbText As New TextBlock
                    TbDate.Text = CurrentTime.ToShortDateString & " " & CurrentTime.ToString("HH:mm:ss")
                    TbText.Text = CurrentText
                    ' Lines containing "Server Log - " are shown in bold.
                    If CurrentText.Contains("Server Log - ") Then
                        TbText.FontWeight = FontWeights.Bold
                    End If
                    Grid.SetRow(TbDate, RowNo)
                    Grid.SetRow(TbText, RowNo)
                    Grid.SetColumn(TbText, 1)
                    GridLog.Children.Add(TbDate)
                    GridLog.Children.Add(TbText)

                End If
            Next
            ' The view scrolls to the end so the newest entries are visible.
            ScrollViewerLog.ScrollToEnd()
        Catch
            SystemError("ServerStatusControl.AddToLog")
        End Try

    End Sub

    ''' <summary>
    ''' The token must contain a colon after its first character. It is read as a 10-character date
    ''' and an 8-character time, taken from positions 1–10 and 12–19 (1-based), with character 11
    ''' skipped. Without a colon, or if parsing fails, the current time is returned.
    ''' </summary>
    Private Function GetLineDate(Text As String) As DateTime
        Try
            Dim Result As DateTime = Now
            If Text.IndexOf(":") > 0 Then
                Result = DateTime.Parse(Mid(Text, 1, 10) & " " & Mid(Text, 12, 8))
            End If
            Return Result
        Catch 'ignore
            Return Now
        End Try
    End Function

    Private Sub btnGateway_Click(sender As Object, e As RoutedEventArgs)
        Browse("http://" & WhosOn.ServerLicence.GatewayAddress & IIf(WhosOn.ServerLicence.GatewayPort <> 80, ":" & WhosOn.ServerLicence.GatewayPort.ToString, "").ToString & "/index.htm")
    End Sub

    Private Sub btnChatURL_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' A chat link is opened only when at least one site exists and FirstSite is set. Any
            ' error is swallowed without a message.
            If WhosOn.ServerStatus.Sites.Count > 0 Then
                If WhosOn.ServerStatus.FirstSite Is Nothing = False Then
                    ' "chat.aspx" is appended directly to ChatURL with no separator added, so
                    ' ChatURL must already end with one.
                    Browse(WhosOn.ServerLicence.ChatURL & "chat.aspx?domain=" & WhosOn.ServerStatus.FirstSite.Domain)
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs)
        Browse(WhosOn.ServerLicence.SettingsPortalURL)
    End Sub

    Private Sub btnCharts_Click(sender As Object, e As RoutedEventArgs)
        Browse(WhosOn.ServerLicence.WebChartsURL)
    End Sub

    Private Sub Browse(URL As String)
        Try
            ' Process.Start is given the bare URL, so the system's handler for that address opens
            ' it.
            Process.Start(URL)
        Catch
            SystemError("ServerStatusControl.Browse")
        End Try
    End Sub

    Private Sub Tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Tabs.SelectionChanged
        ' Both null checks guard against the selection event arriving before the tab control or
        ' the log tab exists. The log is requested again each time the log tab becomes selected.
        If Tabs.SelectedItem Is Nothing = False Then
            If TabLog Is Nothing = False Then
                If TabLog.IsSelected Then
                    WhosOn.SuperAdminRequestLog()
                End If
            End If
        End If
    End Sub

    Private Sub btnRestartQuery_Click(sender As Object, e As RoutedEventArgs)
        If AskForConfirmation("Restart Query Service", "Restart the WhosOn Query Service on " & WhosOn.ServerStatus.Application & "?") Then
            ' Setting the status to "Restarting" locally before sending the request lets the
            ' following `Update` show it straight away.
            WhosOn.ServerStatus.QueryServiceStatus = "Restarting"
            WhosOn.SuperAdminRequestQueryServiceRestart()
            Update()
        End If
    End Sub

    Private Sub btnRestartGateway_Click(sender As Object, e As RoutedEventArgs)
        If AskForConfirmation("Restart Gateway", "Restart the WhosOn Gateway Service on " & WhosOn.ServerStatus.Application & "?") Then
            WhosOn.ServerStatus.GatewayServiceStatus = "Restarting"
            WhosOn.SuperAdminRequestGatewayServiceRestart()
            Update()
        End If
    End Sub

    Private Sub btnReloadGeoIP_Click(sender As Object, e As RoutedEventArgs)
        If AskForConfirmation("Reload GEO-IP Data", "Send a request to the WhosOn Server to reload updated GEO-IP files?") Then
            WhosOn.SuperAdminRequestGEOIPUpdate()
        End If
    End Sub

    ''' <summary>
    ''' With the default Yes/No buttons, a question icon is shown and Yes is the default button; Yes
    ''' returns True and No returns False. Passing ShowYesNo False shows only an OK button with an
    ''' information icon. An exception from the message box returns False.
    ''' </summary>
    Private Function AskForConfirmation(Heading As String, Message As String, Optional ShowYesNo As Boolean = True) As Boolean
        Try
            Dim Result As Boolean = False
            Dim Buttons As MessageBoxButton
            Dim Icon As MessageBoxImage
            Dim Answer As MessageBoxResult
            Dim AnswerWhenOk As MessageBoxResult
            If ShowYesNo = False Then
                Icon = MessageBoxImage.Information
                Buttons = MessageBoxButton.OK
                AnswerWhenOk = MessageBoxResult.OK
            Else
                Icon = MessageBoxImage.Question
                Buttons = MessageBoxButton.YesNo
                AnswerWhenOk = MessageBoxResult.Yes
            End If
            Answer = MessageBox.Show(Message, Heading, Buttons, Icon, AnswerWhenOk)
            If Answer = MessageBoxResult.Cancel Or Answer = MessageBoxResult.Yes Then Result = True
            Return Result
        Catch
            Return False
        End Try
    End Function

End Class
