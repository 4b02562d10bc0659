' What a user may do (clsConnectedMyUser.Rights, clsConnectedUser.Rights).
Public Class clsUserRights
    ''' <summary>
    ''' Admin, SuperAdmin, Supervisor and TeamLeader are separate flags, and nothing here makes one
    ''' imply another, so each check has to read the flag it needs.
    ''' </summary>
    Public Property Admin As Boolean
    Public Property SuperAdmin As Boolean
    Public Property Supervisor As Boolean
    Public Property TeamLeader As Boolean
    ''' <summary>
    ''' Every flag starts False, so a new instance grants nothing until the flags are set.
    ''' </summary>
    Public Property Invisible As Boolean
    Public Property CanChat As Boolean
    Public Property CanTrain As Boolean
    Public Property CanViewSites As Boolean
    Public Property CanViewSummary As Boolean
    Public Property CanViewReports As Boolean
    Public Property CanSendInvites As Boolean
    Public Property CanDeleteChats As Boolean
    Public Property CanRespondToMissedChats As Boolean
    Public Property CanEditGlobalCannedResponses As Boolean
    Public Property CanEditMyCannedResponses As Boolean
    Public Property CanEditLocalSettings As Boolean
    Public Property CanEditProperties As Boolean
    Public Property CanSaveSettings As Boolean
    Public Property CanOperatorToOperatorChat As Boolean
    Public Property CanOperatorChatStore As Boolean
    Public Property CanRemoteControl As Boolean
    Public Property CanUseCobrowse As Boolean
    Public Property CanVideoChat As Boolean
    Public Property CanAskForPayments As Boolean
    ''' <summary>0 = ask, 1 = always single-use, 2 = never.</summary>
    Public Property CanSendSingleUseFiles As Integer
End Class
