''' <summary>
''' An account's card or ACH payment source with billing address and contact; CreditCard and
''' VirtualCheck both start as empty objects whatever the type, and IsDirty compares their inner
''' values.
''' </summary>
Public Class PaymentMethod
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    Public Property AccountId As Integer
    Public Property GatewayPayerId As Integer
    Public Property IsEnabled As Boolean
    Public Property PaymentMethodType As PaymentMethodType
    Public Property CreditCard As New CreditCard
    Public Property VirtualCheck As New VirtualCheck
    Public Property BillingAddress As Address
    Public Property BillingContact As Contact
End Class
