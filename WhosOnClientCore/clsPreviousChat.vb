' A chat of a site's history (or a search result): summary fields from the list, Chat once the detail arrives.
Public Class clsPreviousChat
    Public Property Site As clsSite
    Public Property ChatUID As String = ""
    Public Property IndexNumber As Integer
    Public Property Chat As clsChat
    ''' <summary>
    ''' UpdateMissedChat adds the missed chat's lines to Chat only while this is False and then sets
    ''' it, so a repeated MissedChat push does not duplicate the lines.
    ''' </summary>
    Public Property ChatDetailReceived As Boolean
    Public Property StartDate As Date
    Public Property EndDate As Date
    Public Property VisitorName As String = ""
    Public Property TakenByUser As String = ""
    Public Property TakenByDept As String = ""
    Public Property Skills As String = ""
    Public Property Channel As String = ""
    Public Property Location As String = ""
    Public Property City As String = ""
    Public Property State As String = ""
    Public Property CountryName As String = ""
    Public Property OrganisationName As String = ""
    Public Property DNS As String = ""
    Public Property Language As String = ""
    Public Property Invited As Boolean
    Public Property IsActive As Boolean
    Public Property Missed As Boolean
    Public Property MissedChat As Boolean
    Public Property MissedChatHandled As Boolean
    Public Property MissedSeen As Boolean
    Public Property MissedSeenByName As String = ""
    Public Property MissedSeenByUserName As String = ""
    Public Property MissedWantsCallback As Boolean
    Public Property PossiblePreviousChat As Boolean
    Public Property MessageText As String = ""
    Public Property Summary As String = ""
    Public Property Rating As Integer
    Public Property SentimentScore As Integer
    Public Property WaitedForSeconds As Integer
    Public Property ChattedForSeconds As Integer
    Public Property WrapUpValue As String = ""
    Public Property Tags As New List(Of String)
    Public Property ContactName As String = ""
    Public Property ContactEmail As String = ""
    Public Property ContactTelephone As String = ""
    Public Property ContactCompany As String = ""
    Public Property ContactStreet As String = ""
    Public Property ContactCountry As String = ""
    Public Property ContactWeb As String = ""
    Public Property CRMURL As String = ""
    Public Property TranscriptURL As String = ""
    Public Property TranscriptFileName As String = ""
    Public Property TranscriptSubject As String = ""
    Public Property IsFromSearch As Boolean
    Public Property IsFromSearchTerm As String = ""
    ''' <summary>
    ''' Each previous chat starts with its own ticket, which the ticket window fills before sending.
    ''' </summary>
    Public Property Ticket As New clsPreviousChatTicket

    ''' <summary>
    ''' Chat is set here so that ToText and ChatHTML have a chat to read on a new instance, before
    ''' any detail has arrived.
    ''' </summary>
    Public Sub New()
        Chat = New clsChat
    End Sub

    ''' <summary>Start and end time of day, e.g. "09:30 - 09:42"; the start alone while no end is known.</summary>
    Public ReadOnly Property FromAndToDate As String
        Get
            ' An unset EndDate stays Date.MinValue, which marks an unknown end. Only the time of
            ' day is shown, so a chat crossing midnight reads e.g. "23:50 - 00:10".
            If EndDate = Date.MinValue Then Return StartDate.ToString("HH:mm")
            Return StartDate.ToString("HH:mm") & " - " & EndDate.ToString("HH:mm")
        End Get
    End Property

    ''' <summary>Department and skills, comma separated: the list view filters it by substring.</summary>
    Public ReadOnly Property DepartmentAndSkills As String
        Get
            ' With TakenByDept "Sales" and Skills "" this gives "Sales"; with both empty it gives
            ' "".
            Return JoinNonEmpty(TakenByDept, Skills)
        End Get
    End Property

    Public ReadOnly Property CountryAndCity As String
        Get
            ' Country comes first, e.g. "France, Lyon".
            Return JoinNonEmpty(CountryName, City)
        End Get
    End Property

    Public ReadOnly Property WaitedForDuration As String
        Get
            Return DurationFromSeconds(WaitedForSeconds)
        End Get
    End Property

    Public ReadOnly Property ChattedForDuration As String
        Get
            Return DurationFromSeconds(ChattedForSeconds)
        End Get
    End Property

    Public ReadOnly Property TagsValue As String
        Get
            ' An empty Tags list yields ""; the tags are neither trimmed nor deduplicated here.
            Return String.Join(", ", Tags)
        End Get
    End Property

    Public ReadOnly Property ContactEmailOrPhone As String
        Get
            ' The e-mail wins whenever it is non-empty. The telephone shows only when there is no
            ' e-mail, and "" when both are empty.
            Return If(ContactEmail.Length > 0, ContactEmail, ContactTelephone)
        End Get
    End Property

    ''' <summary>Plain-text transcript, once the chat detail has arrived.</summary>
    Public ReadOnly Property ToText As String
        Get
            ' Reads through Chat, so before ChatDetailReceived it holds only whatever lines Chat
            ' already has.
            Return Chat.ToText
        End Get
    End Property

    ''' <summary>True when Name is one of the operators in TakenByUser, which lists them comma separated after transfers.</summary>
    Public Function ContainsTakenByName(Name As String) As Boolean
        ' Both sides are trimmed and compared ignoring case, so TakenByUser "Ann, bob" with Name "
        ' Bob" gives True. Name must not be Nothing, since Trim is called on it.
        Return SplitNames(TakenByUser).Contains(Name.Trim, StringComparer.OrdinalIgnoreCase)
    End Function

    Public Function ChatHTML(Optional p1 As Boolean = False) As String
        ' Passes p1 unchanged to the chat's own rendering.
        Return Chat.ChatHTML(p1)
    End Function

    Friend Shared Function SplitNames(Text As String) As List(Of String)
        ' Splits on commas only, trims each piece and drops the empty ones, so " Ann,,Bob "
        ' becomes Ann and Bob.
        Return Text.Split(","c).Select(Function(N) N.Trim).Where(Function(N) N.Length > 0).ToList
    End Function

    ''' <summary>"A, B", or whichever of the two is not empty (clsChatMissed shows its fields the same way).</summary>
    Friend Shared Function JoinNonEmpty(A As String, B As String) As String
        ' Both arguments are read with Length, so neither may be Nothing; the "" defaults of the
        ' properties passed here keep that.
        If A.Length = 0 Then Return B
        If B.Length = 0 Then Return A
        Return A & ", " & B
    End Function
End Class
