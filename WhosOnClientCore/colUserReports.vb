' The reports the operator may run.
Public Class colUserReports
    Public Property List As New List(Of clsUserReport)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>The report marked IsDefault, else the first one; Nothing only when there are none.</summary>
    Public ReadOnly Property DefaultReport As clsUserReport
        Get
            Return If(List.FirstOrDefault(Function(R) R.IsDefault), List.FirstOrDefault)
        End Get
    End Property

    Public Function ReportForID(ID As Integer) As clsUserReport
        Return List.FirstOrDefault(Function(R) R.ID = ID)
    End Function
End Class
