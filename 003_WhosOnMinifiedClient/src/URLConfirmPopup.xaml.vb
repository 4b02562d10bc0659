Imports Microsoft.Web.WebView2.Wpf
Imports System.ComponentModel
Imports WhosOnClientCore
Imports System.Web.UI.WebControls.Expressions
Imports System.Net.Http.Headers
Imports System.Web

''' <summary>
''' Confirmation window that shows a URL and opens it only when the user presses OK; Cancel or the
''' close button just dismiss it.
''' </summary>
Public Class URLConfirmPopup
    Implements INotifyPropertyChanged

    Public WhosOn As clsServer
    Private _URL As String
    Public Property URL As String
        Get
            Return _URL
        End Get
        Set(ByVal value As String)
            _URL = value
            ' Raising the change lets the bound text refresh when URL is set after the window has
            ' been built.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("URL"))
        End Set
    End Property

    Public Sub New()


        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.DataContext = Me

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try

            ' Process.Start hands the URL to the shell's default handler; if that throws, Close is
            ' skipped, so the popup stays open and the failure goes to SystemError.
            Process.Start(URL)


            Me.Close()
        Catch
            SystemError("OptionsControl.URLConfirmPopup", "")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.Close()

        Catch
            SystemError("OptionsControl.URLConfirmPopup", "")
        End Try
    End Sub

    Private Sub WindowTitle_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = Input.MouseButton.Left Then
            ' DragMove throws unless the left button is down, so both the button check and On
            ' Error Resume Next guard it.
            Me.DragMove()
        End If
    End Sub

    Private Sub TitleBar_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = Input.MouseButton.Left Then
            Me.DragMove()
        End If
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
