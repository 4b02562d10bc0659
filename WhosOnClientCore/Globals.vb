' The core's shared state and helpers.
Public Module Globals
    ''' <summary>Reports an internal error of the core.</summary>
    Public Sub SystemError(ByVal ProcName As String, Optional ByRef ErrDesc As String = "")
        Trace.WriteLine(ProcName & ": " & ErrDesc)
    End Sub
End Module
