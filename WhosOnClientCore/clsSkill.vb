' A skill operators have and chats can require; skills form a tree under one root (clsServer.UserSkills).
Public Class clsSkill
    Public Property ID As String = ""
    ''' <summary>ID of the parent skill, "" for a top-level skill.</summary>
    Public Property ParentID As String = ""
    Public Property Name As String = ""
    ''' <summary>True for the skill at the top of the tree, which the client shows as the tree's heading.</summary>
    Public Property IsRoot As Boolean
    Public Property UsersOnLine As Integer
    Public Property UsersConnected As Integer
    ''' <summary>Set by colUserSkills.Add when the parent is known.</summary>
    Public Property Parent As clsSkill
    Public ReadOnly Property Children As New List(Of clsSkill)
    ''' <summary>Client state: the skill has a node in the client's tree (reset by colUserSkills.ClearTree).</summary>
    Public Property NodeAdded As Boolean

    Public ReadOnly Property HasChildren As Boolean
        Get
            Return Children.Count > 0
        End Get
    End Property

    ''' <summary>Name with the online/connected counts, e.g. "Sales (2/3)".</summary>
    Public ReadOnly Property NameAndCounts As String
        Get
            Return Name & " (" & UsersOnLine.ToString & "/" & UsersConnected.ToString & ")"
        End Get
    End Property

    ''' <summary>Name with the counts spelled out, e.g. "Sales (2 Online, 3 Connected)".</summary>
    Public ReadOnly Property NameAndCountsDetailed As String
        Get
            Return Name & " (" & UsersOnLine.ToString & " " & Globals.TextStrings.StatusOnline & ", " &
                UsersConnected.ToString & " " & Globals.TextStrings.Connected & ")"
        End Get
    End Property

    ''' <summary>Search match on the name (case-insensitive); an empty text matches all.</summary>
    Public Function Contains(ByVal Text As String) As Boolean
        Return TextContains(Name, Text)
    End Function

    ''' <summary>Contains for this skill or any skill below it, so that a branch stays visible over a matching leaf.</summary>
    Public Function ContainsChildrenContains(ByVal Text As String) As Boolean
        Return Contains(Text) OrElse Children.Any(Function(C) C.ContainsChildrenContains(Text))
    End Function
End Class
