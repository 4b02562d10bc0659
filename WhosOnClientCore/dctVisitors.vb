' A site's current visitors keyed by GridKey (clsSite.Visitors).
Public Class dctVisitors
    Public Property Dictionary As New Dictionary(Of String, clsVisitor)

    ''' <summary>The visitor with this GridKey; Nothing when absent.</summary>
    Default Public ReadOnly Property Item(Key As String) As clsVisitor
        Get
            Return Dictionary.ValueOrNothing(Key)
        End Get
    End Property

    ''' <summary>The visitor at this IP address; among several there (a shared address), the one with this user name. Nothing when none.</summary>
    Public Function VisitorFromIP(IP As String, UserName As String) As clsVisitor
        If String.IsNullOrEmpty(IP) Then Return Nothing
        Dim AtIP As clsVisitor = Nothing
        For Each V As clsVisitor In Dictionary.Values
            If V.IP <> IP Then Continue For
            If String.Equals(V.UserName, UserName, StringComparison.OrdinalIgnoreCase) Then Return V
            If AtIP Is Nothing Then AtIP = V
        Next
        Return AtIP
    End Function
End Class
