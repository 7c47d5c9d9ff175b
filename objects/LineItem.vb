''' <summary>
''' One invoice line: the account service billed and the price that Invoice.InvoiceTotal sums, with
''' its own service name and QuickBooks id.
''' </summary>
Public Class LineItem
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    Public Property AccountService As AccountService
    Public Property Price As Decimal
    Public Property ServiceName As String
    Public Property QuickBooksProductId As String
    Public Property Comments As String
End Class
