' The full detail of one visit: who, where from, contact data, pages and form fields.
Public Class clsVisitDetail
    Public Property SiteKey As String = ""
    Public Property VisitNumber As Integer
    Public Property Visits As Integer
    Public Property SessionStarted As Date
    ''' <summary>
    ''' Unlike clsVisitList, this class has no DNSOrIP helper, so a caller showing DNS must test for
    ''' the "[notfound]" marker itself.
    ''' </summary>
    Public Property IP As String = ""
    ''' <summary>Reverse lookup of IP; "[notfound]" when the lookup failed.</summary>
    Public Property DNS As String = ""
    Public Property UserName As String = ""
    Public Property Country As String = ""
    Public Property Region As String = ""
    Public Property City As String = ""
    Public Property Organization As String = ""
    Public Property Language As String = ""
    Public Property Browser As String = ""
    Public Property OperatingSystem As String = ""
    Public Property Referrer As String = ""
    Public Property FirstReferrer As String = ""
    Public Property SearchEngine As String = ""
    Public Property Keywords As String = ""
    Public Property AlertDescription As String = ""
    Public Property FirstAlertDescription As String = ""
    Public Property ProspectTypes As String = ""
    Public Property Chatted As Boolean
    Public Property Invited As Boolean
    Public Property Customer As Boolean
    Public Property ThisVisitCost As Integer
    Public Property ThisVisitRevenue As Integer
    Public Property TotalCost As Integer
    Public Property TotalRevenue As Integer
    ''' <summary>
    ''' Contact fields start as "", so a caller can test their Length without a Nothing check.
    ''' </summary>
    Public Property ContactName As String = ""
    Public Property ContactCompany As String = ""
    Public Property ContactEmail As String = ""
    Public Property ContactTelephone As String = ""
    Public Property ContactStreet As String = ""
    Public Property ContactCity As String = ""
    Public Property ContactZip As String = ""
    Public Property ContactCountry As String = ""
    Public Property ContactWebSite As String = ""
    Public Property ContactNotes As String = ""
    ''' <summary>
    ''' Both lists are created with the instance, so a visit with no pages or no form fields has an
    ''' empty list rather than Nothing, and a caller adds items to them directly.
    ''' </summary>
    Public Property PagesViewed As New List(Of clsVisitDetailPage)
    Public Property FormVariables As New List(Of clsVisitDetailFormVar)
End Class
