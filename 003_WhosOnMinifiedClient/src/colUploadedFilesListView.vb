' Fills a bindable list of uploaded files for display, optionally narrowed to what a given chat
' may see, and tracks one selected entry. Update clears the list and walks the server's uploaded
' files. It filters by who uploaded each file, by the current SearchText and by site, then copies
' each file's details into a new row item. A file whose hashed name matches the one passed in is
' marked as the selection. UpdateOldStyle instead appends plain file names from a site's own list.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports WhosOnClientCore

Public Class colUploadedFilesListView
    Inherits System.Collections.ObjectModel.ObservableCollection(Of clsUploadedFileListView)

    Private SelectedItem As clsUploadedFileListView
    Private strSearchText As String = ""

    Public Property SelectedFile As clsUploadedFileListView
        Get
            Return SelectedItem
        End Get
        Set(value As clsUploadedFileListView)
            SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' Linear search by hashed name that returns the first match, or Nothing when there is none or
    ''' the search fails.
    ''' </summary>
    Default Public ReadOnly Property FileForHashedFileName(HashedFileName As String) As clsUploadedFileListView
        Get
            Try
                For Each File In Me
                    If File.HashedFileName = HashedFileName Then Return File
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Set this before calling Update; an empty value lets every file through the search filter.
    ''' </summary>
    Public Property SearchText As String
        Get
            Return strSearchText
        End Get
        Set(value As String)
            strSearchText = value
        End Set
    End Property

    Public Sub Update(WhosOn As WhosOnClientCore.clsServer, Optional ThisChattingVisitor As clsChattingVisitor = Nothing, Optional SelectedHashedFileName As String = "")
        Try
            ' The selection is reset with the list, so a stale item from the previous fill is
            ' never kept as the selected one.
            Me.Clear()
            SelectedFile = Nothing

            For Each File As clsUserUploadedFile In WhosOn.UserUploadedFiles.List
                ' Files uploaded by visitors are only listed when no chatting visitor is given.
                ' Every file must also match SearchText unless SearchText is empty.
                If (Not File.UploadedByVisitor Or ThisChattingVisitor Is Nothing) AndAlso (SearchText.Length = 0 Or File.Contains(SearchText)) Then
                    Dim blnOkToAdd As Boolean = True
                    Dim ThisSite As WhosOnClientCore.clsSite
                    ' Only files with a site key above 0 have a site to look up and are subject to
                    ' the per-site filter. Files with key 0 are listed for every chat.
                    If File.SiteKey > 0 Then
                        ThisSite = WhosOn.Sites(File.SiteKey.ToString())
                        If Not ThisChattingVisitor Is Nothing Then
                            ' For a visitor chat with a known site, a file from a different site
                            ' is left out. Operator-to-operator chats see files from all sites.
                            If Not ThisChattingVisitor.IsOtherOperator Then
                                If ThisChattingVisitor.Site IsNot Nothing AndAlso ThisChattingVisitor.Site.SiteKey <> File.SiteKey.ToString Then blnOkToAdd = False
                            End If
                        End If
                    Else
                        ThisSite = Nothing
                    End If

                    If blnOkToAdd Then
                        Dim ListItem As New clsUploadedFileListView
                        ListItem.FileName = File.FileName
                        ListItem.Extension = File.Extension
                        ListItem.HashedFileName = File.HashedFileName
                        ListItem.UserName = File.UploadedByUser
                        ' The full name is filled only when the uploader's username resolves to a
                        ' known user.
                        If ListItem.UserName.Length > 0 Then
                            Dim user As clsUser = WhosOn.Users.UserForUsername(ListItem.UserName)
                            If user IsNot Nothing Then ListItem.UserFullName = user.FullName
                        End If
                        ListItem.VisitorUploaded = File.UploadedByVisitor
                        If ListItem.VisitorUploaded Then ListItem.VisitorName = File.UploadedByVisitorName
                        ListItem.FileSize = File.SizeString
                        ListItem.Size = File.Size
                        ListItem.DateUploaded = File.Dated.ToShortDateString
                        ListItem.DateCreated = File.Dated
                        ListItem.LastAccessed = File.LastAccessed
                        ListItem.Pinned = File.Pinned
                        ListItem.Selected = False
                        If Not ThisSite Is Nothing Then ListItem.SiteName = ThisSite.SiteName
                        Me.Add(ListItem)
                        ' Only the first row matching SelectedHashedFileName is selected; later
                        ' duplicates stay unselected.
                        If SelectedItem Is Nothing Then
                            If SelectedHashedFileName.Length > 0 Then
                                If SelectedHashedFileName = ListItem.HashedFileName Then
                                    SelectedItem = ListItem
                                    ListItem.Selected = True
                                End If
                            End If
                        End If
                    End If

                End If
            Next
        Catch
            SystemError("colUploadedFilesListView.Update", "")
        End Try
    End Sub

    Public Sub UpdateOldStyle(ThisSite As WhosOnClientCore.clsSite)
        Try
            ' Does not clear the list first, so each call appends the site's file names, and only
            ' the name is set on each row.
            For Each File As String In ThisSite.UploadedFiles
                Dim ListItem As New clsUploadedFileListView
                ListItem.FileName = File
                Me.Add(ListItem)
            Next
        Catch
            SystemError("colUploadedFilesListView.UpdateOldStyle", "")
        End Try
    End Sub

End Class
