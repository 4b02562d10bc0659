' A site's CRM integration settings (clsSite.CRMSettings).
Public Class clsCRMSettings
    Public Property Enabled As Boolean
    Public Property ChatShowClientButton As Boolean
    Public Property ChatAutoPosting As Boolean
End Class
