''' <summary>
''' One service taken by an account: the Service, its PaymentMethod, status, first bill date, notes
''' and a discount, where the discount expiry date and company id may be null.
''' </summary>
Public Class AccountService
    Inherits BusinessObject

    Public Property AccountId As Integer
    Public Property ServiceStatus As ServiceStatus
    Public Property Service As Service
    Public Property PaymentMethod As PaymentMethod
    Public Property DiscountAmount As Decimal
    Public Property DiscountDescription As String
    Public Property DiscountExpireDate As Date?
    Public Property BSCId As Integer
    Public Property Notes As String
    Public Property InitialBillDate As Date
    Public Property CompanyId As Integer?
End Class
