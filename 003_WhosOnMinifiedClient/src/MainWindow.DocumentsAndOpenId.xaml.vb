' Handles document transfer events, window movement and OpenID sign-in state for the main window.
' A downloaded document that has contents is offered through a save dialog and written to disk,
' while an upload only refreshes the file list. Moving the window saves its position and
' re-centres the connecting popup. OpenID failures fall back to login, and a redirect hosts a
' browser in the chat panel until its URL signals completion.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports WhosOnClientCore

Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

#Region "Document Download"
    Private Sub WhosOn_DocumentDownloaded(sender As Object, e As clsUserUploadedFile) Handles WhosOn.DocumentDownloaded
        Try
            If e.Contents IsNot Nothing Then
                Dim dialog As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog()
                dialog.CheckPathExists = True
                dialog.FileName = e.FileName
                dialog.DefaultExt = "." & e.Extension
                dialog.AddExtension = True
                ' The filter is built from the extension, so "pdf" gives "PDF Files|*.pdf" and
                ' only that type is listed.
                dialog.Filter = e.Extension.ToUpper & " Files|*." & e.Extension
                dialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                ' If the user cancels, ShowDialog gives False and nothing is written.
                If dialog.ShowDialog() Then
                    IO.File.WriteAllBytes(dialog.FileName, e.Contents)
                End If
            End If
        Catch ex As Exception
            ' Any failure here, including a failed write, is reported rather than thrown back to
            ' the event source.
            Globals.SystemError("MainWindow.WhosOn_DocumentDownloaded", "")
        End Try
    End Sub
#End Region

    Private Sub WhosOn_DocumentUploaded(sender As Object, e As clsUserUploadedFile) Handles WhosOn.DocumentUploaded
        UploadedFilesChanged()
    End Sub

    Private Sub MainWindow_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        If WindowPosition IsNot Nothing Then
            WindowPosition.SaveWindowState()
        End If
    End Sub

    Private Sub Window_LocationChanged(sender As Object, e As EventArgs) Handles Window.LocationChanged
        ResetLoadingPopup()
    End Sub

    Private Sub ResetLoadingPopup()
        PopupConnecting.Placement = Controls.Primitives.PlacementMode.Center
        ' Nudging the offset up and back makes the popup recompute its place over the moved
        ' window.
        PopupConnecting.VerticalOffset += 1
        PopupConnecting.VerticalOffset -= 1
    End Sub

    Private Sub WhosOn_OpenIdState(sender As Object, e As clsOpenIdStatus) Handles WhosOn.OpenIdState
        Select Case e.State
            Case OpenIdState.Unknown, OpenIdState.None, OpenIdState.Cancelled, OpenIdState.Failed
                'failed, so login
                PopupConnecting.IsOpen = False
                ShowLogin()

            Case OpenIdState.Redirect
                'browser is used when we have to log in
                Browser = New BrowserControl
                AddHandler Browser.UrlChanging, AddressOf Browser_UrlChanging
                Browser.BrowseTo(e.Url)

                PanelChat.Content = Browser

                PopupConnecting.IsOpen = False

        End Select
    End Sub

    Private Sub Browser_UrlChanging(sender As Object, Url As String)
        ' Only a URL containing "?openid=" finishes sign-in, and other navigations are ignored.
        If Url.Contains("?openid=") Then
            ConnectAfterOpenId(Url)
        End If
    End Sub

End Class
