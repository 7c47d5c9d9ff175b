''' <summary>
''' One charge or refund in an invoice's Transactions list, with gateway id, date, amount and
''' success flag; the example prints failed ones too.
''' </summary>
Public Class Transaction
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    Public Property Description As String
    Public Property GatewayTransactionId As String
    Public Property TransactionType As TransactionType
    Public Property TransactionDate As Date
    Public Property IsSuccessful As Boolean
    Public Property TransactionAmount As Decimal
End Class
