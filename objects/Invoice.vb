Public Class Invoice
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    Public Property Account As Account
    Public Property InvoiceDate As Date
    Public Property InvoiceStatus As InvoiceStatus
    Public Property QuickBooksInvoiceNumber As String
    Public Property Comments As String
    Public Property QuickBooksPaymentRecorded As Boolean
    Public Property LineItems As New List(Of LineItem)
    Public Property Transactions As New List(Of Transaction)
    Public Property PaymentMethod As PaymentMethod

    ''' <summary>The amount stored with the invoice, as it was read.</summary>
    Public Property InvoiceMonthlyTotal As Decimal

    ''' <summary>The sum of the line items' prices: what is stored as the invoice's amount.</summary>
    Public ReadOnly Property InvoiceTotal As Decimal
        Get
            Return LineItems.Sum(Function(lineItem) lineItem.Price)
        End Get
    End Property
End Class
