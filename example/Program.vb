''' <summary>
''' A short use of the library: a catalog service with a price, an account that takes it and pays by card,
''' an invoice for it with a payment, then the open invoices due by today.
''' </summary>
Module Program

    Sub Main()
        Dim dataManager As New AccountDataManager()

        Dim service As New Service With {.ProductId = "HOST-1", .ServiceName = "Web hosting", .DisplayText = "Web hosting",
            .QuickBooksProductId = "QB-HOST", .BillingCycle = BillingCycle.Monthly, .ServiceType = ServiceType.Recurring}
        ' Index 0 of ServicePricing is read back when the line item is priced, so this entry sets
        ' the invoice amount to 29.99.
        service.ServicePricing.Add(New ServicePricing With {.Price = 29.99D, .PriceDescription = "Monthly", .Count = 1, .PricingOperator = "="})
        dataManager.InsertService(service)

        ' The same Address and Contact instances serve as the account's company details and as the
        ' card's billing details.
        Dim office As New Address With {.Line1 = "100 Market St", .City = "Springfield", .State = "IL", .ZipCode = "62701", .Country = "USA"}
        Dim contact As New Contact With {.FirstName = "Dana", .LastName = "Scully", .EmailAddress = "dana@example.com"}
        ' Only the last four characters of this masked number, 4242, are printed in the report
        ' below.
        Dim card As New PaymentMethod With {.PaymentMethodType = PaymentMethodType.CreditCard, .IsEnabled = True,
            .CreditCard = New CreditCard With {.MaskedCardNumber = "************4242", .ExpMonth = 8, .ExpYear = 2029},
            .BillingAddress = office, .BillingContact = contact}
        Dim accountService As New AccountService With {.Service = service, .PaymentMethod = card,
            .ServiceStatus = ServiceStatus.Active, .InitialBillDate = Date.Today}
        Dim account As New Account With {.CompanyName = "Example Corp", .CompanyAddress = office,
            .MailingAddress = New Address With {.Line1 = "PO Box 42", .City = "Springfield", .State = "IL", .ZipCode = "62705", .Country = "USA"},
            .CompanyContact = contact}
        account.AccountServices.Add(accountService)
        dataManager.InsertAccount(account)

        Dim invoice As New Invoice With {.Account = account, .InvoiceDate = Date.Today, .InvoiceStatus = InvoiceStatus.Open, .PaymentMethod = card}
        ' The transaction below takes its amount from InvoiceTotal, the sum of line item prices,
        ' so this line item must be added first: here that gives 29.99, where an empty list would
        ' give 0.
        invoice.LineItems.Add(New LineItem With {.AccountService = accountService, .Price = service.ServicePricing(0).Price})
        invoice.Transactions.Add(New Transaction With {.Description = "Card payment", .TransactionType = TransactionType.Charge,
            .TransactionDate = Date.Now, .IsSuccessful = True, .TransactionAmount = invoice.InvoiceTotal})
        dataManager.InsertInvoice(invoice)

        For Each openInvoice In dataManager.GetOpenInvoices(Date.Today)
            ' InvoiceMonthlyTotal is the amount as read with the invoice, not InvoiceTotal
            ' recomputed from its line items.
            Console.WriteLine("Invoice {0} for {1}: total {2}, paid by card ending {3}", openInvoice.Id, openInvoice.Account.CompanyName,
                openInvoice.InvoiceMonthlyTotal, Right(openInvoice.PaymentMethod.CreditCard.MaskedCardNumber, 4))
            For Each transaction In openInvoice.Transactions
                ' The {0:d} format prints the transaction date in the current culture's short date
                ' pattern, dropping the time taken from Date.Now.
                Console.WriteLine("    {0:d} {1}: {2} ({3})", transaction.TransactionDate, transaction.Description, transaction.TransactionAmount,
                    If(transaction.IsSuccessful, "succeeded", "failed"))
            Next
        Next
    End Sub

End Module
