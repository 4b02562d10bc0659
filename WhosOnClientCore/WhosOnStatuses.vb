' The statuses the operator picks from the status menu and keys; the numbers are the matching clsServer.opStatus values.
Public Enum WhosOnStatuses
    ' 0: SetMyStatus treats it as "back from auto-away".
    Available = 0
    BeRightBack = 2
    ' Busy: takes no new chats.
    DoNotDisturb = 1
    ' Away: a connected operator's status list (ShowStatus, ListBoxStatus) ends at Away; Offline is not among it.
    Offline = 3
End Enum
