' Declares the WithEvents fields that connect the main window to a clsServer instance, a
' BrowserControl and ten DispatcherTimers. Assigning a new object to any of these fields
' re-attaches the window's Handles-clause handlers.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Web
Imports WhosOnClientCore
Imports C1.WPF.FlexGrid
Imports Newtonsoft.Json
Imports LiveCharts
Imports LiveCharts.Wpf
Imports LiveCharts.Helpers

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Public WithEvents WhosOn As clsServer
    Public WithEvents Browser As BrowserControl
    ''' <summary>
    ''' DispatcherTimer raises Tick on its dispatcher's thread, so these timers' handlers can update
    ''' window controls without marshalling.
    ''' </summary>
    Private WithEvents ListViewHideTimer As DispatcherTimer
    Private WithEvents AutoAwayTimer As DispatcherTimer
    Private WithEvents UpdateTimer As DispatcherTimer
    Private WithEvents AfterConnectedTimer As DispatcherTimer
    Private WithEvents AfterLoginTimer As DispatcherTimer
    Private WithEvents CloseChatWindowTimer As DispatcherTimer
    Private WithEvents TabChangerTimer As DispatcherTimer
    Private WithEvents RefreshCannedResponsesTimer As DispatcherTimer
    Private WithEvents AutoLogoutTimer As DispatcherTimer
    Private WithEvents TrackingCodeTimer As DispatcherTimer

End Class
