''' <summary>
''' One price for a service, with descriptions, a count and an operator string, such as "=" with
''' count 1 in the example.
''' </summary>
Public Class ServicePricing
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    Public Property Price As Decimal
    Public Property PriceDescription As String
    Public Property BSCDescription As String
    Public Property PricingOperator As String
    Public Property Count As Integer
End Class
