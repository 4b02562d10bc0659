' A working period of the users; the client only holds a selected one, so it has no members yet.
Public Class clsWorkPeriod
End Class
