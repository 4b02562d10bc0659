' Error reporting for the files part 001 shares with the core library, whose Globals has the same SystemError.
Friend Module Globals
    Friend Sub SystemError(ByVal ProcName As String, Optional ByRef ErrDesc As String = "")
        Trace.WriteLine(ProcName & ": " & ErrDesc)
    End Sub
End Module
