' The departments of the operators, by name (clsServer.ConnectedUserDepartments).
Public Class dctConnectedUserDepartments
    ' Names are matched without regard to case: chats and tickets carry them as typed.
    Public ReadOnly Property Dictionary As New Dictionary(Of String, clsConnectedUserDepartment)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>True when anyone in any department is online.</summary>
    Public ReadOnly Property SomeOnline As Boolean
        Get
            Return Dictionary.Values.Any(Function(D) D.SomeOnline)
        End Get
    End Property

    ''' <summary>The department of this name (case-insensitive), Nothing when unknown.</summary>
    Public Function DepartmentForName(ByVal Name As String) As clsConnectedUserDepartment
        Return Dictionary.ValueOrNothing(Name)
    End Function

    ''' <summary>Adds the department, or replaces the one of the same name.</summary>
    Public Sub Add(ByVal D As clsConnectedUserDepartment)
        Dictionary(D.DepartmentName) = D
    End Sub
End Class
