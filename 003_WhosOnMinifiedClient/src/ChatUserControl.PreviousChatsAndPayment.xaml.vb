' Handles the secondary actions of the chat panel for one visitor: loading earlier chats, saving
' or copying the transcript, flagging the chat for CRM, setting the status of or forcing out
' another operator, chat tags, and the payment request popup. All handlers work on the shared
' ThisChattingVisitor and ThisChattingOperator objects, and they send changes to the server
' through WhosOn or ThisServer. Before the status and payment popups open, other popups are
' closed, and PopupOpenedTimer is started. In release builds many handlers wrap their body in Try,
' which either swallows errors or reports them to SystemError with the handler's name. Debug
' builds let the exceptions surface.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports WhosOnClientCore

Partial Public Class ChatUserControl
    Inherits UserControl

#Region " Previous chats"

    ''' <summary>
    ''' Finds the clicked row by walking up from the element under the mouse to its ListBoxItem
    ''' container, then reads the chat key stored in the item's Tag. Clicks on empty space or on the
    ''' scrollbar give no container and are ignored.
    ''' </summary>
    Private Sub ListPreviousChats_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
#If Not Debug Then
        ' This Try is compiled only outside Debug builds, so in release builds a failure here is
        ' silently dropped. A debug build lets the exception surface.
        Try
#End If
            ' Get the item clicked on
            Dim listItem As ListBoxItem = TryCast(ItemsControl.ContainerFromElement(TryCast(sender, ListBox), TryCast(e.OriginalSource, DependencyObject)), ListBoxItem)

            If listItem IsNot Nothing Then

                ' Get the clicked chat key                
                Dim ChatKey As String = listItem.Tag.ToString()

                ' Only do anything if a different chat has been clicked
                If ChatKey <> PreviousChatSelectedChatUID Then

                    ' Recording the key before loading makes both this handler and
                    ' ListPreviousChats_SelectionChanged see the same chat as current, so a click
                    ' that also changes the selection loads the chat only once.
                    PreviousChatSelectedChatUID = ChatKey
                    PreviousChatClicked(ChatKey)

                End If

            End If
#If Not Debug Then
        Catch
        End Try
#End If

    End Sub

    ''' <summary>
    ''' Reaches PreviousChatClicked by a second route, for selection changes such as keyboard
    ''' navigation. It reads the key from the bound clsPreviousChatListView rather than from the
    ''' container Tag.
    ''' </summary>
    Private Sub ListPreviousChats_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
#If Not Debug Then
        Try
#End If

            If ListPreviousChats.SelectedItem IsNot Nothing Then

                ' Selected items of any other type make TryCast return Nothing, and they are
                ' skipped.
                Dim previousChatListView As clsPreviousChatListView = TryCast(ListPreviousChats.SelectedItem, clsPreviousChatListView)

                If previousChatListView IsNot Nothing Then

                    ' Get the clicked chat key                
                    Dim ChatKey As String = previousChatListView.Key

                    ' Only do anything if a different chat has been clicked
                    If ChatKey <> PreviousChatSelectedChatUID Then

                        PreviousChatSelectedChatUID = ChatKey
                        PreviousChatClicked(ChatKey)

                    End If
                End If


            End If
#If Not Debug Then
        Catch
        End Try
#End If
    End Sub

    ''' <summary>
    ''' Load the given previous chat on the left hand panel
    ''' </summary>
    ''' <param name="ChatUID"></param>
    Private Sub PreviousChatClicked(ChatUID As String)
#If Not Debug Then
        Try
#End If
            ' Find the chat
            Dim ClickedChat As clsPreviousChat = ThisChattingVisitor.PreviousChats.Item(ChatUID)

            ' A key that is no longer in the visitor's PreviousChats collection leaves the panel
            ' unchanged.
            If ClickedChat Is Nothing Then

                Exit Sub

            ElseIf ClickedChat.ChatDetailReceived Then

                ' The detail is already held locally, so the chat is shown at once without a
                ' server round trip.
                UpdatePreviousChat(ClickedChat)

            Else

                ' Call this to send a request to get the previous chat detail, which should then show the chat in the panel
                WhosOn.GetPreviousChat(ThisChattingVisitor.Site, ClickedChat)
                ' UpdateLayout forces the list to generate item containers first, so that
                ' ScrollIntoView can find the selected item while the detail request is pending.
                ListPreviousChats.UpdateLayout()
                ListPreviousChats.ScrollIntoView(ListPreviousChats.SelectedItem)

            End If
