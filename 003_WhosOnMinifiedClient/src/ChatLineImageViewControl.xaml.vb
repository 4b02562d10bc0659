' Shows a chat attachment in a borderless window. Received or pasted images appear in an Image
' element and PDFs in a web view. Word, RTF and spreadsheet files are converted to XPS for a
' fixed-document viewer, and text, XML or Markdown becomes a flow document. Each Show method
' resets the mode flags, stores the file name and URL, and raises PropertyChanged so the
' XAML-bound Visibility properties pick the visible panel. Document content is downloaded a timer
' tick later in LoadTimer_Tick, and closing only hides the window after saving its geometry to the
' settings that RestoreWindowPosition reads in the constructor.
Imports System.Xml
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media.Imaging
Imports Microsoft.VisualBasic.FileIO
Imports GemBox.Document
Imports GemBox.Spreadsheet
Imports Markdig.Wpf

''' <summary>
''' Interaction logic for ChatLineImageViewControl.xaml
''' </summary>
Public Class ChatLineImageViewControl : Inherits System.Windows.Window
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Raised only through FirePropertyChanged; the bindings listen because the constructor makes
    ''' the window its own DataContext.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The Close and SaveAs routed commands are mapped to CloseWindow and DownloadFile, and the
    ''' constructor adds both bindings to the window.
    ''' </summary>
    Private ReadOnly CloseCmdBinding As New System.Windows.Input.CommandBinding(System.Windows.Input.ApplicationCommands.Close, AddressOf CloseCmdExecuted)
    Private ReadOnly SaveCmdBinding As New System.Windows.Input.CommandBinding(System.Windows.Input.ApplicationCommands.SaveAs, AddressOf SaveCmdExecuted)
    ''' <summary>
    ''' One-shot 100 ms timer: each Show method starts it and the tick stops it before focusing
    ''' btnClose, so focus is set after the new content has had a layout pass.
    ''' </summary>
    Private ReadOnly FocusTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' One-shot 100 ms timer started by ShowDocument; deferring the blocking download and
    ''' conversion lets the loading indicator render first.
    ''' </summary>
    Private ReadOnly LoadTimer As System.Windows.Threading.DispatcherTimer
    Private strFileName As String = ""
    Public ReadOnly Property FileName() As String
        Get
            Return strFileName
        End Get
    End Property

    Private strURL As String = ""
    ''' <summary>
    ''' Lower-cased extension worked out in ShowDocument; it chooses the loader in LoadTimer_Tick
    ''' and the load options in LoadWordDocument.
    ''' </summary>
    Private strExt As String = ""
    ''' <summary>
    ''' True only while a pasted image waits for confirmation; it swaps the Open and Cancel buttons
    ''' and makes the close button send the file.
    ''' </summary>
    Private blnPasted As Boolean
    Private blnIsPDF As Boolean
    Private blnIsDoc As Boolean
    Private blnIsFlowDoc As Boolean
    Private blnIsDocLoading As Boolean
    Private blnIsDocError As Boolean

    ''' <summary>
    ''' Working copy of the window rectangle, clamped by SizeToFit and MoveIntoView before it is
    ''' applied to the window.
    ''' </summary>
    Private _WindowTop As Double
    Private _WindowLeft As Double
    Private _WindowWidth As Double
    Private _WindowHeight As Double
    ''' <summary>
    ''' Set when the user drags or resizes the window; SaveWindowPosition writes the geometry back
    ''' only when this is True.
    ''' </summary>
    Private _WindowMoved As Boolean
    ''' <summary>
    ''' Becomes True once RestoreWindowPosition has applied the saved rectangle; only size changes
    ''' after that count as user moves.
    ''' </summary>
    Private _WindowLoaded As Boolean
    ''' <summary>
    ''' Receives PasteImageConfirmed when a pasted image is sent; if it is Nothing, sending just
    ''' hides the window.
    ''' </summary>
    Public ThisChatWindow As ChatUserControl


    Public Sub New()
        InitializeComponent()

        ' Binding to itself lets the XAML bind straight to the Visibility and PageMargin
        ' properties.
        Me.DataContext = Me
        Me.CommandBindings.Add(CloseCmdBinding)
        Me.CommandBindings.Add(SaveCmdBinding)

        FocusTimer = New System.Windows.Threading.DispatcherTimer With {
            .Interval = TimeSpan.FromMilliseconds(100)
        }
        AddHandler FocusTimer.Tick, AddressOf FocusTimer_Tick
        ' Both timers stay idle until a Show method or ShowDocument starts them.
        FocusTimer.Stop()

        LoadTimer = New System.Windows.Threading.DispatcherTimer With {
            .Interval = TimeSpan.FromMilliseconds(100)
        }

        AddHandler LoadTimer.Tick, AddressOf LoadTimer_Tick
        LoadTimer.Stop()

        ' Runs during construction, so the saved or default geometry is in place before the window
        ' is first shown.
        RestoreWindowPosition()
    End Sub

    Public Sub FocusTimer_Tick(sender As Object, e As EventArgs)
        ' Any error while focusing is ignored, because this only changes focus.
        On Error Resume Next
        FocusTimer.Stop()
        btnClose.Focus()
    End Sub

    ''' <summary>
    ''' The Open button is for received files; a pasted image shows Cancel instead (see
    ''' CancelVisibility).
    ''' </summary>
    Public ReadOnly Property OpenVisibility() As System.Windows.Visibility
        Get
            If (Not blnPasted) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed

            End If
        End Get
    End Property

    Public ReadOnly Property CancelVisibility() As System.Windows.Visibility
        Get
            If (blnPasted) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed

            End If
        End Get
    End Property

    ''' <summary>
    ''' The image panel is the default mode: ShowImage and ShowPastedImage clear all three document
    ''' flags.
    ''' </summary>
    Public ReadOnly Property ImageVisibility() As System.Windows.Visibility
        Get
            If (Not blnIsPDF And Not blnIsDoc And Not blnIsFlowDoc) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Hidden once loading fails, so DocumentErrorVisibility can take its place.
    ''' </summary>
    Public ReadOnly Property DocumentVisibility() As System.Windows.Visibility
        Get
            If (blnIsDoc And Not blnIsDocError) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Office documents are rendered edge to edge; images, PDFs and flow documents get a margin of
    ''' 10.
    ''' </summary>
    Public ReadOnly Property PageMargin() As System.Windows.Thickness
        Get
            If (blnIsDoc) Then
                Return New System.Windows.Thickness(0)
            Else
                Return New System.Windows.Thickness(10)
            End If
        End Get
    End Property


    Public ReadOnly Property FlowDocumentVisibility() As System.Windows.Visibility
        Get
            If (blnIsFlowDoc) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property DocumentLoadingVisibility() As System.Windows.Visibility
        Get
            If (blnIsDocLoading) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property DocumentErrorVisibility() As System.Windows.Visibility
        Get
            If (blnIsDocError) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property PDFVisibility() As System.Windows.Visibility
        Get
            If (blnIsPDF) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tag holds the file name, a tab, then the URL; the mode flags are reset first so a previous
    ''' PDF or document panel is hidden.
    ''' </summary>
    Public Sub ShowImage(ByVal Tag As String)
        Try
            blnPasted = False
            blnIsPDF = False
            blnIsDocError = False
            blnIsFlowDoc = False
            blnIsDoc = False
            blnIsDocLoading = False
            btnClose.Content = TextString("lblClose", "Close") '"Close"
            ' For "photo.png", a tab, then a URL, intTab is 9: Mid(Tag, 1, 9) gives "photo.png"
            ' and Mid(Tag, 11) starts just after the tab. A tag with no tab (-1) or a leading tab
            ' (0) shows nothing new.
            Dim intTab As Integer = Tag.IndexOf(vbTab)
            If intTab > 0 Then
                strFileName = Mid(Tag, 1, intTab)
                strURL = Mid(Tag, intTab + 2)

                Dim img As Image = GetImageFromURL(strURL)
                ' GetImageFromURL returns Nothing on failure, and then the previous image stays in
                ' BorderImage.
                If Not img Is Nothing Then
                    BorderImage.Child = img
                End If
                FocusTimer.Start()
                ' An empty property name tells WPF that every property changed, so all visibility
                ' bindings refresh at once.
                FirePropertyChanged("")
            End If
        Catch
            SystemError("ChatLineImageViewControl.ShowImage")
        End Try
    End Sub
    ''' <summary>
    ''' Returns True even when the image cannot be decoded, because GetImageFromURL handles that
    ''' failure itself; False means something else threw.
    ''' </summary>
    Public Function ShowPastedImage(ByVal FileName As String) As Boolean
        Try
            blnPasted = True
            blnIsPDF = False
            blnIsDoc = False
            blnIsDocError = False
            blnIsFlowDoc = False
            blnIsDocLoading = False
            ' With blnPasted set, BtnClose_Click routes this Send button to SendFile.
            btnClose.Content = TextString("lblSend", "Send")

            strFileName = FileName

            Dim img As Image = GetImageFromURL(FileName)
            If Not img Is Nothing Then
                BorderImage.Child = img
            End If
            FocusTimer.Start()
            FirePropertyChanged("")
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Task from EnsureCoreWebView2Async, started in the Initialized handler; ShowPDF waits on it
    ''' before it sets the viewer's Source.
    ''' </summary>
    Public PDFViewerLoaded As Task
    Public Function ShowPDF(ByVal URL As String, ByVal FileName As String) As Boolean
        Try
            ' The flag is joined with "&", so it goes after an existing query string. The stored
            ' strURL keeps it, and DownloadFile strips it again.
            URL = URL + "&view=true"
            blnIsPDF = True
            blnIsDoc = False
            blnIsDocError = False
            blnIsFlowDoc = False
            blnIsDocLoading = False
            blnPasted = False
            strURL = URL
            strFileName = FileName
            btnClose.Content = TextString("lblClose", "Close")

            FirePropertyChanged("")

            ' The continuation can run on a pool thread, so Source is set through the application
            ' dispatcher; if the web view is already initialised it runs at once.
            PDFViewerLoaded.ContinueWith(
                Sub(task)
                    Dim Dis As Windows.Threading.Dispatcher = System.Windows.Application.Current.Dispatcher
                    Dis.BeginInvoke(
                        Sub()
                            PDFViewer.Source = New Uri(URL)
                        End Sub)
                End Sub
             )

            FocusTimer.Start()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only sets the mode and clears the viewer; the download and conversion happen in
    ''' LoadTimer_Tick on the next timer tick.
    ''' </summary>
    Public Function ShowDocument(ByVal URL As String, ByVal FileName As String) As Boolean
        Try
            blnIsDoc = True
            blnIsDocLoading = True
            blnIsDocError = False
            blnIsPDF = False
            blnIsFlowDoc = False
            blnPasted = False
            strURL = URL
            strFileName = FileName
            strExt = strFileName

            ' "report.Final.DOCX" gives intDot 12, and Mid from 14 gives "DOCX", lower-cased to
            ' "docx". With no dot (-1) or only a leading dot (0), the whole name is kept and
            ' matches no loader.
            Dim intDot As Integer = strExt.LastIndexOf(".")
            If intDot > 0 Then
                strExt = Mid(strExt, intDot + 2).ToLower
            End If
            ' Text, XML and Markdown switch to the flow-document viewer; every other extension
            ' stays with the XPS viewer.
            Select Case strExt
                Case "txt", "xml", "md"
                    blnIsDoc = False
                    blnIsFlowDoc = True
            End Select

            btnClose.Content = TextString("lblClose", "Close")

            ' Clears the previous document so it is not shown under the loading indicator.
            DocViewer.Document = Nothing

            FirePropertyChanged("")
            LoadTimer.Start()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs once per ShowDocument call, because the first line stops the timer.
    ''' </summary>
    Public Sub LoadTimer_Tick(ByVal sender As Object, e As EventArgs)
        Try
            LoadTimer.Stop()
            Dim strFinalURL As String = strURL

            ' The flag is appended only once, even if strURL already carries it.
            If Not strFinalURL.Contains("&isop=true") Then
                strFinalURL = strFinalURL + "&isop=true"
            End If

            Dim ms As New MemoryStream
            ' The server object downloads into the memory stream; if it returns False, the error
            ' panel is shown.
            If WhosOnClientCore.Globals.ThisServer.DownloadFile(strFinalURL, ms) Then

                ' An extension not listed here downloads but sets no content and no error, which
                ' leaves the XPS viewer empty.
                Select Case strExt
                    Case "xlsx", "xls", "csv"
                        ' The licence key is set before each spreadsheet load.
                        SpreadsheetInfo.SetLicense("GEMBOX-SPREADSHEET-LICENSE-KEY")
                        Dim blnXLS As Boolean
                        Dim blnCSV As Boolean
                        If strExt = "csv" Then
                            blnCSV = True
                        End If
                        If strExt = "xls" Then
                            blnXLS = True
                        End If
                        Dim doc As System.Windows.Xps.Packaging.XpsDocument = LoadExcelDocument(ms, blnXLS, blnCSV)
                        If Not doc Is Nothing Then
                            DocViewer.Document = doc.GetFixedDocumentSequence()
                        Else
                            blnIsDocError = True
                        End If
                    Case "docx", "rtf"
                        GemBox.Document.ComponentInfo.SetLicense("GEMBOX-DOCUMENT-LICENSE-KEY")
                        Dim doc As System.Windows.Xps.Packaging.XpsDocument = LoadWordDocument(ms)
                        If Not doc Is Nothing Then
                            DocViewer.Document = doc.GetFixedDocumentSequence()
                        Else
                            blnIsDocError = True
                        End If
                    Case "txt", "xml"
                        ' Decoded as UTF-8 and shown as one monospaced paragraph with no
                        ' formatting.
                        Dim DocText As String = System.Text.Encoding.UTF8.GetString(ms.ToArray)

                        Dim para0 As New System.Windows.Documents.Paragraph
                        para0.FontFamily = New System.Windows.Media.FontFamily("Consolas")
                        para0.Inlines.Add(DocText)

                        ' Create a FlowDocument and pass the Paragraph to its constructor 
                        Dim flowDoc As New FlowDocument(para0)

                        ' Add the FlowDocument to the Document property of the FlowDocumentReader 
                        FlowDocViewer.Document = flowDoc
                    Case "md"
                        Dim DocText As String = System.Text.Encoding.UTF8.GetString(ms.ToArray)
                        ' If the Markdown conversion throws, the raw text is shown the same way as
                        ' a .txt file.
                        Try
                            Dim flowDoc As FlowDocument = Markdown.ToFlowDocument(DocText, MarkDigPipeline())
                            FlowDocViewer.Document = flowDoc
                        Catch
                            Dim para0 As New System.Windows.Documents.Paragraph
                            para0.FontFamily = New System.Windows.Media.FontFamily("Consolas")
                            para0.Inlines.Add(DocText)

                            ' Create a FlowDocument and pass the Paragraph to its constructor 
                            Dim flowDoc As New FlowDocument(para0)

                            ' Add the FlowDocument to the Document property of the FlowDocumentReader 
                            FlowDocViewer.Document = flowDoc
                        End Try

                End Select
            Else
                blnIsDocError = True
            End If



            ' Focus moves back to the close button once the content is set.
            FocusTimer.Start()
            blnIsDocLoading = False
            ' Only the loading and error state changed here, so just the three affected properties
            ' are raised.
            FirePropertyChanged("DocumentLoadingVisibility")
            FirePropertyChanged("DocumentErrorVisibility")
            FirePropertyChanged("DocumentVisibility")

        Catch
            ' Any failure still clears the loading indicator, so the window never stays stuck on
            ' it.
            blnIsDocError = True
            blnIsDocLoading = False
            FirePropertyChanged("DocumentLoadingVisibility")
            FirePropertyChanged("DocumentErrorVisibility")
        End Try
    End Sub

    ''' <summary>
    ''' Loads a Word or RTF stream and converts it to XPS, retrying in a loop. A failure with
    ''' exactly the message "File contains corrupted data." is taken as a password request, and the
    ''' answer is set on the DOCX options. Any other error, or cancelling the dialog, ends the loop,
    ''' and Nothing is returned.
    ''' </summary>
    Private Function LoadWordDocument(ByVal MS As MemoryStream) As System.Windows.Xps.Packaging.XpsDocument
        Try
            Dim xpsDoc As System.Windows.Xps.Packaging.XpsDocument = Nothing
            Dim blnCancel As Boolean
            Dim lo As New DocxLoadOptions
            Do
                Try
                    ' Rewinds the stream on each attempt, because a failed load may have read part
                    ' of it.
                    MS.Position = 0
                    xpsDoc = DocumentModel.Load(MS, If(strExt = "rtf", GemBox.Document.LoadOptions.RtfDefault, lo)).ConvertToXpsDocument(GemBox.Document.SaveOptions.XpsDefault)
                Catch
                    ' This test depends on the exact text of the library's error message.
                    If Err.Description = "File contains corrupted data." Then
                        Dim PWD As New InputBox
                        PWD.Owner = ApplicationMainWindow
                        PWD.Setup("Please enter password", "Cannot open", True, "")
                        If PWD.ShowDialog Then
                            lo.Password = PWD.Answer
                        Else
                            blnCancel = True
                        End If
                    Else
                        blnCancel = True
                    End If
                End Try
            Loop While xpsDoc Is Nothing And Not blnCancel
            Return xpsDoc
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Spreadsheet version of LoadWordDocument: CSV wins if both flags are set, then XLS, else
    ''' XLSX. Only the XLSX path asks for a password; other failures end the loop with Nothing.
    ''' </summary>
    Private Function LoadExcelDocument(ByVal MS As MemoryStream, Optional ByVal Xls As Boolean = False, Optional ByVal CSV As Boolean = False) As System.Windows.Xps.Packaging.XpsDocument
        Try
            Dim xpsDoc As System.Windows.Xps.Packaging.XpsDocument = Nothing
            Dim ef As ExcelFile
            Dim blnCancel As Boolean
            Dim loXlsx As New XlsxLoadOptions
            Dim loXls As New XlsLoadOptions
            Do
                Try
                    ' Rewinds the stream before each attempt, including the retry with a password.
                    MS.Position = 0
                    If CSV = True Then
                        ef = ExcelFile.Load(MS, GemBox.Spreadsheet.LoadOptions.CsvDefault)
                    ElseIf Xls = False Then
                        ef = ExcelFile.Load(MS, loXlsx)
                    Else
                        ef = ExcelFile.Load(MS, loXls)
                    End If
                    xpsDoc = ef.ConvertToXpsDocument(GemBox.Spreadsheet.SaveOptions.XpsDefault)
                Catch
                    If Err.Description = "File contains corrupted data." And CSV = False And Xls = False Then
                        Dim PWD As New InputBox
                        PWD.Owner = ApplicationMainWindow
                        PWD.Setup("Please enter password", "Cannot open", True, "")
                        If PWD.ShowDialog Then
                            loXlsx.Password = PWD.Answer
                        Else
                            blnCancel = True
                        End If
                    Else
                        blnCancel = True
                    End If
                End Try
            Loop While xpsDoc Is Nothing And Not blnCancel
            Return xpsDoc
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Drops both document references so their content can be released, then hides the window so it
    ''' can be shown again.
    ''' </summary>
    Public Sub CloseWindow()
        On Error Resume Next
        DocViewer.Document = Nothing
        FlowDocViewer.Document = Nothing
        SaveWindowPosition()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Saves the geometry, then hands the pasted file back to the chat control for sending.
    ''' </summary>
    Private Sub SendFile()
        On Error Resume Next
        SaveWindowPosition()
        If (blnPasted) Then
            If Not ThisChatWindow Is Nothing Then
                ThisChatWindow.PasteImageConfirmed(strFileName)
            End If
        End If
        Me.Hide()
    End Sub


    ''' <summary>
    ''' With the OnLoad cache option, the whole image is read in EndInit, so decode errors surface
    ''' here and become Nothing. RelativeOrAbsolute accepts both local file paths (pasted images)
    ''' and web URLs.
    ''' </summary>
    Private Function GetImageFromURL(ByVal URL As String) As Image
        Try
            Dim src As New BitmapImage
            src.BeginInit()
            src.UriSource = New Uri(URL, UriKind.RelativeOrAbsolute)
            src.CacheOption = BitmapCacheOption.OnLoad
            src.EndInit()
            Dim img As New Image With {
                .Source = src,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
                .VerticalAlignment = System.Windows.VerticalAlignment.Center
            }
            Return img
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub BtnOpen_Click(sender As Object, e As RoutedEventArgs)
        DownloadFile()
    End Sub

    ''' <summary>
    ''' The same button closes a received file or sends a pasted one, depending on blnPasted.
    ''' </summary>
    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        If (blnPasted) Then
            SendFile()
        Else
            CloseWindow()
        End If
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        CloseWindow()
    End Sub


    Private Sub BtnBrowse_Click(sender As Object, e As RoutedEventArgs)
        LaunchFile()
    End Sub

    ''' <summary>
    ''' For a document.aspx link, the text after the first "=" is taken as the hashed file name. For
    ''' example, "…/document.aspx?f=abc&amp;isop=true&amp;view=true" gives
    ''' "abc&amp;isop=true&amp;view=true". The isop flag is removed and kept, the view flag is
    ''' dropped, and the document is requested as "abc&amp;isop=true".
    ''' </summary>
    Private Sub DownloadFile()
        Try
            If strURL.IndexOf("/document.aspx?f=") <> -1 Then
                Dim strHashedFile As String = ""
                Dim intEquals As Integer = strURL.IndexOf("=")
                Dim strIsOp As String = ""
                If intEquals > 0 Then
                    strHashedFile = Mid(strURL, intEquals + 2)
                End If
                If strHashedFile.Contains("&isop=true") Then
                    strIsOp = "&isop=true"
                    strHashedFile = Replace(strHashedFile, "&isop=true", "", 1, -1, CompareMethod.Text)
                End If
                strHashedFile = strHashedFile.Replace("&view=true", "")
                Dim clsDoc As WhosOnClientCore.clsUserUploadedFile = WhosOnClientCore.Globals.ThisServer.UserUploadedFiles.DocumentFromHashedFileName(strHashedFile)
                ' A document not known locally triggers an info request to the server.
                If clsDoc Is Nothing Then
                    WhosOnClientCore.Globals.ThisServer.DocumentGetInfo(strHashedFile & strIsOp)
                End If
                If clsDoc Is Nothing Then
                    Return
                End If
                WhosOnClientCore.Globals.ThisServer.DocumentGet(strHashedFile & strIsOp)
            ElseIf IsWebUrl(strURL) Then
                Process.Start(strURL)
            End If

        Catch
            SystemError("ChatLineImageViewControl.LinkClicked")
        End Try
    End Sub


    Private Sub LaunchFile()
        Try
            If IsWebUrl(strURL) Then
                Process.Start(strURL)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True only for absolute http or https URIs, so Process.Start is never given a local path or
    ''' any other scheme.
    ''' </summary>
    Private Shared Function IsWebUrl(ByVal URL As String) As Boolean
        Dim parsed As Uri = Nothing
        If Not Uri.TryCreate(URL, UriKind.Absolute, parsed) Then
            Return False
        End If
        Return parsed.Scheme = Uri.UriSchemeHttp OrElse parsed.Scheme = Uri.UriSchemeHttps
    End Function
    ''' <summary>
    ''' Exceptions thrown by binding handlers are ignored here.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            CloseWindow()
        Catch
        End Try
    End Sub

    Private Sub TitleBar_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TitleBar.MouseDown
        On Error Resume Next
        ' Only the left button drags or toggles the maximised state.
        If e.ChangedButton = Input.MouseButton.Left Then
            ' user is dragging
            If (e.ClickCount = 2) Then
                'user is double-clicking
                If Me.WindowState = WindowState.Maximized Then
                    Me.WindowState = WindowState.Normal
                Else
                    Me.WindowState = WindowState.Maximized
                End If
            Else
                'we want the user to be able to drag the window from any pixel of the title bar
                'to do that, we must handle the mouse down event of the title bar and
                'allow user to drag the window
                Me.DragMove() 'this is a method inherited from Window that does what we need
                ' Marks the geometry as changed so that SaveWindowPosition stores it when the
                ' window is hidden.
                _WindowMoved = True
            End If
        End If
    End Sub

    Private Sub ChatLineImageViewControl_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then
            CloseWindow()
        End If
    End Sub


    Private Sub CloseCmdExecuted(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        CloseWindow()
    End Sub

    Private Sub SaveCmdExecuted(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        DownloadFile()
    End Sub

    Private Sub RestoreWindowPosition()
        On Error Resume Next
        ' Zero for both height and width means nothing was saved. The default is the main window
        ' inset by 48 on each side: a 1000 by 800 main window at (100, 50) gives top 98, left 148,
        ' height 704 and width 904.
        If ImageViewWindowHeight = 0 And ImageViewWindowWidth = 0 Then
            ImageViewWindowTop = ApplicationMainWindow.Top + 48
            ImageViewWindowLeft = ApplicationMainWindow.Left + 48
            ImageViewWindowHeight = ApplicationMainWindow.Height - 96
            ImageViewWindowWidth = ApplicationMainWindow.Width - 96
        End If

        _WindowTop = ImageViewWindowTop
        _WindowLeft = ImageViewWindowLeft
        _WindowHeight = ImageViewWindowHeight
        _WindowWidth = ImageViewWindowWidth
        If _WindowLeft < 0 Then _WindowLeft = 0

        ' The size is clamped first so that MoveIntoView positions the window using the clamped
        ' size.
        SizeToFit()
        MoveIntoView()

        Me.Top = _WindowTop
        Me.Left = _WindowLeft
        Me.Height = _WindowHeight
        Me.Width = _WindowWidth
        _WindowLoaded = True
    End Sub


    ''' <summary>
    ''' Caps the working height and width at the virtual screen size.
    ''' </summary>
    Public Sub SizeToFit()
        On Error Resume Next
        If _WindowHeight > SystemParameters.VirtualScreenHeight Then
            _WindowHeight = SystemParameters.VirtualScreenHeight
        End If
        If _WindowWidth > SystemParameters.VirtualScreenWidth Then
            _WindowWidth = SystemParameters.VirtualScreenWidth
        End If
    End Sub

    ''' <summary>
    ''' Returns True if any edge was moved. Bottom and right overflow are fixed first, then negative
    ''' values are clamped to 0. For example, top 900 with height 400 on a 1080-high virtual screen
    ''' becomes top 680.
    ''' </summary>
    Public Function MoveIntoView() As Boolean
        On Error Resume Next
        If _WindowTop + _WindowHeight > SystemParameters.VirtualScreenHeight Then
            _WindowTop = SystemParameters.VirtualScreenHeight - _WindowHeight
            MoveIntoView = True
        End If
        If _WindowLeft + _WindowWidth > SystemParameters.VirtualScreenWidth Then
            _WindowLeft = SystemParameters.VirtualScreenWidth - _WindowWidth
            MoveIntoView = True
        End If
        If _WindowTop < 0 Then
            _WindowTop = 0
            MoveIntoView = True
        End If
        If _WindowLeft < 0 Then
            _WindowLeft = 0
            MoveIntoView = True
        End If
    End Function

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Ignores size changes until RestoreWindowPosition has applied the restored rectangle.
        If _WindowLoaded Then
            _WindowMoved = True
        End If
    End Sub

    ''' <summary>
    ''' Geometry is stored only after a user move or resize, and only in the Normal state, so
    ''' maximised bounds are never saved.
    ''' </summary>
    Private Sub SaveWindowPosition() ' and size
        If _WindowMoved Then
            If Me.WindowState = WindowState.Normal Then
                ImageViewWindowHeight = Me.Height
                ImageViewWindowLeft = Me.Left
                ImageViewWindowTop = Me.Top
                ImageViewWindowWidth = Me.Width
            End If
        End If
    End Sub

    Private Sub FinishPDFViewerLoad()


    End Sub

    Private Sub ChatLineImageViewControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub ChatLineImageViewControl_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Web view initialisation starts once, when the window is initialised, using the shared
        ' WebView2Environment; ShowPDF waits on the same task.
        PDFViewerLoaded = PDFViewer.EnsureCoreWebView2Async(WebView2Environment)
        PDFViewerLoaded.ContinueWith(
            Sub()
                ' load and initialize the screen within a ui context
                Application.Current.Dispatcher.BeginInvoke(
                    Sub()
                        FinishPDFViewerLoad()
                    End Sub)
            End Sub
        )

    End Sub
End Class
