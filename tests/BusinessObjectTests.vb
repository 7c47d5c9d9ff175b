''' <summary>The tracking rules the data layer's inserts and updates rest on.</summary>
Public Class BusinessObjectTests

    <Fact>
    Public Sub NewObjectIsNeverDirty()
        Dim address As New Address With {.Line1 = "1 Main St", .City = "Springfield"}

        ' An object without an Id is new, and the lines below show it never turns dirty, even
        ' after MarkClean followed by a change.
        Assert.True(address.IsNew)
        Assert.False(address.IsDirty)
        address.MarkClean()
        address.City = "Shelbyville"
        Assert.False(address.IsDirty)
    End Sub

    <Fact>
    Public Sub StoredObjectIsDirtyOnlyAfterAChangeSinceMarkClean()
        ' Passing an Id to the constructor makes the object not new once it is marked clean, and
        ' only changes made after MarkClean make it dirty.
        Dim contact As New Contact(7) With {.FirstName = "Ann"}

        contact.MarkClean()
        Assert.False(contact.IsNew)
        Assert.False(contact.IsDirty)

        contact.FirstName = "Anne"
        Assert.True(contact.IsDirty)
    End Sub

    <Fact>
    Public Sub ReplacedReferenceOrCardChangeMakesAStoredObjectDirty()
        Dim accountService As New AccountService With {.Id = 3, .Service = New Service(1)}
        accountService.MarkClean()
        ' Assigning a different Service instance with the same Id does not count as a change;
        ' assigning one with a different Id does.
        accountService.Service = New Service(1)
        Assert.False(accountService.IsDirty)
        accountService.Service = New Service(2)
        Assert.True(accountService.IsDirty)

        Dim paymentMethod As New PaymentMethod(4)
        paymentMethod.MarkClean()
        ' A change inside the nested CreditCard marks the owning payment method dirty.
        paymentMethod.CreditCard.ExpYear = 2033
        Assert.True(paymentMethod.IsDirty)
    End Sub

    <Fact>
    Public Sub InvoiceTotalFollowsTheLineItems()
        Dim invoice As New Invoice(5) With {.InvoiceMonthlyTotal = 99D}
        ' InvoiceTotal sums the line item prices and ignores InvoiceMonthlyTotal. With 99 set and
        ' no items the total is 0; adding items gives 10.5 + 4.25 = 14.75. After the first price
        ' becomes 1 the total is 1 + 4.25 = 5.25, so it is recomputed on each read.
        Assert.Equal(0D, invoice.InvoiceTotal)

        invoice.LineItems.Add(New LineItem With {.Price = 10.5D})
        invoice.LineItems.Add(New LineItem With {.Price = 4.25D})
        Assert.Equal(14.75D, invoice.InvoiceTotal)

        invoice.LineItems(0).Price = 1D
        Assert.Equal(5.25D, invoice.InvoiceTotal)
    End Sub
End Class
