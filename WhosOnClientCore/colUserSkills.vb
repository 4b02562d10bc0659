' The skills of the server as a tree and by ID; enumerates its skills in the order added (clsServer.UserSkills).
Public Class colUserSkills
    Implements IEnumerable(Of clsSkill)

    Private ReadOnly Skills As New List(Of clsSkill)
    Public ReadOnly Property Dictionary As New Dictionary(Of String, clsSkill)

    ''' <summary>The root skill, Nothing when the server sent none.</summary>
    Public ReadOnly Property Root As clsSkill
        Get
            Return Skills.FirstOrDefault(Function(S) S.IsRoot)
        End Get
    End Property

    ''' <summary>The skill with this ID, Nothing when unknown.</summary>
    Public Function SkillFromID(ByVal ID As String) As clsSkill
        Return Dictionary.ValueOrNothing(ID)
    End Function

    ''' <summary>Adds a skill and links it with its parent and with children that came before it; a skill with a known ID is replaced in the tree.</summary>
    Public Sub Add(ByVal Skill As clsSkill)
        Dim Old As clsSkill = SkillFromID(Skill.ID)
        If Old IsNot Nothing Then
            Skills.Remove(Old)
            If Old.Parent IsNot Nothing Then Old.Parent.Children.Remove(Old)
        End If
        Skills.Add(Skill)
        Dictionary(Skill.ID) = Skill
        Dim P As clsSkill = SkillFromID(Skill.ParentID)
        Skill.Parent = If(P Is Skill, Nothing, P)
        If Skill.Parent IsNot Nothing Then Skill.Parent.Children.Add(Skill)
        For Each S As clsSkill In Skills
            If S IsNot Skill AndAlso S.ParentID = Skill.ID AndAlso S.ParentID.Length > 0 Then
                If S.Parent IsNot Nothing Then S.Parent.Children.Remove(S)
                S.Parent = Skill
                Skill.Children.Add(S)
            End If
        Next
    End Sub

    Public Sub Clear()
        Skills.Clear()
        Dictionary.Clear()
    End Sub

    ''' <summary>Forgets which skills the client's tree holds (NodeAdded), before the client builds the tree anew.</summary>
    Public Sub ClearTree()
        For Each S As clsSkill In Skills
            S.NodeAdded = False
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of clsSkill) Implements IEnumerable(Of clsSkill).GetEnumerator
        Return Skills.GetEnumerator
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
