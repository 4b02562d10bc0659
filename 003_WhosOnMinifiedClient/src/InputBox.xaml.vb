''' <summary>
''' Modal WPF prompt that shows one question and collects either plain or masked text. Call Setup
''' before showing it, then read Answer and Cancelled after it closes.
''' </summary>
Public Class InputBox

  Dim blnIsPassword As Boolean
  ''' <summary>
  ''' Starts True, so any close other than the OK button reports a cancel.
  ''' </summary>
  Private blnCancelled As Boolean = True

  Public Sub Setup(Question As String, Title As String, Optional IsPassword As Boolean = False, Optional DefaultValue As String = "")
    On Error Resume Next
    lblQuestion.Content = Question
    Me.Title = Title
    ' Password mode decides which control is visible and which one Answer and the focus handler
    ' read.
    If IsPassword = False Then
      txtAnswer.Text = DefaultValue
    Else
      blnIsPassword = True
      txtPassword.Password = DefaultValue
      txtPassword.Visibility = Visibility.Visible
      txtAnswer.Visibility = Visibility.Hidden
    End If
  End Sub

  Public ReadOnly Property Answer As String
    Get
      If blnIsPassword = False Then Return txtAnswer.Text
      Return txtPassword.Password
    End Get
  End Property
  Public ReadOnly Property Cancelled As Boolean
    Get
      Return blnCancelled
    End Get
  End Property

  ' Wired by the XAML's Click only: run twice, the second DialogResult threw on the closed window.
  Private Sub btnDialogOk_Click(sender As Object, e As RoutedEventArgs)
    blnCancelled = False
    ' Closes a window opened with ShowDialog and makes that call return True.
    DialogResult = True
  End Sub

  ''' <summary>
  ''' Selecting the default after first render lets typing replace it.
  ''' </summary>
  Private Sub InputBox_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
    On Error Resume Next
    If blnIsPassword = False Then
      txtAnswer.SelectAll()
      txtAnswer.Focus()
    Else
      txtPassword.SelectAll()
      txtPassword.Focus()
    End If
  End Sub
End Class
