' Holds the details of one uploaded file as a bindable row for a list view. Plain properties store
' the name, hashed name, dates, uploader fields, size and flags. Read-only properties derive
' display values from those fields when read: the name with its size, an icon key from the
' extension, a short date, an uploader label and a pin visibility. Within the class, only the
' Pinned setter raises PropertyChanged, so a bound view sees other changes only when it reads the
' object again. Derived values read the fields at call time, so their inputs can be set in any
' order.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows
Public Class clsUploadedFileListView
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' These start as empty strings so the Length checks in UploadedBy and UserFullName work before
    ''' any setter has run.
    ''' </summary>
    Private strFileName As String = ""
    Private strHashedFileName As String = ""
    Private strDateUploaded As String = ""
    Private strSiteName As String = ""
    Private strVisitorName As String = ""
    Private strUserName As String = ""
    Private strUserFullName As String = ""
    Private blnVisitorUploaded As Boolean
    Private strSize As String = ""
    Private strExt As String = ""
    Private dteCreatedDate As DateTime
    Private dteLastAccessedDate As DateTime
    Private blnIsSelected As Boolean
    Private blnIsVisible As Boolean
    Private intSize As Integer
    Private blnPinned As Boolean

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The empty Catch swallows any exception thrown by a handler, so the setter that called this
    ''' method still finishes.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)

        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch

        End Try

    End Sub

    Public Property FileName As String
        Get
            Return strFileName
        End Get
        Set(value As String)
            strFileName = value
        End Set
    End Property

    ''' <summary>
    ''' For example, FileName "report.docx" with FileSize "12 KB" gives "report.docx (12 KB)", and
    ''' with no size set it gives "report.docx ()".
    ''' </summary>
    Public ReadOnly Property FileNameAndSize As String
        Get
            Return strFileName & " (" & strSize & ")"
        End Get
    End Property

    Public Property Extension As String
        Get
            Return strExt
        End Get
        Set(value As String)
            ' The value is lowercased so that FileTypeIcon can match its lowercase case labels,
            ' and "PDF" maps to the PDF icon.
            strExt = value.ToLower
        End Set
    End Property

    ''' <summary>
    ''' The case labels have no leading dot, so ".pdf" falls through to "FileOutline", as do an
    ''' empty extension and any extension not in a list.
    ''' </summary>
    Public ReadOnly Property FileTypeIcon As String
        Get
            Select Case strExt
                Case "docx", "doc"
                    Return "FileWordOutline"
                Case "xlsx", "xls", "xlsm"
                    Return "FileExcelOutline"
                Case "pptx", "ppt", "pps", "pptm", "ppsx", "ppsm", "sldx"
                    Return "FilePowerpointOutline"
                Case "pdf"
                    Return "FilePdfOutline"
                Case "txt", "text", "css", "log"
                    Return "FileTextOutline"
                Case "zip", "7z", "arc", "cab", "lzh", "zipx", "rar", "uu", "uue", "z", "iso"
                    Return "FileArchiveOutline"
                Case "bmp", "jpeg", "jpg", "png", "tiff", "ico", "gif"
                    Return "PictureOutline"
                Case Else
                    Return "FileOutline"
            End Select
        End Get
    End Property

    Public Property HashedFileName As String
        Get
            Return strHashedFileName
        End Get
        Set(value As String)
            strHashedFileName = value
        End Set
    End Property

    ''' <summary>
    ''' This returns the same field as HashedFileName.
    ''' </summary>
    Public ReadOnly Property TagValue As String
        Get
            Return strHashedFileName
        End Get
    End Property

    Public Property DateUploaded As String
        Get
            Return strDateUploaded
        End Get
        Set(value As String)
            strDateUploaded = value
        End Set
    End Property

    Public Property LastAccessed As DateTime
        Get
            Return dteLastAccessedDate
        End Get
        Set(value As DateTime)
            dteLastAccessedDate = value
        End Set
    End Property

    Public ReadOnly Property DateLastAccessed As String
        Get
            ' The date is formatted with the current culture's short date pattern, and an unset
            ' field gives DateTime.MinValue in that format.
            Return dteLastAccessedDate.ToShortDateString
        End Get
    End Property

    Public Property DateCreated As DateTime
        Get
            Return dteCreatedDate
        End Get
        Set(value As DateTime)
            dteCreatedDate = value
        End Set
    End Property


    Public Property SiteName As String
        Get
            Return strSiteName
        End Get
        Set(value As String)
            strSiteName = value
        End Set
    End Property

    ''' <summary>
    ''' For a visitor upload, visitor name A and site name S give "A (S)", or just "A" when the site
    ''' is empty. Otherwise the full name is used when set, or else the user name.
    ''' </summary>
    Public ReadOnly Property UploadedBy As String
        Get
            If blnVisitorUploaded Then
                If strSiteName.Length > 0 Then
                    Return strVisitorName & " (" & strSiteName & ")"
                End If
                Return strVisitorName
            Else
                If strUserFullName.Length > 0 Then
                    Return strUserFullName
                End If
                Return strUserName
            End If
        End Get
    End Property

    Public Property UserName As String
        Get
            Return strUserName
        End Get
        Set(value As String)
            strUserName = value
        End Set
    End Property

    ''' <summary>
    ''' The getter falls back to UserName when no full name is set, but the field itself stays
    ''' empty, and UploadedBy tests that field directly.
    ''' </summary>
    Public Property UserFullName As String
        Get
            If strUserFullName.Length = 0 Then
                Return strUserName
            End If
            Return strUserFullName
        End Get
        Set(value As String)
            strUserFullName = value
        End Set
    End Property

    Public Property VisitorName As String
        Get
            Return strVisitorName
        End Get
        Set(value As String)
            strVisitorName = value
        End Set
    End Property

    Public Property FileSize As String
        Get
            Return strSize
        End Get
        Set(value As String)
            strSize = value
        End Set
    End Property

    Public Property Size As Integer
        Get
            Return intSize
        End Get
        Set(value As Integer)
            intSize = value
        End Set
    End Property

    Public Property Pinned As Boolean
        Get
            Return blnPinned
        End Get
        Set(value As Boolean)
            ' The equality guard means setting the same value raises nothing. The event names
            ' PinnedVisibility because that is the derived value a bound element reads.
            If value <> blnPinned Then
                blnPinned = value
                FirePropertyChanged("PinnedVisibility")
            End If
        End Set
    End Property

    Public ReadOnly Property PinnedVisibility As Visibility
        Get
            If blnPinned Then
                Return Visibility.Visible
            End If
            ' Collapsed rather than Hidden, so an unpinned marker takes no layout space.
            Return Visibility.Collapsed
        End Get
    End Property

    Public Property VisitorUploaded As Boolean
        Get
            Return blnVisitorUploaded
        End Get
        Set(value As Boolean)
            blnVisitorUploaded = value
        End Set
    End Property

    Public Property Selected As Boolean
        Get
            Return blnIsSelected
        End Get
        Set(value As Boolean)
            ' The value is stored only when it differs, and no change event is raised, so a bound
            ' view is not told of the change.
            If value <> blnIsSelected Then
                blnIsSelected = value
            End If
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return blnIsVisible
        End Get
        Set(value As Boolean)
            ' As with Selected, only a changed value is stored and no notification is sent.
            If value <> blnIsVisible Then
                blnIsVisible = value
            End If
        End Set
    End Property


End Class
