' Another operator who is connected to the server (clsServer.ConnectedUsers).
Public Class clsConnectedUser
    ''' <summary>The operator's connection number: the key in ConnectedUsers and of operator chats ("^" and the number).</summary>
    Public Property Connection As Integer
    ''' <summary>Login name, as in ConnectedUserFromUserName and the ConnectedUserRemoved event.</summary>
    Public Property UserName As String = ""
    Public Property FullName As String = ""
    ''' <summary>A clsServer.opStatus value.</summary>
    Public Property Status As Integer = clsServer.opStatus.Offline
    ''' <summary>The operator's own status message, "" when none.</summary>
    Public Property StatusDescription As String = ""
    Public Property UserGroup As String = ""
    Public Property Department As String = ""
    ''' <summary>Comma-separated IDs of the operator's skills (in clsServer.UserSkills).</summary>
    Public Property SkillIDs As String = ""
    Public Property CurrentChatsCount As Integer
    Public Property IsTyping As Boolean
    Public Property Rights As New clsUserRights
    ''' <summary>The account of this operator in clsServer.Users, Nothing until known.</summary>
    Public Property User As clsUser

    ''' <summary>The display text of Status, from the TextStrings.</summary>
    Public ReadOnly Property StatusText As String
        Get
            Return StatusTextFor(Status)
        End Get
    End Property

    ''' <summary>Department and skill names, comma-separated.</summary>
    Public ReadOnly Property DepartmentAndSkills As String
        Get
            Return Globals.DepartmentAndSkillNames(Department, SkillIDs)
        End Get
    End Property

    ''' <summary>Search match (case-insensitive) on the name and, when IncludeDepartmentAndSkills, on the department and skills.</summary>
    Public Function Contains(ByVal Text As String, ByVal IncludeDepartmentAndSkills As Boolean) As Boolean
        If String.IsNullOrEmpty(Text) Then Return True
        If TextContains(FullName, Text) OrElse TextContains(UserName, Text) Then Return True
        Return IncludeDepartmentAndSkills AndAlso TextContains(DepartmentAndSkills, Text)
    End Function
End Class
