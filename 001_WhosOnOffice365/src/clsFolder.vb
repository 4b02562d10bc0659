' Node of a folder tree: each folder holds its child folders.
Option Explicit On

Public Class clsFolder
    Public ID As String = ""
    Public ParentID As String = ""
    Public DisplayName As String = ""
    Public SubFolders As New System.Collections.Generic.List(Of clsFolder)
End Class
