' Bounded polling shared by the tests that run against the chat-server stand-in.
Imports System.Threading

Friend Module Polling
    ' Polls for at most five seconds; the model may change under the poll, which then just tries again.
    Friend Function Eventually(Condition As Func(Of Boolean)) As Boolean
        Dim Limit As Date = Now.AddSeconds(5)
        Do
            Try
                If Condition() Then Return True
            Catch
            End Try
            If Now > Limit Then Return False
            Thread.Sleep(20)
        Loop
    End Function
End Module