#If Not Debug Then
        Catch
            SystemError("ChatUserControl.PreviousChatClicked", "")
        End Try
#End If
    End Sub

#End Region


    ''' <summary>
    ''' Saves the transcript in one of three formats after asking for a file name, then opens the
    ''' saved file.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click
#If Not Debug Then
        Try
#End If
            ' Any popups should be closed
            ClosePopups()


            ' Check file name with user
            Dim mySaveFileDialog As System.Windows.Forms.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
            ' The filter order gives index 1 HTML, index 2 text and index 3 PDF. Only the typed
            ' extension is used later, so the index is never read.
            mySaveFileDialog.Filter = "HTML File (*.htm)|*.htm|Text File (*.txt)|*.txt|PDF File (*.pdf)|*.pdf"
            ' The dialog starts with the visitor's suggested transcript name.
            mySaveFileDialog.FileName = ThisChattingVisitor.TranscriptFileName

            Select Case mySaveFileDialog.ShowDialog()

                Case System.Windows.Forms.DialogResult.OK

                    ' Get file name
                    Dim filename As String = mySaveFileDialog.FileName

                    If filename.Length > 0 Then

                        ' Delete existing file with this called name
                        Try

                            ' The existing file is removed first. If that fails, for example
                            ' because another program has it locked, the user is told and nothing
                            ' is written.
                            If My.Computer.FileSystem.FileExists(filename) Then
                                My.Computer.FileSystem.DeleteFile(filename)
                            End If

                        Catch
                            AskForConfirmation("Error", "Unable to delete existing file. Is the file open?", False, MessageBoxImage.None)
                            Exit Sub

                        End Try

                        ' Save the file in the chosen format
                        Dim extension As String = ""

                        ' The extension is taken after the last dot, using 1-based VB string
                        ' functions. For "C:\Chats\log.HTML", the dot is found at position 12 and
                        ' Mid returns "HTML", which is lowered to "html". A name with no dot gives
                        ' an empty extension.
                        Dim dotpos As Integer = InStrRev(filename, ".")

                        If dotpos > 0 Then
                            extension = Mid(filename, dotpos + 1).ToLower()
                        End If

                        Try

                            ' The extension the user typed decides the format, not the filter
                            ' index. Any extension other than pdf, htm, html or txt is reported
                            ' as a failed save.
                            Select Case extension

                                Case "pdf"

                                    ' The same ChatHTML output as the HTML case is converted to a
                                    ' PDF file with A4 page size.
                                    HTMLToPDF.CreatePDFFromHTML(ThisChattingVisitor.Chat.ChatHTML(True, "", "", False, ""), filename, "", "", "A4")

                                Case "htm", "html"

                                    ' ChatHTML writes each non-ASCII character as a numeric
                                    ' entity, so ASCII loses none. The text case below uses UTF-8.
                                    My.Computer.FileSystem.WriteAllText(filename, ThisChattingVisitor.Chat.ChatHTML(True, "", "", False, ""), False, Encoding.ASCII)

                                Case "txt"

                                    ' The plain text form of the chat, the same one the copy
                                    ' button places on the clipboard, is written as UTF-8.
                                    My.Computer.FileSystem.WriteAllText(filename, ThisChattingVisitor.Chat.ToText, False, Encoding.UTF8)

                                Case Else

                                    ' Throwing here sends unknown extensions to the shared "Could
                                    ' not save" message below. A dot inside a folder name also
                                    ' lands here: "C:\a.b\report" yields "b\report".
                                    Throw New NotSupportedException(extension)


                            End Select

                            ' Show the saved file
                            Try
                                ' Opens the file with whatever program the shell associates with
                                ' its extension. Any failure to launch is ignored because the save
                                ' itself has already succeeded.
                                System.Diagnostics.Process.Start(filename)
                            Catch

                            End Try

                        Catch
                            AskForConfirmation("Error Saving", "Could not save " & filename.ToString(), True, MessageBoxImage.None)

                        End Try

                    End If

                Case System.Windows.Forms.DialogResult.Cancel

            End Select
#If Not Debug Then
        Catch
            SystemError("ChatUserControl.btnSave", "")
        End Try
#End If
    End Sub

    ''' <summary>
    ''' Copies the chat as plain text. Errors such as a busy clipboard are dropped in release
    ''' builds.
    ''' </summary>
    Private Sub BtnCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnCopy.Click
#If Not Debug Then
        Try
#End If
            ' Any popups should be closed
            ClosePopups()

            Clipboard.SetText(ThisChattingVisitor.Chat.ToText)
#If Not Debug Then
        Catch
        End Try
#End If
    End Sub

    Private Sub BtnSaveCRM_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveCRM.Click
#If Not Debug Then
        Try
#End If
            ' The toggle button's checked state maps directly onto SaveToCRM. Only turning it on
            ' shows the notice that the save happens when the chat closes.
            If btnSaveCRM.IsChecked Then

                AskForConfirmation(TextString("lblTipChatSaveToCrm", "Save To CRM", "", "", ""),
                                       "This chat will be saved to your CRM system after the chat is closed.", False, MessageBoxImage.None)
                ThisChattingVisitor.Chat.SaveToCRM = True

            Else

                ThisChattingVisitor.Chat.SaveToCRM = False

            End If

            ' Records that the operator has made an explicit choice, whichever way it went.
            ThisChattingVisitor.Chat.SaveToCRMButtonClicked = True
#If Not Debug Then
        Catch
            SystemError("ChatUserControl.BtnSaveCRM", "")
        End Try
#End If
    End Sub


    ''' <summary>
    ''' Forces the other operator in this conversation to log out, after asking for confirmation.
    ''' The confirmation text reuses the localised "Force logout" label followed by the OK word and
    ''' a question mark.
    ''' </summary>
    Private Sub btnLogout_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnLogout.Click
