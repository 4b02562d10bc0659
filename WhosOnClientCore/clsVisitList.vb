' One visit in a site's visit list for a day (clsVisitListForDate.Visits).
Public Class clsVisitList
    Private _Referrer As String = ""
    Private _ReferrerQuery As String = ""

    Public Property SiteKey As String = ""
    Public Property VisitID As Integer
    Public Property Number As Integer
    Public Property VisitNumber As Integer
    Public Property Visits As Integer
    Public Property VisitDate As Date
    Public Property VisitDuration As String = ""
    Public Property SecondsOnSite As Integer
    Public Property IP As String = ""
    ''' <summary>Reverse lookup of IP; "" or "[notfound]" when there is none.</summary>
    Public Property DNS As String = ""
    Public Property ContactName As String = ""
    Public Property ContactCompany As String = ""
    Public Property ContactEmail As String = ""
    Public Property GeoIP As String = ""
    Public Property Country As String = ""
    Public Property Region As String = ""
    Public Property Organization As String = ""
    Public Property Browser As String = ""
    Public Property OperatingSystem As String = ""
    Public Property SearchEngine As String = ""
    Public Property FirstPage As String = ""
    Public Property PagesSeen As Integer
    Public Property AlertNo As Integer
    Public Property ProspectTypes As String = ""
    Public Property IsSpider As Boolean
    Public Property IsProspect As Boolean
    Public Property IsCustomer As Boolean
    Public Property IsInvited As Boolean
    Public Property IsChatted As Boolean
    ''' <summary>Nothing until the detail has been asked for.</summary>
    Public Property VisitDetail As clsVisitDetail
    Public Property VisitDetailUpdated As Boolean

    ''' <summary>The referring address without its query; setting a full address splits off the query into ReferrerQuery.</summary>
    Public Property Referrer As String
        Get
            Return _Referrer
        End Get
        Set(value As String)
            ' The export writes Referrer & ReferrerQuery and links only the escaped Referrer, so the two are kept apart.
            If value Is Nothing Then value = ""
            Dim Q As Integer = value.IndexOf("?"c)
            If Q >= 0 Then
                _Referrer = value.Substring(0, Q)
                _ReferrerQuery = value.Substring(Q)
            Else
                _Referrer = value
                _ReferrerQuery = ""
            End If
        End Set
    End Property

    ''' <summary>The query of the referring address, from "?" on; "" when there is none.</summary>
    Public ReadOnly Property ReferrerQuery As String
        Get
            Return _ReferrerQuery
        End Get
    End Property

    ''' <summary>The host name when the lookup found one, else the IP address.</summary>
    Public ReadOnly Property DNSOrIP As String
        Get
            If DNS.Length > 0 AndAlso DNS <> "[notfound]" Then Return DNS
            Return IP
        End Get
    End Property

    ''' <summary>DNSOrIP followed by the contact name in brackets when one is known.</summary>
    Public ReadOnly Property DNSAndName As String
        Get
            If ContactName.Length > 0 Then Return DNSOrIP & " (" & ContactName & ")"
            Return DNSOrIP
        End Get
    End Property

    ''' <summary>True when the text (trimmed, any case) occurs in one of the visit's displayed fields.</summary>
    Public Function Contains(Text As String) As Boolean
        ' The list filter passes each comma-separated entry untrimmed ("shoes, bags" gives " bags").
        Dim Find As String = If(Text, "").Trim
        If Find.Length = 0 Then Return False
        For Each Field As String In {IP, DNS, ContactName, ContactCompany, ContactEmail, GeoIP, Country, Region, Organization,
                                     Browser, OperatingSystem, Referrer, ReferrerQuery, SearchEngine, FirstPage, ProspectTypes}
            If Field.IndexOf(Find, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Next
        Return False
    End Function
End Class
