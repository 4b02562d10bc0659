' Tests of the operators, departments and skills: their lookups and derived texts.
Imports Xunit

<Collection("Globals.ThisServer")>
Public Class UsersTests
    <Fact>
    Public Sub ConnectedUsersAreFoundByConnectionNameAndUserName()
        Dim Users As New dctConnectedUsers
        Dim Ann As New clsConnectedUser With {.Connection = 7, .FullName = "Ann Lee", .UserName = "ann"}
        Users.Dictionary.Add(7, Ann)
        ' The dictionary is keyed by connection, and the name and user-name lookups ignore case.
        Assert.Same(Ann, Users.ConnectedUserFromConnection(7))
        Assert.Same(Ann, Users.ConnectedUserFromName("ann lee"))
        Assert.Same(Ann, Users.ConnectedUserFromUserName("ANN"))
        Assert.Null(Users.ConnectedUserFromConnection(8))
        Assert.Null(Users.ConnectedUserFromName("Bob"))
    End Sub

    <Fact>
    Public Sub SomeOperatorWaitsForMeWhenTheirLastLineIsUnanswered()
        Dim Server As New clsServer
        Dim Bob As New clsConnectedUser With {.Connection = 9, .FullName = "Bob"}
        Server.ConnectedUsers.Dictionary.Add(9, Bob)
        ' AddChatWithOperator creates the "^9" chat, already active and started, with no lines
        ' yet, so nobody waits.
        Dim Chat As clsChat = Server.ChattingVisitors.AddChatWithOperator(Bob, False).Chat
        Assert.False(Server.ConnectedUsers.SomeWaitingForMe)
        Chat.ChatLines.Add(New clsChatLine(Now) With {.Text = "Hi?"})
        ' A last line not marked IsOperator counts as unanswered; a reply with IsOperator True
        ' ends the wait.
        Assert.True(Server.ConnectedUsers.SomeWaitingForMe)
        Chat.ChatLines.Add(New clsChatLine(Now) With {.Text = "Yes", .IsOperator = True})
        Assert.False(Server.ConnectedUsers.SomeWaitingForMe)
    End Sub

    <Fact>
    Public Sub OperatorTextsComeFromStatusDepartmentAndSkills()
        Dim Server As New clsServer
        Server.UserSkills.Add(New clsSkill With {.ID = "3", .Name = "French"})
        Dim Ann As New clsConnectedUser With {.FullName = "Ann Lee", .Department = "Sales", .SkillIDs = "3, 99", .Status = clsServer.opStatus.BRB}
        Assert.Equal(TextStrings.StatusBRB, Ann.StatusText)
        ' Skill 99 is unknown, so it is left out; the department comes first, then the skill
        ' names, joined with ", ".
        Assert.Equal("Sales, French", Ann.DepartmentAndSkills)
        Assert.True(Ann.Contains("lee", False))
        ' The second argument decides whether skill names are searched too.
        Assert.False(Ann.Contains("french", False))
        Assert.True(Ann.Contains("french", True))
    End Sub

    <Fact>
    Public Sub MyLanguageNameFallsBackToTheCode()
        Assert.Equal("Deutsch", New clsConnectedMyUser With {.MyLanguage = "de"}.LanguageName)
        ' A code with no known language name is returned unchanged.
        Assert.Equal("zz-qq", New clsConnectedMyUser With {.MyLanguage = "zz-qq"}.LanguageName)
    End Sub

    <Fact>
    Public Sub DepartmentsAreFoundByNameAndSomeOnlineIfAnyIs()
        Dim Depts As New dctConnectedUserDepartments
        Depts.Add(New clsConnectedUserDepartment With {.DepartmentName = "Sales"})
        Assert.NotNull(Depts.DepartmentForName("SALES"))
        Assert.Null(Depts.DepartmentForName("Support"))
        ' SomeOnline is True once any department has someone online.
        Assert.False(Depts.SomeOnline)
        Depts.Add(New clsConnectedUserDepartment With {.DepartmentName = "Support", .SomeOnline = True})
        Assert.True(Depts.SomeOnline)
    End Sub

    <Fact>
    Public Sub SkillsFormATreeInAnyOrderOfArrival()
        Dim Skills As New colUserSkills
        Dim French As New clsSkill With {.ID = "3", .ParentID = "2", .Name = "French", .UsersOnLine = 1, .UsersConnected = 2}
        ' French arrives before its parent and Languages after the root, yet the parent links are
        ' resolved in any order.
        Skills.Add(French)
        Skills.Add(New clsSkill With {.ID = "1", .Name = "All", .IsRoot = True})
        Dim Languages As New clsSkill With {.ID = "2", .ParentID = "1", .Name = "Languages"}
        Skills.Add(Languages)

        Assert.Same(French, Skills.SkillFromID("3"))
        Assert.Null(Skills.SkillFromID("9"))
        Assert.Equal("All", Skills.Root.Name)
        Assert.Same(Languages, French.Parent)
        Assert.Same(Skills.Root, Languages.Parent)
        Assert.True(Languages.HasChildren)
        ' Enumeration keeps the order in which skills were added.
        Assert.Equal({"3", "1", "2"}, Skills.Select(Function(S) S.ID))
        Assert.Equal("French (1/2)", French.NameAndCounts)

        ' Contains matches the skill's own name only, ContainsChildrenContains also looks at its
        ' children, and "" matches any name.
        Assert.False(Languages.Contains("fren"))
        Assert.True(Languages.ContainsChildrenContains("fren"))
        Assert.True(Languages.Contains(""))

        French.NodeAdded = True
        ' ClearTree resets NodeAdded on the skills.
        Skills.ClearTree()
        Assert.False(French.NodeAdded)
    End Sub
End Class
