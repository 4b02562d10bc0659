' The canned-response editor of the Canned Responses tab and of CannedResponseNew: adds, changes and deletes responses on the server.
Imports WhosOnClientCore

''' <summary>
''' The tree is made of clsCannedResponseTreeViewItem nodes, the shared responses under Root and the
''' operator's own under MyRoot. A new response takes the folder chosen in cmboParent; an existing
''' one keeps its place, since the tree of WhosOn.CannedResponses is only rebuilt from the server.
''' </summary>
Public Class CannedResponsesEditControl

    Public WhosOn As clsServer
    ''' <summary>Set when the editor sits in CannedResponseNew, which closes once a response is saved.</summary>
    Public CannedNewWindow As CannedResponseNew

    ' The root of the operator's own responses, as in OptionsControl.
    Private Const MyRootID As String = "9999"
    ' The response in the editor; Nothing while a new one is written.
    Private SelectedResponse As clsCannedResponse

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        btnDelete.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Draws the tree and the folder list again; the response in the editor stays.
    ''' </summary>
    Public Sub FillCannedTree()
        Try
            If WhosOn Is Nothing OrElse WhosOn.CannedResponses Is Nothing Then Exit Sub
            Dim Canned As clsCannedResponses = WhosOn.CannedResponses
            Dim Placed As New HashSet(Of clsCannedResponse)
            Dim MainBranch As New clsCannedResponseTreeViewItem With {.Header = DefaultTextStrings.CannedResponses, .IsExpanded = True}
            Dim MyBranch As New clsCannedResponseTreeViewItem With {.ID = MyRootID, .Header = DefaultTextStrings.CannedResponsesMy, .IsExpanded = True}
            If Canned.Root IsNot Nothing Then
                MainBranch.ID = Canned.Root.ID
                MainBranch.Header = Canned.Root.Subject
                Placed.Add(Canned.Root)
                For Each Child As clsCannedResponse In Canned.Root.Children
                    AddNode(MainBranch, Child, Placed)
                Next
            End If
            If Canned.MyRoot IsNot Nothing Then
                MyBranch.Header = Canned.MyRoot.Subject
                Placed.Add(Canned.MyRoot)
                For Each Child As clsCannedResponse In Canned.MyRoot.Children
                    AddNode(MyBranch, Child, Placed)
                Next
            End If
            ' A response whose parent is missing hangs from neither root; it goes under its branch, as
            ' in the chat's canned-response tree.
            For Each Response As clsCannedResponse In Canned.Responses
                If Not Response.IsRoot AndAlso Response.ID <> MyRootID Then
                    AddNode(If(Response.IsMyCanned, MyBranch, MainBranch), Response, Placed)
                End If
            Next
            TreeCanned.ItemsSource = New List(Of clsCannedResponseTreeViewItem) From {MainBranch, MyBranch}

            Dim ParentID As String = SelectedTag(cmboParent)
            cmboParent.Items.Clear()
            AddFolders(MainBranch, 0)
            AddFolders(MyBranch, 0)
            SelectTag(cmboParent, ParentID)
            FillAttachmentsCombo()
        Catch
            SystemError("CannedResponsesEditControl.FillCannedTree")
        End Try
    End Sub

    Private Sub AddNode(ByVal Branch As clsCannedResponseTreeViewItem, ByVal Response As clsCannedResponse, ByVal Placed As HashSet(Of clsCannedResponse))
        ' Placed keeps a response from showing twice, and a loop of parents from going on for ever.
        If Not Placed.Add(Response) Then Exit Sub
        Dim Node As New clsCannedResponseTreeViewItem With {.ID = Response.ID, .Header = Response.SubjectOrResponse, .ToolTip = Response.ResponseOrSubject,
            .Attachments = Response.HasAttachments, .IsExpanded = Response.IsTreeExpanded}
        Branch.Children.Add(Node)
        For Each Child As clsCannedResponse In Response.Children
            AddNode(Node, Child, Placed)
        Next
    End Sub

    ''' <summary>
    ''' Every node can hold responses, so every node is a folder; the depth shows as indent.
    ''' </summary>
    Private Sub AddFolders(ByVal Node As clsCannedResponseTreeViewItem, ByVal Depth As Integer)
        cmboParent.Items.Add(New ComboBoxItem With {.Content = New String(" "c, Depth * 3) & Node.Header, .Tag = Node.ID})
        For Each Child As clsCannedResponseTreeViewItem In Node.Children
            AddFolders(Child, Depth + 1)
        Next
    End Sub

    ''' <summary>
    ''' The operator's uploaded files; MainWindow calls this again when they change.
    ''' </summary>
    Public Sub FillAttachmentsCombo()
        Try
            Dim Attachment As String = SelectedTag(cmboAttachments)
            cmboAttachments.Items.Clear()
            cmboAttachments.Items.Add(New ComboBoxItem With {.Content = DefaultTextStrings.None, .Tag = ""})
            If WhosOn IsNot Nothing AndAlso WhosOn.UserUploadedFiles IsNot Nothing Then
                For Each File As clsUserUploadedFile In WhosOn.UserUploadedFiles.List
                    cmboAttachments.Items.Add(New ComboBoxItem With {.Content = File.FileName, .Tag = File.HashedFileName})
                Next
            End If
            SelectTag(cmboAttachments, Attachment)
        Catch
            SystemError("CannedResponsesEditControl.FillAttachmentsCombo")
        End Try
    End Sub

    ''' <summary>
    ''' From a chat line (ChatLineControl's canned-response keyword): a visitor's line is the question
    ''' a response answers, so it is the subject, which the chat matches against the visitor's lines
    ''' (CannedResponses.ResponseMatchingSubjectForChatLine), and the keyword; an operator's line is
    ''' the answer.
    ''' </summary>
    Public Sub AddNewFromChat(ByVal ThisChattingVisitor As clsChattingVisitor, ByVal ThisLine As clsChatLine)
        Try
            FillCannedTree()
            If ThisLine.IsOperator Then
                StartNew(DefaultParentID, "", ThisLine.LocalLanguageText, "")
            Else
                StartNew(DefaultParentID, ThisLine.LocalLanguageText, "", ThisLine.LocalLanguageText)
            End If
        Catch
            SystemError("CannedResponsesEditControl.AddNewFromChat")
        End Try
    End Sub

    ''' <summary>
    ''' From the chat's canned-response picker: the new response goes beside the one selected there,
    ''' or into it when it holds responses.
    ''' </summary>
    Public Sub AddNewFromChatWithText(ByVal ThisResponse As clsCannedResponse, ByVal Subject As String, ByVal Content As String)
        Try
            FillCannedTree()
            Dim ParentID As String = DefaultParentID
            If ThisResponse IsNot Nothing Then ParentID = If(ThisResponse.HasChildren, ThisResponse.ID, ThisResponse.ParentID)
            StartNew(ParentID, Subject, Content, "")
        Catch
            SystemError("CannedResponsesEditControl.AddNewFromChatWithText")
        End Try
    End Sub

    ''' <summary>
    ''' An operator who may not change the shared responses adds to his own.
    ''' </summary>
    Private ReadOnly Property DefaultParentID As String
        Get
            If MyConnectedUser IsNot Nothing AndAlso Not MyConnectedUser.Rights.CanEditGlobalCannedResponses Then Return MyRootID
            If WhosOn.CannedResponses.Root IsNot Nothing Then Return WhosOn.CannedResponses.Root.ID
            Return ""
        End Get
    End Property

    Private Sub StartNew(ByVal ParentID As String, ByVal Subject As String, ByVal Response As String, ByVal Keywords As String)
        SelectedResponse = Nothing
        cmboParent.IsEnabled = True
        SelectTag(cmboParent, ParentID)
        txtSubject.Text = Subject
        txtResponse.Text = Response
        txtKeywords.Text = Keywords
        SelectTag(cmboAttachments, "")
        lblMessage.Text = ""
        btnDelete.IsEnabled = False
        txtSubject.Focus()
    End Sub

    Private Sub ShowResponse(ByVal Response As clsCannedResponse)
        SelectedResponse = Response
        SelectTag(cmboParent, Response.ParentID)
        cmboParent.IsEnabled = False
        txtSubject.Text = Response.Subject
        txtResponse.Text = Response.Response
        txtKeywords.Text = Response.Keywords
        SelectTag(cmboAttachments, Response.Attachments)
        lblMessage.Text = ""
        btnDelete.IsEnabled = True
    End Sub

    Private Function SelectedTag(ByVal Combo As ComboBox) As String
        Dim Item As ComboBoxItem = TryCast(Combo.SelectedItem, ComboBoxItem)
        If Item Is Nothing Then Return ""
        Return CStr(Item.Tag)
    End Function

    ''' <summary>
    ''' A value the list lacks (several attachments, or a file no longer uploaded) is added as it is,
    ''' so saving keeps it.
    ''' </summary>
    Private Sub SelectTag(ByVal Combo As ComboBox, ByVal Tag As String)
        For Each Item As ComboBoxItem In Combo.Items
            If CStr(Item.Tag) = Tag Then
                Combo.SelectedItem = Item
                Exit Sub
            End If
        Next
        If Tag.Length > 0 Then
            Combo.SelectedIndex = Combo.Items.Add(New ComboBoxItem With {.Content = Tag, .Tag = Tag})
        ElseIf Combo.Items.Count > 0 Then
            Combo.SelectedIndex = 0
        End If
    End Sub

    Private Sub TreeCanned_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeCanned.SelectedItemChanged
        Try
            Dim Node As clsCannedResponseTreeViewItem = TryCast(TreeCanned.SelectedItem, clsCannedResponseTreeViewItem)
            If Node Is Nothing Then Exit Sub
            Dim Response As clsCannedResponse = WhosOn.CannedResponses.ResponseFromID(Node.ID)
            ' A root is no response of its own: a new response is started in it.
            If Response Is Nothing OrElse Response.IsRoot OrElse Response.ID = MyRootID Then
                StartNew(Node.ID, "", "", "")
            Else
                ShowResponse(Response)
            End If
        Catch
            SystemError("CannedResponsesEditControl.TreeCanned_SelectedItemChanged")
        End Try
    End Sub

    Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs) Handles btnNew.Click
        Dim ParentID As String = SelectedTag(cmboParent)
        If ParentID.Length = 0 Then ParentID = DefaultParentID
        StartNew(ParentID, "", "", "")
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            ' The subject is required, as in the options' own responses; the text may be empty.
            If txtSubject.Text.Trim.Length = 0 Then
                lblMessage.Text = TextString("txtNoSubject", "You must enter the subject.")
                Exit Sub
            End If
            Dim Response As clsCannedResponse = SelectedResponse
            If Response Is Nothing Then
                Response = New clsCannedResponse
                Response.ParentID = SelectedTag(cmboParent)
                Response.IsMyCanned = (Response.ParentID = MyRootID)
                Response.SiteKeys = WhosOn.Sites.SiteKeysCommaSeparated
            End If
            Response.Subject = txtSubject.Text
            Response.Response = txtResponse.Text
            Response.Keywords = txtKeywords.Text
            Response.Attachments = SelectedTag(cmboAttachments)
            If SelectedResponse Is Nothing Then
                ' The server answers with the new ID; zero or less is a refusal.
                Dim intReturn As Integer = WhosOn.CannedResponseAddOnServer(Response)
                If intReturn <= 0 Then
                    SystemError("CannedResponsesEditControl.btnSave", String.Format("Failed to create Canned Response. Response code was {0}", intReturn))
                    Exit Sub
                End If
                SelectedResponse = Response
                cmboParent.IsEnabled = False
                btnDelete.IsEnabled = True
            Else
                WhosOn.CannedResponseUpdateOnServer(Response)
            End If
            ResponsesChanged()
        Catch
            SystemError("CannedResponsesEditControl.btnSave_Click")
        End Try
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        Try
            If SelectedResponse Is Nothing Then Exit Sub
            Dim Dlg As New MessageBoxWindow With {.Owner = Window.GetWindow(Me),
                .MessageHeader = DefaultTextStrings.CannedResponse,
                .Message = TextString("txtCannedDeleteConfirm", "Delete the canned response ""%VALUE%""?", SelectedResponse.SubjectOrResponse)}
            Dlg.ShowDialog()
            If Not Dlg.Accepted Then Exit Sub
            ' Zero means the server deleted it; only then does it leave the local tree.
            If WhosOn.CannedResponseDeleteOnServer(SelectedResponse.ID) = 0 Then
                WhosOn.CannedResponses.DeleteForID(SelectedResponse.ID)
                StartNew(DefaultParentID, "", "", "")
                ResponsesChanged()
            End If
        Catch
            SystemError("CannedResponsesEditControl.btnDelete_Click")
        End Try
    End Sub

    ''' <summary>
    ''' In CannedResponseNew, its Saved tells the main window and closes it. Otherwise the main
    ''' window is told as CannedResponseNew.Saved tells it: not on a Version19 server.
    ''' </summary>
    Private Sub ResponsesChanged()
        If CannedNewWindow IsNot Nothing Then
            CannedNewWindow.Saved()
            Exit Sub
        End If
        FillCannedTree()
        If ApplicationMainWindow IsNot Nothing AndAlso Not WhosOnIs19Server Then ApplicationMainWindow.CannedResponsesChanged(False)
    End Sub
End Class
