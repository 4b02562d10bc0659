' A payment the operator asks the visitor for in a chat (sent by clsServer.RequestDynamicFieldCustom).
Public Class clsPaymentRequest
    ''' <summary>The payment service the request is for; set by the factory.</summary>
    Public ReadOnly Property Provider As String = ""
    Public Property AccountId As String = ""
    Public Property Amount As Decimal
    Public Property Description As String = ""
    Public Property Reference As String = ""

    Private Sub New(Provider As String)
        Me.Provider = Provider
    End Sub

    ''' <summary>A request to be paid through Braintree.</summary>
    Public Shared Function CreateBraintree() As clsPaymentRequest
        Return New clsPaymentRequest("Braintree")
    End Function
End Class
