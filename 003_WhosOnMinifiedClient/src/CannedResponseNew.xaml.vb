''' <summary>
''' Pops up an editor window for creating a canned response from an ongoing chat. Each Update call
''' builds a new CannedResponsesEditControl, places it in the CannedEdit area, and gives it back a
''' reference to this window along with the visitor's server. The editor can then call Saved, which
''' notifies the main window and closes this one. ThisChattingVisitor must be assigned before either
''' Update method is called.
''' </summary>
Public Class CannedResponseNew


    'From Code
    Public ThisChattingVisitor As WhosOnClientCore.clsChattingVisitor
    ''' <summary>
    ''' Replaced on every Update call, so only the most recent editor is kept.
    ''' </summary>
    Private CannedEditor As CannedResponsesEditControl

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
    End Sub
    ''' <summary>
    ''' ThisChattingVisitor must be set first, or the error passes to the caller, which reports it. Each
    ''' call replaces the previous editor.
    ''' </summary>
    Public Sub Update(ThisLine As WhosOnClientCore.clsChatLine)
        CannedEditor = New CannedResponsesEditControl
        CannedEdit.Content = CannedEditor
        CannedEditor.CannedNewWindow = Me
        CannedEditor.WhosOn = ThisChattingVisitor.MyServer
        CannedEditor.AddNewFromChat(ThisChattingVisitor, ThisLine)
    End Sub
    ''' <summary>
    ''' Works like Update, but fills the editor from an existing response, a subject and content
    ''' instead of a chat line. It has the same precondition that ThisChattingVisitor is set.
    ''' </summary>
    Public Sub UpdateWithText(SelectedResponse As WhosOnClientCore.clsCannedResponse, Subject As String, Content As String)
        CannedEditor = New CannedResponsesEditControl
        CannedEdit.Content = CannedEditor
        CannedEditor.CannedNewWindow = Me
        CannedEditor.WhosOn = ThisChattingVisitor.MyServer
        CannedEditor.AddNewFromChatWithText(SelectedResponse, Subject, Content)
    End Sub
    Public Sub Saved()
        Try
            ' The main window is told to refresh its canned responses only when it exists and
            ' WhosOnIs19Server is False. The window closes in every other case too.
            If ApplicationMainWindow IsNot Nothing AndAlso Not WhosOnIs19Server Then ApplicationMainWindow.CannedResponsesChanged(True)
            Me.Close()
        Catch
            ' Any error from the refresh or the close is reported under this method's name.
            SystemError("CannedResponseNew.Saved", "")
        End Try
    End Sub
    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.Close()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' A left double-click toggles between maximized and normal, and a single left press drags the
    ''' window. TitleBar_MouseDown below does the same thing.
    ''' </summary>
    Private Sub WindowTitle_MouseDown(sender As Object, e As MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount = 2 Then
                If Me.WindowState = WindowState.Maximized Then
                    Me.WindowState = WindowState.Normal
                Else
                    Me.WindowState = WindowState.Maximized
                End If
            Else
                Me.DragMove()
            End If
        End If
    End Sub
    Private Sub TitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount = 2 Then
                If Me.WindowState = WindowState.Maximized Then
                    Me.WindowState = WindowState.Normal
                Else
                    Me.WindowState = WindowState.Maximized
                End If
            Else
                Me.DragMove()
            End If
        End If
    End Sub
End Class
