Imports System.Windows.Media

Public Module WPFExtensions

    ''' <summary>
    ''' Lazily yields descendants depth-first, each child followed by its own descendants when
    ''' Recurse is True. A Nothing parent yields nothing, and Recurse False yields only direct
    ''' children.
    ''' </summary>
    Public Iterator Function GetChildren(Parent As Visual, Optional Recurse As Boolean = True) As IEnumerable(Of Visual)
        If Parent IsNot Nothing Then
            For Index As Integer = 0 To VisualTreeHelper.GetChildrenCount(Parent) - 1
                Dim Child As Visual = CType(VisualTreeHelper.GetChild(Parent, Index), Visual)
                If Child IsNot Nothing Then
                    Yield Child
                    If Recurse Then
                        For Each GrandChild As Visual In GetChildren(Child, True)
                            Yield GrandChild
                        Next
                    End If
                End If
            Next
        End If
    End Function

End Module
