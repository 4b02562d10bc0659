' The statuses the operator picks from the status menu and keys; the numbers are the matching clsServer.opStatus values.
Public Enum WhosOnStatuses
    ' 0: SetMyStatus treats it as "back from auto-away".
    Available = 0
    BeRightBack = 2
    ' Busy: takes no new chats.
    DoNotDisturb = 1
    Offline = 4
End Enum
