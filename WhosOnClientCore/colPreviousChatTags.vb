' The tags used by a day's previous chats, for the tag filter of the site view; the entry with Tag "" stands for untagged chats.
Public Class colPreviousChatTags
    Inherits List(Of clsPreviousChatTag)

    Default Public Overloads ReadOnly Property Item(Tag As String) As clsPreviousChatTag
        Get
            Return Me.Find(Function(T) T.Tag = Tag)
        End Get
    End Property

    Public ReadOnly Property CountTags As Integer
        Get
            Return Me.Count
        End Get
    End Property

    ''' <summary>The selected tag texts; [""] while the untagged entry is selected.</summary>
    Public ReadOnly Property SelectedTags As List(Of String)
        Get
            Return Me.Where(Function(T) T.IsSelected).Select(Function(T) T.Tag).ToList
        End Get
    End Property

    Public ReadOnly Property NoTagSelected As Boolean
        Get
            Dim NoTag = Item("")
            Return NoTag IsNot Nothing AndAlso NoTag.IsSelected
        End Get
    End Property

    ''' <summary>Recounts the tags of the chats of ForDate. Selections of tags still in use are kept; the list is sorted by tag.</summary>
    Public Sub Update(Chats As dctPreviousChats, ForDate As Date)
        Dim Selected = SelectedTags
        Clear()
        For Each P In Chats.ToListForDay(ForDate)
            Dim Tags = If(P.Tags, New List(Of String)).Where(Function(T) T.Length > 0).Distinct.ToList
            If Tags.Count = 0 Then Tags.Add("")
            For Each T In Tags
                Dim Entry = Item(T)
                If Entry Is Nothing Then
                    Entry = New clsPreviousChatTag With {.Tag = T, .IsSelected = Selected.Contains(T)}
                    Add(Entry)
                End If
                Entry.Count += 1
            Next
        Next
        Sort(Function(A, B) String.Compare(A.Tag, B.Tag, StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>Selecting "untagged" excludes every real tag.</summary>
    Public Sub SelectNoTags()
        For Each T In Me
            T.IsSelected = (T.Tag.Length = 0)
        Next
    End Sub

    Public Sub DeselectNoTags()
        Dim NoTag = Item("")
        If NoTag IsNot Nothing Then NoTag.IsSelected = False
    End Sub
End Class
