' A visitor on a site now (clsSite.Visitors), updated in place while the visit lasts.
Public Class clsVisitor
    Public Property Site As clsSite
    ''' <summary>The visitor's key in clsSite.Visitors, and the key VisitorRemoved reports.</summary>
    Public Property GridKey As String = ""
    Public Property Number As Integer
    Public Property VisitNumber As Integer
    ''' <summary>The visitor's name or user name, when the site passed one.</summary>
    Public Property UserName As String = ""
    Public Property IP As String = ""
    ''' <summary>Reverse lookup of IP; "" or "[notfound]" when there is none.</summary>
    Public Property DNS As String = ""
    Public Property Company As String = ""
    Public Property OrganisationName As String = ""
    Public Property Location As String = ""
    Public Property CountryName As String = ""
    Public Property Browser As String = ""
    Public Property BrowserVersion As String = ""
    Public Property OpSys As String = ""
    Public Property Referrer As String = ""
    Public Property Pages As Integer
    ''' <summary>Address of the page the visitor is on, as sent.</summary>
    Public Property LastPage As String = ""
    Public Property LastPageDateTime As Date
    Public Property SessionStarted As Date
    Public Property AlertNumber As Integer
    Public Property Chatting As Boolean
    Public Property Invited As Boolean
    Public Property Prospect As Boolean
    Public Property Customer As Boolean
    Public Property Spider As Boolean
    Public Property NotMoving As Boolean
    Public Property WaitingForCallBack As Boolean
    ''' <summary>Nothing until the detail has been asked for.</summary>
    Public Property VisitDetail As clsVisitDetail
    Public Property VisitDetailUpdated As Boolean

    ''' <summary>"(name) host" as the visit headers show it; just the host (or IP) when there is no name.</summary>
    Public ReadOnly Property NameAndDNS As String
        Get
            Dim Host As String = IIf(DNS.Length > 0 AndAlso DNS <> "[notfound]", DNS, IP).ToString
            If UserName.Length > 0 Then Return "(" & UserName & ") " & Host
            Return Host
        End Get
    End Property

    Public ReadOnly Property LastPageWithoutQueryString As String
        Get
            Dim Q As Integer = LastPage.IndexOf("?"c)
            If Q >= 0 Then Return LastPage.Substring(0, Q)
            Return LastPage
        End Get
    End Property

    ''' <summary>Group heading when visitors are grouped by status, in the order the list picks a visitor's status.</summary>
    Public ReadOnly Property VisitorTypeName As String
        Get
            If Chatting Then Return Globals.TextStrings.Chatting
            If Prospect Then Return Globals.TextStrings.Prospect
            If VisitNumber > 1 Then Return Globals.TextStrings.Returning
            Return Globals.TextStrings.NewVisitor
        End Get
    End Property
End Class
