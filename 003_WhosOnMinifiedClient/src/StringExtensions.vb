Imports System.Net

Public Module StringExtensions

    ''' <summary>
    ''' A literal IP address is accepted without a lookup. Anything else blocks on DNS, and any
    ''' lookup failure gives False.
    ''' </summary>
    Function IsDnsOrIpAddress(Data As String) As Boolean
        Dim Address As IPAddress = Nothing
        If Net.IPAddress.TryParse(Data, Address) Then
            Return True
        End If
        Try
            Dns.GetHostEntry(Data)
            Return True
        Catch
            Return False
        End Try
    End Function

End Module
