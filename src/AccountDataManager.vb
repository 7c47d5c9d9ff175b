Imports System.Data.SqlClient
Imports System.Configuration

Imports RenbeVio.Accounting.Objects

Public Class AccountDataManager
    ''' <summary>
    ''' Read once per instance from the AccountConnection entry when the manager is constructed.
    ''' Methods that build their own New SqlConnection use it, so each of those calls gets a
    ''' connection independent of the per-thread one returned by Connection. If the entry is
    ''' missing, ConfigurationManager.ConnectionStrings returns Nothing for that name and
    ''' construction fails with NullReferenceException.
    ''' </summary>
    Private _connectionString As String = ConfigurationManager.ConnectionStrings("AccountConnection").ConnectionString

#Region "Inserts"
    Public Sub InsertTransaction(ByRef transaction As Transaction, Optional ByVal invoiceId As Integer = 0, Optional ByVal PaymentMethodId As Integer = 0)
        ' Uses a new SqlConnection from _connectionString rather than the shared Connection, so
        ' writing a transaction while an invoice is being saved does not touch the per-thread
        ' connection the invoice command used.
        Dim sprocCommand As New SqlCommand("dbo.InsertTransaction", New SqlConnection(_connectionString))
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@AccountId", 0)
        sprocCommand.Parameters.AddWithValue("@Description", transaction.Description)
        ' The TransactionType enum is sent as its numeric value. GetTransactions turns that number
        ' back into the enum with Enum.Parse, so both sides must agree on the numbering.
        sprocCommand.Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(transaction.TransactionType))
        sprocCommand.Parameters.AddWithValue("@QBProductId", DBNull.Value)
        sprocCommand.Parameters.AddWithValue("@QBAccountId", DBNull.Value)
        sprocCommand.Parameters.AddWithValue("@QBInvoiceNumber", DBNull.Value)
        sprocCommand.Parameters.AddWithValue("@Date", transaction.TransactionDate)
        sprocCommand.Parameters.AddWithValue("@PaymentMethodId", PaymentMethodId)
        sprocCommand.Parameters.AddWithValue("@AccountServiceId", DBNull.Value)
        sprocCommand.Parameters.AddWithValue("@InvoiceId", invoiceId)
        ' Sent as 1 or 0; GetTransactions reads it back through Convert.ToBoolean on the column's
        ' text.
        sprocCommand.Parameters.AddWithValue("@IsSuccessful", If(transaction.IsSuccessful, 1, 0))
        sprocCommand.Parameters.AddWithValue("@GatewayTransactionId", transaction.GatewayTransactionId)
        sprocCommand.Parameters.AddWithValue("@TransactionAmount", transaction.TransactionAmount)
        sprocCommand.Parameters.AddWithValue("@CreatedDate", transaction.CreationDate)
        sprocCommand.Parameters.AddWithValue("@CreatedBy", transaction.CreatedBy)

        ' A freshly created SqlConnection starts Closed, so this opens it; the state checks let
        ' the same steps also work with a connection that is already open.
        If sprocCommand.Connection.State <> ConnectionState.Open Then
            sprocCommand.Connection.Open()
        End If

        ' ExecuteScalar returns the first column of the first row the procedure selects, and that
        ' value is taken as the new id. Convert.ToInt32 maps a Nothing result (no rows) to 0 but
        ' throws InvalidCastException on DBNull.
        transaction.Id = Convert.ToInt32(sprocCommand.ExecuteScalar())

        If sprocCommand.Connection.State <> ConnectionState.Closed Then
            sprocCommand.Connection.Close()
        End If

        ' MarkClean runs only after the insert has returned an id; if ExecuteScalar throws, this
        ' line is never reached and the object keeps its earlier state.
        transaction.MarkClean()
    End Sub

    ''' <summary>
    ''' Saves an invoice in three steps: first the header row, whose returned id becomes invoice.Id,
    ''' then every line item through insertLineItem, then every transaction through
    ''' InsertTransaction, both keyed by that new id. The header must go first because the children
    ''' need invoice.Id. invoice.Account must be set, and invoice.PaymentMethod must be set whenever
    ''' Transactions is not empty, since its Id is read once per transaction. The children are not
    ''' checked with IsNew, so all of them are inserted.
    ''' </summary>
    Public Sub InsertInvoice(ByRef invoice As Invoice)
        ' Connection returns the calling thread's shared SqlConnection after closing it if it was
        ' open, so the open check below normally finds it Closed.
        Dim sprocCommand As New SqlCommand("dbo.InsertInvoice", Connection)
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@AccountId", invoice.Account.Id)
        sprocCommand.Parameters.AddWithValue("@InvoiceDate", invoice.InvoiceDate)
        sprocCommand.Parameters.AddWithValue("@InvoiceTotal", invoice.InvoiceTotal)
        ' CInt stores the InvoiceStatus enum as its number; GetInvoiceById converts the column
        ' back with Convert.ToInt32.
        sprocCommand.Parameters.AddWithValue("@InvoiceStatus", CInt(invoice.InvoiceStatus))
        sprocCommand.Parameters.AddWithValue("@QBInvoiceNumber", invoice.QuickBooksInvoiceNumber)
        sprocCommand.Parameters.AddWithValue("@CreatedDate", invoice.CreationDate)
        sprocCommand.Parameters.AddWithValue("@CreatedBy", invoice.CreatedBy)
        sprocCommand.Parameters.AddWithValue("@QBPaymentRecord", invoice.QuickBooksPaymentRecorded)
        sprocCommand.Parameters.AddWithValue("@Comments", invoice.Comments)


        If sprocCommand.Connection.State <> ConnectionState.Open Then
            sprocCommand.Connection.Open()
        End If

        ' The id must be stored before the loops below, which pass invoice.Id to every child
        ' insert; if it stayed 0, every child would be written with invoice id 0.
        invoice.Id = Convert.ToInt32(sprocCommand.ExecuteScalar())

        If sprocCommand.Connection.State <> ConnectionState.Closed Then
            sprocCommand.Connection.Close()
        End If

        ' Line items go through the private insertLineItem, which takes the same per-thread
        ' connection again after this command has closed it.
        For Each lineItem In invoice.LineItems
            insertLineItem(lineItem, invoice.Id)
        Next

        For Each transaction In invoice.Transactions
            ' Each transaction is stamped with the new invoice id and the invoice's payment method
            ' id; InsertTransaction opens its own connection for each one.
            InsertTransaction(transaction, invoice.Id, invoice.PaymentMethod.Id)
        Next

        invoice.MarkClean()
    End Sub

    ''' <summary>
    ''' Inserts one line item for the given invoice and writes the returned id back into
    ''' lineItem.Id. lineItem.AccountService must not be Nothing, because its Id chooses between the
    ''' two parameter sets below.
    ''' </summary>
    Private Sub insertLineItem(ByRef lineItem As LineItem, ByVal invoiceId As Integer)
        Dim sprocCommand As New SqlCommand("dbo.InsertLineItem", Connection)

        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@InvoiceId", invoiceId)
        sprocCommand.Parameters.AddWithValue("@AccountServiceId", lineItem.AccountService.Id)
        sprocCommand.Parameters.AddWithValue("@ItemPrice", lineItem.Price)
        sprocCommand.Parameters.AddWithValue("@CreatedDate", lineItem.CreationDate)
        sprocCommand.Parameters.AddWithValue("@CreatedBy", lineItem.CreatedBy)
        sprocCommand.Parameters.AddWithValue("@Comments", lineItem.Comments)

        ' An AccountService Id of 0 marks a line that is not tied to a saved account service. In
        ' that case the service name, payment method id and QB product id are copied onto the row
        ' from the AccountService's own PaymentMethod and Service. Any non-zero Id sends NULL for
        ' all three, and the row depends on @AccountServiceId instead. Example: Id 0 with
        ' ServiceName "Setup" sends "Setup" plus the two nested ids; Id 12 sends 12 and three
        ' NULLs.
        If lineItem.AccountService.Id = 0 Then
            sprocCommand.Parameters.AddWithValue("@ServiceName", lineItem.ServiceName)
            ' This branch also needs AccountService.PaymentMethod and AccountService.Service to be
            ' set, even though the AccountService itself has no saved id.
            sprocCommand.Parameters.AddWithValue("@PaymentMethodId", lineItem.AccountService.PaymentMethod.Id)
            sprocCommand.Parameters.AddWithValue("@QBProductId", lineItem.AccountService.Service.QuickBooksProductId)
        Else
            sprocCommand.Parameters.AddWithValue("@ServiceName", DBNull.Value)
            sprocCommand.Parameters.AddWithValue("@PaymentMethodId", DBNull.Value)
            sprocCommand.Parameters.AddWithValue("@QBProductId", DBNull.Value)
        End If

        If sprocCommand.Connection.State <> ConnectionState.Open Then
            sprocCommand.Connection.Open()
        End If

        ' Same ExecuteScalar contract as the other inserts: the first column of the first row is
        ' the new id, converted with Convert.ToInt32.
        lineItem.Id = Convert.ToInt32(sprocCommand.ExecuteScalar())

        If sprocCommand.Connection.State <> ConnectionState.Closed Then
            sprocCommand.Connection.Close()
        End If

        lineItem.MarkClean()
    End Sub

    ''' <summary>
    ''' Inserts a new account and everything it points to. The company address, company contact and
    ''' mailing address are first inserted if new or updated if dirty, because the account row
    ''' stores their ids. The account row is written next, and its returned id is then used to save
    ''' account services and link account managers. All three referenced objects must be
    ''' non-Nothing. Their relative order does not matter, but all three must come before the
    ''' account insert.
    ''' </summary>
    Public Sub InsertAccount(ByRef account As Account)
        ' IsNew is checked before IsDirty here; UpdateAccount checks them in the reverse order,
        ' which only makes a difference for an object that reports both.
        If account.CompanyAddress.IsNew Then
            InsertAddress(account.CompanyAddress)
        ElseIf account.CompanyAddress.IsDirty Then
            updateAddress(account.CompanyAddress)
        End If

        If account.CompanyContact.IsNew Then
            InsertContact(account.CompanyContact)
        ElseIf account.CompanyContact.IsDirty Then
            UpdateContact(account.CompanyContact)
        End If

        If account.MailingAddress.IsNew Then
            InsertAddress(account.MailingAddress)
        ElseIf account.MailingAddress.IsDirty Then
            updateAddress(account.MailingAddress)
        End If

        Dim sprocCommand As New SqlCommand("dbo.InsertAccount", Connection)
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@CompanyName", account.CompanyName)
        sprocCommand.Parameters.AddWithValue("@CompanyAddressId", account.CompanyAddress.Id)
        sprocCommand.Parameters.AddWithValue("@MailingAddressId", account.MailingAddress.Id)
        sprocCommand.Parameters.AddWithValue("@GatewayGroupId", account.GatewayGroupId)
        sprocCommand.Parameters.AddWithValue("@GatewayCustomerId", account.GatewayCustomerId)
        sprocCommand.Parameters.AddWithValue("@QBAccountId", account.QuickBooksAccountId)
        sprocCommand.Parameters.AddWithValue("@CompanyContactId", account.CompanyContact.Id)
        sprocCommand.Parameters.AddWithValue("@CreatedBy", account.CreatedBy)
        ' Taken from this machine's local clock with Date.Now at the moment of the insert, not
        ' from any value held on the Account.
        sprocCommand.Parameters.AddWithValue("@CreatedDate", Date.Now)
        ' Nothing or an empty string is sent as NULL. IIf evaluates both branches and returns
        ' Object; both branches here are plain values, so evaluating both has no side effect.
        sprocCommand.Parameters.AddWithValue("@UserName", IIf(String.IsNullOrEmpty(account.UserName), DBNull.Value, account.UserName))
        sprocCommand.Parameters.AddWithValue("@Password", IIf(String.IsNullOrEmpty(account.Password), DBNull.Value, account.Password))

        ' Opened without a state check. This depends on Connection handing back a closed
        ' connection, because Open on an already open SqlConnection throws
        ' InvalidOperationException.
        sprocCommand.Connection.Open()

        ' Assigning ExecuteScalar's Object result directly to an Integer property relies on
        ' implicit narrowing, which requires Option Strict Off. A DBNull result would throw
        ' InvalidCastException here.
        account.Id = sprocCommand.ExecuteScalar

        sprocCommand.Connection.Close()

        ' Account services are saved only after account.Id exists, since both InsertAccountService
        ' and UpdateAccountService receive it as accountId. Services that are neither new nor
        ' dirty are skipped.
        For Each accountService As AccountService In account.AccountServices
            If accountService.IsNew Then
                InsertAccountService(account.Id, accountService)
            ElseIf accountService.IsDirty Then
                UpdateAccountService(account.Id, accountService)
            End If
        Next

        ' Every manager in the list is linked, with no IsNew check. Each manager's contact must
        ' already have an Id, because InsertAccountManager writes only the link.
        For Each accountManager As Contact In account.AccountManagers
            InsertAccountManager(account.Id, accountManager)
        Next

        account.MarkClean()

    End Sub

    Public Sub InsertAccountService(accountId As Integer, ByRef accountService As AccountService)

        If accountService.PaymentMethod.IsNew Then
            InsertPaymentMethod(accountId, accountService.PaymentMethod)
        ElseIf accountService.PaymentMethod.IsDirty Then
            UpdatePaymentMethod(accountId, accountService.PaymentMethod)
        End If

        Dim sprocCommand = New SqlCommand("dbo.InsertAccountService", Connection)
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@AccountId", accountId)
        sprocCommand.Parameters.AddWithValue("@StatusId", CInt(accountService.ServiceStatus))
        sprocCommand.Parameters.AddWithValue("@ServiceId", accountService.Service.Id)
        sprocCommand.Parameters.AddWithValue("@PaymentMethodId", accountService.PaymentMethod.Id)
        sprocCommand.Parameters.AddWithValue("@Discount", accountService.DiscountAmount)
        ' The parameter name @DiscountDesription is spelled the same way as the DiscountDesription
        ' reader column used by the retrieval methods. Any rename has to change the procedure,
        ' this parameter and those reads together.
        sprocCommand.Parameters.AddWithValue("@DiscountDesription", accountService.DiscountDescription)
        sprocCommand.Parameters.AddWithValue("@BSCId", accountService.BSCId)
        sprocCommand.Parameters.AddWithValue("@Notes", accountService.Notes)
        sprocCommand.Parameters.AddWithValue("@InitialBillDate", accountService.InitialBillDate)
        ' CreatedDate comes from Date.Now at insert time, while CreatedBy is still taken from the
        ' object.
        sprocCommand.Parameters.AddWithValue("@CreatedDate", Date.Now)
        sprocCommand.Parameters.AddWithValue("@CreatedBy", accountService.CreatedBy)

        ' An empty Nullable boxes to Nothing, and SqlClient treats a parameter whose Value is
        ' Nothing as not supplied. That is why DBNull.Value is sent explicitly for the empty case,
        ' here and for CompanyId below.
        If accountService.DiscountExpireDate.HasValue Then
            sprocCommand.Parameters.AddWithValue("@DiscountExpireDate", accountService.DiscountExpireDate.Value)
        Else
            sprocCommand.Parameters.AddWithValue("@DiscountExpireDate", DBNull.Value)
        End If

        If accountService.CompanyId.HasValue Then
            sprocCommand.Parameters.AddWithValue("@CompanyId", accountService.CompanyId.Value)
        Else
            sprocCommand.Parameters.AddWithValue("@CompanyId", DBNull.Value)
        End If


        sprocCommand.Connection.Open()

        accountService.Id = sprocCommand.ExecuteScalar

        sprocCommand.Connection.Close()
        accountService.MarkClean()

    End Sub


    ''' <summary>
    ''' Inserts a payment method for accountId after saving its billing address and billing contact,
    ''' whose ids the row references. Which fields are stored depends on PaymentMethodType. ACH
    ''' stores the last four characters of the masked account number, plus the account type and
    ''' routing number. Any other type is treated as a card and stores the last four characters of
    ''' the masked card number plus an expiry date.
    ''' </summary>
    Public Sub InsertPaymentMethod(accountId As Integer, ByRef paymentMethod As PaymentMethod)

        If paymentMethod.BillingAddress.IsNew Then
            InsertAddress(paymentMethod.BillingAddress)
        ElseIf paymentMethod.BillingAddress.IsDirty Then
            updateAddress(paymentMethod.BillingAddress)
        End If

        If paymentMethod.BillingContact.IsNew Then
            InsertContact(paymentMethod.BillingContact)
        ElseIf paymentMethod.BillingContact.IsDirty Then
            UpdateContact(paymentMethod.BillingContact)
        End If

        Dim sprocCommand = New SqlCommand("dbo.InsertAccountPaymentMethod", Connection)

        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@AccountId", accountId)
        sprocCommand.Parameters.AddWithValue("@GatewayPayerId", paymentMethod.GatewayPayerId)
        sprocCommand.Parameters.AddWithValue("@isEnabled", If(paymentMethod.IsEnabled, 1, 0))

        ' Only ACH is handled separately; every other PaymentMethodType value falls into the card
        ' branch and needs CreditCard to be set.
        If paymentMethod.PaymentMethodType = Objects.PaymentMethodType.ACH Then
            ' Only the last four characters of the masked number are kept: for "******6789", which
            ' has 10 characters, Substring(6, 4) gives "6789". A masked value shorter than four
            ' characters makes Substring throw ArgumentOutOfRangeException, and a Nothing value
            ' throws NullReferenceException.
            sprocCommand.Parameters.AddWithValue("@CCLastFour", paymentMethod.VirtualCheck.MaskedAccountNumber.Substring(paymentMethod.VirtualCheck.MaskedAccountNumber.Length - 4, 4))
            sprocCommand.Parameters.AddWithValue("@AccountType", paymentMethod.VirtualCheck.AccountType)
            sprocCommand.Parameters.AddWithValue("@ExpireDate", DBNull.Value)
            sprocCommand.Parameters.AddWithValue("@RoutingNumber", paymentMethod.VirtualCheck.RoutingNumber)
        Else
            sprocCommand.Parameters.AddWithValue("@CCLastFour", paymentMethod.CreditCard.MaskedCardNumber.Substring(paymentMethod.CreditCard.MaskedCardNumber.Length - 4, 4))
            ' The expiry is stored as the first day of the card's expiry month, built from ExpYear
            ' and GetTwoDigitMonth; for month 3 of year Y it is day 1 of March in year Y. The
            ' retrieval methods read back only Month and Year from it. A month or year outside the
            ' valid range makes the Date constructor throw ArgumentOutOfRangeException.
            sprocCommand.Parameters.AddWithValue("@ExpireDate", New Date(paymentMethod.CreditCard.ExpYear, paymentMethod.CreditCard.GetTwoDigitMonth, 1))
            sprocCommand.Parameters.AddWithValue("@AccountType", DBNull.Value)
            sprocCommand.Parameters.AddWithValue("@RoutingNumber", DBNull.Value)
        End If
        sprocCommand.Parameters.AddWithValue("@BillingContactId", paymentMethod.BillingContact.Id)
        sprocCommand.Parameters.AddWithValue("@BillingAddressId", paymentMethod.BillingAddress.Id)
        ' The enum is converted to Int32 here, matching the Convert.ToInt32 read in
        ' GetPaymentMethodById and GetPaymentMethodsByAccount.
        sprocCommand.Parameters.AddWithValue("@PaymentMethodType", Convert.ToInt32(paymentMethod.PaymentMethodType))
        sprocCommand.Parameters.AddWithValue("@CreatedDate", Date.Now)
        sprocCommand.Parameters.AddWithValue("@CreatedBy", paymentMethod.CreatedBy)

        sprocCommand.Connection.Open()

        paymentMethod.Id = sprocCommand.ExecuteScalar()

        sprocCommand.Connection.Close()
        paymentMethod.MarkClean()

    End Sub

    ''' <summary>
    ''' Inserts an address and stores the returned id. Latitude and Longitude are sent as they
    ''' stand, whereas updateAddress turns empty values into NULL.
    ''' </summary>
    Public Sub InsertAddress(ByRef address As Address)
        Dim sprocCommand = New SqlCommand("dbo.InsertAddress", Connection)

        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@Line1", address.Line1)
        sprocCommand.Parameters.AddWithValue("@Line2", address.Line2)
        sprocCommand.Parameters.AddWithValue("@City", address.City)
        sprocCommand.Parameters.AddWithValue("@State", address.State)
        sprocCommand.Parameters.AddWithValue("@Zip", address.ZipCode)
        sprocCommand.Parameters.AddWithValue("@Latitude", address.Latitude)
        sprocCommand.Parameters.AddWithValue("@Longitude", address.Longitude)
        sprocCommand.Parameters.AddWithValue("@CreatedDate", Date.Now)
        sprocCommand.Parameters.AddWithValue("@CreatedBy", address.CreatedBy)
        sprocCommand.Parameters.AddWithValue("@Country", address.Country)

        sprocCommand.Connection.Open()

        address.Id = sprocCommand.ExecuteScalar()

        sprocCommand.Connection.Close()
        address.MarkClean()
    End Sub

    ''' <summary>
    ''' Inserts one contact row and records its id. InsertAccount, InsertPaymentMethod,
    ''' InsertAdminUser and the update methods rely on that id being set here before they write rows
    ''' that refer to it.
    ''' </summary>
    Public Sub InsertContact(ByRef contact As Contact)

        Dim sprocCommand = New SqlCommand("dbo.InsertContact", Connection)

        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@FirstName", contact.FirstName)
        sprocCommand.Parameters.AddWithValue("@MiddleName", contact.MiddleName)
        sprocCommand.Parameters.AddWithValue("@LastName", contact.LastName)
        sprocCommand.Parameters.AddWithValue("@PrimaryPhone", contact.PrimaryPhone)
        sprocCommand.Parameters.AddWithValue("@SecondaryPhone", contact.SecondaryPhone)
        sprocCommand.Parameters.AddWithValue("@Fax", contact.FaxNumber)
        sprocCommand.Parameters.AddWithValue("@EmailAddress", contact.EmailAddress)
        sprocCommand.Parameters.AddWithValue("@WebSite", contact.Website)
        sprocCommand.Parameters.AddWithValue("@MobilePhone", contact.MobileNumber)
        sprocCommand.Parameters.AddWithValue("@CreatedDate", Date.Now)
        sprocCommand.Parameters.AddWithValue("@CreatedBy", contact.CreatedBy)

        sprocCommand.Connection.Open()

        contact.Id = sprocCommand.ExecuteScalar()

        sprocCommand.Connection.Close()
        contact.MarkClean()
    End Sub

    ''' <summary>
    ''' Inserts a service and then each of its pricing rows. The service command opens the
    ''' per-thread connection. Each pricing iteration builds a new command through Connection, and
    ''' that getter first closes the same connection, so the loop reopens and closes it for every
    ''' row. The service id must be known before the loop because every pricing row carries it.
    ''' </summary>
    Public Sub InsertService(ByRef service As Service)

        Dim sprocCommand = New SqlCommand("dbo.InsertService", Connection)
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@SKU", service.ProductId)
        sprocCommand.Parameters.AddWithValue("@Name", service.ServiceName)
        sprocCommand.Parameters.AddWithValue("@DisplayText", service.DisplayText)
        sprocCommand.Parameters.AddWithValue("@ServiceDescription", service.ServiceDescription)
        sprocCommand.Parameters.AddWithValue("@QBProductId", service.QuickBooksProductId)
        sprocCommand.Parameters.AddWithValue("@CycleId", CInt(service.BillingCycle))
        sprocCommand.Parameters.AddWithValue("@ServiceType", CInt(service.ServiceType))
        sprocCommand.Parameters.AddWithValue("@NonRecurring", DBNull.Value)
        sprocCommand.Parameters.AddWithValue("@Expiring", DBNull.Value)
        sprocCommand.Parameters.AddWithValue("@IsDisabled", service.IsDisabled)

        sprocCommand.Connection.Open()

        ' The id is kept in a local as well as on the service, because the loop reassigns
        ' sprocCommand and reads serviceId for every pricing row.
        Dim serviceId As Integer = sprocCommand.ExecuteScalar()
        service.Id = serviceId

        For Each pricing In service.ServicePricing
            ' This procedure name has no dbo. prefix, unlike the one in InsertServicePricing, so
            ' SQL Server resolves it through the caller's default schema.
            sprocCommand = New SqlCommand("InsertServicePricing", Connection)
            sprocCommand.Connection.Open()

            sprocCommand.CommandType = CommandType.StoredProcedure

            sprocCommand.Parameters.AddWithValue("@ServiceId", serviceId)
            sprocCommand.Parameters.AddWithValue("@Price", pricing.Price)
            sprocCommand.Parameters.AddWithValue("@Description", pricing.PriceDescription)
            sprocCommand.Parameters.AddWithValue("@BSCDescription", pricing.BSCDescription)
            ' A Count of zero or less is stored as 1: a Count of 0 or -2 sends 1, and a Count of 3
            ' sends 3. UpdateServicePricing passes Count unchanged.
            sprocCommand.Parameters.AddWithValue("@Count", If(pricing.Count > 0, pricing.Count, 1))
            sprocCommand.Parameters.AddWithValue("@Operator", pricing.PricingOperator)

            pricing.Id = sprocCommand.ExecuteScalar()
            sprocCommand.Connection.Close()
        Next

        ' After the loop, sprocCommand is the last pricing command, whose connection was already
        ' closed inside the loop. When ServicePricing is empty, sprocCommand is still the service
        ' command, and this line is what closes the connection opened for the service insert.
        If sprocCommand.Connection.State = ConnectionState.Open Then sprocCommand.Connection.Close()
        service.MarkClean()

    End Sub

    ''' <summary>
    ''' Inserts one pricing row for serviceId and stores its id. It opens the connection only if it
    ''' finds it Closed, and closes only what it opened itself. Because Connection closes an open
    ''' connection before returning it, the connection is normally found Closed here. UpdateService
    ''' calls this for pricing items that are new.
    ''' </summary>
    Private Sub InsertServicePricing(ByRef servicePricing As ServicePricing, serviceId As Integer)

        Dim sprocCommand = New SqlCommand("dbo.InsertServicePricing", Connection)
        Dim needsClosing As Boolean = False

        If sprocCommand.Connection.State = ConnectionState.Closed Then
            sprocCommand.Connection.Open()
            needsClosing = True
        End If

        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@ServiceId", serviceId)
        sprocCommand.Parameters.AddWithValue("@Price", servicePricing.Price)
        sprocCommand.Parameters.AddWithValue("@Description", servicePricing.PriceDescription)
        sprocCommand.Parameters.AddWithValue("@BSCDescription", servicePricing.BSCDescription)
        ' Same rule as in InsertService: a Count that is not positive becomes 1.
        sprocCommand.Parameters.AddWithValue("@Count", If(servicePricing.Count > 0, servicePricing.Count, 1))
        sprocCommand.Parameters.AddWithValue("@Operator", servicePricing.PricingOperator)

        servicePricing.Id = sprocCommand.ExecuteScalar()

        If needsClosing Then
            sprocCommand.Connection.Close()
        End If

    End Sub

    ''' <summary>
    ''' Writes only the link between accountId and an existing contact, using ExecuteNonQuery
    ''' because no id comes back. The contact itself is neither inserted nor updated here.
    ''' </summary>
    Public Sub InsertAccountManager(accountId As Integer, ByRef accountManager As Contact)
        Dim sprocCommand = New SqlCommand("dbo.InsertAccountManager", Connection)
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@AccountId", accountId)
        sprocCommand.Parameters.AddWithValue("@ContactId", accountManager.Id)

        sprocCommand.Connection.Open()

        sprocCommand.ExecuteNonQuery()

        sprocCommand.Connection.Close()

    End Sub
    ''' <summary>
    ''' Always creates the contact through InsertContact, then writes the admin user row linked to
    ''' the contact id that call has just set. username and password go to the procedure exactly as
    ''' passed, and isAccountManager is sent as 1 or 0.
    ''' </summary>
    Public Sub InsertAdminUser(ByRef contactInfo As Contact, ByVal username As String, ByVal password As String, ByVal isAccountManager As Boolean)
        InsertContact(contactInfo)
        Dim sprocCommand = New SqlCommand("dbo.InsertAdminUser", Connection)
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@ContactId", contactInfo.Id)
        sprocCommand.Parameters.AddWithValue("@Login", username)
        sprocCommand.Parameters.AddWithValue("@Password", password)
        sprocCommand.Parameters.AddWithValue("@isAccountManager", If(isAccountManager, 1, 0))

        sprocCommand.Connection.Open()

        sprocCommand.ExecuteNonQuery()

        sprocCommand.Connection.Close()

    End Sub

#End Region

#Region "Retrieval"

    ''' <summary>
    ''' ThreadStatic gives each thread its own value of this Shared field, so all AccountDataManager
    ''' instances on one thread share a single SqlConnection and different threads never share one.
    ''' The = Nothing initializer does not run per thread, but every thread starts with Nothing
    ''' anyway.
    ''' </summary>
    <ThreadStatic> Private Shared _connection As SqlConnection = Nothing
    ''' <summary>
    ''' Lazily creates the thread's connection from the AccountConnection string and closes it if it
    ''' is open before returning it. Every caller on the thread therefore gets the same
    ''' SqlConnection object, and any Get closes a command that another method on this thread is
    ''' still using. Callers must finish with the connection before anything else on the thread
    ''' reads Connection.
    ''' </summary>
    Private Shared ReadOnly Property Connection() As SqlConnection
        Get

            If _connection Is Nothing Then
                _connection = New SqlConnection(ConfigurationManager.ConnectionStrings("AccountConnection").ConnectionString)
            End If

            ' Closing here is what lets callers call Open without a state check; a connection in
            ' any state other than Open is returned unchanged.
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If

            Return _connection

        End Get
    End Property




    ''' <summary>
    ''' Loads one invoice by id together with its line items, transactions and account, or returns
    ''' Nothing when the procedure yields no row. The header is read first and its AccountId is kept
    ''' aside. The reader and connection are closed before the three nested loads, each of which
    ''' opens a connection of its own.
    ''' </summary>
    Public Function GetInvoiceById(ByVal invoiceId As Integer) As Invoice
        Dim invoiceAccountId As Integer

        Dim invoice As Invoice = Nothing

        Dim sprocCommand As New SqlCommand("dbo.GetInvoice", New SqlConnection(_connectionString))

        Dim sprocReader As SqlDataReader = Nothing
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@InvoiceId", invoiceId)
        Try
            If sprocCommand.Connection.State = ConnectionState.Closed Then
                sprocCommand.Connection.Open()
            End If

            sprocReader = sprocCommand.ExecuteReader()

            If sprocReader.Read Then

                ' Columns converted through ToString, like this one, must be non-NULL: DBNull
                ' gives an empty string, and Convert.ToInt32 or Convert.ToDateTime then throws
                ' FormatException.
                invoice = New Invoice(Convert.ToInt32(sprocReader("InvoiceId").ToString))

                invoice.InvoiceDate = Convert.ToDateTime(sprocReader("InvoiceDate").ToString)
                ' Convert.ToInt32 yields an Integer, which is assigned to the enum-typed property
                ' by implicit conversion.
                invoice.InvoiceStatus = Convert.ToInt32(sprocReader("InvoiceStatus"))
                invoice.QuickBooksInvoiceNumber = sprocReader("QBInvoiceNumber").ToString
                ' The InvoiceAmount column is loaded into InvoiceMonthlyTotal, while InsertInvoice
                ' and UpdateInvoice write InvoiceTotal.
                invoice.InvoiceMonthlyTotal = Convert.ToDecimal(sprocReader("InvoiceAmount").ToString)

                If sprocReader("QBPaymentRecord") IsNot DBNull.Value Then
                    invoice.QuickBooksPaymentRecorded = Convert.ToBoolean(sprocReader("QBPaymentRecord").ToString)
                End If

                If sprocReader("UpdatedBy") IsNot DBNull.Value Then
                    ' UpdatedBy is rebuilt as a Guid from the column's text, so any non-NULL value
                    ' must be a GUID string or the constructor throws FormatException.
                    invoice.UpdatedBy = New Guid(sprocReader("UpdatedBy").ToString)
                End If

                If sprocReader("UpdatedDate") IsNot DBNull.Value Then
                    invoice.UpdatedDate = Convert.ToDateTime(sprocReader("UpdatedDate").ToString)
                End If
                If sprocReader("Comments") IsNot DBNull.Value Then
                    invoice.Comments = sprocReader("Comments")
                End If
                ' Kept in a local so the account can be loaded after this reader is closed.
                invoiceAccountId = Convert.ToInt32(sprocReader("AccountId"))

            End If

            sprocReader.Close()
            sprocCommand.Connection.Close()

            ' Only a found invoice gets its children loaded; a missing invoice is returned as
            ' Nothing without any further queries.
            If invoice IsNot Nothing Then
                ' GetLineItems fills invoice.LineItems in place through the ByRef parameter, and
                ' it also sets invoice.PaymentMethod when that is Nothing.
                GetLineItems(invoice)
                invoice.Transactions = GetTransactions(invoice.Id)
                invoice.Account = RetrieveAccountById(invoiceAccountId)
            End If


        Catch ex As Exception
            ' On any failure, the connection is closed if it is still open and the reader is
            ' closed, and then Throw rethrows the original exception with its stack trace. The
            ' nested loads use their own connections, which this block does not touch.
            If sprocCommand IsNot Nothing AndAlso
             sprocCommand.Connection IsNot Nothing AndAlso
              sprocCommand.Connection.State = ConnectionState.Open Then
                sprocCommand.Connection.Close()
            End If

            If sprocReader IsNot Nothing Then
                sprocReader.Close()
            End If
            Throw
        End Try

        Return invoice

    End Function

    ''' <summary>
    ''' Returns every invoice the procedure reports for the given billing date, each with its line
    ''' items, transactions and account loaded. Each invoice costs three further loads after the
    ''' list query: ten open invoices mean ten GetLineItems, ten GetTransactions and ten
    ''' RetrieveAccountById calls, and each of those fans out further. scheduledBillDate is passed
    ''' ByRef but is only read.
    ''' </summary>
    Public Function GetOpenInvoices(ByRef scheduledBillDate As Date) As List(Of Invoice)

        Dim invoiceList As New List(Of Invoice)

        Dim sprocCommand As New SqlCommand("dbo.GetOpenInvoices", New SqlConnection(_connectionString))

        Dim sprocReader As SqlDataReader = Nothing
        ' Maps invoice id to account id so that each account can be loaded after the reader is
        ' closed; a repeated invoice id in the result makes Dictionary.Add throw
        ' ArgumentException.
        Dim accountInvoices As New Dictionary(Of Integer, Integer)
        sprocCommand.CommandType = CommandType.StoredProcedure

        Try
            sprocCommand.Parameters.AddWithValue("@BillingDate", scheduledBillDate)

            If sprocCommand.Connection.State = ConnectionState.Closed Then
                sprocCommand.Connection.Open()
            End If


            sprocReader = sprocCommand.ExecuteReader()
            Dim invoice As Invoice

            While sprocReader.Read

                invoice = New Invoice(Convert.ToInt32(sprocReader("InvoiceId").ToString))

                invoice.InvoiceDate = Convert.ToDateTime(sprocReader("InvoiceDate").ToString)
                ' The status is set to Open for every row instead of being read from the result.
                invoice.InvoiceStatus = InvoiceStatus.Open
                invoice.InvoiceMonthlyTotal = Convert.ToDecimal(sprocReader("InvoiceAmount").ToString)
                invoice.QuickBooksInvoiceNumber = sprocReader("QBInvoiceNumber").ToString

                If sprocReader("UpdatedBy") IsNot DBNull.Value Then
                    invoice.UpdatedBy = New Guid(sprocReader("UpdatedBy").ToString)
                End If

                If sprocReader("UpdatedDate") IsNot DBNull.Value Then
                    invoice.UpdatedDate = Convert.ToDateTime(sprocReader("UpdatedDate").ToString)
                End If

                If sprocReader("QBPaymentRecord") IsNot DBNull.Value Then
                    invoice.QuickBooksPaymentRecorded = Convert.ToBoolean(sprocReader("QBPaymentRecord").ToString)
                End If

                If sprocReader("Comments") IsNot DBNull.Value Then
                    invoice.Comments = sprocReader("Comments")
                End If

                accountInvoices.Add(invoice.Id, Convert.ToInt32(sprocReader("AccountId")))
                invoiceList.Add(invoice)
            End While

            sprocReader.Close()
            sprocCommand.Connection.Close()

            ' The child loads run only after the list reader and its connection are closed. Each
            ' nested call opens its own connection, except GetTransactions, which uses the
            ' per-thread one.
            For Each item In invoiceList
                GetLineItems(item)
                item.Transactions = GetTransactions(item.Id)
                item.Account = RetrieveAccountById(accountInvoices.Item(item.Id))
            Next

        Catch ex As Exception
            If sprocCommand IsNot Nothing AndAlso
             sprocCommand.Connection IsNot Nothing AndAlso
              sprocCommand.Connection.State = ConnectionState.Open Then
                sprocCommand.Connection.Close()
            End If

            If sprocReader IsNot Nothing Then
                sprocReader.Close()
            End If
            Throw
        End Try

        Return invoiceList

    End Function
    ''' <summary>
    ''' Replaces invoice.LineItems with the items stored for invoice.Id, attaching each item's
    ''' AccountService when its id is non-zero, and fills invoice.PaymentMethod when it is still
    ''' Nothing. All rows are read in one pass, with the related ids remembered in locals; the
    ''' related objects are loaded only after the reader is closed.
    ''' </summary>
    Public Sub GetLineItems(ByRef invoice As Invoice)

        Dim sprocCommand = New SqlCommand("dbo.GetLineItems", New SqlConnection(_connectionString))
        Dim lineItems = New List(Of LineItem)()
        Dim sprocReader As SqlDataReader = Nothing
        ' Maps line item id to account service id; a duplicate line item id in the result makes
        ' Add throw ArgumentException.
        Dim accountServiceIds As New Dictionary(Of Integer, Integer)
        ' Holds the PaymentMethodId of the last row that had one, so when rows disagree the last
        ' one wins. It stays 0 when no row has a value.
        Dim paymentMethodId As Integer = 0
        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@InvoiceId", invoice.Id)
        Try
            If sprocCommand.Connection.State = ConnectionState.Closed Then
                sprocCommand.Connection.Open()
            End If

            sprocReader = sprocCommand.ExecuteReader()

            While sprocReader.Read()
                Dim lineItem = New LineItem(Convert.ToInt32(sprocReader("LineItemId")))
                lineItem.Price = Convert.ToDecimal(sprocReader("ItemPrice").ToString())
                ' AccountServiceId is converted from its text, so a NULL in that column gives an
                ' empty string and Convert.ToInt32 throws FormatException. A stored 0 marks a line
                ' that is not tied to an account service.
                accountServiceIds.Add(lineItem.Id, Convert.ToInt32(sprocReader("AccountServiceId").ToString))
                If sprocReader("PaymentMethodId") IsNot DBNull.Value Then
                    paymentMethodId = Convert.ToInt32(sprocReader("PaymentMethodId").ToString)
                End If

                If sprocReader("ServiceName") IsNot DBNull.Value Then
                    lineItem.ServiceName = sprocReader("ServiceName").ToString
                End If

                If sprocReader("QBProductId") IsNot DBNull.Value Then
                    lineItem.QuickBooksProductId = sprocReader("QBProductId").ToString
                End If

                If sprocReader("Comments") IsNot DBNull.Value Then
                    lineItem.Comments = sprocReader("Comments")
                End If

                ' Each item is marked clean as soon as its fields are set; items that receive an
                ' AccountService below are marked clean again after that assignment.
                lineItem.MarkClean()
                lineItems.Add(lineItem)
            End While


            sprocReader.Close()
            sprocCommand.Connection.Close()

        Catch
            If sprocCommand IsNot Nothing AndAlso
                sprocCommand.Connection IsNot Nothing AndAlso
                sprocCommand.Connection.State = ConnectionState.Open Then
                sprocCommand.Connection.Close()
            End If

            If sprocReader IsNot Nothing Then
                sprocReader.Close()
            End If
            Throw
        End Try

        For Each item In lineItems

            ' Items whose account service id is 0 keep AccountService as Nothing, which
            ' UpdateLineItem handles the same way as an AccountService with Id 0.
            If accountServiceIds.Item(item.Id) <> 0 Then
                item.AccountService = GetAccountServiceById(accountServiceIds.Item(item.Id))
                item.MarkClean()
            End If

        Next

        ' The whole list is replaced, not merged; an invoice with no rows ends up with an empty
        ' list.
        invoice.LineItems = lineItems

        ' An existing PaymentMethod is left alone. When none is set and no row had a
        ' PaymentMethodId, GetPaymentMethodById(0) is called and returns a PaymentMethod
        ' constructed with Id 0.
        If invoice.PaymentMethod Is Nothing Then
            invoice.PaymentMethod = GetPaymentMethodById(paymentMethodId)
        End If


    End Sub
    ''' <summary>
    ''' Returns all transactions for an invoice in the order the procedure returns them, or an empty
    ''' list if there are none. Unlike the other readers, it runs on the per-thread shared
    ''' connection from Connection.
    ''' </summary>
    Public Function GetTransactions(ByVal invoiceId As Integer) As List(Of Transaction)

        Dim transactions As New List(Of Transaction)

        Dim sprocCommand = New SqlCommand("dbo.GetTransactions", Connection)

        Dim sprocReader As SqlDataReader = Nothing

        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@InvoiceId", invoiceId)


        Try
            If sprocCommand.Connection.State = ConnectionState.Closed Then
                sprocCommand.Connection.Open()
            End If

            sprocReader = sprocCommand.ExecuteReader()

            While sprocReader.Read()
                Dim transaction = New Transaction(Convert.ToInt32(sprocReader("TransactionId").ToString))

                transaction.Description = sprocReader("Description").ToString

                transaction.GatewayTransactionId = sprocReader("GatewayTransactionId").ToString

                transaction.TransactionAmount = Convert.ToDecimal(sprocReader("TransactionAmount").ToString)

                transaction.TransactionDate = Convert.ToDateTime(sprocReader("Date").ToString)

                ' Enum.Parse accepts numeric text, so "2" becomes the TransactionType whose value
                ' is 2. A number with no named member is still accepted and stored as that value,
                ' while non-numeric text that matches no name throws ArgumentException. The Object
                ' result reaches the typed property by implicit conversion.
                transaction.TransactionType = [Enum].Parse(GetType(TransactionType), sprocReader("TransactionTypeId").ToString)

                ' Convert.ToBoolean on the text accepts "True" or "False", which is what a bit
                ' column's Boolean value produces; numeric text such as "1" would throw
                ' FormatException.
                transaction.IsSuccessful = Convert.ToBoolean(sprocReader("IsSuccessful").ToString)

                transactions.Add(transaction)
            End While

            sprocReader.Close()
            sprocCommand.Connection.Close()

        Catch

            If sprocCommand IsNot Nothing AndAlso
            sprocCommand.Connection IsNot Nothing AndAlso
            sprocCommand.Connection.State = ConnectionState.Open Then
                sprocCommand.Connection.Close()
            End If

            If sprocReader IsNot Nothing Then
                sprocReader.Close()
            End If
            Throw
        End Try

        Return transactions

    End Function

    ''' <summary>
    ''' Builds an Account with the given id from the account row, then loads its managers, services,
    ''' company and mailing addresses, and company contact through the other Get methods. The
    ''' Account is created before any query runs, so an id with no row still returns an Account
    ''' carrying that id, with its addresses and contact loaded for id 0. The Finally block closes
    ''' the reader and connection whether the method returns or throws.
    ''' </summary>
    Public Function RetrieveAccountById(ByVal accountId As Integer) As Account

        Dim account = New Account(accountId)
        Dim sprocCommand = New SqlCommand("dbo.GetAccount", New SqlConnection(_connectionString))
        Dim sprocReader As SqlDataReader = Nothing

        ' These ids default to 0 so that a missing row still leaves values to pass to
        ' getAddressById and GetContactById.
        Dim companyAddressId, companyContactId, mailingAddressId As Integer
        companyAddressId = 0
        mailingAddressId = 0
        companyContactId = 0
        Try


            sprocCommand.CommandType = CommandType.StoredProcedure
            sprocCommand.Parameters.AddWithValue("@AccountId", accountId)
            If sprocCommand.Connection.State = ConnectionState.Closed Then
                sprocCommand.Connection.Open()
            End If

            sprocReader = sprocCommand.ExecuteReader()

            ' Loops over all rows, so if several are returned the last row's values win.
            While sprocReader.Read()

                ' The reader's indexer returns DBNull.Value, not Nothing, for a NULL column, so
                ' these checks pass on every row. The integer columns read below are therefore
                ' expected to be non-NULL, because DBNull.ToString gives an empty string and
                ' Convert.ToInt32 then throws FormatException.
                If sprocReader("CompanyName") IsNot Nothing Then
                    account.CompanyName = sprocReader("CompanyName").ToString
                End If

                If sprocReader("CompanyAddressId") IsNot Nothing Then
                    companyAddressId = Convert.ToInt32(sprocReader("CompanyAddressId").ToString)
                End If

                If sprocReader("MailingAddressId") IsNot Nothing Then
                    mailingAddressId = Convert.ToInt32(sprocReader("MailingAddressId").ToString)
                End If

                If sprocReader("GatewayGroupId") IsNot Nothing Then
                    account.GatewayGroupId = Convert.ToInt32(sprocReader("GatewayGroupId").ToString)
                End If

                If sprocReader("GatewayCustomerId") IsNot Nothing Then
                    account.GatewayCustomerId = Convert.ToInt32(sprocReader("GatewayCustomerId").ToString)
                End If

                If sprocReader("QBAccountId") IsNot Nothing Then
                    account.QuickBooksAccountId = sprocReader("QBAccountId").ToString
                End If

                If sprocReader("CompanyContactId") IsNot Nothing Then
                    companyContactId = Convert.ToInt32(sprocReader("CompanyContactId").ToString)
                End If

                If sprocReader("UserName") IsNot Nothing Then
                    account.UserName = sprocReader("UserName").ToString
                End If

                If sprocReader("Password") IsNot Nothing Then
                    account.Password = sprocReader("Password").ToString
                End If
            End While


            sprocReader.Close()
            sprocCommand.Connection.Close()

            ' Related objects are loaded only after the account reader and connection are closed;
            ' each of these calls opens its own connection.
            account.AccountManagers = GetAccountManagersByAccountId(accountId)
            ' Resolves to the private GetAccountServices(Integer) overload, not the public one
            ' that takes a list of account service ids.
            account.AccountServices = GetAccountServices(accountId)

            account.CompanyAddress = getAddressById(companyAddressId)
            account.MailingAddress = getAddressById(mailingAddressId)
            account.CompanyContact = GetContactById(companyContactId)

            ' MarkClean is called last, after every assignment above, including the loaded
            ' children.
            account.MarkClean()

            Return account
        Finally

            ' Runs on both the normal return and an exception. On the normal path both objects are
            ' already closed, and calling Close again on a closed SqlConnection or SqlDataReader
            ' has no effect.
            If sprocCommand IsNot Nothing AndAlso
            sprocCommand.Connection IsNot Nothing AndAlso
            sprocCommand.Connection.State = ConnectionState.Open Then
                sprocCommand.Connection.Close()
            End If

            If sprocReader IsNot Nothing Then
                sprocReader.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Collects the service ids first, then loads each service fully with GetServiceById after the
    ''' reader is closed, so the result keeps the procedure's order. Rows with a NULL ServiceId or
    ''' an id of 0 or less are skipped: ids 3, NULL and 7 give services 3 and 7. Each listed service
    ''' costs one more GetService call.
    ''' </summary>
    Public Function GetAllServices() As List(Of Service)
        Dim services = New List(Of Service)()
        Dim sprocReader As SqlDataReader = Nothing
        Dim sprocCommand = New SqlCommand("GetAllServices", New SqlConnection(_connectionString))
        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Connection.Open()
        sprocReader = sprocCommand.ExecuteReader()
        Dim serviceId As Integer
        Dim serviceIds = New List(Of Integer)()

        While sprocReader.Read()
            serviceId = 0
            If sprocReader("ServiceId") IsNot DBNull.Value Then
                serviceId = Convert.ToInt32(sprocReader("ServiceId"))
            End If

            If serviceId > 0 Then
                serviceIds.Add(serviceId)
            End If
        End While

        sprocReader.Close()
        sprocCommand.Connection.Close()

        For Each id In serviceIds
            Dim service As Service = GetServiceById(id)
            services.Add(service)
        Next

        Return services
    End Function

    ''' <summary>
    ''' Loads the payment methods the procedure returns for accountId, then attaches each one's
    ''' billing address and billing contact in a second pass after the reader is closed.
    ''' </summary>
    Public Function GetPaymentMethodsByAccount(accountId As Integer) As List(Of PaymentMethod)

        Dim paymentMethods As New List(Of PaymentMethod)
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand As New SqlCommand("dbo.GetPaymentMethodsByAccount", New SqlConnection(_connectionString))
        Dim contactIds As New Dictionary(Of Integer, Integer)
        Dim addressIds As New Dictionary(Of Integer, Integer)

        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@AccountId", accountId)

        sprocCommand.Connection.Open()

        sprocReader = sprocCommand.ExecuteReader()
        Dim accountPaymentMethod As PaymentMethod

        While sprocReader.Read

            accountPaymentMethod = Nothing
            ' Rows whose AccountPaymentMethodId is NULL are skipped entirely; they add nothing to
            ' the list or to the id maps.
            If Not sprocReader("AccountPaymentMethodId") Is DBNull.Value Then
                accountPaymentMethod = New PaymentMethod(Convert.ToInt32(sprocReader("AccountPaymentMethodId")))
            End If
            'Without this continue while statement, we get anyway an objectRefernce exception on the vb ....
            If accountPaymentMethod Is Nothing Then
                Continue While
            End If

            ' A fresh CreditCard is set on every method, ACH included; the ACH branch writes to
            ' VirtualCheck instead.
            accountPaymentMethod.CreditCard = New CreditCard()
            Dim billingAddressId As Integer = 0
            Dim billingContactId As Integer = 0

            If Not sprocReader("GatewayPayerId") Is DBNull.Value Then
                accountPaymentMethod.GatewayPayerId = Convert.ToInt32(sprocReader("GatewayPayerId").ToString)
            End If

            If Not sprocReader("isEnabled") Is DBNull.Value Then
                accountPaymentMethod.IsEnabled = Convert.ToBoolean(sprocReader("isEnabled"))
            End If

            If Not sprocReader("PaymentMethodType") Is DBNull.Value Then
                ' The integer type is assigned to the enum property by implicit conversion, and it
                ' decides which branch below fills in the masked number.
                accountPaymentMethod.PaymentMethodType = Convert.ToInt32(sprocReader("PaymentMethodType"))
            End If

            If accountPaymentMethod.PaymentMethodType = Objects.PaymentMethodType.ACH Then
                If Not sprocReader("PMLastFour") Is DBNull.Value Then
                    ' Only the last four characters are stored, so the mask is rebuilt here: ACH
                    ' numbers get six asterisks and cards get twelve. A card row holding "1234"
                    ' becomes "************1234", from which InsertPaymentMethod and
                    ' UpdatePaymentMethod take "1234" again.
                    accountPaymentMethod.VirtualCheck.MaskedAccountNumber = String.Format("******{0}", sprocReader("PMLastFour").ToString)
                End If

                If Not sprocReader("RoutingNumber") Is DBNull.Value Then
                    accountPaymentMethod.VirtualCheck.RoutingNumber = sprocReader("RoutingNumber").ToString
                End If

                If Not sprocReader("AccountType") Is DBNull.Value Then
                    accountPaymentMethod.VirtualCheck.AccountType = sprocReader("AccountType").ToString
                End If

            Else

                If Not sprocReader("PMLastFour") Is DBNull.Value Then
                    accountPaymentMethod.CreditCard.MaskedCardNumber = String.Format("************{0}", sprocReader("PMLastFour").ToString)
                End If

                If Not sprocReader("ExpireDate") Is DBNull.Value Then
                    ' ExpireDate is parsed from the column's text, and only its Month and Year are
                    ' kept, so the stored day is dropped.
                    accountPaymentMethod.CreditCard.ExpMonth = Date.Parse(sprocReader("ExpireDate").ToString).Month
                End If

                If Not sprocReader("ExpireDate") Is DBNull.Value Then
                    accountPaymentMethod.CreditCard.ExpYear = Date.Parse(sprocReader("ExpireDate").ToString).Year
                End If

            End If

            If Not sprocReader("BillingContactId") Is DBNull.Value Then
                billingContactId = Convert.ToInt32(sprocReader("BillingContactId"))
            End If

            If Not sprocReader("BillingAddressId") Is DBNull.Value Then
                billingAddressId = Convert.ToInt32(sprocReader("BillingAddressId"))
            End If

            ' AccountId is set from the argument rather than read from the row.
            accountPaymentMethod.AccountId = accountId
            ' Billing ids are keyed by payment method id for the second pass. A repeated id throws
            ' ArgumentException, and a NULL billing id is stored as 0.
            contactIds.Add(accountPaymentMethod.Id, billingContactId)
            addressIds.Add(accountPaymentMethod.Id, billingAddressId)
            ' Marked clean before BillingAddress and BillingContact are assigned in the loop
            ' below.
            accountPaymentMethod.MarkClean()
            paymentMethods.Add(accountPaymentMethod)
        End While

        sprocReader.Close()
        sprocCommand.Connection.Close()

        For Each item In paymentMethods
            item.BillingAddress = getAddressById(addressIds(item.Id))
            item.BillingContact = GetContactById(contactIds(item.Id))
        Next

        Return paymentMethods

    End Function

    ''' <summary>
    ''' Builds one AccountManager per row from the contact loaded by GetContactById and the row's
    ''' UserId. GetContactById runs while this reader is still open, which works because it uses a
    ''' new SqlConnection of its own rather than the one this reader holds.
    ''' </summary>
    Public Function GetAccountManagersByAccountId(accountId As Integer) As List(Of AccountManager)
        Dim accountManagers As New List(Of AccountManager)
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand As New SqlCommand("dbo.GetAccountManagers", New SqlConnection(_connectionString))
        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@AccountId", accountId)
        sprocCommand.Connection.Open()

        sprocReader = sprocCommand.ExecuteReader()

        While sprocReader.Read

            Dim accountManagerInfo As Contact = GetContactById(Convert.ToInt32(sprocReader("ContactId").ToString))
            ' UserId must be GUID text; a NULL gives an empty string, and the Guid constructor
            ' then throws FormatException.
            Dim accountManager = New AccountManager(accountManagerInfo) With {.UserId = New Guid(sprocReader("UserId").ToString)}

            accountManagers.Add(accountManager)


        End While

        sprocReader.Close()
        sprocCommand.Connection.Close()

        Return accountManagers

    End Function

    ''' <summary>
    ''' Loads the given account services through GetAccountServicesForBilling, then attaches each
    ''' one's Service and PaymentMethod after the reader is closed. The ids are joined into one
    ''' comma-separated string, so the procedure receives them as a single parameter.
    ''' </summary>
    Public Function GetAccountServices(accountServiceIds As List(Of Integer)) As List(Of AccountService)
        Dim accountServices As New List(Of AccountService)
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand As New SqlCommand("dbo.GetAccountServicesForBilling", New SqlConnection(_connectionString))

        Dim serviceIds As New Dictionary(Of Integer, Integer)
        Dim paymentMethodIds As New Dictionary(Of Integer, Integer)

        ' Builds the list by appending each id followed by a comma and then dropping the trailing
        ' comma: ids 4, 9 and 15 give "4,9,15". An empty input list sends an empty string.
        Dim accountServiceIdList As String = String.Empty
        For Each accountServiceId In accountServiceIds
            accountServiceIdList &= accountServiceId & ","
        Next
        If accountServiceIdList.EndsWith(",") Then
            accountServiceIdList = accountServiceIdList.Substring(0, accountServiceIdList.Length - 1)
        End If

        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@IDList", accountServiceIdList)
        sprocCommand.Connection.Open()

        sprocReader = sprocCommand.ExecuteReader()

        While sprocReader.Read

            Dim accountService = New AccountService()

            If sprocReader("AccountServiceId") IsNot DBNull.Value Then
                accountService.Id = Convert.ToInt32(sprocReader("AccountServiceId").ToString)
            End If

            If sprocReader("StatusId") IsNot DBNull.Value Then
                accountService.ServiceStatus = [Enum].Parse(GetType(ServiceStatus), sprocReader("StatusId").ToString)
            End If

            If sprocReader("ServiceId") IsNot DBNull.Value Then
                ' ServiceId and PaymentMethodId are collected per account service id for the
                ' second pass; a repeated AccountServiceId makes Add throw ArgumentException.
                serviceIds.Add(accountService.Id, Convert.ToInt32(sprocReader("ServiceId").ToString))
            End If

            If sprocReader("PaymentMethodId") IsNot DBNull.Value Then
                paymentMethodIds.Add(accountService.Id, Convert.ToInt32(sprocReader("PaymentMethodId").ToString))
            End If

            If sprocReader("Discount") IsNot DBNull.Value Then
                accountService.DiscountAmount = Convert.ToDecimal(sprocReader("Discount").ToString)
            End If

            If sprocReader("DiscountDesription") IsNot DBNull.Value Then
                accountService.DiscountDescription = sprocReader("DiscountDesription").ToString
            End If

            If sprocReader("BSCId") IsNot DBNull.Value Then
                accountService.BSCId = Convert.ToInt32(sprocReader("BSCId").ToString)
            End If

            If sprocReader("Notes") IsNot DBNull.Value Then
                accountService.Notes = sprocReader("Notes").ToString
            End If

            If sprocReader("InitialBillDate") IsNot DBNull.Value Then
                accountService.InitialBillDate = Date.Parse(sprocReader("InitialBillDate").ToString)
            End If

            If sprocReader("CompanyId") IsNot DBNull.Value Then
                accountService.CompanyId = Convert.ToInt32(sprocReader("CompanyId").ToString)
            End If

            If sprocReader("AccountId") IsNot DBNull.Value Then
                ' AccountId comes from the row here, whereas the private overload copies it from
                ' its argument.
                accountService.AccountId = Convert.ToInt32(sprocReader("AccountId"))
            End If


            If sprocReader("DiscountExpireDate") IsNot DBNull.Value Then
                accountService.DiscountExpireDate = Convert.ToDateTime(sprocReader("DiscountExpireDate"))
            End If

            accountService.MarkClean()

            accountServices.Add(accountService)

        End While

        sprocReader.Close()
        sprocCommand.Connection.Close()

        ' The dictionaries are indexed directly, so every returned row needs both a ServiceId and
        ' a PaymentMethodId, or the indexer throws KeyNotFoundException. Each item costs two
        ' further loads.
        For Each item In accountServices
            item.Service = GetServiceById(serviceIds(item.Id))
            item.PaymentMethod = GetPaymentMethodById(paymentMethodIds(item.Id))
        Next

        Return accountServices

    End Function

    ''' <summary>
    ''' Loads one account service by id together with its Service and PaymentMethod. The object
    ''' carries the requested id even if no row comes back, and in that case GetServiceById(0) and
    ''' GetPaymentMethodById(0) are still called.
    ''' </summary>
    Private Function GetAccountServiceById(accountServiceId As Integer) As AccountService

        Dim accountService As AccountService
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand As New SqlCommand("dbo.GetAccountService", New SqlConnection(_connectionString))
        Dim serviceId As Integer
        Dim paymentMethodId As Integer
        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@AccountServiceId", accountServiceId)
        sprocCommand.Connection.Open()
        sprocReader = sprocCommand.ExecuteReader()
        accountService = New AccountService With {.Id = accountServiceId}
        serviceId = 0
        paymentMethodId = 0

        ' If several rows match, the last row's values are kept.
        While sprocReader.Read

            If sprocReader("AccountId") IsNot DBNull.Value Then
                accountService.AccountId = Convert.ToInt32(sprocReader("AccountId").ToString)
            End If

            If sprocReader("StatusId") IsNot DBNull.Value Then
                accountService.ServiceStatus = [Enum].Parse(GetType(ServiceStatus), sprocReader("StatusId").ToString)
            End If

            If sprocReader("ServiceId") IsNot DBNull.Value Then
                serviceId = Convert.ToInt32(sprocReader("ServiceId").ToString)
            End If

            If sprocReader("PaymentMethodId") IsNot DBNull.Value Then
                paymentMethodId = Convert.ToInt32(sprocReader("PaymentMethodId").ToString)
            End If

            If sprocReader("Discount") IsNot DBNull.Value Then
                accountService.DiscountAmount = Convert.ToDecimal(sprocReader("Discount").ToString)
            End If

            If sprocReader("DiscountDesription") IsNot DBNull.Value Then
                accountService.DiscountDescription = sprocReader("DiscountDesription").ToString
            End If

            If sprocReader("BSCId") IsNot DBNull.Value Then
                accountService.BSCId = Convert.ToInt32(sprocReader("BSCId").ToString)
            End If

            If sprocReader("Notes") IsNot DBNull.Value Then
                accountService.Notes = sprocReader("Notes").ToString
            End If

            If sprocReader("InitialBillDate") IsNot DBNull.Value Then
                accountService.InitialBillDate = Date.Parse(sprocReader("InitialBillDate").ToString)
            End If

            If sprocReader("CompanyId") IsNot DBNull.Value Then
                accountService.CompanyId = Convert.ToInt32(sprocReader("CompanyId").ToString)
            End If

            If sprocReader("DiscountExpireDate") IsNot DBNull.Value Then
                accountService.DiscountExpireDate = Convert.ToDateTime(sprocReader("DiscountExpireDate"))
            End If
        End While

        ' MarkClean runs here, before Service and PaymentMethod are attached below.
        accountService.MarkClean()

        sprocReader.Close()
        sprocCommand.Connection.Close()

        accountService.Service = GetServiceById(serviceId)
        accountService.PaymentMethod = GetPaymentMethodById(paymentMethodId)

        Return accountService
    End Function

    ''' <summary>
    ''' Loads all account services for one account and is used by RetrieveAccountById. It follows
    ''' the same two-pass pattern as the list overload, except that AccountId is set from the
    ''' argument.
    ''' </summary>
    Private Function GetAccountServices(accountId As Integer) As List(Of AccountService)

        Dim accountServices As New List(Of AccountService)
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand As New SqlCommand("dbo.GetAccountServices", New SqlConnection(_connectionString))

        Dim serviceIds As New Dictionary(Of Integer, Integer)
        Dim paymentMethodIds As New Dictionary(Of Integer, Integer)

        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@AccountId", accountId)
        sprocCommand.Connection.Open()

        sprocReader = sprocCommand.ExecuteReader()
        Dim accountService As AccountService

        While sprocReader.Read

            accountService = New AccountService()

            If sprocReader("AccountServiceId") IsNot DBNull.Value Then
                accountService.Id = Convert.ToInt32(sprocReader("AccountServiceId").ToString)
            End If

            If sprocReader("StatusId") IsNot DBNull.Value Then
                accountService.ServiceStatus = [Enum].Parse(GetType(ServiceStatus), sprocReader("StatusId").ToString)
            End If

            If sprocReader("ServiceId") IsNot DBNull.Value Then
                serviceIds.Add(accountService.Id, Convert.ToInt32(sprocReader("ServiceId").ToString))
            End If

            If sprocReader("PaymentMethodId") IsNot DBNull.Value Then
                paymentMethodIds.Add(accountService.Id, Convert.ToInt32(sprocReader("PaymentMethodId").ToString))
            End If

            If sprocReader("Discount") IsNot DBNull.Value Then
                accountService.DiscountAmount = Convert.ToDecimal(sprocReader("Discount").ToString)
            End If

            If sprocReader("DiscountDesription") IsNot DBNull.Value Then
                accountService.DiscountDescription = sprocReader("DiscountDesription").ToString
            End If

            If sprocReader("BSCId") IsNot DBNull.Value Then
                accountService.BSCId = Convert.ToInt32(sprocReader("BSCId").ToString)
            End If

            If sprocReader("Notes") IsNot DBNull.Value Then
                accountService.Notes = sprocReader("Notes").ToString
            End If

            If sprocReader("InitialBillDate") IsNot DBNull.Value Then
                accountService.InitialBillDate = Date.Parse(sprocReader("InitialBillDate").ToString)
            End If

            If sprocReader("CompanyId") IsNot DBNull.Value Then
                accountService.CompanyId = Convert.ToInt32(sprocReader("CompanyId").ToString)
            End If

            If sprocReader("DiscountExpireDate") IsNot DBNull.Value Then
                accountService.DiscountExpireDate = Convert.ToDateTime(sprocReader("DiscountExpireDate"))
            End If

            accountService.AccountId = accountId
            accountService.MarkClean()
            accountServices.Add(accountService)
        End While

        sprocReader.Close()
        sprocCommand.Connection.Close()
        ' As in the list overload, each row must carry a ServiceId and a PaymentMethodId, or the
        ' dictionary lookup throws KeyNotFoundException.
        For Each item In accountServices
            item.Service = GetServiceById(serviceIds(item.Id))
            item.PaymentMethod = GetPaymentMethodById(paymentMethodIds(item.Id))
        Next

        Return accountServices
    End Function

    ''' <summary>
    ''' Reads two result sets from GetService: first the service row, then, after NextResult, its
    ''' pricing rows. The Service carries the requested id whether or not a row is found. Pricing
    ''' rows are appended to service.ServicePricing, and rows with a NULL ServicePricingId are
    ''' skipped.
    ''' </summary>
    Public Function GetServiceById(serviceId As Integer) As Service

        Dim service = New Service(serviceId)
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand = New SqlCommand("dbo.GetService", New SqlConnection(_connectionString))
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@ServiceId", serviceId)
        sprocCommand.Connection.Open()

        sprocReader = sprocCommand.ExecuteReader()
        If sprocReader.Read() Then
            If sprocReader("SKU") IsNot DBNull.Value Then
                service.ProductId = sprocReader("SKU").ToString
            End If

            If sprocReader("Name") IsNot DBNull.Value Then
                service.ServiceName = sprocReader("Name").ToString
            End If

            If sprocReader("DisplayText") IsNot DBNull.Value Then
                service.DisplayText = sprocReader("DisplayText").ToString
            End If

            If sprocReader("Description") IsNot DBNull.Value Then
                service.ServiceDescription = sprocReader("Description").ToString
            End If

            If sprocReader("QBProductId") IsNot DBNull.Value Then
                service.QuickBooksProductId = sprocReader("QBProductId").ToString
            End If

            If sprocReader("BillingCycleId") IsNot DBNull.Value Then
                ' Enum.Parse turns the numeric text into the BillingCycle member that has that
                ' value.
                service.BillingCycle = [Enum].Parse(GetType(BillingCycle), sprocReader("BillingCycleId").ToString)
            End If

            If sprocReader("ServiceType") IsNot DBNull.Value Then
                service.ServiceType = Convert.ToInt32(sprocReader("ServiceType"))
            End If

            ' IsDisabled has no DBNull check, and CBool on DBNull.Value throws
            ' InvalidCastException, so the column must be non-NULL whenever a row is returned.
            service.IsDisabled = CBool(sprocReader("IsDisabled"))

        End If

        ' NextResult moves to the second result set and returns False if the procedure produced
        ' only one; in that case the service is returned without any pricing.
        If sprocReader.NextResult() Then
            While sprocReader.Read()
                Dim servicePricing As ServicePricing = Nothing

                If sprocReader("ServicePricingId") IsNot DBNull.Value Then
                    servicePricing = New ServicePricing(Convert.ToInt32(sprocReader("ServicePricingId").ToString))
                End If

                If servicePricing IsNot Nothing Then
                    If sprocReader("Price") IsNot DBNull.Value Then
                        servicePricing.Price = Convert.ToDecimal(sprocReader("Price").ToString)
                    End If

                    If sprocReader("Description") IsNot DBNull.Value Then
                        servicePricing.PriceDescription = sprocReader("Description").ToString
                    End If
                    If sprocReader("BSCDescription") IsNot DBNull.Value Then
                        servicePricing.BSCDescription = sprocReader("BSCDescription").ToString
                    End If

                    If sprocReader("Count") IsNot DBNull.Value Then
                        servicePricing.Count = Convert.ToInt32(sprocReader("Count").ToString)
                    End If

                    If sprocReader("Operator") IsNot DBNull.Value Then
                        servicePricing.PricingOperator = sprocReader("Operator").ToString
                    End If
                    servicePricing.MarkClean()
                    service.ServicePricing.Add(servicePricing)
                End If

            End While
        End If
        sprocReader.Close()
        sprocCommand.Connection.Close()

        service.MarkClean()
        Return service
    End Function

    ''' <summary>
    ''' Loads one payment method by id, then replaces its billing contact and billing address with
    ''' the ones loaded by id after the reader is closed. An id with no row still returns a
    ''' PaymentMethod carrying that id, with its contact and address loaded for id 0.
    ''' </summary>
    Public Function GetPaymentMethodById(paymentMethodId As Integer) As PaymentMethod

        Dim paymentMethod = New PaymentMethod(paymentMethodId)
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand = New SqlCommand("dbo.GetAccountPaymentMethod", New SqlConnection(_connectionString))
        Dim billingAddressId As Integer = 0
        Dim billingContactId As Integer = 0
        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@AccountPaymentMethodId", paymentMethodId)
        sprocCommand.Connection.Open()

        sprocReader = sprocCommand.ExecuteReader()

        While sprocReader.Read
            ' Fresh CreditCard, BillingAddress and BillingContact objects are set for each row;
            ' the last two are replaced after the loop by the loaded ones.
            paymentMethod.CreditCard = New CreditCard
            paymentMethod.BillingAddress = New Address
            paymentMethod.BillingContact = New Contact

            If Not sprocReader("AccountId") Is DBNull.Value Then
                paymentMethod.AccountId = Convert.ToInt32(sprocReader("AccountId").ToString)
            End If

            If Not sprocReader("GatewayPayerId") Is DBNull.Value Then
                paymentMethod.GatewayPayerId = Convert.ToInt32(sprocReader("GatewayPayerId").ToString)
            End If

            If Not sprocReader("isEnabled") Is DBNull.Value Then
                paymentMethod.IsEnabled = Convert.ToBoolean(sprocReader("isEnabled"))
            End If

            If Not sprocReader("PaymentMethodType") Is DBNull.Value Then
                paymentMethod.PaymentMethodType = Convert.ToInt32(sprocReader("PaymentMethodType"))
            End If

            If paymentMethod.PaymentMethodType = Objects.PaymentMethodType.ACH Then
                If Not sprocReader("PMLastFour") Is DBNull.Value Then
                    paymentMethod.VirtualCheck.MaskedAccountNumber = String.Format("******{0}", sprocReader("PMLastFour").ToString)
                End If

                If Not sprocReader("RoutingNumber") Is DBNull.Value Then
                    paymentMethod.VirtualCheck.RoutingNumber = sprocReader("RoutingNumber").ToString
                End If

                If Not sprocReader("AccountType") Is DBNull.Value Then
                    paymentMethod.VirtualCheck.AccountType = sprocReader("AccountType").ToString
                End If
            Else
                If Not sprocReader("PMLastFour") Is DBNull.Value Then
                    paymentMethod.CreditCard.MaskedCardNumber = String.Format("************{0}", sprocReader("PMLastFour").ToString)
                End If

                If Not sprocReader("ExpireDate") Is DBNull.Value Then
                    paymentMethod.CreditCard.ExpMonth = Date.Parse(sprocReader("ExpireDate").ToString).Month
                End If

                If Not sprocReader("ExpireDate") Is DBNull.Value Then
                    paymentMethod.CreditCard.ExpYear = Date.Parse(sprocReader("ExpireDate").ToString).Year
                End If
            End If

            If Not sprocReader("BillingContactId") Is DBNull.Value Then
                billingContactId = Convert.ToInt32(sprocReader("BillingContactId"))
            End If

            If Not sprocReader("BillingAddressId") Is DBNull.Value Then
                billingAddressId = Convert.ToInt32(sprocReader("BillingAddressId"))
            End If

        End While

        sprocReader.Close()
        sprocCommand.Connection.Close()

        ' Both lookups run even when the id is still 0.
        paymentMethod.BillingContact = GetContactById(billingContactId)
        paymentMethod.BillingAddress = getAddressById(billingAddressId)

        paymentMethod.MarkClean()

        Return paymentMethod

    End Function

    ''' <summary>
    ''' Returns a Contact carrying the requested id and whatever non-NULL fields the row holds. A
    ''' missing row leaves every field at its default, and if several rows come back the last one's
    ''' values win.
    ''' </summary>
    Public Function GetContactById(contactId As Integer) As Contact

        Dim contact = New Contact(contactId)
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand = New SqlCommand("dbo.GetContact", New SqlConnection(_connectionString))
        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@ContactId", contactId)
        sprocCommand.Connection.Open()

        sprocReader = sprocCommand.ExecuteReader()

        While sprocReader.Read()
            If sprocReader("FirstName") IsNot DBNull.Value Then
                contact.FirstName = sprocReader("FirstName").ToString
            End If

            If sprocReader("MiddleName") IsNot DBNull.Value Then
                contact.MiddleName = sprocReader("MiddleName").ToString
            End If

            If sprocReader("LastName") IsNot DBNull.Value Then
                contact.LastName = sprocReader("LastName").ToString
            End If

            If sprocReader("PrimaryPhone") IsNot DBNull.Value Then
                contact.PrimaryPhone = sprocReader("PrimaryPhone").ToString
            End If

            If sprocReader("SecondaryPhone") IsNot DBNull.Value Then
                contact.SecondaryPhone = sprocReader("SecondaryPhone").ToString
            End If

            If sprocReader("Fax") IsNot DBNull.Value Then
                contact.FaxNumber = sprocReader("Fax").ToString
            End If

            If sprocReader("EmailAddress") IsNot DBNull.Value Then
                contact.EmailAddress = sprocReader("EmailAddress").ToString
            End If

            If sprocReader("WebSite") IsNot DBNull.Value Then
                contact.Website = sprocReader("WebSite").ToString
            End If

            If sprocReader("MobilePhone") IsNot DBNull.Value Then
                contact.MobileNumber = sprocReader("MobilePhone").ToString
            End If

        End While

        sprocReader.Close()
        sprocCommand.Connection.Close()

        contact.MarkClean()

        Return contact

    End Function

    ''' <summary>
    ''' Same pattern as GetContactById, for addresses. Latitude and Longitude are read as text
    ''' through ToString, matching the string checks in updateAddress.
    ''' </summary>
    Private Function getAddressById(addressId As Integer) As Address

        Dim address = New Address(addressId)
        Dim sprocReader As SqlDataReader = Nothing

        Dim sprocCommand = New SqlCommand("dbo.GetAddress", New SqlConnection(_connectionString))
        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@AddressId", addressId)
        sprocCommand.Connection.Open()

        sprocReader = sprocCommand.ExecuteReader()

        While sprocReader.Read()
            If sprocReader("Line1") IsNot DBNull.Value Then
                address.Line1 = sprocReader("Line1").ToString
            End If

            If sprocReader("Line2") IsNot DBNull.Value Then
                address.Line2 = sprocReader("Line2").ToString
            End If

            If sprocReader("City") IsNot DBNull.Value Then
                address.City = sprocReader("City").ToString
            End If

            If sprocReader("State") IsNot DBNull.Value Then
                address.State = sprocReader("State").ToString
            End If

            If sprocReader("Zip") IsNot DBNull.Value Then
                address.ZipCode = sprocReader("Zip").ToString
            End If

            If sprocReader("Latitude") IsNot DBNull.Value Then
                address.Latitude = sprocReader("Latitude").ToString
            End If
            If sprocReader("Longitude") IsNot DBNull.Value Then
                address.Longitude = sprocReader("Longitude").ToString
            End If
            If sprocReader("Country") IsNot DBNull.Value Then
                address.Country = sprocReader("Country").ToString
            End If
        End While


        sprocReader.Close()
        sprocCommand.Connection.Close()

        address.MarkClean()

        Return address
    End Function

#End Region

#Region "Updates"

    ''' <summary>
    ''' Saves changes to an existing account. It writes the company address, mailing address and
    ''' company contact first (updated if dirty, inserted if new), then every account service, then
    ''' the account-manager links, and last the account row itself if that is dirty. The
    ''' dependencies go first because an inserted address or contact gets the Id that the account
    ''' row then stores. MarkClean is called at the end even when no account row was written.
    ''' </summary>
    Public Sub UpdateAccount(ByRef account As Account)

        If account.CompanyAddress.IsDirty Then
            updateAddress(account.CompanyAddress)
        ElseIf account.CompanyAddress.IsNew Then
            InsertAddress(account.CompanyAddress)
        End If

        If account.MailingAddress.IsDirty Then
            updateAddress(account.MailingAddress)
        ElseIf account.MailingAddress.IsNew Then
            InsertAddress(account.MailingAddress)
        End If

        If account.CompanyContact.IsDirty Then
            UpdateContact(account.CompanyContact)
        ElseIf account.CompanyContact.IsNew Then
            InsertContact(account.CompanyContact)
        End If

        ' Services that are not new always go to UpdateAccountService, which decides for itself
        ' whether to write the service row; their payment method is written in either case.
        For Each accountService As AccountService In account.AccountServices
            If accountService.IsNew Then
                InsertAccountService(account.Id, accountService)
            Else
                UpdateAccountService(account.Id, accountService)
            End If
        Next

        ' Every manager is passed to InsertAccountManager on each update, with no check for links
        ' that already exist.
        For Each accountManager As Contact In account.AccountManagers
            InsertAccountManager(account.Id, accountManager)
        Next


        If account.IsDirty Then
            ' The account row is written only when the Account itself is dirty; the children saved
            ' above are not affected by this check.
            Dim sprocCommand As New SqlCommand("dbo.UpdateAccount", Connection)
            sprocCommand.CommandType = CommandType.StoredProcedure

            sprocCommand.Parameters.AddWithValue("@AccountId", account.Id)
            sprocCommand.Parameters.AddWithValue("@CompanyName", account.CompanyName)
            sprocCommand.Parameters.AddWithValue("@CompanyAddressId", account.CompanyAddress.Id)
            sprocCommand.Parameters.AddWithValue("MailingAddressId", account.MailingAddress.Id)
            sprocCommand.Parameters.AddWithValue("GatewayGroupId", account.GatewayGroupId)
            sprocCommand.Parameters.AddWithValue("GatewayCustomerId", account.GatewayCustomerId)
            sprocCommand.Parameters.AddWithValue("QBAccountId", account.QuickBooksAccountId)
            sprocCommand.Parameters.AddWithValue("CompanyContactId", account.CompanyContact.Id)
            sprocCommand.Parameters.AddWithValue("UserName", account.UserName)
            sprocCommand.Parameters.AddWithValue("Password", account.Password)

            sprocCommand.Connection.Open()

            ' Only a result of exactly 0 counts as a failure. ExecuteNonQuery returns -1 when the
            ' procedure suppresses row counts, and that passes this check.
            If sprocCommand.ExecuteNonQuery = 0 Then
                Throw New Exception(String.Format("Failed to update the account {0}.", account.Id))
            End If

            sprocCommand.Connection.Close()
        End If

        account.MarkClean()


    End Sub

    ''' <summary>
    ''' Always rewrites the invoice header, stamping UpdatedDate with Date.Now, then inserts the
    ''' transactions that are new and updates the line items that are dirty. Existing transactions
    ''' are never rewritten, and line items are only updated here, never inserted.
    ''' invoice.PaymentMethod must be set if any transaction is new.
    ''' </summary>
    Public Sub UpdateInvoice(ByRef invoice As Invoice)

        Dim sprocCommand As New SqlCommand("dbo.UpdateInvoice", Connection)
        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@InvoiceId", invoice.Id)
        sprocCommand.Parameters.AddWithValue("@AccountId", invoice.Account.Id)
        sprocCommand.Parameters.AddWithValue("@InvoiceDate", invoice.InvoiceDate)
        sprocCommand.Parameters.AddWithValue("@InvoiceTotal", invoice.InvoiceTotal)
        sprocCommand.Parameters.AddWithValue("@InvoiceStatus", CInt(invoice.InvoiceStatus))
        sprocCommand.Parameters.AddWithValue("@QBInvoiceNumber", invoice.QuickBooksInvoiceNumber)
        sprocCommand.Parameters.AddWithValue("@QBPaymentRecord", invoice.QuickBooksPaymentRecorded)
        sprocCommand.Parameters.AddWithValue("@UpdatedDate", Date.Now)
        sprocCommand.Parameters.AddWithValue("@UpdatedBy", invoice.UpdatedBy)
        sprocCommand.Parameters.AddWithValue("@Comments", invoice.Comments)

        If sprocCommand.Connection.State <> ConnectionState.Open Then
            sprocCommand.Connection.Open()
        End If

        ' The affected-row count is ignored here, unlike in the other update methods, so an
        ' unknown invoice id raises no exception.
        sprocCommand.ExecuteNonQuery()

        If sprocCommand.Connection.State <> ConnectionState.Closed Then
            sprocCommand.Connection.Close()
        End If

        For Each transaction In invoice.Transactions
            If transaction.IsNew Then
                InsertTransaction(transaction, invoice.Id, invoice.PaymentMethod.Id)
            End If
        Next

        For Each lineItem In invoice.LineItems
            If lineItem.IsDirty Then
                UpdateLineItem(lineItem, invoice)
            End If
        Next

        invoice.MarkClean()

    End Sub

    ''' <summary>
    ''' Rewrites the price, comments and service link of one line item on its own new SqlConnection.
    ''' invoice is used only for its PaymentMethod id, and only for an unlinked line.
    ''' </summary>
    Public Sub UpdateLineItem(ByRef lineItem As LineItem, ByRef invoice As Invoice)

        Dim sprocCommand As New SqlCommand("dbo.UpdateLineItem", New SqlConnection(_connectionString))

        sprocCommand.CommandType = CommandType.StoredProcedure

        sprocCommand.Parameters.AddWithValue("@LineItemId", lineItem.Id)
        sprocCommand.Parameters.AddWithValue("@ItemPrice", lineItem.Price)
        sprocCommand.Parameters.AddWithValue("@Comments", lineItem.Comments)

        ' A missing AccountService, or one with Id 0, counts as an unlinked line: the name, the
        ' invoice's payment method id and the item's QB product id are sent, with
        ' @AccountServiceId set to 0. A linked line sends NULL for those three and sends its
        ' AccountService id. Here the payment method comes from the invoice, whereas
        ' insertLineItem takes it from the AccountService.
        If lineItem.AccountService Is Nothing OrElse lineItem.AccountService.Id = 0 Then

            sprocCommand.Parameters.AddWithValue("@ServiceName", lineItem.ServiceName)
            sprocCommand.Parameters.AddWithValue("@PaymentMethodId", invoice.PaymentMethod.Id)
            sprocCommand.Parameters.AddWithValue("@QBProductId", lineItem.QuickBooksProductId)
            sprocCommand.Parameters.AddWithValue("@AccountServiceId", 0)

        Else

            sprocCommand.Parameters.AddWithValue("@ServiceName", DBNull.Value)
            sprocCommand.Parameters.AddWithValue("@PaymentMethodId", DBNull.Value)
            sprocCommand.Parameters.AddWithValue("@QBProductId", DBNull.Value)
            sprocCommand.Parameters.AddWithValue("@AccountServiceId", lineItem.AccountService.Id)

        End If

        sprocCommand.Connection.Open()

        sprocCommand.ExecuteNonQuery()

        sprocCommand.Connection.Close()

        lineItem.MarkClean()

    End Sub

    ''' <summary>
    ''' Updates the service row, then each pricing row, inserting new pricing items and updating the
    ''' rest. If the service update reports zero rows it throws before any pricing is touched.
    ''' </summary>
    Public Sub UpdateService(ByRef service As Service)

        Dim sprocCommand = New SqlCommand("dbo.UpdateService", Connection)
        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@ServiceId", service.Id)
        sprocCommand.Parameters.AddWithValue("@SKU", service.ProductId)
        sprocCommand.Parameters.AddWithValue("@Name", service.ServiceName)
        sprocCommand.Parameters.AddWithValue("@DisplayText", service.DisplayText)
        sprocCommand.Parameters.AddWithValue("@ServiceDescription", service.ServiceDescription)
        sprocCommand.Parameters.AddWithValue("@QBProductId", service.QuickBooksProductId)
        sprocCommand.Parameters.AddWithValue("@CycleId", CInt(service.BillingCycle))
        sprocCommand.Parameters.AddWithValue("@ServiceType", CInt(service.ServiceType))
        sprocCommand.Parameters.AddWithValue("@NonRecurring", DBNull.Value)
        sprocCommand.Parameters.AddWithValue("@Expiring", DBNull.Value)
        sprocCommand.Parameters.AddWithValue("@IsDisabled", service.IsDisabled)

        sprocCommand.Connection.Open()

        If sprocCommand.ExecuteNonQuery() = 0 Then
            Throw New Exception(String.Format("Failed to update the service {0}", service.Id))
        End If

        ' Each helper reads Connection, whose getter closes the connection this method opened, and
        ' then opens and closes it again; the service update has already completed by that point.
        For Each pricing In service.ServicePricing
            If pricing.IsNew Then
                InsertServicePricing(pricing, service.Id)
            Else
                UpdateServicePricing(pricing, service.Id)
            End If

        Next

        ' If any pricing item was processed, the shared connection is already closed here, and
        ' Close on a closed SqlConnection does nothing. With no pricing items, this closes the
        ' connection opened for the service update.
        sprocCommand.Connection.Close()
    End Sub

    ''' <summary>
    ''' Rewrites one pricing row by ServicePricingId, opening and closing the connection the same
    ''' way InsertServicePricing does. Count is sent as it is, so 0 stays 0 here, while the insert
    ''' paths turn it into 1. The affected-row count is not checked.
    ''' </summary>
    Private Sub UpdateServicePricing(ByRef servicePricing As ServicePricing, serviceId As Integer)

        Dim sprocCommand = New SqlCommand("dbo.UpdateServicePricing", Connection)
        Dim needsClosing As Boolean = False

        If sprocCommand.Connection.State = ConnectionState.Closed Then
            sprocCommand.Connection.Open()
            needsClosing = True
        End If

        sprocCommand.CommandType = CommandType.StoredProcedure
        sprocCommand.Parameters.AddWithValue("@ServicePricingId", servicePricing.Id)
        sprocCommand.Parameters.AddWithValue("@ServiceId", serviceId)
        sprocCommand.Parameters.AddWithValue("@Price", servicePricing.Price)
        sprocCommand.Parameters.AddWithValue("@Description", servicePricing.PriceDescription)
        sprocCommand.Parameters.AddWithValue("@BSCDescription", servicePricing.BSCDescription)
        sprocCommand.Parameters.AddWithValue("@Count", servicePricing.Count)
        sprocCommand.Parameters.AddWithValue("@Operator", servicePricing.PricingOperator)
        sprocCommand.ExecuteNonQuery()

        If needsClosing Then
            sprocCommand.Connection.Close()
        End If
    End Sub

    Public Sub UpdateAccountService(accountId As Integer, ByRef accountService As AccountService)

        If accountService.PaymentMethod.IsNew Then
            InsertPaymentMethod(accountId, accountService.PaymentMethod)
        Else
            UpdatePaymentMethod(accountId, accountService.PaymentMethod)
        End If

        If accountService.IsDirty Then
            Dim sprocCommand = New SqlCommand("dbo.UpdateAccountService", Connection)
            sprocCommand.CommandType = CommandType.StoredProcedure
            sprocCommand.Parameters.AddWithValue("@AccountServiceId", accountService.Id)
            sprocCommand.Parameters.AddWithValue("@AccountId", accountId)
            sprocCommand.Parameters.AddWithValue("@StatusId", CInt(accountService.ServiceStatus))
            sprocCommand.Parameters.AddWithValue("@ServiceId", accountService.Service.Id)
            sprocCommand.Parameters.AddWithValue("@PaymentMethodId", accountService.PaymentMethod.Id)
            sprocCommand.Parameters.AddWithValue("@Discount", accountService.DiscountAmount)
            sprocCommand.Parameters.AddWithValue("@DiscountDesription", accountService.DiscountDescription)
            sprocCommand.Parameters.AddWithValue("@BSCId", accountService.BSCId)
            sprocCommand.Parameters.AddWithValue("@Notes", accountService.Notes)
            sprocCommand.Parameters.AddWithValue("@InitialBillDate", accountService.InitialBillDate)
            If accountService.DiscountExpireDate.HasValue Then
                sprocCommand.Parameters.AddWithValue("@DiscountExpireDate", accountService.DiscountExpireDate.Value)
            Else
                sprocCommand.Parameters.AddWithValue("@DiscountExpireDate", DBNull.Value)
            End If

            If accountService.CompanyId.HasValue Then
                sprocCommand.Parameters.AddWithValue("@CompanyId", accountService.CompanyId.Value)
            Else
                sprocCommand.Parameters.AddWithValue("@CompanyId", DBNull.Value)
            End If

            sprocCommand.Connection.Open()

            ' Exactly 0 affected rows is treated as a failure, so an unknown AccountServiceId
            ' raises an exception naming that id.
            If sprocCommand.ExecuteNonQuery() = 0 Then
                Throw New Exception(String.Format("Failed to update the account service {0}.", accountService.Id))
            End If

            sprocCommand.Connection.Close()
        End If

        accountService.MarkClean()

    End Sub

    ''' <summary>
    ''' Writes the billing address and billing contact first (updated if dirty, inserted if new) so
    ''' the row can refer to their ids, then rewrites the payment method row only if it is dirty.
    ''' The last-four and expiry handling matches InsertPaymentMethod.
    ''' </summary>
    Public Sub UpdatePaymentMethod(accountId As Integer, ByRef paymentMethod As PaymentMethod)

        If paymentMethod.BillingAddress.IsDirty Then
            updateAddress(paymentMethod.BillingAddress)
        ElseIf paymentMethod.BillingAddress.IsNew Then
            InsertAddress(paymentMethod.BillingAddress)
        End If

        If paymentMethod.BillingContact.IsDirty Then
            UpdateContact(paymentMethod.BillingContact)
        ElseIf paymentMethod.BillingContact.IsNew Then
            InsertContact(paymentMethod.BillingContact)
        End If

        If paymentMethod.IsDirty Then
            Dim sprocCommand = New SqlCommand("dbo.UpdatePaymentMethod", Connection)
            sprocCommand.CommandType = CommandType.StoredProcedure
            sprocCommand.Parameters.AddWithValue("@AccountPaymentMethodId", paymentMethod.Id)
            sprocCommand.Parameters.AddWithValue("@AccountId", accountId)
            sprocCommand.Parameters.AddWithValue("@GatewayPayerId", paymentMethod.GatewayPayerId)
            sprocCommand.Parameters.AddWithValue("@isEnabled", If(paymentMethod.IsEnabled, 1, 0))
            sprocCommand.Parameters.AddWithValue("@BillingContactId", paymentMethod.BillingContact.Id)
            sprocCommand.Parameters.AddWithValue("@BillingAddressId", paymentMethod.BillingAddress.Id)
            sprocCommand.Parameters.AddWithValue("@PaymentMethodType", paymentMethod.PaymentMethodType)
            sprocCommand.Parameters.AddWithValue("@UpdatedDate", Date.Now)
            sprocCommand.Parameters.AddWithValue("@UpdatedBy", paymentMethod.UpdatedBy)

            If paymentMethod.PaymentMethodType = Objects.PaymentMethodType.ACH Then
                ' Same last-four extraction as in InsertPaymentMethod; the masked value must have
                ' at least four characters.
                sprocCommand.Parameters.AddWithValue("@CCLastFour", paymentMethod.VirtualCheck.MaskedAccountNumber.Substring(paymentMethod.VirtualCheck.MaskedAccountNumber.Length - 4, 4))
                sprocCommand.Parameters.AddWithValue("@AccountType", paymentMethod.VirtualCheck.AccountType)
                sprocCommand.Parameters.AddWithValue("@ExpireDate", DBNull.Value)
                sprocCommand.Parameters.AddWithValue("@RoutingNumber", paymentMethod.VirtualCheck.RoutingNumber)
            Else
                sprocCommand.Parameters.AddWithValue("@CCLastFour", paymentMethod.CreditCard.MaskedCardNumber.Substring(paymentMethod.CreditCard.MaskedCardNumber.Length - 4, 4))
                ' Stored as day 1 of the expiry month, as in the insert.
                sprocCommand.Parameters.AddWithValue("@ExpireDate", New Date(paymentMethod.CreditCard.ExpYear, paymentMethod.CreditCard.GetTwoDigitMonth, 1))
                sprocCommand.Parameters.AddWithValue("@AccountType", DBNull.Value)
                sprocCommand.Parameters.AddWithValue("@RoutingNumber", DBNull.Value)
            End If

            sprocCommand.Connection.Open()

            If sprocCommand.ExecuteNonQuery = 0 Then
                Throw New Exception(String.Format("Failed to update the account payment method {0}", paymentMethod.Id))
            End If

            sprocCommand.Connection.Close()

        End If

        paymentMethod.MarkClean()

    End Sub

    ''' <summary>
    ''' Writes the address only when it is dirty, but marks it clean either way. A Latitude or
    ''' Longitude that is empty or Nothing is sent as NULL, whereas InsertAddress sends them
    ''' unchanged.
    ''' </summary>
    Private Sub updateAddress(ByRef address As Address)
        If address.IsDirty Then
            Dim sprocCommand = New SqlCommand("dbo.UpdateAddress", Connection)

            sprocCommand.CommandType = CommandType.StoredProcedure

            sprocCommand.Parameters.AddWithValue("@AddressId", address.Id)
            sprocCommand.Parameters.AddWithValue("@Line1", address.Line1)
            sprocCommand.Parameters.AddWithValue("@Line2", address.Line2)
            sprocCommand.Parameters.AddWithValue("@City", address.City)
            sprocCommand.Parameters.AddWithValue("@State", address.State)
            sprocCommand.Parameters.AddWithValue("@Zip", address.ZipCode)
            sprocCommand.Parameters.AddWithValue("@Latitude", IIf(String.IsNullOrEmpty(address.Latitude), DBNull.Value, address.Latitude))
            sprocCommand.Parameters.AddWithValue("@Longitude", IIf(String.IsNullOrEmpty(address.Longitude), DBNull.Value, address.Longitude))
            sprocCommand.Parameters.AddWithValue("@Country", address.Country)

            sprocCommand.Connection.Open()

            If sprocCommand.ExecuteNonQuery = 0 Then
                Throw New Exception(String.Format("Failed to update the address {0}", address.Id))
            End If

            sprocCommand.Connection.Close()
        End If

        address.MarkClean()

    End Sub

    ''' <summary>
    ''' Writes the contact only when it is dirty and throws if no row is reported updated; MarkClean
    ''' is reached whenever no exception is thrown.
    ''' </summary>
    Public Sub UpdateContact(ByRef contact As Contact)

        If contact.IsDirty Then
            Dim sprocCommand = New SqlCommand("dbo.UpdateContact", Connection)
            sprocCommand.CommandType = CommandType.StoredProcedure
            sprocCommand.Parameters.AddWithValue("@ContactId", contact.Id)
            sprocCommand.Parameters.AddWithValue("@FirstName", contact.FirstName)
            sprocCommand.Parameters.AddWithValue("@MiddleName", contact.MiddleName)
            sprocCommand.Parameters.AddWithValue("@LastName", contact.LastName)
            sprocCommand.Parameters.AddWithValue("@PrimaryPhone", contact.PrimaryPhone)
            sprocCommand.Parameters.AddWithValue("@SecondaryPhone", contact.SecondaryPhone)
            sprocCommand.Parameters.AddWithValue("@Fax", contact.FaxNumber)
            sprocCommand.Parameters.AddWithValue("@EmailAddress", contact.EmailAddress)
            sprocCommand.Parameters.AddWithValue("@WebSite", contact.Website)
            sprocCommand.Parameters.AddWithValue("@MobilePhone", contact.MobileNumber)

            sprocCommand.Connection.Open()

            If sprocCommand.ExecuteNonQuery = 0 Then
                Throw New Exception(String.Format("Failed to update the contact {0}", contact.Id))
            End If

            sprocCommand.Connection.Close()
        End If

        contact.MarkClean()
    End Sub

#End Region

End Class
