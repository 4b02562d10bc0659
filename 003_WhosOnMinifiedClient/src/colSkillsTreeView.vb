' Builds and refreshes a bindable tree of clsSkillTreeView nodes from a colUserSkills collection.
' The first Update call builds the tree: one root node with ID "0", leaf skills added directly and
' branch skills expanded recursively by AddChildSkills, with each skill's NodeAdded flag stopping
' it from being placed twice. Later calls leave the shape of the tree unchanged; they locate each
' skill's existing node by ID through the recursive FindChild and only rewrite its name and
' description text.
Imports System.Collections.ObjectModel
Imports WhosOnClientCore
Public Class colSkillsTreeView

    ''' <summary>
    ''' Stays Nothing until the first Update, and that is what switches Update from building the
    ''' tree to refreshing it; once built it holds a single root node.
    ''' </summary>
    Public Children As ObservableCollection(Of clsSkillTreeView)

    Sub New()


    End Sub

    Sub Update(S As colUserSkills, Optional SearchText As String = "")
        Try
            Dim Sk As clsSkill
            Dim T As clsSkillTreeView
            Dim Root As New clsSkillTreeView

            If Children Is Nothing Then
                ' first time , create the tree
                Children = New ObservableCollection(Of clsSkillTreeView)

                ' Runs once per build, before any skill's NodeAdded flag is tested below.
                S.ClearTree()

                If S.Root Is Nothing Then
                    Root.Name = "Select Skill"
                    Root.IsExpanded = True
                    ' Both root variants use ID "0", which AddChildSkills tests to expand the
                    ' root.
                    Root.ID = "0"
                    Children.Add(Root)
                Else
                    Root.Name = S.Root.Name
                    Root.IsExpanded = True
                    Root.ID = "0"
                    Children.Add(Root)
                End If

                For Each Sk In S
                    ' Skills already placed as descendants by an earlier AddChildSkills call are
                    ' skipped, as is the IsRoot skill, which the Root node above stands for.
                    If Not Sk.NodeAdded And Not Sk.IsRoot Then
                        If Sk.HasChildren Then
                            AddChildSkills(Root, Sk, SearchText, True)
                        Else
                            T = New clsSkillTreeView
                            T.ID = Sk.ID
                            T.Name = Sk.NameAndCounts
                            T.Desc = Sk.NameAndCountsDetailed
                            ' Leaves are shown only if they match the search text themselves,
                            ' whereas branch nodes use ContainsChildrenContains.
                            T.IsVisible = Sk.Contains(SearchText)
                            Root.Children.Add(T)
                            Sk.NodeAdded = True
                        End If
                    End If
                Next
            Else
                ' Refresh pass: for example, a skill with ID "12" anywhere under the root gets new
                ' text, while a skill with no node (FindChild returns Nothing) is ignored.
                For Each Sk In S
                    If Not Sk.IsRoot Then
                        T = FindChild(Children, Sk.ID)
                        If T IsNot Nothing Then
                            T.Name = Sk.NameAndCounts
                            T.Desc = Sk.NameAndCountsDetailed
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Globals.SystemError("colSkillsTreeView.Update", "")
        End Try
    End Sub


    ''' <summary>
    ''' Depth-first search that tests each node before its children, so when IDs repeat, the first
    ''' match in display order is returned.
    ''' </summary>
    Private Function FindChild(Children As ObservableCollection(Of clsSkillTreeView), ID As String) As clsSkillTreeView
        Try
            Dim T As clsSkillTreeView
            Dim C As clsSkillTreeView

            For Each T In Children
                If T.ID = ID Then
                    Return T
                End If
                If T.Children.Count > 0 Then
                    C = FindChild(T.Children, ID)
                    If C IsNot Nothing Then
                        Return C
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' TopLevel is passed as True only from Update, so only first-level branches are expanded and
    ''' deeper ones stay collapsed.
    ''' </summary>
    Private Sub AddChildSkills(Parent As clsSkillTreeView, ThisSkill As clsSkill, SearchText As String, Optional TopLevel As Boolean = False)
        Try
            Dim Sk As clsSkill
            Dim T As clsSkillTreeView

            If ThisSkill.NodeAdded Then Exit Sub

            Dim Node As New clsSkillTreeView
            Node.ID = ThisSkill.ID
            Node.Name = ThisSkill.NameAndCounts
            Node.Desc = ThisSkill.NameAndCountsDetailed
            Node.IsVisible = ThisSkill.ContainsChildrenContains(SearchText)
            Node.Parent = Parent
            ' Setting the flag before walking the children makes the outer loop in Update skip
            ' this skill if it appears there later.
            ThisSkill.NodeAdded = True
            Parent.Children.Add(Node)
            If Parent.ID.ToString = "0" Then Parent.IsExpanded = True
            If ThisSkill.HasChildren Then
                For Each Sk In ThisSkill.Children
                    If Not Sk.NodeAdded Then
                        If Sk.HasChildren Then
                            AddChildSkills(Node, Sk, SearchText)
                        Else
                            T = New clsSkillTreeView
                            T.ID = Sk.ID
                            T.Name = Sk.NameAndCounts
                            T.Desc = Sk.NameAndCountsDetailed
                            T.IsVisible = Sk.Contains(SearchText)
                            T.Parent = Node
                            Node.Children.Add(T)
                            Sk.NodeAdded = True
                        End If
                    End If
                Next
                If TopLevel Then
                    Node.IsExpanded = True
                End If
            End If
        Catch ex As Exception
            ' On failure, nodes already added stay in the tree.
            Globals.SystemError("colSkillsTreeVew.AddChildSkill", "")
        End Try
    End Sub

End Class