#If Not Debug Then
        Try
#End If
            If ThisChattingOperator Is Nothing Then Exit Sub

            ' Any popups should be closed
            ClosePopups()

            Dim ForceLogout As String = TextString("lblLogoutForce", "Force logout", "", "", "")

            If AskForConfirmation(ForceLogout, ForceLogout & ". " & DefaultTextStrings.OK & "?", True, MessageBoxImage.None) Then

                ' This chat control closes only if the server call reports success. Otherwise the
                ' panel is left as it was.
                If WhosOn.KickOtherOperator(ThisChattingOperator) = True Then

                    CloseChat()

                End If


            End If
#If Not Debug Then
        Catch
            SystemError("ChatUserControl.btnLogout", "")
        End Try
#End If
    End Sub


    ''' <summary>
    ''' Toggles the status chooser and, when the chooser opens, preselects the operator's current
    ''' status.
    ''' </summary>
    Private Sub btnStatus_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnStatus.Click
#If Not Debug Then
        Try
#End If
            If ThisChattingOperator Is Nothing Then Exit Sub

            ' Any popups should be closed
            ClosePopups()

            ' Show the chooser
            PopupStatus.IsOpen = Not PopupStatus.IsOpen

            If PopupStatus.IsOpen Then

                PopupOpenedTimer.Start()

                ' Select the current status
                Select Case ThisChattingOperator.Status

                    ' Setting IsSelected raises ListBoxStatus_SelectionChanged. That handler sees
                    ' no change from the current status and therefore sends nothing to the server.
                    Case clsServer.opStatus.Online
                        statOnline.IsSelected = True
                    Case clsServer.opStatus.Busy
                        statBusy.IsSelected = True
                    Case clsServer.opStatus.BRB
                        statBRB.IsSelected = True
                    Case clsServer.opStatus.Away
                        statAway.IsSelected = True

                End Select

            End If
#If Not Debug Then
        Catch
            SystemError("ChatUserControl.btnStatus", "")
        End Try
#End If
    End Sub

    Private Sub ListBoxStatus_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListBoxStatus.SelectionChanged

#If Not Debug Then
        Try
#End If
            If ThisChattingOperator Is Nothing Then Exit Sub

            ' Picked a status; send to the server
            Dim SelectedStatus As WhosOnClientCore.clsServer.opStatus

            ' The list indices must stay in the order Online, Busy, BRB, Away to match the items
            ' defined in the popup.
            Select Case ListBoxStatus.SelectedIndex

                Case 0
                    SelectedStatus = clsServer.opStatus.Online
                Case 1
                    SelectedStatus = clsServer.opStatus.Busy
                Case 2
                    SelectedStatus = clsServer.opStatus.BRB
                Case 3
                    SelectedStatus = clsServer.opStatus.Away

            End Select

            ' Send the new status to the server, provided it has changed
            If SelectedStatus <> ThisChattingOperator.Status Then

                ' The popup closes only after an actual change is sent, so reselecting the current
                ' status leaves it open.
                WhosOn.SetOtherOperatorStatus(ThisChattingOperator, SelectedStatus)

                PopupStatus.IsOpen = False

            End If
