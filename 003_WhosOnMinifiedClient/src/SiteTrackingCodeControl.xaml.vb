' A WPF control that shows a site's tracking code, offers a secure variant through a checkbox and
' copies the code to the clipboard. It is its own DataContext, so the XAML bindings read its
' properties directly, and PropertyChanged tells them to read again. The caller sets ThisSite and
' WhosOn first and then calls Refresh, because assigning those fields raises no notification.
Imports System.Windows.Controls
Imports WhosOnClientCore

''' <summary>
''' Interaction logic for SiteTrackingCodeControl.xaml
''' </summary>
Partial Public Class SiteTrackingCodeControl
    Inherits UserControl
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public ThisSite As clsSite
    Public WhosOn As clsServer

    Public Sub New()
        InitializeComponent()
        Me.DataContext = Me
    End Sub
    Public Sub Refresh()
        ' An empty property name tells WPF that every property may have changed, so all bindings
        ' on the control read their values again.
        Call FirePropertyChanged("")
    End Sub
    Public Property TrackingCode As String
        Get
            ' With no site assigned, the code shown is empty text.
            If Not ThisSite Is Nothing Then
                Dim Secure As Boolean = False
                If chkSecure.IsChecked Then
                    Secure = True
                End If
                ' The checkbox picks the secure or non-secure form of the code, and the second
                ' argument is always False here.
                Return ThisSite.TrackingCode(Secure, False)
            Else
                Return ""
            End If
        End Get
        Set(value As String)

        End Set
    End Property
    Public ReadOnly Property SecureCheckBoxVisibility As Windows.Visibility
        Get
            ' The checkbox is shown only when both site and server are set and the server reports
            ' that its gateway does not use standard ports.
            If Not ThisSite Is Nothing AndAlso Not WhosOn Is Nothing AndAlso WhosOn.GatewayUsingStandardPorts = False Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property WindowTitle As String
        Get
            Return TextString("lblWelcomeTo", "Welcome To", "", "", "") & " " & TextString("lblApplicationTitle", "WhosOn 2018", "", "", "")
        End Get
    End Property
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            ' Any exception thrown by a handler is swallowed, so a failing binding cannot break
            ' the caller.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Private Sub chkSecure_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Only TrackingCode depends on the checkbox, so only that binding is refreshed.
        Call Me.FirePropertyChanged("TrackingCode")
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Clipboard errors are ignored, so a failed copy leaves the clipboard as it was.
        On Error Resume Next
        Windows.Clipboard.SetText(Me.TrackingCode)
    End Sub
End Class
