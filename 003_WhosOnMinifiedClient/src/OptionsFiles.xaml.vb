' Runs a settings panel that lists files uploaded to the server and lets the user upload, preview,
' download, copy a link to, pin and delete them. The grid shows a sorted view over a row list that
' Update refreshes from the server object in WhosOn. SelectedFile holds the full record behind the
' chosen row and drives the enable properties, which XAML bindings read through DataContext.
' Uploads from the file dialog or a drop go through UploadNew, which checks size and duplicates,
' shows progress text and starts a one-shot timer whose tick runs DoUpload.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports C1.WPF.FlexGrid
Imports Microsoft.Win32
Imports WhosOnClientCore

Public Class OptionsFiles
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Set by the owner of this panel; Update skips the server refresh while it is Nothing, and the
    ''' other server actions reach their Catch blocks.
    ''' </summary>
    Public WhosOn As clsServer

    ''' <summary>
    ''' Row list for the grid, created lazily on the first Update call rather than in the
    ''' constructor.
    ''' </summary>
    Private Files As colUploadedFilesListView
    Private View As CollectionView
    ''' <summary>
    ''' Full record for the selected row, looked up again from WhosOn.UserUploadedFiles by hashed
    ''' name whenever the grid selection changes.
    ''' </summary>
    Private SelectedFile As clsUserUploadedFile
    Private ReadOnly SortBy As String = "DateCreated"
    Private ReadOnly SortOrder As ComponentModel.ListSortDirection = ComponentModel.ListSortDirection.Descending
    ''' <summary>
    ''' One-shot timer: it is started by UploadNew and stopped by its own tick, so each upload
    ''' request runs DoUpload once.
    ''' </summary>
    Private ReadOnly UploadTimer As DispatcherTimer
    Private ReadOnly strSortIconUp As String = "CaretUp"
    Private ReadOnly strSortIconDown As String = "CaretDown"
    ''' <summary>
    ''' Tab-separated list of paths waiting for DoUpload, for example "C:\a.pdf" &amp; vbTab &amp;
    ''' "C:\b.txt"; it is cleared in DoUpload's Finally block.
    ''' </summary>
    Private strUploadingFile As String = ""
    Private strProgressText As String = ""
    ''' <summary>
    ''' ReadOnly but assigned in the constructor; ProgressText falls back to it whenever no upload
    ''' text is set.
    ''' </summary>
    Private ReadOnly strDragFiles As String = ""
    ''' <summary>
    ''' True from UploadNew until DoUpload finishes; while it is set, the New, Delete, Preview and
    ''' selection buttons report disabled.
    ''' </summary>
    Private blnIsUploading As Boolean
    Private Preview As ChatLineImageViewControl
    Dim WithEvents SearchFiles As New SearchInputControl

    ''' <summary>
    ''' Strips the row-header area and lets users drag and resize columns only, with a 28-unit
    ''' column header row; any failing step is skipped through On Error Resume Next.
    ''' </summary>
    Private Sub ClearFlexGrid()
        On Error Resume Next
        With FlexGridFiles
            .RowHeaders.Rows.Clear()
            .RowHeaders.Columns.Clear()
            .AllowDragging = AllowDragging.Columns
            .AllowResizing = AllowResizing.Columns
            .ColumnHeaders.Rows(0).Height = 28
        End With
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        On Error Resume Next
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
        ' The binding fields are initialised before this body runs, so the Open, Save, Properties
        ' and Delete commands route to the same Do methods as the buttons.
        CommandBindings.Add(UploadNewCmdBinding)
        CommandBindings.Add(DownloadCmdBinding)
        CommandBindings.Add(GetLinkCmdBinding)
        CommandBindings.Add(DeleteCmdBinding)
        ClearFlexGrid()
        ContentSearch.Content = SearchFiles
        FlexGridFiles.ItemsSource = Files
        UploadTimer = New DispatcherTimer
        AddHandler UploadTimer.Tick, AddressOf UploadTimer_Tick
        UploadTimer.Interval = TimeSpan.FromMilliseconds(100)
        ' Kept stopped until UploadNew starts it.
        UploadTimer.Stop()

        strDragFiles = TextString("lblOptionsFileDrag", "")

    End Sub

    ''' <summary>
    ''' Rebuilds the list from the server while keeping the current selection where possible, and
    ''' afterwards notifies every binding.
    ''' </summary>
    Public Sub Update()

        Try
            If Files Is Nothing Then
                Files = New colUploadedFilesListView
                ' The sort is applied to the default collection view, so pinned files come first
                ' and each group is ordered newest first; the grid binds to this view, not to the
                ' raw list.
                View = CType(CollectionViewSource.GetDefaultView(Files), CollectionView)
                Dim PinnedSortDescription = New SortDescription("Pinned", ListSortDirection.Descending)
                Dim CreateSortDescription = New SortDescription("DateCreated", ListSortDirection.Descending)

                View.SortDescriptions.Clear()
                View.SortDescriptions.Add(PinnedSortDescription)
                View.SortDescriptions.Add(CreateSortDescription)
                FlexGridFiles.ItemsSource = View

            End If

            ' The hashed name of the current selection is passed to Files.Update; an empty string
            ' means nothing was selected.
            Dim HashedFilename As String
            If Not SelectedFile Is Nothing Then
                HashedFilename = SelectedFile.HashedFileName
            Else
                HashedFilename = ""
            End If


            If Not WhosOn Is Nothing Then
                Files.Update(WhosOn, , HashedFilename)
            End If
            If Not FlexGridFiles.SelectedItems Is Nothing Then FlexGridFiles.SelectedItems.Clear()
            ' Only when nothing was selected before and the list has rows is the first row
            ' selected automatically, for example on first load.
            If HashedFilename.Length = 0 And Files.Count > 0 Then
                FlexGridFiles.Select(0, 0)
            End If
            ' The pinned column and the pin button (PinButtonVisibility) follow the same
            ' WhosOnIs19Server flag.
            FlexGridFiles.Columns("colPinned").Visible = WhosOnIs19Server
            FirePropertyChanged("")

        Catch ex As Exception
            SystemError("OperatorsControl.Update")
        End Try

    End Sub

    Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs)
        DoUploadNew()
    End Sub

    Private Sub BtnPreview_Click(sender As Object, e As RoutedEventArgs)
        PreviewFile()
    End Sub

    ''' <summary>
    ''' Creates a single preview window on first use and reuses it for later previews.
    ''' </summary>
    Private Sub PreviewFile()

        Try


            If Not SelectedFile Is Nothing Then
                If Preview Is Nothing Then
                    Preview = New ChatLineImageViewControl
                    Preview.Owner = ApplicationMainWindow
                End If
                ' The lower-cased extension picks the viewer: "PDF" becomes "pdf" and goes to
                ' ShowPDF, the listed office and text types go to ShowDocument, and anything else
                ' is passed to ShowImage as the file name, a tab and the URL.
                Select Case SelectedFile.Extension.ToLower
                    Case "pdf"
                        Preview.ShowPDF(SelectedFile.URL, SelectedFile.FileName)
                    Case "xlsx", "xls", "csv", "txt", "xml", "md", "docx", "rtf"
                        Preview.ShowDocument(SelectedFile.URL, SelectedFile.FileName)
                    Case Else
                        Preview.ShowImage(SelectedFile.FileName & vbTab & SelectedFile.URL)
                End Select
                Preview.Show()

            End If
        Catch ex As Exception
            SystemError("OptionsFiles.PreviewFile")
        End Try

    End Sub

    Private Sub DoUploadNew()
        Try
            ' Returns early while an upload is in progress, so command routing cannot start a
            ' second upload.
            If Not NewEnabled Then Return
            Dim dlgFileDiaglog As New OpenFileDialog
            Dim FileName As String
            ' The path is handed to UploadNew only when the dialog returns True and a non-empty
            ' name was chosen.
            If dlgFileDiaglog.ShowDialog Then
                FileName = dlgFileDiaglog.FileName
                If FileName.Length > 0 Then
                    UploadNew(FileName)
                End If
            End If
        Catch ex As Exception
            SystemError("OptionsFiles.DoUploadNew")
        End Try
    End Sub


    Private Sub btnDownload_Click(sender As Object, e As RoutedEventArgs)
        DoDownload()
    End Sub

    Private Sub DoDownload()
        Try
            If SelectedFile Is Nothing Then Return
            WhosOn.DocumentGet(SelectedFile.HashedFileName)
        Catch ex As Exception
            SystemError("OptionsFiles.DoDownload")
        End Try
    End Sub
    Private Sub btnLink_Click(sender As Object, e As RoutedEventArgs)
        DoLink()
    End Sub

    ''' <summary>
    ''' Copies the file's URL to the clipboard and confirms with an OK-only box; any exception
    ''' message is shown in the same kind of box instead.
    ''' </summary>
    Private Sub DoLink()
        Try
            If SelectedFile Is Nothing Then Return
            Clipboard.SetText(SelectedFile.URL)
            AskForConfirmation(DefaultTextStrings.Files, TextString("lblOptionsFileClipboard", "URL copied to clipboard for %VALUE%", SelectedFile.FileName), False)
        Catch ex As Exception
            AskForConfirmation(DefaultTextStrings.Files, ex.Message, False)

        End Try
    End Sub
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        DoDelete()
    End Sub

    ''' <summary>
    ''' Deletes the selected file only if the user has the right to, after an extra prompt when a
    ''' canned response uses the file, and then refreshes the list.
    ''' </summary>
    Private Sub DoDelete()

        Try
            Dim Result As String
            If SelectedFile Is Nothing Then Return
            If Not DeleteEnabled Then Return
            ' The extra prompt appears only if CannedResponses finds a response tied to this
            ' hashed file name; answering No cancels the delete.
            If Not CannedResponses.ResponseForFileName(SelectedFile.HashedFileName) Is Nothing Then
                If Not AskForConfirmation(DefaultTextStrings.Files, "This file is assigned to a Canned Response. Are you sure you want to delete?", True) Then
                    Return
                End If
            End If
            If AskForConfirmation(DefaultTextStrings.Files, TextString("lblOptionsFileDelete", "Are you sure you want to delete the file %VALUE%?", SelectedFile.FileName), True) Then
                Result = WhosOn.DocumentDelete(SelectedFile.HashedFileName)
                If Not Result = "OK" Then
                    ' An error reply of the form "Error [text]" is unwrapped before it is shown:
                    ' for "Error [Not found]", Mid from position 8 gives "Not found]" and dropping
                    ' the last character gives "Not found". The list then stays as it was.
                    If Mid(Result, 1, 7) = "Error [" Then
                        Result = Mid(Result, 8)
                        Result = Mid(Result, 1, Result.Length - 1)
                        AskForConfirmation(DefaultTextStrings.Files, Result, False)
                        Return
                    End If
                End If
                ' The selection is cleared first, so the following Update passes an empty hashed
                ' name and selects the first row.
                SelectedFile = Nothing
                Update()
            End If
        Catch ex As Exception
            SystemError("OptionsFiles.btnDelete")
        End Try
    End Sub

    ''' <summary>
    ''' After the server call, the selected file's Pinned value is copied onto the matching list
    ''' row, found by hashed name, so the grid updates without a full Update; errors are skipped.
    ''' </summary>
    Private Sub BtnPin_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If SelectedFile Is Nothing Then Return

        WhosOn.DocumentPin(SelectedFile)
        Dim FileInList As clsUploadedFileListView = Files(SelectedFile.HashedFileName)
        If FileInList IsNot Nothing Then
            FileInList.Pinned = SelectedFile.Pinned
        End If
    End Sub

    ''' <summary>
    ''' Takes one path or several tab-separated paths, validates each, then shows progress and
    ''' defers the real upload to the timer; it returns False if a check fails or the user declines.
    ''' </summary>
    Private Function UploadNew(FileNames As String) As Boolean
        Try
            Dim lstStrings As New List(Of String)
            Dim strLine As String
            Dim FileInfo As System.IO.FileInfo
            lstStrings = FileNames.Split(Convert.ToChar(9)).ToList

            For Each strLine In lstStrings
                ' Entries of one character or less, such as an empty piece between two tabs, are
                ' skipped.
                If strLine.Length > 1 Then

                    FileInfo = My.Computer.FileSystem.GetFileInfo(strLine)
                    If Not FileInfo Is Nothing Then
                        ' The limit is 10,000,000 bytes; one oversized file cancels the whole
                        ' batch before anything is uploaded.
                        If FileInfo.Length > 10000000 Then
                            AskForConfirmation(DefaultTextStrings.SendFile, TextString("txtSendFileTooLarge", "The file %VALUE% is too large. Max %VALUE2%", strLine, "10mb"), False)
                            Return False
                        End If
                        ' The duplicate check uses only the name after the last backslash, so
                        ' "C:\docs\a.pdf" is looked up as "a.pdf".
                        If Not WhosOn.UserUploadedFiles.DocumentFromFileName(strLine.Remove(0, strLine.LastIndexOf("\") + 1)) Is Nothing Then
                            If Not AskForConfirmation(DefaultTextStrings.SendFile, TextString("lblOptionsFileExists", "File already uploaded. Do you want to upload another copy?"), True) Then Return False
                        End If
                    End If
                End If
            Next

            strProgressText = TextString("txtUploadingFile", "Uploading File: %VALUE%", FileNames.Replace(vbTab, ", "))
            blnIsUploading = True
            ' The progress text and busy flag are published first, and the upload itself waits 100
            ' ms for the timer tick on the dispatcher, so the UI can show the uploading state
            ' before DoUpload runs.
            FirePropertyChanged("")
            strUploadingFile = FileNames
            UploadTimer.Start()
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stopping the timer before the upload means each Start in UploadNew produces exactly one
    ''' DoUpload.
    ''' </summary>
    Private Sub UploadTimer_Tick(sender As Object, e As EventArgs)
        On Error Resume Next
        UploadTimer.Stop()
        DoUpload()
    End Sub

    ''' <summary>
    ''' Uploads each queued path in turn; every success makes that file the selection and refreshes
    ''' the list, so the last successful file ends up selected.
    ''' </summary>
    Private Sub DoUpload()
        Try
            Dim strFileList As String = strUploadingFile
            If strFileList.Length > 0 Then
                Dim lstStrings As List(Of String)
                Dim strLine As String
                Dim Result As String
                lstStrings = strFileList.Split(Convert.ToChar(vbTab)).ToList

                For Each strLine In lstStrings
                    If strLine.Length > 1 Then
                        Result = WhosOn.DocumentSaveOnServer(strLine)
                        If Mid(Result, 1, 7) = "Error [" Then
                            Result = Mid(Result, 8)
                            Result = Mid(Result, 1, Result.Length - 1)
                            ' A failure is reported with the path and the unwrapped error text,
                            ' and the loop continues with the remaining files.
                            AskForConfirmation(DefaultTextStrings.Files, strLine & " -" & Result, False)
                        Else
                            SelectedFile = WhosOn.UserUploadedFiles.DocumentFromURL(Result)
                            Update()
                        End If
                    End If
                Next
                ' Runs once after the whole batch so that the canned responses editor sees the
                ' changed file list.
                ApplicationMainWindow.UpdateFilesChangedForCannedResponsesEditor()
            Else
                strProgressText = ""
            End If
        Catch ex As Exception
            SystemError("ChatUserControl.DoUpload")
        Finally
            blnIsUploading = False
            strProgressText = ""
            strUploadingFile = ""
            FirePropertyChanged("")
        End Try


    End Sub

    Public ReadOnly Property ListTitle As String
        Get
            If Not Files Is Nothing Then
                ' Gives the heading text followed by the count, for example the heading, ": " and
                ' "3"; when the list is empty the number is left out.
                Return DefaultTextStrings.Files & ": " & IIf(Files.Count > 0, Files.Count.ToString(), "").ToString
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property ProgressText As String
        Get
            If strProgressText.Length > 0 Then
                Return strProgressText
            Else
                Return strDragFiles
            End If
        End Get
    End Property
    ''' <summary>
    ''' Deleting requires a selection and no upload in progress, plus admin or supervisor rights or
    ''' that the current user is the one who uploaded the file.
    ''' </summary>
    Public ReadOnly Property DeleteEnabled As Boolean
        Get
            If Not SelectedFile Is Nothing And Not blnIsUploading Then
                If MyConnectedUser.Rights.Admin Or MyConnectedUser.Rights.Supervisor Or SelectedFile.UploadedByUser = MyConnectedUser.UserName Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property PinButtonVisibility As Visibility
        Get
            If WhosOnIs19Server Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property ButtonEnabled As Boolean
        Get
            If Not SelectedFile Is Nothing And Not blnIsUploading Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Depends also on the file's own CanPreview flag.
    ''' </summary>
    Public ReadOnly Property PreviewEnabled As Boolean
        Get
            If Not SelectedFile Is Nothing And Not blnIsUploading Then
                Return SelectedFile.CanPreview
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property NewEnabled As Boolean
        Get
            If Not blnIsUploading Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property

    ''' <summary>
    ''' Exceptions from listeners are swallowed, so a failing binding cannot break the caller.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Grid rows carry the hashed file name in TagValue; it is used to fetch the full file record,
    ''' and the three enable properties are then re-announced for the buttons.
    ''' </summary>
    Private Sub FlexGridFiles_SelectedItemChanged(sender As Object, e As EventArgs) Handles FlexGridFiles.SelectedItemChanged
        Try

            Dim FileListItem = CType(FlexGridFiles.SelectedItem, clsUploadedFileListView)
            If Not FileListItem Is Nothing Then
                Dim hashedfilename As String = FileListItem.TagValue
                SelectedFile = WhosOn.UserUploadedFiles.DocumentFromHashedFileName(hashedfilename)
            Else
                SelectedFile = Nothing
            End If
            FirePropertyChanged("PreviewEnabled")
            FirePropertyChanged("ButtonEnabled")
            FirePropertyChanged("DeleteEnabled")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking a row selects that file and starts its download straight away.
    ''' </summary>
    Private Sub FlexGridFiles_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles FlexGridFiles.MouseDoubleClick
        Try
            If FlexGridFiles.SelectedItem Is Nothing Then Return
            Dim FileListItem = CType(FlexGridFiles.SelectedItem, clsUploadedFileListView)

            If Not FileListItem Is Nothing Then
                Dim hashedfilename As String = FileListItem.TagValue
                SelectedFile = WhosOn.UserUploadedFiles.DocumentFromHashedFileName(hashedfilename)
                DoDownload()
            Else
                SelectedFile = Nothing
            End If
            FirePropertyChanged("PreviewEnabled")
            FirePropertyChanged("ButtonEnabled")
            FirePropertyChanged("DeleteEnabled")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Accepts the drag only when exactly one item is dragged and it is not a folder; multiple
    ''' items, folders or unreadable paths show no drop effect.
    ''' </summary>
    Private Sub BorderList_PreviewDragEnter(sender As Object, e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim MyDataObject As DataObject = TryCast(e.Data, DataObject)
                If Not MyDataObject Is Nothing AndAlso MyDataObject.ContainsFileDropList() Then
                    Dim MyFileDropList As Specialized.StringCollection = MyDataObject.GetFileDropList()
                    If MyFileDropList.Count = 1 Then
                        If (IO.File.GetAttributes(MyFileDropList.Item(0)) And FileAttributes.Directory) <> FileAttributes.Directory Then
                            e.Effects = DragDropEffects.Copy
                            Return
                        End If
                    End If
                End If
                e.Effects = DragDropEffects.None
            Else
                e.Effects = DragDropEffects.None
            End If
        Catch
            e.Effects = DragDropEffects.None
        End Try

    End Sub

    Private Sub BorderList_PreviewDragOver(sender As Object, e As DragEventArgs)
        ' Marking the event handled keeps handlers further along the route from changing the
        ' effect chosen on drag enter.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Joins every dropped item that is not a folder into a tab-separated list for UploadNew, so
    ''' two files become "a.pdf" &amp; vbTab &amp; "b.txt"; any error discards the drop silently.
    ''' </summary>
    Private Sub BorderList_Drop(sender As Object, e As DragEventArgs)
        Try
            Dim strFiles As String = ""
            Dim MyDataObject As DataObject = TryCast(e.Data, DataObject)
            If Not MyDataObject Is Nothing AndAlso MyDataObject.ContainsFileDropList() Then
                Dim MyFileDropList As Specialized.StringCollection = MyDataObject.GetFileDropList()
                Dim MyFileDropItem As String
                For Each MyFileDropItem In MyFileDropList
                    If (IO.File.GetAttributes(MyFileDropItem) And FileAttributes.Directory) <> FileAttributes.Directory Then
                        If strFiles.Length > 0 Then strFiles += vbTab
                        strFiles += MyFileDropItem
                    End If
                Next
                If strFiles.Length > 1 Then
                    UploadNew(strFiles)
                End If
            End If

        Catch

        End Try
    End Sub


    ''' <summary>
    ''' Stores the search text on the list and reloads, so the filter is applied on the next
    ''' Files.Update.
    ''' </summary>
    Private Sub SearchFiles_SearchRequested(Text As String) Handles SearchFiles.SearchRequested
        Files.SearchText = Text
        Update()
    End Sub

    ''' <summary>
    ''' Shows Yes/No with a question icon when ShowCancel is True, or OK only with an information
    ''' icon otherwise; only Yes or Cancel return True, so OK-only boxes always return False.
    ''' </summary>
    Private Function AskForConfirmation(ByVal Heading As String, ByVal Message As String, Optional ShowCancel As Boolean = True) As Boolean
        Try
            Dim Result As MessageBoxResult
            Dim ReturnValue As Boolean = False
            Dim MyButtons As MessageBoxButton
            Dim MyImage As MessageBoxImage
            Dim MyDefaultResult As MessageBoxResult
            If Not ShowCancel Then
                MyImage = MessageBoxImage.Information
                MyButtons = MessageBoxButton.OK
                MyDefaultResult = MessageBoxResult.OK
            Else
                MyImage = MessageBoxImage.Question
                MyButtons = MessageBoxButton.YesNo
                MyDefaultResult = MessageBoxResult.Yes
            End If
            Result = MessageBox.Show(Message, Heading, MyButtons, MyImage, MyDefaultResult)

            If Result = MessageBoxResult.Cancel Or Result = MessageBoxResult.Yes Then ReturnValue = True
            Return ReturnValue
        Catch
            Return False
        End Try
    End Function

    Private Sub FlexGridData_ItemsSourceChanged(sender As Object, e As EventArgs) Handles FlexGridFiles.ItemsSourceChanged
        AutoSizeCols()

    End Sub
    ''' <summary>
    ''' Sizes all columns except the last, for example columns 0 to 3 when there are five, and only
    ''' when rows exist; errors are ignored.
    ''' </summary>
    Private Sub AutoSizeCols()
        On Error Resume Next
        If FlexGridFiles.Rows.Count > 0 Then FlexGridFiles.AutoSizeColumns(0, FlexGridFiles.Columns.Count - 2, 2, True, False)
    End Sub

    Private Sub FlexGridData_Loaded(sender As Object, e As RoutedEventArgs) Handles FlexGridFiles.Loaded
        AutoSizeCols()

    End Sub

    Private Sub FlexGridData_LoadedRows(sender As Object, e As EventArgs) Handles FlexGridFiles.LoadedRows
        AutoSizeCols()
    End Sub

    ''' <summary>
    ''' Field initialisers run before the constructor body, so these bindings already exist when the
    ''' constructor registers them.
    ''' </summary>
    Private ReadOnly UploadNewCmdBinding As New CommandBinding(ApplicationCommands.Open, AddressOf DoUploadNew)
    Private ReadOnly DownloadCmdBinding As New CommandBinding(ApplicationCommands.Save, AddressOf DoDownload)
    Private ReadOnly GetLinkCmdBinding As New CommandBinding(ApplicationCommands.Properties, AddressOf DoLink)
    Private ReadOnly DeleteCmdBinding As New CommandBinding(ApplicationCommands.Delete, AddressOf DoDelete)


End Class
