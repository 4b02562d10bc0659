''' <summary>
''' Holds one recent-server entry and turns it into a single tab-separated line and back through
''' Line, using the same field order in both directions.
''' </summary>
Public Class clsRecentServer
    Public Server As String = ""
    Public UserName As String = ""
    Public AuthenticationString As String = ""
    Public DisplayName As String = ""
    Public Department As String = ""

    Public PortalURL As String = ""
    Public Property Line As String
        Get
            ' The trailing tab before vbLf means a line produced here splits into seven parts, the
            ' last being the line feed.
            Return Server & vbTab & AuthenticationString & vbTab & Department & vbTab & UserName & vbTab & DisplayName & vbTab & PortalURL & vbTab & vbLf
        End Get
        Set(value As String)
            Try
                ' A line with fewer than five fields throws out of range, and the error is
                ' swallowed, keeping whatever fields were set before.
                If value.Length > 0 Then
                    Dim recent As String() = value.Split(vbTab)
                    Server = recent(0)
                    AuthenticationString = recent(1)
                    Department = recent(2)
                    UserName = recent(3)
                    DisplayName = recent(4)
                    ' With the getter's format the split gives 7 parts, so PortalURL is read back.
                    If recent.Count > 6 Then
                        PortalURL = recent(5)
                    End If
                End If
            Catch
            End Try
        End Set
    End Property
End Class
