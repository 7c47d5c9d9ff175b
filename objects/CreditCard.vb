''' <summary>
''' Card details as a masked number and expiry; GetTwoDigitMonth pads, so 8 gives "08".
''' </summary>
Public Class CreditCard
    Public Property MaskedCardNumber As String
    Public Property ExpMonth As Integer
    Public Property ExpYear As Integer

    Public Function GetTwoDigitMonth() As String
        Return ExpMonth.ToString("00")
    End Function
End Class
