''' <summary>Invoices, their line items and payment transactions.</summary>
Public Class InvoiceTests
    Private ReadOnly _dataManager As New AccountDataManager()

    <Fact>
    Public Sub InsertInvoiceStoresItsLineItemsAndTransactions()
        ' StoredInvoice inserts two line items and one transaction, and all of them must receive
        ' Ids.
        Dim invoice = StoredInvoice(StoredAccount("Soylent"), New Date(2026, 12, 1), InvoiceStatus.Open)

        Assert.False(invoice.IsNew)
        Assert.All(invoice.LineItems, Sub(lineItem) Assert.False(lineItem.IsNew))
        Dim stored = _dataManager.GetInvoiceById(invoice.Id)
        ' The caller never sets InvoiceMonthlyTotal, yet the stored value is the line item sum: 20
        ' + 5.75 = 25.75.
        Assert.Equal(25.75D, stored.InvoiceMonthlyTotal)
        Assert.Equal({20D, 5.75D}, stored.LineItems.Select(Function(lineItem) lineItem.Price))
        Assert.Equal(invoice.Transactions(0).Id, Assert.Single(stored.Transactions).Id)
    End Sub

    <Fact>
    Public Sub GetInvoiceByIdLoadsTheWholeInvoice()
        Dim account = StoredAccount("Vandelay")
        Dim invoice = StoredInvoice(account, New Date(2026, 12, 1), InvoiceStatus.Open)

        Dim stored = _dataManager.GetInvoiceById(invoice.Id)

        Assert.Equal(Tuple.Create(New Date(2026, 12, 1), InvoiceStatus.Open, "INV-1", "December", False),
            Tuple.Create(stored.InvoiceDate, stored.InvoiceStatus, stored.QuickBooksInvoiceNumber, stored.Comments, stored.QuickBooksPaymentRecorded))
        ' The first line item links to the account's stored service.
        Assert.Equal(Tuple.Create(account.AccountServices(0).Id, "monthly"), Tuple.Create(stored.LineItems(0).AccountService.Id, stored.LineItems(0).Comments))
        ' The second line item's AccountService had no Id, so it reads back as Nothing. Its
        ' service name and product id are kept on the line item itself.
        Assert.Equal(Tuple.Create(CType(Nothing, AccountService), "Setup", "QB-SETUP", "once"),
            Tuple.Create(stored.LineItems(1).AccountService, stored.LineItems(1).ServiceName, stored.LineItems(1).QuickBooksProductId, stored.LineItems(1).Comments))
        Assert.Equal(Tuple.Create(invoice.PaymentMethod.Id, "************4242"), Tuple.Create(stored.PaymentMethod.Id, stored.PaymentMethod.CreditCard.MaskedCardNumber))
        Assert.Equal(Tuple.Create(account.Id, "Vandelay"), Tuple.Create(stored.Account.Id, stored.Account.CompanyName))
        Assert.Equal("Card charge", Assert.Single(stored.Transactions).Description)

        ' GetLineItems fills an invoice that carries only an Id, setting both its line items and
        ' its payment method.
        Dim lineItemsOnly As New Invoice(invoice.Id)
        _dataManager.GetLineItems(lineItemsOnly)
        Assert.Equal({20D, 5.75D}, lineItemsOnly.LineItems.Select(Function(lineItem) lineItem.Price))
        Assert.Equal(invoice.PaymentMethod.Id, lineItemsOnly.PaymentMethod.Id)

        ' An Id with no row gives Nothing rather than an exception.
        Assert.Null(_dataManager.GetInvoiceById(Integer.MaxValue))
    End Sub

    <Fact>
    Public Sub GetOpenInvoicesListsOnlyOpenInvoicesDueByTheBillingDate()
        Dim account = StoredAccount("Pendant")
        ' Of these three invoices only the open one dated before the billing date qualifies. The
        ' paid one on the same date and the open one dated after it are left out.
        Dim due = StoredInvoice(account, New Date(2026, 11, 30), InvoiceStatus.Open)
        StoredInvoice(account, New Date(2026, 11, 30), InvoiceStatus.Paid)
        StoredInvoice(account, New Date(2026, 12, 2), InvoiceStatus.Open)

        ' Other tests' invoices share the database, so the results are narrowed to this account.
        Dim open = _dataManager.GetOpenInvoices(New Date(2026, 12, 1)).Where(Function(invoice) invoice.Account.Id = account.Id)

        Dim stored = Assert.Single(open)
        ' Each open invoice comes back with its line items, account and transactions loaded, not
        ' just the invoice itself.
        Assert.Equal(Tuple.Create(due.Id, 25.75D, 2, "Pendant"), Tuple.Create(stored.Id, stored.InvoiceMonthlyTotal, stored.LineItems.Count, stored.Account.CompanyName))
        Assert.Equal("GW-1", Assert.Single(stored.Transactions).GatewayTransactionId)
        ' Passing Nothing as the billing date is expected to fail with SqlTypeException rather
        ' than return an empty result.
        Assert.Throws(Of SqlTypes.SqlTypeException)(Function() _dataManager.GetOpenInvoices(Nothing))
    End Sub

    <Fact>
    Public Sub UpdateInvoiceStoresItsFieldsChangedLineItemAndNewTransaction()
        ' The invoice is loaded fresh, so only the edits below count as changes.
        Dim invoice = _dataManager.GetInvoiceById(StoredInvoice(StoredAccount("Kramerica"), New Date(2026, 12, 1), InvoiceStatus.Open).Id)
        Dim clerk = Guid.NewGuid()
        invoice.InvoiceStatus = InvoiceStatus.Paid
        invoice.Comments = "Paid in full"
        invoice.QuickBooksInvoiceNumber = "INV-2"
        invoice.QuickBooksPaymentRecorded = True
        invoice.UpdatedBy = clerk
        ' Lowering the second price from 5.75 to 4.25 means the update must recompute the stored
        ' monthly total: 20 + 4.25 = 24.25.
        invoice.LineItems(1).Price = 4.25D
        ' The added transaction has no Id, so the update must insert it after the existing charge.
        invoice.Transactions.Add(New Transaction With {.Description = "Refund", .TransactionType = TransactionType.Refund,
            .TransactionDate = New Date(2026, 12, 3), .TransactionAmount = 1.5D})

        _dataManager.UpdateInvoice(invoice)

        Dim stored = _dataManager.GetInvoiceById(invoice.Id)
        Assert.Equal(Tuple.Create(InvoiceStatus.Paid, "Paid in full", "INV-2", True, clerk, 24.25D),
            Tuple.Create(stored.InvoiceStatus, stored.Comments, stored.QuickBooksInvoiceNumber, stored.QuickBooksPaymentRecorded, stored.UpdatedBy, stored.InvoiceMonthlyTotal))
        Assert.Equal({20D, 4.25D}, stored.LineItems.Select(Function(lineItem) lineItem.Price))
        Assert.Equal({"Card charge", "Refund"}, stored.Transactions.Select(Function(transaction) transaction.Description))
    End Sub

    <Fact>
    Public Sub InsertTransactionIsListedWithTheInvoice()
        Dim invoice = StoredInvoice(StoredAccount("Monsters"), New Date(2026, 12, 1), InvoiceStatus.Open)
        ' A failed charge with a time of day, to check that both the false IsSuccessful and the
        ' time survive storage.
        Dim transaction As New Transaction With {.Description = "Declined", .GatewayTransactionId = "GW-9", .TransactionType = TransactionType.Charge,
            .TransactionDate = New Date(2026, 12, 4, 10, 30, 0), .IsSuccessful = False, .TransactionAmount = 25.75D}

        _dataManager.InsertTransaction(transaction, invoice.Id, invoice.PaymentMethod.Id)

        ' The last transaction is the new one, because the invoice already had its charge.
        Dim stored = _dataManager.GetTransactions(invoice.Id).Last()
        Assert.Equal(Tuple.Create(transaction.Id, "Declined", "GW-9", TransactionType.Charge, New Date(2026, 12, 4, 10, 30, 0), False, 25.75D),
            Tuple.Create(stored.Id, stored.Description, stored.GatewayTransactionId, stored.TransactionType, stored.TransactionDate, stored.IsSuccessful, stored.TransactionAmount))
        Dim counts(19) As Integer
        ' Twenty concurrent reads on one manager instance must each see both transactions: the
        ' stored charge and the declined one.
        Parallel.For(0, counts.Length, Sub(i) counts(i) = _dataManager.GetTransactions(invoice.Id).Count)
        Assert.All(counts, Sub(count) Assert.Equal(2, count))
    End Sub
End Class
