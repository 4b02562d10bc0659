' Remembers, restores and saves a WPF main window's position, size and state, and produces the
' maximized look itself by stretching a borderless, normal-state window over the current screen's
' working area. Load reads My.Settings, picks the saved display and its scale factors, clamps and
' moves the saved rectangle into view, then applies the saved state through State. State and
' SystemStateChange track the previous and current state and send maximize requests to Maximize.
' SaveWindowState copies the live window rectangle into Top/Left/Width/Height only while the
' window is normal, so Save can persist the pre-maximize rectangle. Scale factors turn screen
' pixels into WPF units and are refreshed on DPI change, drag and state change.
Imports System.Web
Imports System.Windows.Documents
Imports GemBox.Spreadsheet
Imports Newtonsoft.Json
Imports WhosOnClientCore

Public Class clsWindowPosition
    ''' <summary>
    ''' Remembered normal-state rectangle in WPF units; these defaults stand only until Load reads
    ''' the settings.
    ''' </summary>
    Public Top As Double = 100
    Public Left As Double = 100
    Public Width As Double = 1000
    Public Height As Double = 800
    Public ChatVisible As Boolean = False
    Public ChatWidth As Double
    Public MyWindow As MainWindow
    ''' <summary>
    ''' Added to the computed maximum height and width.
    ''' </summary>
    Public MaximizeMargin As Integer = 0
    Public MyScreen As WpfScreenHelper.Screen = WpfScreenHelper.Screen.PrimaryScreen


    Private currState As WindowState = WindowState.Normal
    Private prevState As WindowState
    Private blnPrevWasMaximized As Boolean
    Private ScaleFactorX As Double = 1
    Private ScaleFactorY As Double = 1
    ''' <summary>
    ''' While True, SaveWindowState does nothing, so the stretched maximized size is never stored as
    ''' the normal rectangle; only setting State to Normal clears it.
    ''' </summary>
    Private blnWasMaximized As Boolean
    ''' <summary>
    ''' Raised while this class moves or resizes the window itself, so SystemStateChange and
    ''' SaveWindowState ignore the changes it causes.
    ''' </summary>
    Private blnInRestore As Boolean
    ''' <summary>
    ''' Stays False until Load finishes, so state changes made during loading cannot overwrite the
    ''' rectangle just read from settings.
    ''' </summary>
    Private blnHasLoadedSettings As Boolean
    Private dteMaximizedAt As DateTime
    Private blnStateChanging As Boolean

    Sub New(W As MainWindow)
        MyWindow = W
    End Sub

    Public Sub Initialize()
        Load()
    End Sub

    ''' <summary>
    ''' Example: at 144 dpi the factor is 96 / 144 = 0.667, so a 1500-pixel span becomes 1000 WPF
    ''' units.
    ''' </summary>
    Private Sub GetScaleFactor()
        ' settings.ScaleFactor = 96 / pixelsPerInch . So on '100% font 96dpi ' settings = 1.0
        ' On screens that have 125% fonts therefore - 120dpi ' settings = 0.8
        On Error Resume Next
        If MyWindow IsNot Nothing Then
            Dim DPI = VisualTreeHelper.GetDpi(MyWindow)
            ScaleFactorX = 96 / DPI.PixelsPerInchX
            ScaleFactorY = 96 / DPI.PixelsPerInchY
            If MyScreen Is Nothing Then Exit Sub
        End If
    End Sub

    Public ReadOnly Property PixelsPerDip As Double
        Get
            Dim DPI = VisualTreeHelper.GetDpi(MyWindow)
            Return DPI.PixelsPerDip
        End Get
    End Property

    ''' <summary>
    ''' Called after a drag so the screen and scale factors follow the window to another monitor.
    ''' </summary>
    Public Sub UpdateScaleFactorAfterDrag()
        On Error Resume Next
        If MyWindow IsNot Nothing Then
            MyScreen = FindScreen(MyWindow)
            GetScaleFactor()
        End If
    End Sub

    ''' <summary>
    ''' Takes the DPI from the event arguments rather than reading it back from the window.
    ''' </summary>
    Public Sub DpiChanged(e As DpiChangedEventArgs)
        'e.NewDpi.PixelsPerInch:
        '120 for 125%: so settings = 96 / 120 = 0.8
        '144 for 150%: so settings = 96 / 144 = 0.6666667
        'Windows allows to set same scale factor (dpi) for both monitors.
        'Per Monitor DPI aware apps are available starting from Windows 8.1.
        'So if you develop for Win8 and up test only for Win8 on single monitor.
        On Error Resume Next
        MyScreen = FindScreen(MyWindow)
        ScaleFactorX = 96 / e.NewDpi.PixelsPerInchX
        ScaleFactorY = 96 / e.NewDpi.PixelsPerInchY
    End Sub

    'keeps our maximizewindow property on the currently active screen
    Public WriteOnly Property SystemStateChange As WindowState
        Set(value As WindowState)
            Try
                ' Ignored while blnInRestore is set, because Maximize sets the native WindowState
                ' to Normal and that change would otherwise come back here as a request to
                ' un-maximize.
                If Not blnInRestore AndAlso currState <> value Then
                    MyScreen = FindScreen(MyWindow)
                    GetScaleFactor()
                    prevState = currState
                    blnPrevWasMaximized = blnWasMaximized
                    currState = value
                    If value = WindowState.Maximized Then
                        ' A native maximize is replaced with the emulated one.
                        Maximize()
                    Else
                        MyWindow.ResizeMode = ResizeMode.CanResize
                    End If
                End If
            Catch
            End Try
        End Set

    End Property
    Public Property State As WindowState
        Get
            Return currState
        End Get
        Set(value As WindowState)
            Try
                blnStateChanging = True
                prevState = currState
                currState = value
                blnPrevWasMaximized = blnWasMaximized
                ' The rectangle is captured only when leaving Normal, so a later restore returns
                ' to the last normal size and position.
                If prevState = WindowState.Normal Then
                    SaveWindowState()
                End If
                Select Case value
                    Case WindowState.Maximized
                        Maximize()
                    Case WindowState.Minimized
                        ' A minimized window gets a bordered style; returning to Normal switches
                        ' back to the borderless style.
                        MyWindow.WindowStyle = WindowStyle.SingleBorderWindow
                        MyWindow.WindowState = WindowState.Minimized
                    Case WindowState.Normal
                        MyWindow.WindowState = WindowState.Normal
                        MyWindow.WindowStyle = WindowStyle.None
                        MyWindow.ResizeMode = ResizeMode.CanResize
                        RestoreWindowPosition()
                        ' Cleared only after RestoreWindowPosition has run, so that call cannot
                        ' save the stretched size.
                        blnWasMaximized = False
                End Select
            Catch
                blnStateChanging = False
            Finally
                blnStateChanging = False
            End Try
        End Set
    End Property

    Public ReadOnly Property MaximizedForSeconds As Long
        Get
            If currState = WindowState.Maximized Then
                ' An unset DateTime (Nothing) means the window was never maximized by Maximize, so
                ' 0 is returned.
                If dteMaximizedAt <> Nothing Then
                    Return DateDiff(DateInterval.Second, dteMaximizedAt, Now)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property MaxHeight As Double
        Get
            ' Working-area extent converted to WPF units and rounded. Example: a 1040-pixel-tall
            ' working area with a factor of 0.8 and a margin of 0 gives 832.
            Return Math.Round((MyScreen.WorkingArea.Bottom - MyScreen.WorkingArea.Top) * ScaleFactorX + MaximizeMargin, 0)
        End Get
    End Property

    Public ReadOnly Property MaxWidth As Double
        Get
            Return Math.Round((MyScreen.WorkingArea.Right - MyScreen.WorkingArea.Left) * ScaleFactorY + MaximizeMargin, 0)
        End Get
    End Property

    ''' <summary>
    ''' These four properties convert the working-area edges of MyScreen into whole WPF units for
    ''' positioning and clamping.
    ''' </summary>
    Public ReadOnly Property WorkingAreaTop As Double
        Get
            Return Math.Round(MyScreen.WorkingArea.Top * ScaleFactorX, 0)
        End Get
    End Property

    Public ReadOnly Property WorkingAreaLeft As Double
        Get
            Return Math.Round(MyScreen.WorkingArea.Left * ScaleFactorY, 0)
        End Get
    End Property

    Public ReadOnly Property WorkingAreaRight As Double
        Get
            Return Math.Round(MyScreen.WorkingArea.Right * ScaleFactorY, 0)
        End Get
    End Property
    Public ReadOnly Property WorkingAreaBottom As Double
        Get
            Return Math.Round(MyScreen.WorkingArea.Bottom * ScaleFactorX, 0)
        End Get
    End Property

    ''' <summary>
    ''' Steps run in order: read the rectangle, match the saved display, shrink to fit, move into
    ''' view, then apply the saved state. An exception skips the rest, including setting
    ''' blnHasLoadedSettings, so SaveWindowState stays disabled.
    ''' </summary>
    Private Sub Load()
        Try

            Dim blnDisplayFound As Boolean
            Top = My.Settings.WindowTop
            Left = My.Settings.WindowLeft
            Height = My.Settings.WindowHeight
            Width = My.Settings.WindowWidth
            ' GetLastDisplay also restores the scale factors saved with the display name.
            Dim LastDisplay As String = GetLastDisplay()
            If LastDisplay.Length > 0 Then
                For Each Screen In WpfScreenHelper.Screen.AllScreens
                    If Screen.DeviceName = LastDisplay Then
                        MyScreen = Screen
                        blnDisplayFound = True
                        Exit For
                    End If
                Next
            End If
            If MyScreen Is Nothing Then MyScreen = FindScreen(MyWindow)

            ' Scale factors are read from the window only when the saved display was not found;
            ' otherwise the factors saved with it are kept.
            If Not blnDisplayFound Then
                GetScaleFactor()
            End If
            ' The size is clamped first so MoveIntoView tests the rectangle that will actually be
            ' used.
            SizeToFit()
            MoveIntoView()
            ' Setting State here opens the window either stretched or at the restored rectangle.
            State = My.Settings.WindowState
            ChatWidth = My.Settings.WindowChatWidth
            blnHasLoadedSettings = True
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Parses "DeviceName|ScaleX|ScaleY" as written by Save. Example "DISPLAY2|0.8|0.75": IndexOf
    ''' gives 8, Mid from 10 gives "0.8|0.75", and Mid(…,1,8) gives "DISPLAY2". The next IndexOf
    ''' gives 3, so X = "0.8" and Y = "0.75". Mid is 1-based while IndexOf is 0-based, which is why
    ''' the offsets are +2 and idx.
    ''' </summary>
    Private Function GetLastDisplay() As String
        Try
            Dim lastDisplay As String = My.Settings.LastDisplay
            If lastDisplay.Length > 0 Then
                Dim idx As Integer = lastDisplay.IndexOf("|")
                ' A string without a pipe is returned whole, and the scale factors are left
                ' unchanged.
                If idx > 0 Then
                    Dim strScaleFactor As String = Mid(lastDisplay, idx + 2)
                    lastDisplay = Mid(lastDisplay, 1, idx)
                    idx = strScaleFactor.IndexOf("|")
                    If idx > 0 Then
                        ScaleFactorX = CDbl(Mid(strScaleFactor, 1, idx))
                        ScaleFactorY = CDbl(Mid(strScaleFactor, idx + 2))
                    End If
                End If
                Return lastDisplay
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try

    End Function

    Public Sub ToggleMaximize()
        On Error Resume Next
        If Me.State = WindowState.Maximized Then
            Me.State = WindowState.Normal
        Else
            Me.State = WindowState.Maximized
        End If
    End Sub

    ''' <summary>
    ''' Centers the window horizontally under the mouse and clamps it to the working area. Example:
    ''' mouse X 1000 px at 0.8 gives 800, and Width 1000 gives Left 300.
    ''' </summary>
    Public Sub RestoreToNormalAtMouse(MousePosition As Point)
        On Error Resume Next
        GetScaleFactor()
        Dim MouseX As Double = MousePosition.X * ScaleFactorX
        Left = MouseX - (Width / 2)

        If Left < WorkingAreaLeft Then
            ' If we've grabbed the window by the left edge
            Left = WorkingAreaLeft
        ElseIf Left + Width > WorkingAreaRight Then
            ' If we've grabbed the window by the right edge
            Left = WorkingAreaRight - Width
        End If

        Top = MousePosition.Y * ScaleFactorY + 1
        ' The previous state is not Normal here, so the State setter does not call SaveWindowState
        ' and the new Left/Top survive into RestoreWindowPosition.
        State = WindowState.Normal
    End Sub

    ''' <summary>
    ''' The maximized state is emulated: the native state stays Normal, and the window is made
    ''' borderless, non-resizable and sized to the working area.
    ''' </summary>
    Private Sub Maximize()
        Try
            dteMaximizedAt = Now
            ' Must run before blnWasMaximized is set, or the normal rectangle would not be
            ' captured.
            SaveWindowState()
            ' Size limits are set before the explicit size so the window cannot grow past the
            ' working area.
            MyWindow.MaxHeight = MaxHeight
            MyWindow.MaxWidth = MaxWidth
            blnWasMaximized = True

            blnInRestore = True
            MyWindow.WindowState = WindowState.Normal
            MyWindow.Top = WorkingAreaTop
            MyWindow.Left = WorkingAreaLeft
            MyWindow.Width = MaxWidth
            MyWindow.Height = MaxHeight
            MyWindow.ResizeMode = ResizeMode.NoResize
            MyWindow.WindowStyle = Windows.WindowStyle.None
            blnInRestore = False
        Catch
        End Try
    End Sub

    Public Sub RestoreWindowPosition()
        Try
            blnInRestore = True
            ' Applying the rectangle is skipped while minimized.
            If currState <> WindowState.Minimized Then
                MyWindow.Height = Height
                MyWindow.Width = Width
                MyWindow.Top = Top
                MyWindow.Left = Left
            End If

            blnInRestore = False
        Catch
        End Try
    End Sub

    Public Sub SaveWindowState()
        Try
            ' Skipped during the class's own moves, while stretched, and before Load completes.
            If blnInRestore Or blnWasMaximized Or Not blnHasLoadedSettings Then Exit Sub
            Left = MyWindow.Left
            Top = MyWindow.Top
            Height = MyWindow.Height
            Width = MyWindow.Width
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is persisted while minimized. In Normal the live window rectangle is stored; when
    ''' maximized the remembered pre-maximize rectangle is stored, so the next Load opens at the
    ''' normal size and then maximizes.
    ''' </summary>
    Public Sub Save()
        Try
            If currState <> WindowState.Minimized Then
                MyScreen = FindScreen(MyWindow)
                If currState = WindowState.Normal Then
                    My.Settings.WindowTop = MyWindow.Top
                    My.Settings.WindowLeft = MyWindow.Left
                    My.Settings.WindowHeight = MyWindow.Height
                    My.Settings.WindowWidth = MyWindow.Width
                Else
                    My.Settings.WindowTop = Top
                    My.Settings.WindowLeft = Left
                    My.Settings.WindowHeight = Height
                    My.Settings.WindowWidth = Width
                End If
                My.Settings.WindowChatWidth = ChatWidth
                My.Settings.WindowState = currState
                ' Stored in the same format that GetLastDisplay parses.
                My.Settings.LastDisplay = MyScreen.DeviceName & "|" & ScaleFactorX.ToString & "|" & ScaleFactorY.ToString
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Example: a saved Height of 1000 on a screen whose MaxHeight is 832 becomes 832.
    ''' </summary>
    Public Sub SizeToFit()
        'First make sure window is smaller than maximumsize
        On Error Resume Next
        If Height > MaxHeight Then Height = MaxHeight
        If Width > MaxWidth Then Width = MaxWidth
    End Sub

    Public Sub MoveIntoView()
        Try
            Dim blnWindowPositionOK As Boolean
            ' The first screen whose working area fully contains the rectangle becomes MyScreen.
            For Each Screen In WpfScreenHelper.Screen.AllScreens
                If IsWindowOnScreen(Screen, Top, Left, Width, Height) Then
                    MyScreen = Screen
                    blnWindowPositionOK = True
                    Exit For
                End If
            Next

            ' If the window fits on no screen, it goes to the primary screen, 100 units in from
            ' the working-area corner, and is shrunk. Example: MaxWidth 1536, Left 100 and Width
            ' 1500 give Width 1436.
            If blnWindowPositionOK = False Then
                MyScreen = WpfScreenHelper.Screen.PrimaryScreen
                Top = WorkingAreaTop + 100
                Left = WorkingAreaLeft + 100
                If Width + Left > MaxWidth Then Width = MaxWidth - Left
                If Height + Top > MaxHeight Then Height = MaxHeight - Top
            End If
        Catch
            ' These fixed defaults are used if positioning throws.
            Top = 100
            Left = 100
            Width = 900
            Height = 700
        End Try

    End Sub

    ''' <summary>
    ''' All four edges must lie within the screen's working area; an edge exactly on the boundary
    ''' still counts as inside.
    ''' </summary>
    Private Function IsWindowOnScreen(Screen As WpfScreenHelper.Screen, ByRef Top As Double, ByRef Left As Double, Width As Double, Height As Double) As Boolean
        Try
            Dim blnLeftOK As Boolean
            Dim blnTopOK As Boolean
            Dim blnBottomOK As Boolean
            Dim blnRightOK As Boolean

            If Left >= ScreenLeft(Screen) Then blnLeftOK = True
            If Top >= ScreenTop(Screen) Then blnTopOK = True
            If Top + Height <= ScreenBottom(Screen) Then blnBottomOK = True
            If Left + Width <= ScreenRight(Screen) Then blnRightOK = True
            If blnLeftOK And blnTopOK And blnBottomOK And blnRightOK Then Return True
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same rounding and scaling as the WorkingArea properties, but for any screen, using the
    ''' current scale factors.
    ''' </summary>
    Private Function ScreenLeft(Screen As WpfScreenHelper.Screen) As Double
        Return Math.Round(Screen.WorkingArea.Left * ScaleFactorY, 0)
    End Function
    Private Function ScreenTop(Screen As WpfScreenHelper.Screen) As Double
        Return Math.Round(Screen.WorkingArea.Top * ScaleFactorX, 0)
    End Function
    Private Function ScreenRight(Screen As WpfScreenHelper.Screen) As Double
        Return Math.Round(Screen.WorkingArea.Right * ScaleFactorY, 0)
    End Function
    Private Function ScreenBottom(Screen As WpfScreenHelper.Screen) As Double
        Return Math.Round(Screen.WorkingArea.Bottom * ScaleFactorX, 0)
    End Function

    ''' <summary>
    ''' Looks up the screen from the window's native handle; any failure yields Nothing so
    ''' FindScreen can try the next method.
    ''' </summary>
    Private Function FindScreenByHandle(Window As Window) As WpfScreenHelper.Screen
        Try
            Dim S = WpfScreenHelper.Screen.FromHandle((New Interop.WindowInteropHelper(Window)).Handle)
            If S IsNot Nothing Then Return S
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries the handle, then the window bounds, then falls back to the primary screen, including
    ''' when an exception occurs.
    ''' </summary>
    Private Function FindScreen(Window As Window) As WpfScreenHelper.Screen
        Try
            Dim S As WpfScreenHelper.Screen = FindScreenByHandle(Window)
            If S IsNot Nothing Then Return S
            S = FindScreenByBounds(Window.Top, Window.Left, Window.Width, Window.Height)
            If S IsNot Nothing Then Return S
            Return WpfScreenHelper.Screen.PrimaryScreen
        Catch
            Return WpfScreenHelper.Screen.PrimaryScreen
        End Try
    End Function

    ''' <summary>
    ''' Compares the window rectangle directly with unscaled screen Bounds. A screen that fully
    ''' contains the window wins; otherwise each screen whose vertical span contains the window is
    ''' scored by how much of the width falls on it, and the highest score wins.
    ''' </summary>
    Private Function FindScreenByBounds(Top As Double, Left As Double, Width As Double, Height As Double) As WpfScreenHelper.Screen
        Try
            Dim Right As Double = Left + Width
            Dim Bottom As Double = Top + Height
            Dim AllScreens = WpfScreenHelper.Screen.AllScreens.ToList
            Dim FoundScreen As WpfScreenHelper.Screen = AllScreens.Find(Function(x)
                                                                            Return Top >= x.Bounds.Top AndAlso Left >= x.Bounds.Left AndAlso Right <= x.Bounds.Right AndAlso Bottom <= x.Bounds.Bottom
                                                                        End Function)
            If FoundScreen IsNot Nothing Then Return FoundScreen
            Dim Screens As List(Of WpfScreenHelper.Screen) = AllScreens.FindAll(Function(x)
                                                                                    Return Top >= x.Bounds.Top AndAlso Bottom <= x.Bounds.Bottom
                                                                                End Function)
            If Screens.Count > 0 Then
                Dim Shares As New List(Of Tuple(Of Double, WpfScreenHelper.Screen))
                For Each SX As WpfScreenHelper.Screen In Screens.OrderBy(Function(x)
                                                                             Return x.Bounds.Left
                                                                         End Function)
                    ' Example: Width 1000 and Left 1500. A screen spanning 0–1920 has an overflow
                    ' of 580 and a share of 420. A screen starting at 1920 has an overflow of 420
                    ' and a share of 580, so it is chosen.
                    If SX.Bounds.Left = 0 Then
                        Dim Overflow As Double = Left + Width - SX.Bounds.Right
                        Dim Share As Double = Width - Overflow
                        Shares.Add(New Tuple(Of Double, WpfScreenHelper.Screen)(Share, SX))
                    Else
                        Dim Overflow As Double = SX.Bounds.Left - Left
                        Dim Share As Double = Width - Overflow
                        Shares.Add(New Tuple(Of Double, WpfScreenHelper.Screen)(Share, SX))
                    End If
                Next
                Shares = Shares.OrderByDescending(Function(x)
                                                      Return x.Item1
                                                  End Function).ToList
                If Shares.Count > 0 Then Return Shares(0).Item2
            End If
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function
End Class
