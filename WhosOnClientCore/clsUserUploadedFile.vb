' A document uploaded to the server by an operator or a visitor.
Public Class clsUserUploadedFile
    Public Property FileName As String = ""
    Public Property HashedFileName As String = ""
    Public Property Extension As String = ""
    Public Property URL As String = ""
    ''' <summary>0 = for every site.</summary>
    Public Property SiteKey As Integer
    Public Property Size As Integer
    Public Property Dated As Date
    Public Property LastAccessed As Date
    Public Property UploadedByUser As String = ""
    Public Property UploadedByVisitor As Boolean
    Public Property UploadedByVisitorName As String = ""
    Public Property Pinned As Boolean
    Public Property Contents As Byte()

    ''' <summary>The size for people, e.g. "820 bytes", "14.2 KB", "3.1 MB".</summary>
    Public ReadOnly Property SizeString As String
        Get
            If Size < 1024 Then Return Size.ToString & " bytes"
            If Size < 1024 * 1024 Then Return (Size / 1024).ToString("0.0") & " KB"
            Return (Size / (1024 * 1024)).ToString("0.0") & " MB"
        End Get
    End Property

    ''' <summary>The kinds the client can show in its previewer.</summary>
    Public ReadOnly Property CanPreview As Boolean
        Get
            Dim Ext = Extension.TrimStart("."c).ToLowerInvariant
            If Ext.Length = 0 Then Ext = IO.Path.GetExtension(FileName).TrimStart("."c).ToLowerInvariant
            Return {"pdf", "xlsx", "xls", "csv", "txt", "md", "xml", "docx", "rtf"}.Contains(Ext)
        End Get
    End Property

    ''' <summary>Search match on the file name and who uploaded it, ignoring case.</summary>
    Public Function Contains(Text As String) As Boolean
        Return {FileName, UploadedByUser, UploadedByVisitorName}.Any(Function(S) clsCannedResponse.HasText(S, Text))
    End Function
End Class
