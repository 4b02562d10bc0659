' Handles the operator's actions inside one chat window: pasting clipboard images, composing
' Alt+numpad characters, keyboard shortcuts, typing-state tracking, and the buttons that close,
' recover, acquire or extend a chat with remote, cobrowse and video sessions. Alt digits build up
' in strAltKeyCode over several KeyUp events while Alt is held. When Alt is released,
' GetAltCodeChar turns them into a character and the buffer is emptied. KeyUp stamps the chat's
' last keypress time and raises IsOperatorTyping, and TypingTimer_Tick lowers it once that stamp
' is a second old. The close paths share one order: confirm, clear inline chat, stop video, stop
' the typing timer, then hand the visitor to the main window.
Imports System.Data.SqlTypes
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports WhosOnClientCore.clsChatEvent


Partial Public Class ChatUserControl
  Inherits UserControl

#Region " Paste Images "

  ''' <summary>
  ''' Returns True only when the clipboard held an image. That image is saved as a PNG named from
  ''' the current timestamp in the user's application data folder, then shown in the preview window.
  ''' Returns False when there is no image or when any step throws. The preview window is created
  ''' once, reused on later pastes, and given this control as its chat window.
  ''' </summary>
  Private Function PasteImage() As Boolean
    Try
      If Clipboard.ContainsImage Then

        Dim FileName = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & Now.ToString("yyyyMMddhhmmssff") & ".png"

        ' The WinForms clipboard yields a System.Drawing image, which is disposed as soon as it is
        ' written to disk, so the preview works from the saved file name rather than the bitmap.
        Using ClipboardImage = System.Windows.Forms.Clipboard.GetImage
          ClipboardImage.Save(FileName, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        If PreviewImage Is Nothing Then
          PreviewImage = New ChatLineImageViewControl
          PreviewImage.Owner = Globals.ApplicationMainWindow
          PreviewImage.ThisChatWindow = Me
        End If
        PreviewImage.ShowPastedImage(FileName)
        PreviewImage.Show()

        Return True
      Else
        Return False
      End If
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Takes the file name of a previously saved paste and passes it to UploadNew.
  ''' </summary>
  Public Sub PasteImageConfirmed(ByVal FileName As String)
    UploadNew(FileName)
  End Sub

#End Region

#Region " Alt + Key Codes "

  ''' <summary>
  ''' Reads the live keyboard state rather than the event's modifiers, so it reports whether either
  ''' Alt key is held at the moment of the call.
  ''' </summary>
  Private ReadOnly Property AltKeyDown As Boolean
    Get
      If Keyboard.IsKeyDown(Key.LeftAlt) Or Keyboard.IsKeyDown(Key.RightAlt) Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Appends the digit for a numpad key to the pending Alt code, capped at four digits. A fifth
  ''' digit still returns True, so it is swallowed but not stored. Example: NumPad0, 1, 6, 5 with
  ''' Alt held gives "0165". Any other key leaves the buffer alone and returns False so the caller
  ''' carries on.
  ''' </summary>
  Private Function HandleAltKeyCode(K As Key) As Boolean
    Try
      Dim S As String = ""
      Select Case K
        Case Key.NumPad0 : S = "0"
        Case Key.NumPad1 : S = "1"
        Case Key.NumPad2 : S = "2"
        Case Key.NumPad3 : S = "3"
        Case Key.NumPad4 : S = "4"
        Case Key.NumPad5 : S = "5"
        Case Key.NumPad6 : S = "6"
        Case Key.NumPad7 : S = "7"
        Case Key.NumPad8 : S = "8"
        Case Key.NumPad9 : S = "9"
      End Select
      If S.Length > 0 Then
        If strAltKeyCode.Count() < 4 Then
          strAltKeyCode += S
        End If
        Return True
      End If
      Return False
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' strAltKeyCode is converted implicitly to Short, and a non-numeric or empty buffer throws and
  ''' yields an empty string. With four digits or a value above 256, values above 256 are split into
  ''' two bytes, reversed from little-endian order and decoded with the system default encoding. For
  ''' example, "1000" becomes bytes 03 E8. A four-digit value of 256 or less, such as "0169",
  ''' becomes one byte decoded with the default encoding.
  ''' </summary>
  Private Function GetAltCodeChar() As String
    Try
      Dim Bytes() As Byte
      Dim MyShort As Short = strAltKeyCode
      If strAltKeyCode.Length = 4 Or MyShort > 256 Then
        If MyShort > 256 Then
          Bytes = BitConverter.GetBytes(MyShort)
          Array.Reverse(Bytes)
        Else
          ReDim Bytes(0)
          Bytes(0) = Convert.ToByte(MyShort)
        End If
        Return Text.Encoding.Default.GetString(Bytes)
      End If
      ' Shorter codes 1 to 32 pick the symbol at that 1-based position in the string. Other values
      ' are decoded as a single byte in code page 437. A value that does not fit in a byte makes
      ' the conversion throw, so the result is empty.
      Select Case MyShort
        Case 1 To 32 : Return Mid("☺☻♥♦♣♠•◘○◙♂♀♪♫☼►◄↕‼¶§▬↨↑↓→←∟↔▲▼ ", MyShort, 1)
      End Select
      Bytes = {Convert.ToByte(MyShort)}
      Dim e As System.Text.Encoding = System.Text.Encoding.GetEncoding(437)
      Return New String(e.GetChars(Bytes))
    Catch
      Return ""
    End Try
  End Function

#End Region

#Region " Text Key Up Events "

  Private Sub txtChat_KeyUp(sender As Object, e As KeyEventArgs) Handles txtChat.KeyUp
    Try
      ' Operators restricted to canned responses skip Alt-code entry entirely.
      If Globals.MyConnectedUser.ChatOnlyCanned = False Then
        If AltKeyDown Then
          ' While Alt is held, WPF reports numpad digits in SystemKey rather than Key. A digit
          ' consumed here ends the handler before any typing state is updated.
          If HandleAltKeyCode(e.SystemKey) Then
            Return
          End If
        End If
        ' Releasing Alt completes the code. The character is appended to the end of the text, not
        ' at the caret, and the caret is moved to the end. The buffer is cleared even when
        ' conversion produced nothing.
        If e.Key = Key.LeftAlt Or e.Key = Key.RightAlt Then
          If strAltKeyCode.Length > 0 Then
            Dim C = GetAltCodeChar()
            If C.Length > 0 Then
              txtChat.Text += C
              txtChat.SelectionStart = txtChat.Text.Length
            End If
            strAltKeyCode = ""
            e.Handled = True
            Return
          End If
        End If
      End If

      ' Ctrl+Up/Plus grows the text box by 20 while it is below 240, and Ctrl+Down/Minus shrinks
      ' it by 20 while it is above 20. For example, 220 goes to 240 and then stays there. The
      ' change notification is raised even when the limit blocks the step.
      If Keyboard.Modifiers = ModifierKeys.Control Then
        If e.Key = Key.Up Or e.Key = Key.OemPlus Then
          If ChatTextBoxHeight < 240 Then Globals.ChatTextboxHeight += 20
          FirePropertyChanged("ChatTextBoxHeight")
          e.Handled = True
          Return
        End If
        If e.Key = Key.Down Or e.Key = Key.OemMinus Then
          If ChatTextBoxHeight > 20 Then Globals.ChatTextboxHeight -= 20
          FirePropertyChanged("ChatTextBoxHeight")
          e.Handled = True
          Return
        End If
      End If

      ' Everything after this needs a visitor. Any key release first reports the chat as read to
      ' the server.
      If ThisChattingVisitor Is Nothing Then Return

      WhosOnClientCore.Globals.ThisServer.SendRead(ThisChattingVisitor.Chat)

      ' Ctrl+R and Ctrl+U are consumed without action. Ctrl+Return inserts a line break at the
      ' caret and moves the caret past it. On an empty box with the watermark showing, Ctrl+Return
      ' instead copies the watermark text in as real content.
      If Keyboard.Modifiers = ModifierKeys.Control Then
        Select Case e.Key
          Case Key.R
            e.Handled = True
            Return
          Case Key.U
            e.Handled = True
            Return
          Case Key.Return
            If txtChat.Text.Length > 0 Then
              Dim I As Integer = txtChat.CaretIndex
              txtChat.Text = txtChat.Text.Insert(I, Environment.NewLine)
              txtChat.CaretIndex = I + Environment.NewLine.Length
            Else
              If lblWaterMark.Visibility = Visibility.Visible Then
                txtChat.Text = lblWaterMark.Text
                txtChat.CaretIndex = txtChat.Text.Length + 1
                HideWaterMark()
              End If
            End If
            e.Handled = True
            Return
        End Select
      End If

      ' Tab and Return are marked handled but still fall through to the typing update. Bare
      ' Ctrl/Alt releases return early, so they never count as typing.
      Select Case e.Key
        Case Key.Tab
          e.Handled = True
        Case Key.Return
          e.Handled = True
        Case Key.LeftCtrl, Key.RightCtrl, Key.LeftAlt, Key.RightAlt
          e.Handled = True
          Return
        ' Navigation keys scroll the transcript only while the box is empty; with text they fall
        ' through as ordinary typing. PageUp at the very top loads older history instead of
        ' scrolling.
        Case Key.PageUp
          If txtChat.Text.Length = 0 Then
            If ChatLines.VerticalOffset = 0 Then
              LoadMore()
            Else
              ChatLines.PageUp()
            End If
            e.Handled = True
            Return
          End If
        Case Key.PageDown
          If txtChat.Text.Length = 0 Then
            ChatLines.PageDown()
            e.Handled = True
            Return
          End If
        Case Key.End
          If txtChat.Text.Length = 0 Then
            ChatLines.ScrollToEnd()
            e.Handled = True
            Return
          End If
        Case Key.Home
          If txtChat.Text.Length = 0 Then
            ChatLines.ScrollToStart()
            e.Handled = True
            Return
          End If
      End Select

      FirePropertyChanged("SuggestionsAvailable")

      ' The keypress time stored here is what TypingTimer_Tick measures against. The caret
      ' position is kept on the chat alongside it.
      ThisChattingVisitor.Chat.CurrentOperatorLastKeyPress = Now
      ThisChattingVisitor.Chat.CurrentOperatorTypedTextCaretPosition = txtChat.CaretIndex
      ' The typing flag is only raised, never lowered, here. Enter/Return and Ctrl-modified keys
      ' do not raise it, so sending or shortcuts do not mark the operator as typing.
      If ThisChattingVisitor.Chat.IsOperatorTyping = False _
        AndAlso e.Key <> Key.Enter _
        And e.Key <> Key.Return _
        AndAlso Keyboard.Modifiers <> ModifierKeys.Control Then
        ThisChattingVisitor.Chat.IsOperatorTyping = True
      End If


    Catch
      SystemError("ChatUserControl.txtChat_KeyUp")
    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Mirrors the operator's current selection onto the chat object; any error is ignored.
  ''' </summary>
  Private Sub txtChat_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles txtChat.SelectionChanged
    On Error Resume Next
    If ThisChattingVisitor Is Nothing Then Return
    ThisChattingVisitor.Chat.CurrentOperatorTypedTextSelection = txtChat.SelectedText
  End Sub

  ''' <summary>
  ''' Lowers the typing flag once DateDiff reports at least one second since the last keypress, then
  ''' re-evaluates suggestions. The timer is started on Loaded and stopped by both close paths.
  ''' </summary>
  Sub TypingTimer_Tick(sender As Object, e As EventArgs)
    Try
      If ThisChattingVisitor Is Nothing Then Return
      If ThisChattingVisitor.Chat.IsOperatorTyping Then
        If DateDiff(DateInterval.Second, ThisChattingVisitor.Chat.CurrentOperatorLastKeyPress, Now) >= 1 Then
          ThisChattingVisitor.Chat.IsOperatorTyping = False
          FirePropertyChanged("SuggestionsAvailable")
        End If
      End If
    Catch
      SystemError("ChatUserControl.TypingTimer")
    End Try
  End Sub

  ''' <summary>
  ''' Works as a one-shot: the timer stops itself, then focuses the text box only if the send area
  ''' is visible.
  ''' </summary>
  Sub FocusTimer_Tick(sender As Object, e As EventArgs)
    On Error Resume Next
    FocusTimer.Stop()
    If BorderSendTextVisibility = Visibility.Visible Then
      txtChat.Focus()
    End If
  End Sub

  ''' <summary>
  ''' One-shot deferred setup: the transcript control is built and filled even when there is no
  ''' visitor. The visitor checks guard only the CRM step. For open chats on sites with auto
  ''' posting, both the chat flag and the toggle button are switched on.
  ''' </summary>
  Sub StartUpTimer_Tick(sender As Object, e As EventArgs)
    On Error Resume Next
    StartupTimer.Stop()
    ChatLines = New ChatLinesControl(ThisChattingVisitor)
    ChatLines.WhosOn = WhosOn
    ContentChatLines.Content = ChatLines
    FillChat()
    If ThisChattingVisitor Is Nothing Then Return
    If ThisChattingVisitor.Site Is Nothing Then Return
    If ThisChattingVisitor.Chat.IsClosed Then Return
    If ThisChattingVisitor.Site.CRMSettings.ChatAutoPosting Then
      ThisChattingVisitor.Chat.SaveToCRM = True
      btnSaveCRM.IsChecked = True
    End If
  End Sub

  ''' <summary>
  ''' Polls the open popups and closes each one once the mouse is over neither the popup nor the
  ''' element it belongs to. The timer stops itself only when every popup and the suggestions list
  ''' are closed.
  ''' </summary>
  Sub PopupOpenTimer_Tick(sender As Object, e As EventArgs)
    On Error Resume Next

    If PopupEmoji.IsOpen Then
      If PopupEmoji.IsMouseOver = False And BorderSendText.IsMouseOver = False Then
        PopupEmoji.IsOpen = False
      End If
    End If

    If PopupEmail.IsOpen Then
      If PopupEmail.IsMouseOver = False And BorderName.IsMouseOver = False And BorderSurvey.IsMouseOver = False Then
        PopupEmail.IsOpen = False
      End If
    End If

    If PopupFiles.IsOpen Then
      If PopupFiles.IsMouseOver = False And BorderSendText.IsMouseOver = False Then
        PopupFiles.IsOpen = False
      End If
    End If

    If PopupFields.IsOpen Then
      If PopupFields.IsMouseOver = False And BorderSendText.IsMouseOver = False Then
        PopupFields.IsOpen = False
      End If
    End If

    If PopupStatus.IsOpen Then
      If PopupStatus.IsMouseOver = False And btnStatus.IsMouseOver = False Then
        PopupStatus.IsOpen = False
      End If
    End If

    If PopupCallback.IsOpen Then
      If PopupCallback.IsMouseOver = False And BorderName.IsMouseOver = False And BorderSurvey.IsMouseOver = False Then
        PopupCallback.IsOpen = False
      End If
    End If

    If PopupPayment.IsOpen Then
      If PopupPayment.IsMouseOver = False And BorderSendText.IsMouseOver = False Then
        PopupPayment.IsOpen = False
      End If
    End If

    If PopupEmoji.IsOpen = False And PopupEmail.IsOpen = False And PopupCallback.IsOpen = False And SuggestionsOpen = False And PopupFiles.IsOpen = False And PopupStatus.IsOpen = False And PopupFields.IsOpen = False And PopupPayment.IsOpen = False Then
      PopupOpenedTimer.Stop()
    End If
  End Sub

  ''' <summary>
  ''' Starts the typing timer that TypingTimer_Tick relies on to clear the typing flag.
  ''' </summary>
  Private Sub ChatUserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    On Error Resume Next
    TypingTimer.Start()
  End Sub

  Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
    Try
      ' Popups are closed before the chat so none is left open over a closing window.
      ClosePopups()
      CloseChat()
    Catch
      SystemError("ChatUserControl.btnClose")
    End Try
  End Sub

  Private Sub btnRecoverChat_Click(sender As Object, e As RoutedEventArgs) Handles btnRecover.Click
    Try
      RecoverChat()
    Catch ex As Exception
      SystemError("ChatUserControl.btnRecoverChat_Click")
    End Try
  End Sub

  Private Sub btnSoftClose_Click(sender As Object, e As RoutedEventArgs) Handles btnSoftClose.Click
    Try
      ClosePopups()
      SoftCloseChat()
    Catch ex As Exception
      SystemError("ChatUserControl.btnSoftClose")
    End Try
  End Sub

  ''' <summary>
  ''' Returns False when there is no visitor, when the operator cancels, or on error; otherwise it
  ''' returns True after asking the main window to close.
  ''' </summary>
  Private Function CloseChat() As Boolean

    Try

      If ThisChattingVisitor IsNot Nothing Then

        ' A chat belonging to another operator is closed at once, with no confirmation or wrap-up,
        ' after dropping any typing flag.
        If ThisChattingVisitor.IsOtherOperator Then
          If ThisChattingVisitor.Chat.IsOperatorTyping Then ThisChattingVisitor.Chat.IsOperatorTyping = False
          Globals.ApplicationMainWindow.StartCloseChatWindow(ThisChattingVisitor)
          Return True
        End If

        If ThisChattingVisitor.Chat IsNot Nothing Then
          ' Confirmation and wrap-up apply only to the operator's own chat that is neither
          ' monitored nor acquired. Confirmation is asked only while the chat is active.
          If ThisChattingVisitor.Chat.IsMonitoredByMe = False And ThisChattingVisitor.TalkingToMe And ThisChattingVisitor.Chat.IsChatWasAquired = False Then
            If ThisChattingVisitor.Chat.IsActive Then
              If AskForConfirmation(TextString("txtCloseChat", "Close Chat"), TextString("txtCloseChatMessage", "Are you sure you want to close the chat with %VALUE%?", ThisChattingVisitor.VisitorName)) = False Then
                Return False
              End If
            End If
            ' With wrap-up enabled and not done, the first attempt marks the chat as closing and
            ' shows the wrap-up form. A later attempt while still closing shows a reminder.
            ' Neither branch returns, so the close request below still follows.
            If ThisChattingVisitor.Chat.WrapUp.Enabled And ThisChattingVisitor.Chat.WrapUp.Done = False Then
              If ThisChattingVisitor.Chat.IsClosing Then
                MsgBox(TextString("txtWrapUpNotComplete", "Please Complete The Wrap Up"), MsgBoxStyle.MsgBoxHelp, AppTitle)
              Else
                ThisChattingVisitor.Chat.IsClosing = True
                ChatLines.FillWrapUp()
                Globals.ApplicationMainWindow.UpdateChattingVisitors()
              End If
            End If
          End If
        End If


        ' Inline chat state and video are torn down before the timer stops and the main window is
        ' told to close the chat window.
        If ThisChattingVisitor IsNot Nothing Then

          ThisChattingVisitor.OperatorInLineChatWith = Nothing
          ThisChattingVisitor.OperatorInLineChatActive = False
          StopVideoChat()

        End If


        TypingTimer.Stop()
        Globals.ApplicationMainWindow.StartCloseChatWindow(ThisChattingVisitor)

        Return True


      End If
      Return False
    Catch
      SystemError("ChatUserControl.CloseChat")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Uses the same confirmation rule as CloseChat but has no other-operator or wrap-up handling.
  ''' The main window is asked to soft-close, and the prompt tells the operator the chat stays
  ''' hidden until the visitor writes again.
  ''' </summary>
  Public Function SoftCloseChat() As Boolean
    Try
      If ThisChattingVisitor IsNot Nothing Then
        If ThisChattingVisitor.Chat IsNot Nothing Then
          If ThisChattingVisitor.Chat.IsMonitoredByMe = False And ThisChattingVisitor.TalkingToMe And ThisChattingVisitor.Chat.IsChatWasAquired = False Then
            If ThisChattingVisitor.Chat.IsActive Then
              If AskForConfirmation(TextString("txtSoftCloseChat", "Wait For Response"), TextString("txtSoftCloseChatMessage", "Are you sure you want to close the chat with %VALUE%?  This chat will be hidden until %VALUE% sends another message.", ThisChattingVisitor.VisitorName)) = False Then
                Return False
              End If
            End If
          End If
        End If
        If ThisChattingVisitor IsNot Nothing Then
          ThisChattingVisitor.OperatorInLineChatWith = Nothing
          ThisChattingVisitor.OperatorInLineChatActive = False
          StopVideoChat()
        End If
        TypingTimer.Stop()
        Globals.ApplicationMainWindow.StartSoftCloseChatWindow(ThisChattingVisitor)
        Return True
      End If
      Return False
    Catch
      SystemError("ChatUserControl.SoftCloseChat")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Only async visitors are recovered: the server call, reopening the chat and removing it from
  ''' the closed list happen in that order. The main window selects the chat after a one-second
  ''' delay on a background task. Any non-null visitor returns True, async or not.
  ''' </summary>
  Public Function RecoverChat()
    Try
      If ThisChattingVisitor Is Nothing Then
        Return False
      End If

      If ThisChattingVisitor.IsAsync Then
        WhosOn.RecoverChat(ThisChattingVisitor)

        ThisChattingVisitor.Chat.IsClosed = False
        WhosOn.ClosedChats.RemoveChat(ThisChattingVisitor.ChatUID)

        Dim t1 = Task.Run(Sub()
                            Task.Delay(1000).Wait()
                            Globals.ApplicationMainWindow.ChatClicked(ThisChattingVisitor.ChatUID)
                          End Sub)
      End If
      Return True
    Catch
      SystemError("ChatUserControl.SoftCloseChat")
      Return False
    End Try
  End Function

  Private Sub btnTransfer_Click(sender As Object, e As RoutedEventArgs) Handles btnTransfer.Click
    Try
      ClosePopups()
      ShowTransfer()
    Catch
      SystemError("ChatUserControl.btnTransfer")
    End Try
  End Sub

  ''' <summary>
  ''' Acquiring is offered only for a chat this operator is monitoring. After confirmation and a
  ''' successful acquire, the transcript is cleared and the box is prefilled with the visitor's
  ''' greeting, with the caret at its end.
  ''' </summary>
  Private Sub btnAquire_Click(sender As Object, e As RoutedEventArgs) Handles btnAquire.Click
    Try

      If ThisChattingVisitor IsNot Nothing Then

        If ThisChattingVisitor.IsOtherOperator = False Then
          If ThisChattingVisitor.Chat.IsMonitoredByMe Then
            If AskForConfirmation(TextString("txtAquireChat", "Aquire Chat"), TextString("txtAquireChatMessage", "Are you sure you want to take control of this chat from %VALUE%", ThisChattingVisitor.TalkingToName)) = True Then
              If WhosOn.AquireChat(ThisChattingVisitor) Then
                ChatLines.Clear()
                txtChat.Text = ThisChattingVisitor.Greeting
                If txtChat.Text.Length > 0 Then txtChat.CaretIndex = txtChat.Text.Length
              End If
            End If
          End If
        End If

      End If

    Catch
      SystemError("ChatUserControl.btnAquire")
    End Try
  End Sub

  ''' <summary>
  ''' One shared ticket window is created on first use and reset each time to this visitor with no
  ''' previous chat before it is filled and shown.
  ''' </summary>
  Private Sub btnTicket_Click(sender As Object, e As RoutedEventArgs) Handles btnTicket.Click
    Try
      If Globals.TicketSubmitWindow Is Nothing Then Globals.TicketSubmitWindow = New TicketWindow
      Globals.TicketSubmitWindow.ThisChattingVisitor = ThisChattingVisitor
      Globals.TicketSubmitWindow.ThisPreviousChat = Nothing
      Globals.TicketSubmitWindow.WhosOn = WhosOn
      Globals.TicketSubmitWindow.Fill()
      Globals.TicketSubmitWindow.Owner = Application.Current.MainWindow
      Globals.TicketSubmitWindow.Show()
    Catch
      SystemError("ChatUserControl.PreviousChatWindowTicketClicked")
    End Try
  End Sub

  ''' <summary>
  ''' One shared remote-session window serves all chats. If a session is already active, a notice is
  ''' shown and nothing is reconfigured. Otherwise it is pointed at this chat as a plain remote
  ''' session.
  ''' </summary>
  Private Sub BtnRemote_Click(sender As Object, e As RoutedEventArgs) Handles btnRemote.Click
    Try
      If Globals.RemoteSessionProgress Is Nothing Then
        Globals.RemoteSessionProgress = New RemoteSessionWindow
      Else
        If Globals.RemoteSessionProgress.SessionActive Then
          Dim S = AskForConfirmation(TextString("lblTipChatRemote", "Start Remote Session"), "Session already active.", False)
          Return
        End If
      End If
      Globals.RemoteSessionProgress.IsMeeting = False
      Globals.RemoteSessionProgress.Owner = Globals.ApplicationMainWindow
      Globals.RemoteSessionProgress.WhosOn = WhosOn
      Globals.RemoteSessionProgress.ThisChattingVisitor = ThisChattingVisitor
      Globals.RemoteSessionProgress.MyChatWindow = Me
      Globals.RemoteSessionProgress.Show()
    Catch
      SystemError("ChatUserControl.btnRemote")
    End Try
  End Sub

  ''' <summary>
  ''' Same flow as the remote-session button but with IsMeeting set to True.
  ''' </summary>
  Private Sub BtnRemoteMeeting_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoteMeeting.Click
    Try
      If Globals.RemoteSessionProgress Is Nothing Then
        Globals.RemoteSessionProgress = New RemoteSessionWindow
      Else
        If Globals.RemoteSessionProgress.SessionActive Then
          Dim S = AskForConfirmation(TextString("lblTipChatRemote", "Start Remote Session"), "Session already active.", False)
          Return
        End If
      End If
      Globals.RemoteSessionProgress.IsMeeting = True
      Globals.RemoteSessionProgress.Owner = Globals.ApplicationMainWindow
      Globals.RemoteSessionProgress.WhosOn = WhosOn
      Globals.RemoteSessionProgress.ThisChattingVisitor = ThisChattingVisitor
      Globals.RemoteSessionProgress.MyChatWindow = Me
      Globals.RemoteSessionProgress.Show()
    Catch
      SystemError("ChatUserControl.BtnRemoteMeeting")
    End Try
  End Sub


  ''' <summary>
  ''' Keeps one cobrowse window per chat UID in a shared dictionary, and an existing window is
  ''' simply shown again. A new window gets the session-closed callback and Closed handler before
  ''' CobrowseStarted is sent to the server. Both paths end by focusing the window.
  ''' </summary>
  Private Sub btnCobrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnCobrowse.Click
    If Globals.CobrowseWindows Is Nothing Then Globals.CobrowseWindows = New Dictionary(Of String, CobrowseWindow)
    Dim Cobrowser As CobrowseWindow
    If Globals.CobrowseWindows.ContainsKey(ThisChattingVisitor.ChatUID) Then
      Cobrowser = Globals.CobrowseWindows(ThisChattingVisitor.ChatUID)
      Cobrowser.Show()
    Else
      Cobrowser = New CobrowseWindow(WhosOnClientCore.Globals.ThisServer)
      Globals.CobrowseWindows.Add(ThisChattingVisitor.ChatUID, Cobrowser)
      Cobrowser.ThisChattingVisitor = ThisChattingVisitor
      Cobrowser.Refresh()
      Cobrowser.OnCobrowseSessionClosed = AddressOf CobrowserWindow_CobrowseSessionClosed
      AddHandler Cobrowser.Closed, AddressOf CobrowserWindow_CobrowseWindowClosed
      WhosOnClientCore.Globals.ThisServer.SendChatEvent(ThisChattingVisitor, ChatEvent.CobrowseStarted)
      Cobrowser.Show()
    End If
    Cobrowser.Focus()
  End Sub

  ''' <summary>
  ''' Closing the window is routed through the same end-of-session handling, using the window's own
  ''' chat UID.
  ''' </summary>
  Private Sub CobrowserWindow_CobrowseWindowClosed(sender As Object, e As EventArgs)
    Dim Cobrowser As CobrowseWindow = sender
    If sender Is Nothing = False Then CobrowserWindow_CobrowseSessionClosed(Cobrowser.ThisChattingVisitor.ChatUID)
  End Sub

  ''' <summary>
  ''' Acts only for this control's chat. It sends CobrowseEnded and removes the dictionary entry so
  ''' the next click builds a fresh window.
  ''' </summary>
  Private Sub CobrowserWindow_CobrowseSessionClosed(ChatUID As String)
    If ThisChattingVisitor.ChatUID.Equals(ChatUID) Then
      WhosOnClientCore.Globals.ThisServer.SendChatEvent(ThisChattingVisitor, ChatEvent.CobrowseEnded)
      Globals.CobrowseWindows.Remove(ChatUID)
    End If
  End Sub

  ''' <summary>
  ''' Video needs this operator's own active, unmonitored chat, a site with video enabled and the
  ''' CanVideoChat right. An empty session server is fetched on demand, and on failure the site's
  ''' error is shown and nothing starts.
  ''' </summary>
  Private Sub btnVideo_Click(sender As Object, e As RoutedEventArgs) Handles btnVideo.Click
    Try
      If ThisChattingVisitor IsNot Nothing Then
        If ThisChattingVisitor.IsOtherOperator = False And ThisChattingVisitor.Chat.IsMonitoredByMe = False And ThisChattingVisitor.Chat.IsActive Then
          If ThisChattingVisitor.Site.VideoChatActive And Globals.MyConnectedUser.Rights.CanVideoChat Then
            If ThisChattingVisitor.Site.VideoChatSessionServer.Length = 0 Then
              If Not WhosOn.GetVideoChatServer(ThisChattingVisitor.Site) Then
                AskForConfirmation(DefaultTextStrings.Chat, ThisChattingVisitor.Site.VideoChatSessionError, False)
                Return
              End If
            End If
            If WhosOn.StartVideoChat(ThisChattingVisitor) Then
              ThisChattingVisitor.VideoChatActive = True
              ' The embedded control is built and its session started only while
              ' blnVideoChatControlCreated is False. If StartSession fails, the visitor's video
              ' flag is put back to False.
              If blnVideoChatControlCreated = False Then
                VideoChatControl = New VideoChat
                ContentVideo.Content = VideoChatControl
                VideoChatControl.ThisChattingVisitor = ThisChattingVisitor
                VideoChatControl.ChatControl = Me
                If VideoChatControl.StartSession() Then
                  ThisChattingVisitor.Chat.AddLine(TextString("txtChatVideoStarted", "Started video chat session."), True)
                  FillNewLines()
                Else
                  ThisChattingVisitor.VideoChatActive = False
                End If
              End If
            End If
            FirePropertyChanged("VideoChatVisibility")
            FirePropertyChanged("VideoButtonVisibility")
            FirePropertyChanged("VideoButtonEnabled")
            Globals.ApplicationMainWindow.UpdateChattingVisitors(ThisChattingVisitor)
          End If
        End If
      End If
    Catch
      SystemError("SiteControl.btnVideo_Click")
    End Try
  End Sub

  Private Sub btnVideoStop_Click(sender As Object, e As RoutedEventArgs) Handles btnVideoStop.Click
    StopVideoChat()
  End Sub

  ''' <summary>
  ''' The server end call and the "ended" transcript line happen only while the visitor is flagged
  ''' active, so repeated calls add one line at most. Errors are swallowed, so the close paths that
  ''' call this keep going.
  ''' </summary>
  Public Sub StopVideoChat()
    Try
      If VideoChatControl IsNot Nothing Then
        VideoChatControl.StopSession()
      End If
      If ThisChattingVisitor IsNot Nothing Then
        If ThisChattingVisitor.VideoChatActive Then
          WhosOn.EndVideoChat(ThisChattingVisitor)
          ThisChattingVisitor.VideoChatActive = False
          ThisChattingVisitor.Chat.AddLine(TextString("txtChatVideoEnded", "Ended video chat session."), True)
          FillNewLines()
          FirePropertyChanged("VideoChatVisibility")
          FirePropertyChanged("VideoButtonVisibility")
          FirePropertyChanged("VideoButtonEnabled")
          Globals.ApplicationMainWindow.UpdateChattingVisitors(ThisChattingVisitor)
        End If
      End If
    Catch
    End Try
  End Sub

End Class
