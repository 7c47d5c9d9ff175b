''' <summary>
''' A product with id, names, description, QuickBooks id, billing cycle, type and disabled flag; its
''' ServicePricing list starts empty, so index 0 exists only after one price is added.
''' </summary>
Public Class Service
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    ''' <summary>The SKU.</summary>
    Public Property ProductId As String
    Public Property ServiceName As String
    Public Property DisplayText As String
    Public Property ServiceDescription As String
    Public Property QuickBooksProductId As String
    Public Property BillingCycle As BillingCycle
    Public Property ServiceType As ServiceType
    Public Property IsDisabled As Boolean
    Public Property ServicePricing As New List(Of ServicePricing)
End Class
