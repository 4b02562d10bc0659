' The operator's uploaded documents, with lookups by hashed name, file name and URL.
Public Class colUserUploadedFiles
    Private Const OperatorMarker As String = "&isop=true"

    Public Property List As New List(Of clsUserUploadedFile)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>The file with this hashed name; the operator marker "&amp;isop=true" that links carry is ignored.</summary>
    Public Function DocumentFromHashedFileName(HashedFileName As String) As clsUserUploadedFile
        If HashedFileName Is Nothing Then Return Nothing
        Dim Hash = Replace(HashedFileName, OperatorMarker, "", 1, -1, CompareMethod.Text).Trim
        If Hash.Length = 0 Then Return Nothing
        Return List.FirstOrDefault(Function(F) String.Equals(F.HashedFileName, Hash, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The newest file with this name (names repeat across uploads), ignoring case.</summary>
    Public Function DocumentFromFileName(FileName As String) As clsUserUploadedFile
        If FileName Is Nothing OrElse FileName.Length = 0 Then Return Nothing
        Return List.Where(Function(F) String.Equals(F.FileName, FileName, StringComparison.OrdinalIgnoreCase)).OrderByDescending(Function(F) F.Dated).FirstOrDefault
    End Function

    ''' <summary>The file at this URL; a ".../document.aspx?f=hash" link is also matched by its hash.</summary>
    Public Function DocumentFromURL(URL As String) As clsUserUploadedFile
        If URL Is Nothing OrElse URL.Length = 0 Then Return Nothing
        Dim Found = List.FirstOrDefault(Function(F) F.URL.Length > 0 AndAlso String.Equals(F.URL, URL, StringComparison.OrdinalIgnoreCase))
        If Found IsNot Nothing Then Return Found
        Dim At = URL.IndexOf("document.aspx?f=", StringComparison.OrdinalIgnoreCase)
        If At < 0 Then Return Nothing
        Return DocumentFromHashedFileName(URL.Substring(At + "document.aspx?f=".Length))
    End Function
End Class
