''' <summary>
''' Masked bank account, routing number and account type; not a BusinessObject, so it has no Id.
''' </summary>
Public Class VirtualCheck
    Public Property MaskedAccountNumber As String
    Public Property RoutingNumber As String
    Public Property AccountType As String
End Class
