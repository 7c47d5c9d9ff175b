' The tests share one database: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Objects as a caller builds them, and stored ones the tests start from.</summary>
Public Module TestData

    ''' <summary>
    ''' Every field is filled so round-trip tests can compare each one. Only Line1 varies, so tests
    ''' tell addresses apart by it.
    ''' </summary>
    Public Function NewAddress(line1 As String) As Address
        Return New Address With {.Line1 = line1, .Line2 = "Suite 2", .City = "Springfield", .State = "IL", .ZipCode = "62701",
            .Country = "USA", .Latitude = "39.78", .Longitude = "-89.65"}
    End Function

    Public Function NewContact(firstName As String) As Contact
        ' The email address is built from the first name, giving each contact a distinct one;
        ' every other field is the same for all contacts.
        Return New Contact With {.FirstName = firstName, .MiddleName = "Q", .LastName = "Public", .PrimaryPhone = "555-0100",
            .SecondaryPhone = "555-0101", .FaxNumber = "555-0102", .EmailAddress = firstName & "@example.com",
            .Website = "example.com", .MobileNumber = "555-0103"}
    End Function

    Public Function NewCard(lastFour As String) As PaymentMethod
        ' The card is not stored here; whichever insert receives it stores it. Payer id 77 and the
        ' expiry month and year are the values the payment method tests expect back.
        Dim card As New PaymentMethod With {.PaymentMethodType = PaymentMethodType.CreditCard, .IsEnabled = True, .GatewayPayerId = 77,
            .BillingAddress = NewAddress("9 Billing Rd"), .BillingContact = NewContact("Bill")}
        card.CreditCard = New CreditCard With {.MaskedCardNumber = "************" & lastFour, .ExpMonth = 3, .ExpYear = 2029}
        Return card
    End Function

    ''' <summary>A catalog service with two prices, stored.</summary>
    Public Function StoredService(name As String) As Service
        ' Every text field is built from the name, so each test's service stays distinct in the
        ' shared catalog.
        Dim service As New Service With {.ProductId = "SKU-" & name, .ServiceName = name, .DisplayText = name & " plan",
            .ServiceDescription = "All of " & name, .QuickBooksProductId = "QB-" & name, .BillingCycle = BillingCycle.Monthly,
            .ServiceType = ServiceType.Recurring}
        ' Two prices: 10.5 with operator = and count 1, then 8.25 with operator >= and count 10.
        ' The catalog tests expect them in this order.
        service.ServicePricing.Add(New ServicePricing With {.Price = 10.5D, .PriceDescription = "Base", .BSCDescription = "B1", .Count = 1, .PricingOperator = "="})
        service.ServicePricing.Add(New ServicePricing With {.Price = 8.25D, .PriceDescription = "Bulk", .BSCDescription = "B2", .Count = 10, .PricingOperator = ">="})
        ' Call is needed because a Visual Basic statement cannot begin with New. Each helper uses
        ' its own AccountDataManager, and the insert fills in the service's Id that callers then
        ' use.
        Call New AccountDataManager().InsertService(service)
        Return service
    End Function

    Public Function NewAccountService(service As Service, notes As String) As AccountService
        ' Each account service gets its own new card ending in 4242, which is stored along with
        ' the service when the account or the service is inserted.
        Return New AccountService With {.Service = service, .PaymentMethod = NewCard("4242"), .ServiceStatus = ServiceStatus.Active,
            .DiscountAmount = 1.5D, .DiscountDescription = "Loyal", .BSCId = 3, .Notes = notes,
            .InitialBillDate = New Date(2026, 12, 1), .DiscountExpireDate = New Date(2027, 6, 30), .CompanyId = 12}
    End Function

    ''' <summary>An account with its addresses, contact and one service of a new catalog service, stored.</summary>
    Public Function StoredAccount(companyName As String) As Account
        ' The gateway ids, user name and password are fixed values that the retrieval tests
        ' compare against.
        Dim account As New Account With {.CompanyName = companyName, .CompanyAddress = NewAddress("1 Main St"),
            .MailingAddress = NewAddress("PO Box 5"), .CompanyContact = NewContact("Ann"), .GatewayGroupId = 4,
            .GatewayCustomerId = 5, .QuickBooksAccountId = "QBA-1", .UserName = "ann", .Password = "secret"}
        ' Each account gets a new catalog service named after the company, so the hosting
        ' service's name identifies the account.
        account.AccountServices.Add(NewAccountService(StoredService(companyName & " hosting"), "first"))
        Call New AccountDataManager().InsertAccount(account)
        Return account
    End Function

    ''' <summary>An invoice for a stored account: a line item for its service, one ad-hoc by name, and a payment.</summary>
    Public Function StoredInvoice(account As Account, invoiceDate As Date, status As InvoiceStatus) As Invoice
        ' This relies on the account having been stored already, so its first service and that
        ' service's payment method have Ids.
        Dim accountService = account.AccountServices(0)
        Dim invoice As New Invoice With {.Account = account, .InvoiceDate = invoiceDate, .InvoiceStatus = status,
            .QuickBooksInvoiceNumber = "INV-1", .Comments = "December", .PaymentMethod = accountService.PaymentMethod}
        invoice.LineItems.Add(New LineItem With {.AccountService = accountService, .Price = 20D, .Comments = "monthly"})
        ' An ad-hoc item: its AccountService has no Id and holds only the payment method and a
        ' product id. It reads back with no AccountService.
        invoice.LineItems.Add(New LineItem With {.ServiceName = "Setup", .Price = 5.75D, .Comments = "once",
            .AccountService = New AccountService With {.PaymentMethod = accountService.PaymentMethod,
                .Service = New Service With {.QuickBooksProductId = "QB-SETUP"}}})
        ' The charge equals the line item sum, 20 + 5.75 = 25.75, and is timed nine hours after
        ' the start of the invoice date.
        invoice.Transactions.Add(New Transaction With {.Description = "Card charge", .GatewayTransactionId = "GW-1",
            .TransactionType = TransactionType.Charge, .TransactionDate = invoiceDate.AddHours(9), .IsSuccessful = True,
            .TransactionAmount = 25.75D})
        Call New AccountDataManager().InsertInvoice(invoice)
        Return invoice
    End Function

End Module
