' Starts the WPF application as a single instance. The constructor carries user settings over
' once, and OnStartup claims a named mutex before letting normal startup run. A second launch
' shows a notice, requests shutdown and tries to restore and focus the window of the already
' running process. A first argument containing devmode=true skips this check.
Imports System.Runtime.InteropServices
Imports System.Windows


Public Class App
    Inherits Application

    ''' <summary>
    ''' The Win32 ShowWindow command that restores a minimized window.
    ''' </summary>
    Const SW_RESTORE As Integer = 9
    <DllImport("user32.dll")> Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    ' Define the necessary API functions 
    <DllImport("user32.dll")> Private Shared Function ShowWindowAsync(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Kept in a shared field so the mutex stays referenced, and owned, for the life of the
    ''' process.
    ''' </summary>
    Private Shared _mutex As System.Threading.Mutex = Nothing

    Public Sub New()

        Try
            ' The flag makes Upgrade run only once, pulling settings from an earlier version. Any
            ' failure is ignored so startup continues.
            If My.Settings.UpgradeRequired Then
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
            End If
        Catch
        End Try

    End Sub

    Protected Overrides Sub OnStartup(ByVal e As StartupEventArgs)
        Try
            Dim odefinedMode As Boolean
            Dim omutexCreated As Boolean

            ' Only the first argument is checked, and any text containing devmode=true counts,
            ' which allows extra instances.
            If e.Args.Count > 0 Then If e.Args(0).Contains("devmode=true") Then odefinedMode = True

            ' omutexCreated comes back False when another process already owns this name.
            _mutex = New System.Threading.Mutex(True, "WhosOnMinifiedClient", omutexCreated)

            If omutexCreated = False And odefinedMode = False Then
                MessageBox.Show("The Client is already running.", "Live Chat Client", MessageBoxButton.OK, MessageBoxImage.Information)

                App.Current.Shutdown()

                ' there is already an instance running, so bring it to the fore 
                Dim allprocs() As Process = Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName)
                ' The current process is in the list too, so more than one entry means another
                ' instance exists. The other one is index 1 if index 0 is this process, else index
                ' 0.
                If allprocs.Length > 1 Then
                    Dim myproc As Process = Process.GetCurrentProcess()
                    ' get the other process 
                    Dim p As Process = allprocs(If(allprocs(0).Id = myproc.Id, 1, 0))
                    ' Get the window handle 
                    Dim hWnd As IntPtr = p.MainWindowHandle
                    If IsIconic(hWnd) Then
                        ' the window is iconic (minimized), so restore it 
                        ShowWindowAsync(hWnd, SW_RESTORE)
                    End If
                    ' set it to the foreground 
                    SetForegroundWindow(hWnd)
                    ' Returning here skips base startup, so this instance opens no window.
                    Exit Sub
                End If
            End If

            MyBase.OnStartup(e)

        Catch
            ' Any failure in the check still lets the application start normally.
            MyBase.OnStartup(e)
        End Try
    End Sub
End Class
