' A site's card-payment settings (clsSite.Braintree).
Public Class clsBraintreeSettings
    Public Property Enabled As Boolean
End Class