#If Not Debug Then
        Catch
            SystemError("ChatUserControl.ListBoxStatus", "")
        End Try
#End If

    End Sub

    ''' <summary>
    ''' Rebuilds the chat's tag list from the full current selection each time it changes, instead
    ''' of applying the added and removed items. The tags of a closed chat are not touched.
    ''' </summary>
    Private Sub ListTags_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListTags.SelectionChanged
#If Not Debug Then
        Try
#End If
            If ThisChattingVisitor.Chat.IsClosed Then Exit Sub

            ' Remove all tags from the current chat
            ThisChattingVisitor.Chat.Tags.Clear()

            ' Add each of the selected tags
            If ListTags.SelectedItems IsNot Nothing Then

                ' The Contains check keeps the tag list free of duplicates even if the selection
                ' holds the same string twice.
                For Each SelectedTag As Object In ListTags.SelectedItems

                    Dim TagString As String = TryCast(SelectedTag, String)

                    If Not ThisChattingVisitor.Chat.Tags.Contains(TagString) Then

                        ThisChattingVisitor.Chat.Tags.Add(TagString)

                    End If

                Next

            End If
#If Not Debug Then
        Catch
            SystemError("ChatUserControl.ListTags", "")
        End Try
#End If
    End Sub

    ''' <summary>
    ''' Remembers the canned responses panel width the operator dragged to, so the width can be
    ''' reused as the default.
    ''' </summary>
    Private Sub CannedResponsesSplitter_DragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs)
        CannedResponsesDefaultWidth = GridCannedResponses.ActualWidth

    End Sub

