''' <summary>Accounts, their services, payment methods, addresses, contacts and managers.</summary>
Public Class AccountTests
    ''' <summary>
    ''' Each test inserts fresh data of its own instead of clearing the shared database, so
    ''' assertions look rows up by the Ids the inserts assign.
    ''' </summary>
    Private ReadOnly _dataManager As New AccountDataManager()

    <Fact>
    Public Sub InsertAccountStoresTheAccountWithItsParts()
        ' The manager contact is stored before the account so it already has an Id. The account
        ' insert is expected to link that contact rather than create a new one, which the last
        ' assertion checks by comparing Ids.
        Dim manager = NewContact("Max")
        _dataManager.InsertContact(manager)
        Dim account As New Account With {.CompanyName = "Acme", .CompanyAddress = NewAddress("1 Main St"),
            .MailingAddress = NewAddress("PO Box 5"), .CompanyContact = NewContact("Ann")}
        ' Two services are added in this order, and retrieval is expected to return their notes in
        ' the same order.
        account.AccountServices.Add(NewAccountService(StoredService("Mail"), "one"))
        account.AccountServices.Add(NewAccountService(StoredService("Web"), "two"))
        account.AccountManagers.Add(New AccountManager(manager))

        _dataManager.InsertAccount(account)

        Assert.False(account.IsNew)
        ' The insert must give Ids to every account service and to each service's own payment
        ' method, not only to the account.
        Assert.All(account.AccountServices, Sub(service) Assert.False(service.IsNew OrElse service.PaymentMethod.IsNew))
        Dim stored = _dataManager.RetrieveAccountById(account.Id)
        Assert.Equal("Acme", stored.CompanyName)
        Assert.Equal("PO Box 5", stored.MailingAddress.Line1)
        Assert.Equal({"one", "two"}, stored.AccountServices.Select(Function(service) service.Notes))
        Assert.Equal(manager.Id, Assert.Single(stored.AccountManagers).Id)
    End Sub

    <Fact>
    Public Sub RetrieveAccountByIdLoadsTheWholeAccount()
        Dim account = StoredAccount("Globex")

        Dim stored = _dataManager.RetrieveAccountById(account.Id)

        ' Tuples let one assertion compare several fields at once, and a failure shows both whole
        ' tuples.
        Assert.Equal(Tuple.Create("Globex", 4, 5, "QBA-1", "ann", "secret"),
            Tuple.Create(stored.CompanyName, stored.GatewayGroupId, stored.GatewayCustomerId, stored.QuickBooksAccountId, stored.UserName, stored.Password))
        Assert.Equal(Tuple.Create(account.CompanyAddress.Id, "1 Main St", "Suite 2", "Springfield", "IL", "62701", "USA"),
            Tuple.Create(stored.CompanyAddress.Id, stored.CompanyAddress.Line1, stored.CompanyAddress.Line2, stored.CompanyAddress.City,
                stored.CompanyAddress.State, stored.CompanyAddress.ZipCode, stored.CompanyAddress.Country))
        Assert.Equal("39.78", stored.CompanyAddress.Latitude)
        Assert.Equal("Ann", stored.CompanyContact.FirstName)
        Dim service = Assert.Single(stored.AccountServices)
        ' The caller never sets AccountId, so the insert must fill it from the owning account.
        Assert.Equal(Tuple.Create(account.Id, ServiceStatus.Active, 1.5D, "Loyal", 3, "first", New Date(2026, 12, 1)),
            Tuple.Create(service.AccountId, service.ServiceStatus, service.DiscountAmount, service.DiscountDescription, service.BSCId, service.Notes, service.InitialBillDate))
        ' DiscountExpireDate and CompanyId are read through Value, so they are nullable and are
        ' expected to come back holding a value.
        Assert.Equal(New Date(2027, 6, 30), service.DiscountExpireDate.Value)
        Assert.Equal(12, service.CompanyId.Value)
        Assert.Equal("Globex hosting", service.Service.ServiceName)
        Assert.Equal("************4242", service.PaymentMethod.CreditCard.MaskedCardNumber)
        Assert.Equal("Bill", service.PaymentMethod.BillingContact.FirstName)
        ' A freshly loaded account is expected to be clean, so that only edits made after loading
        ' count as changes.
        Assert.False(stored.IsDirty)
    End Sub

    <Fact>
    Public Sub UpdateAccountStoresItsFieldsAddressContactAndServices()
        ' The account is loaded again instead of reusing the inserted object, so every part starts
        ' clean and only the edits below make parts dirty.
        Dim account = _dataManager.RetrieveAccountById(StoredAccount("Initech").Id)
        account.CompanyName = "Initrode"
        account.CompanyAddress.City = "Austin"
        account.CompanyContact.LastName = "Lumbergh"
        account.AccountServices(0).Notes = "changed"
        ' The added service has no Id, so the update must insert it while updating the edited
        ' first service in place. The stored order is then the changed service followed by the
        ' added one.
        account.AccountServices.Add(NewAccountService(StoredService("Fax"), "added"))

        _dataManager.UpdateAccount(account)

        Dim stored = _dataManager.RetrieveAccountById(account.Id)
        Assert.Equal("Initrode", stored.CompanyName)
        Assert.Equal("Austin", stored.CompanyAddress.City)
        Assert.Equal("Lumbergh", stored.CompanyContact.LastName)
        Assert.Equal({"changed", "added"}, stored.AccountServices.Select(Function(service) service.Notes))
        Assert.Equal("Fax", stored.AccountServices(1).Service.ServiceName)
    End Sub

    <Fact>
    Public Sub InsertAndUpdateAccountServiceOfAnExistingAccount()
        Dim account = StoredAccount("Hooli")
        Dim accountService = NewAccountService(StoredService("Backup"), "new")

        ' The same object is inserted and then updated. The update relies on the Id the insert
        ' assigned, and the final lookup uses that Id too.
        _dataManager.InsertAccountService(account.Id, accountService)
        accountService.ServiceStatus = ServiceStatus.Cancelled
        accountService.DiscountAmount = 2.25D
        accountService.Notes = "cancelled"
        _dataManager.UpdateAccountService(account.Id, accountService)

        Dim stored = _dataManager.RetrieveAccountById(account.Id).AccountServices.Single(Function(service) service.Id = accountService.Id)
        Assert.Equal(Tuple.Create(ServiceStatus.Cancelled, 2.25D, "cancelled", "Backup"),
            Tuple.Create(stored.ServiceStatus, stored.DiscountAmount, stored.Notes, stored.Service.ServiceName))
    End Sub

    <Fact>
    Public Sub PaymentMethodIsStoredReadAndChanged()
        Dim account = StoredAccount("Umbrella")
        Dim card = NewCard("1111")

        ' The account already has the card from its service, so after this insert it lists two
        ' payment methods.
        _dataManager.InsertPaymentMethod(account.Id, card)
        Dim stored = _dataManager.GetPaymentMethodById(card.Id)
        Assert.Equal(Tuple.Create(account.Id, 77, True, PaymentMethodType.CreditCard, "************1111", 3, 2029),
            Tuple.Create(stored.AccountId, stored.GatewayPayerId, stored.IsEnabled, stored.PaymentMethodType,
                stored.CreditCard.MaskedCardNumber, stored.CreditCard.ExpMonth, stored.CreditCard.ExpYear))
        Assert.Equal("9 Billing Rd", stored.BillingAddress.Line1)
        Assert.Equal(2, _dataManager.GetPaymentMethodsByAccount(account.Id).Count)

        ' The changes reach into the nested CreditCard and the BillingContact, so the update is
        ' expected to write the card fields and the contact, not just the payment method itself.
        stored.CreditCard.ExpMonth = 11
        stored.CreditCard.ExpYear = 2033
        stored.BillingContact.FirstName = "Billie"
        _dataManager.UpdatePaymentMethod(account.Id, stored)

        Dim changed = _dataManager.GetPaymentMethodById(card.Id)
        Assert.Equal(Tuple.Create(11, 2033, "Billie"), Tuple.Create(changed.CreditCard.ExpMonth, changed.CreditCard.ExpYear, changed.BillingContact.FirstName))
    End Sub

    <Fact>
    Public Sub CardAndAchComeBackAsStored()
        Dim account = StoredAccount("Stark")
        Dim ach As New PaymentMethod With {.PaymentMethodType = PaymentMethodType.ACH, .IsEnabled = True, .GatewayPayerId = 8,
            .BillingAddress = NewAddress("2 Bank St"), .BillingContact = NewContact("Tony")}
        ' An ACH method carries its details in VirtualCheck instead of CreditCard.
        ach.VirtualCheck = New VirtualCheck With {.MaskedAccountNumber = "******6789", .RoutingNumber = "021000021", .AccountType = "Checking"}

        _dataManager.InsertPaymentMethod(account.Id, ach)

        ' Both read paths are checked: the single lookup and the per-account list. In the list the
        ' ACH method comes last, because the account's card was stored first.
        For Each stored In {_dataManager.GetPaymentMethodById(ach.Id), _dataManager.GetPaymentMethodsByAccount(account.Id).Last()}
            Assert.Equal(Tuple.Create(ach.Id, PaymentMethodType.ACH, "******6789", "021000021", "Checking", "Tony"),
                Tuple.Create(stored.Id, stored.PaymentMethodType, stored.VirtualCheck.MaskedAccountNumber, stored.VirtualCheck.RoutingNumber,
                    stored.VirtualCheck.AccountType, stored.BillingContact.FirstName))
            ' An ACH method still comes back with a CreditCard object whose masked number is null,
            ' so reading CreditCard here needs no null check.
            Assert.Null(stored.CreditCard.MaskedCardNumber)
        Next
        ' The first method in the list is the card stored with the account's service.
        Dim card = _dataManager.GetPaymentMethodsByAccount(account.Id).First()
        Assert.Equal(Tuple.Create(PaymentMethodType.CreditCard, "************4242", 3, 2029, "9 Billing Rd"),
            Tuple.Create(card.PaymentMethodType, card.CreditCard.MaskedCardNumber, card.CreditCard.ExpMonth, card.CreditCard.ExpYear, card.BillingAddress.Line1))
    End Sub

    <Fact>
    Public Sub AddressAndContactAreStoredAndTheContactChanged()
        Dim address = NewAddress("7 Elm St")
        Dim contact = NewContact("Carl")

        _dataManager.InsertAddress(address)
        _dataManager.InsertContact(contact)
        ' One stored Address fills both address slots, and the contact is already stored too. The
        ' account insert is expected to accept these already-stored parts as they are.
        Dim account As New Account With {.CompanyName = "Elm", .CompanyAddress = address, .MailingAddress = address, .CompanyContact = contact}
        _dataManager.InsertAccount(account)
        Assert.Equal("7 Elm St", _dataManager.RetrieveAccountById(account.Id).MailingAddress.Line1)

        Dim stored = _dataManager.GetContactById(contact.Id)
        ' NewContact fills every contact field, so this round trip checks each one. The email
        ' address is built from the first name.
        Assert.Equal(Tuple.Create("Carl", "Q", "Public", "555-0100", "555-0101", "555-0102", "Carl@example.com"),
            Tuple.Create(stored.FirstName, stored.MiddleName, stored.LastName, stored.PrimaryPhone, stored.SecondaryPhone, stored.FaxNumber, stored.EmailAddress))
        Assert.Equal(Tuple.Create("example.com", "555-0103"), Tuple.Create(stored.Website, stored.MobileNumber))

        stored.EmailAddress = "carl@example.org"
        _dataManager.UpdateContact(stored)
        Assert.Equal("carl@example.org", _dataManager.GetContactById(contact.Id).EmailAddress)
    End Sub

    <Fact>
    Public Sub AdminUserBecomesAnAccountManager()
        Dim account = StoredAccount("Wayne")
        Dim admin = NewContact("Alfred")

        ' The admin is stored as a contact, with a user name, a password and a flag, before
        ' becoming a manager. The manager link needs that stored Id.
        _dataManager.InsertAdminUser(admin, "alfred", "butler", True)
        _dataManager.InsertAccountManager(account.Id, admin)

        Dim manager = Assert.Single(_dataManager.GetAccountManagersByAccountId(account.Id))
        Assert.Equal(Tuple.Create(admin.Id, "Alfred"), Tuple.Create(manager.Id, manager.FirstName))
        ' The admin insert is expected to give the contact a non-empty user Guid, which is read
        ' back through the manager list.
        Assert.NotEqual(Guid.Empty, manager.UserId)
    End Sub

    <Fact>
    Public Sub GetAccountServicesLoadsTheListedServices()
        Dim tyrell = StoredAccount("Tyrell")
        Dim first = tyrell.AccountServices(0)
        Dim second = StoredAccount("Cyberdyne").AccountServices(0)
        StoredAccount("Oscorp")

        ' Three accounts exist but only two service Ids are requested. The result must hold only
        ' those two, in the order listed, each with its catalog service and payment method loaded.
        Dim services = _dataManager.GetAccountServices(New List(Of Integer) From {first.Id, second.Id})

        Assert.Equal({first.Id, second.Id}, services.Select(Function(service) service.Id))
        Assert.Equal({"Tyrell hosting", "Cyberdyne hosting"}, services.Select(Function(service) service.Service.ServiceName))
        Assert.Equal({first.PaymentMethod.Id, second.PaymentMethod.Id}, services.Select(Function(service) service.PaymentMethod.Id))
        Assert.Equal(tyrell.Id, services(0).AccountId)
    End Sub

    <Fact>
    Public Sub UpdateOfAnIdWithNoRowThrows()
        Dim contact = NewContact("Ghost")
        ' The contact gets an Id that has no row, then MarkClean so it counts as stored; the later
        ' change then makes it dirty. Without MarkClean the object would stay new and never become
        ' dirty.
        contact.Id = Integer.MaxValue
        contact.MarkClean()
        contact.LastName = "Gone"
        Assert.StartsWith("Failed to update the contact", Assert.Throws(Of Exception)(Sub() _dataManager.UpdateContact(contact)).Message)

        ' A Service built from nothing but an Id is expected to fail the same way, with a message
        ' naming the service.
        Dim service As New Service(Integer.MaxValue)
        Assert.StartsWith("Failed to update the service", Assert.Throws(Of Exception)(Sub() _dataManager.UpdateService(service)).Message)
    End Sub
End Class