#Region " Payment "

    ''' <summary>
    ''' Only the fragment being typed is checked, not the resulting text. A malformed combination
    ''' can still be entered, so the Double.TryParse call in btnPaymentSend_Click remains the final
    ''' check on the amount.
    ''' </summary>
    Private Sub txtPaymentAmount_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)

        ' Don't accept invalid characters
        e.Handled = Not IsPaymentAmountValid(e.Text)

    End Sub

    ''' <summary>
    ''' Pastes that carry no string data are cancelled outright. Text pastes pass the same character
    ''' check as typing.
    ''' </summary>
    Private Sub txtPaymentAmount_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        ' Validate the event
        If e.DataObject.GetDataPresent(GetType(String)) Then

            ' Check pasted text for anything nasty
            Dim clipboardText As String = CStr(e.DataObject.GetData(GetType(String)))

            ' Kill the paste attempt
            If Not IsPaymentAmountValid(clipboardText) Then
                e.CancelCommand()
            End If


        Else

            ' Kill the paste attempt
            e.CancelCommand()

        End If

    End Sub

    ''' <summary>
    ''' Valid means the InvalidPaymentCharacters pattern finds no match anywhere in the input. An
    ''' empty string therefore counts as valid.
    ''' </summary>
    Private Function IsPaymentAmountValid(Input As String) As Boolean

        Return Not InvalidPaymentCharacters.IsMatch(Input)

    End Function

    ''' <summary>
    ''' Runs every check instead of stopping at the first failure. Each failing field shows the same
    ''' error label, so several failures look the same as one.
    ''' </summary>
    Private Sub btnPaymentSend_Click(sender As Object, e As RoutedEventArgs)

        Dim bOK As Boolean = True
        Dim paymentAmount As Double

        If (txtPaymentDescription.Text.Length = 0) Then

            bOK = False
            ShowPaymentError()

        End If

        ' TryParse uses the current culture. With a period as decimal separator, "12.50" parses to
        ' 12.5, which is then passed on as Decimal 12.5.
        If (txtPaymentAmount.Text.Length = 0) OrElse Not Double.TryParse(txtPaymentAmount.Text, paymentAmount) Then

            bOK = False
            ShowPaymentError()

        End If

        If (txtPaymentReference.Text.Length = 0) Then

            bOK = False
            ShowPaymentError()

        End If

        If (txtEmailAddress.Text.Length = 0) Then

            bOK = False
            ShowPaymentError()

        End If

        If (bOK) Then

            SendPaymentRequest(txtPaymentDescription.Text, CDec(paymentAmount), txtPaymentReference.Text, txtEmailAddress.Text)
            ' The popup is closed only when every field is filled and the amount parses. The error
            ' label keeps its state, and it is hidden again only by btnPaymentCancel_Click.
            PopupPayment.IsOpen = False

        End If
    End Sub

    Private Sub ShowPaymentError()

        lblPaymentError.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Builds a payment request and sends it to the visitor as a custom dynamic field request, with
    ''' a fixed prompt. The email address is stored as the request's AccountId.
    ''' </summary>
    Private Sub SendPaymentRequest(Description As String, Amount As Decimal, Reference As String, Email As String)
#If Not Debug Then
        Try
#End If
            Dim paymentRequest As clsPaymentRequest = clsPaymentRequest.CreateBraintree()
            paymentRequest.Amount = Amount
            paymentRequest.Description = Description
            paymentRequest.Reference = Reference
            paymentRequest.AccountId = Email
            Dim res As Boolean = WhosOn.RequestDynamicFieldCustom(ThisChattingVisitor, paymentRequest, "Please pay through our payment system")

            ' The chat records the request only when the server call reports success. FillNewLines
            ' then refreshes the visible transcript with the new line.
            If res Then

                ' Amount is formatted with the current culture's default Decimal format, so 12.5
                ' is shown as "12.5" rather than as a currency value.
                ThisChattingVisitor.Chat.AddLine($"Payment requested for {Amount} for {Description} with reference {Reference}", True)
                FillNewLines()

            End If
#If Not Debug Then
        Catch
            SystemError("ChatUserControl.SendFieldRequest", "")
        End Try
#End If

    End Sub

    Private Sub btnPaymentCancel_Click(sender As Object, e As RoutedEventArgs)
        lblPaymentError.Visibility = Visibility.Collapsed
        PopupPayment.IsOpen = False

    End Sub

    ''' <summary>
    ''' Opening the payment popup closes the emoji, files and fields popups, then prefills the email
    ''' box with the visitor's contact address. Closing the popup leaves the other popups as they
    ''' are.
    ''' </summary>
    Private Sub btnRequestPayment_Click(sender As Object, e As RoutedEventArgs)
#If Not Debug Then
        Try
#End If
            PopupPayment.IsOpen = Not PopupPayment.IsOpen

            If PopupPayment.IsOpen Then

                PopupEmoji.IsOpen = False
                PopupFiles.IsOpen = False
                PopupFields.IsOpen = False
                txtEmailAddress.Text = ThisChattingVisitor.ContactEmail

                PopupOpenedTimer.Start()

            End If
#If Not Debug Then
        Catch

        End Try
#End If
    End Sub

    ''' <summary>
    ''' Inside the payment grid, Enter and Tab both move focus to the next control. Marking the key
    ''' handled stops the TextBox from processing it itself. Modifiers are not checked, so Shift+Tab
    ''' also moves forward.
    ''' </summary>
    Private Sub Grid_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        Dim sourceTextBox As TextBox = TryCast(e.OriginalSource, TextBox)

        If sourceTextBox IsNot Nothing Then

            If e.Key = Key.Enter OrElse e.Key = Key.Tab Then

                e.Handled = True

                sourceTextBox.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))

            End If


        End If

    End Sub

#End Region

    ''' <summary>
    ''' Toggles the clicked tag on the chat, then sends the whole tag list to the visitor at once.
    ''' ListTags_SelectionChanged, by contrast, changes the tags without sending anything.
    ''' </summary>
    Private Sub ChatTag_Clicked(sender As Object, e As MouseButtonEventArgs)

        Dim strTag As String = TryCast(sender, TextBlock).Text

        If ThisChattingVisitor.Chat.Tags.Contains(strTag) Then

            ThisChattingVisitor.Chat.Tags.Remove(strTag)

        Else

            ThisChattingVisitor.Chat.Tags.Add(strTag)

        End If

        ' Send the updated tags to the visitor
        ThisServer.SendChatTags(ThisChattingVisitor)

    End Sub
End Class
