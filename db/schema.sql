-- The accounting database: its tables and the stored procedures that src/AccountDataManager.vb calls,
-- in MariaDB's dialect (the SQL Server stand-in hands every call to MariaDB). Loading it again starts
-- from an empty database. Inside a procedure a parameter hides a column of the same name, so such
-- columns are qualified with their table's alias.

DROP TABLE IF EXISTS Address, Contact, Account, AccountService, AccountPaymentMethod, Service, ServicePricing,
    AdminUser, AccountManager, Invoice, LineItem, PaymentTransaction;

CREATE TABLE Address (
    AddressId INT AUTO_INCREMENT PRIMARY KEY,
    Line1 VARCHAR(200), Line2 VARCHAR(200), City VARCHAR(100), State VARCHAR(50), Zip VARCHAR(20),
    Latitude VARCHAR(30), Longitude VARCHAR(30), Country VARCHAR(100),
    CreatedDate DATETIME, CreatedBy CHAR(36)
);

CREATE TABLE Contact (
    ContactId INT AUTO_INCREMENT PRIMARY KEY,
    FirstName VARCHAR(100), MiddleName VARCHAR(100), LastName VARCHAR(100), PrimaryPhone VARCHAR(30),
    SecondaryPhone VARCHAR(30), Fax VARCHAR(30), EmailAddress VARCHAR(200), WebSite VARCHAR(200), MobilePhone VARCHAR(30),
    CreatedDate DATETIME, CreatedBy CHAR(36)
);

CREATE TABLE Account (
    AccountId INT AUTO_INCREMENT PRIMARY KEY,
    CompanyName VARCHAR(200),
    CompanyAddressId INT NOT NULL, MailingAddressId INT NOT NULL,
    GatewayGroupId INT NOT NULL, GatewayCustomerId INT NOT NULL,
    QBAccountId VARCHAR(50),
    CompanyContactId INT NOT NULL,
    UserName VARCHAR(100), Password VARCHAR(100),
    CreatedDate DATETIME, CreatedBy CHAR(36)
);

CREATE TABLE AccountService (
    AccountServiceId INT AUTO_INCREMENT PRIMARY KEY,
    AccountId INT, StatusId INT, ServiceId INT, PaymentMethodId INT,
    Discount DECIMAL(12,2), DiscountDesription VARCHAR(200), BSCId INT, Notes VARCHAR(2000),
    InitialBillDate DATETIME, DiscountExpireDate DATETIME, CompanyId INT,
    CreatedDate DATETIME, CreatedBy CHAR(36)
);

CREATE TABLE AccountPaymentMethod (
    AccountPaymentMethodId INT AUTO_INCREMENT PRIMARY KEY,
    AccountId INT, GatewayPayerId INT, isEnabled BOOLEAN, PaymentMethodType INT,
    PMLastFour VARCHAR(4), RoutingNumber VARCHAR(20), AccountType VARCHAR(30), ExpireDate DATETIME,
    BillingContactId INT, BillingAddressId INT,
    CreatedDate DATETIME, CreatedBy CHAR(36), UpdatedDate DATETIME, UpdatedBy CHAR(36)
);

CREATE TABLE Service (
    ServiceId INT AUTO_INCREMENT PRIMARY KEY,
    SKU VARCHAR(50), Name VARCHAR(200), DisplayText VARCHAR(200), Description VARCHAR(2000), QBProductId VARCHAR(50),
    BillingCycleId INT, ServiceType INT, NonRecurring BOOLEAN, Expiring BOOLEAN, IsDisabled BOOLEAN NOT NULL
);

CREATE TABLE ServicePricing (
    ServicePricingId INT AUTO_INCREMENT PRIMARY KEY,
    ServiceId INT, Price DECIMAL(12,2), Description VARCHAR(200), BSCDescription VARCHAR(200),
    `Count` INT, Operator VARCHAR(10)
);

CREATE TABLE AdminUser (
    UserId CHAR(36) PRIMARY KEY,
    ContactId INT, Login VARCHAR(100), Password VARCHAR(100), isAccountManager BOOLEAN
);

CREATE TABLE AccountManager (
    AccountId INT, ContactId INT,
    PRIMARY KEY (AccountId, ContactId)
);

CREATE TABLE Invoice (
    InvoiceId INT AUTO_INCREMENT PRIMARY KEY,
    AccountId INT, InvoiceDate DATETIME, InvoiceAmount DECIMAL(12,2), InvoiceStatus INT,
    QBInvoiceNumber VARCHAR(50), QBPaymentRecord BOOLEAN, Comments VARCHAR(2000),
    CreatedDate DATETIME, CreatedBy CHAR(36), UpdatedDate DATETIME, UpdatedBy CHAR(36)
);

CREATE TABLE LineItem (
    LineItemId INT AUTO_INCREMENT PRIMARY KEY,
    InvoiceId INT, AccountServiceId INT NOT NULL, ItemPrice DECIMAL(12,2),
    ServiceName VARCHAR(200), PaymentMethodId INT, QBProductId VARCHAR(50), Comments VARCHAR(2000),
    CreatedDate DATETIME, CreatedBy CHAR(36)
);

CREATE TABLE PaymentTransaction (
    TransactionId INT AUTO_INCREMENT PRIMARY KEY,
    AccountId INT, Description VARCHAR(500), TransactionTypeId INT NOT NULL,
    QBProductId VARCHAR(50), QBAccountId VARCHAR(50), QBInvoiceNumber VARCHAR(50),
    TransactionDate DATETIME NOT NULL, PaymentMethodId INT, AccountServiceId INT, InvoiceId INT,
    IsSuccessful BOOLEAN NOT NULL, GatewayTransactionId VARCHAR(100), TransactionAmount DECIMAL(12,2) NOT NULL,
    CreatedDate DATETIME, CreatedBy CHAR(36)
);

DROP PROCEDURE IF EXISTS InsertTransaction;
DROP PROCEDURE IF EXISTS InsertInvoice;
DROP PROCEDURE IF EXISTS InsertLineItem;
DROP PROCEDURE IF EXISTS InsertAccount;
DROP PROCEDURE IF EXISTS InsertAccountService;
DROP PROCEDURE IF EXISTS InsertAccountPaymentMethod;
DROP PROCEDURE IF EXISTS InsertAddress;
DROP PROCEDURE IF EXISTS InsertContact;
DROP PROCEDURE IF EXISTS InsertService;
DROP PROCEDURE IF EXISTS InsertServicePricing;
DROP PROCEDURE IF EXISTS InsertAccountManager;
DROP PROCEDURE IF EXISTS InsertAdminUser;
DROP PROCEDURE IF EXISTS GetInvoice;
DROP PROCEDURE IF EXISTS GetOpenInvoices;
DROP PROCEDURE IF EXISTS GetLineItems;
DROP PROCEDURE IF EXISTS GetTransactions;
DROP PROCEDURE IF EXISTS GetAccount;
DROP PROCEDURE IF EXISTS GetAllServices;
DROP PROCEDURE IF EXISTS GetPaymentMethodsByAccount;
DROP PROCEDURE IF EXISTS GetAccountManagers;
DROP PROCEDURE IF EXISTS GetAccountServicesForBilling;
DROP PROCEDURE IF EXISTS GetAccountService;
DROP PROCEDURE IF EXISTS GetAccountServices;
DROP PROCEDURE IF EXISTS GetService;
DROP PROCEDURE IF EXISTS GetAccountPaymentMethod;
DROP PROCEDURE IF EXISTS GetContact;
DROP PROCEDURE IF EXISTS GetAddress;
DROP PROCEDURE IF EXISTS UpdateAccount;
DROP PROCEDURE IF EXISTS UpdateInvoice;
DROP PROCEDURE IF EXISTS UpdateLineItem;
DROP PROCEDURE IF EXISTS UpdateService;
DROP PROCEDURE IF EXISTS UpdateServicePricing;
DROP PROCEDURE IF EXISTS UpdateAccountService;
DROP PROCEDURE IF EXISTS UpdatePaymentMethod;
DROP PROCEDURE IF EXISTS UpdateAddress;
DROP PROCEDURE IF EXISTS UpdateContact;

DELIMITER //

-- Inserts: each returns the new row's id as its one column.

CREATE PROCEDURE InsertTransaction(AccountId INT, Description VARCHAR(500), TransactionTypeId INT, QBProductId VARCHAR(50),
    QBAccountId VARCHAR(50), QBInvoiceNumber VARCHAR(50), `Date` DATETIME, PaymentMethodId INT, AccountServiceId INT,
    InvoiceId INT, IsSuccessful BOOLEAN, GatewayTransactionId VARCHAR(100), TransactionAmount DECIMAL(12,2),
    CreatedDate DATETIME, CreatedBy CHAR(36))
BEGIN
    INSERT INTO PaymentTransaction (AccountId, Description, TransactionTypeId, QBProductId, QBAccountId, QBInvoiceNumber,
        TransactionDate, PaymentMethodId, AccountServiceId, InvoiceId, IsSuccessful, GatewayTransactionId, TransactionAmount,
        CreatedDate, CreatedBy)
    VALUES (AccountId, Description, TransactionTypeId, QBProductId, QBAccountId, QBInvoiceNumber, `Date`, PaymentMethodId,
        AccountServiceId, InvoiceId, IsSuccessful, GatewayTransactionId, TransactionAmount, CreatedDate, CreatedBy);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertInvoice(AccountId INT, InvoiceDate DATETIME, InvoiceTotal DECIMAL(12,2), InvoiceStatus INT,
    QBInvoiceNumber VARCHAR(50), CreatedDate DATETIME, CreatedBy CHAR(36), QBPaymentRecord BOOLEAN, Comments VARCHAR(2000))
BEGIN
    INSERT INTO Invoice (AccountId, InvoiceDate, InvoiceAmount, InvoiceStatus, QBInvoiceNumber, CreatedDate, CreatedBy,
        QBPaymentRecord, Comments)
    VALUES (AccountId, InvoiceDate, InvoiceTotal, InvoiceStatus, QBInvoiceNumber, CreatedDate, CreatedBy, QBPaymentRecord, Comments);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertLineItem(InvoiceId INT, AccountServiceId INT, ItemPrice DECIMAL(12,2), CreatedDate DATETIME,
    CreatedBy CHAR(36), Comments VARCHAR(2000), ServiceName VARCHAR(200), PaymentMethodId INT, QBProductId VARCHAR(50))
BEGIN
    INSERT INTO LineItem (InvoiceId, AccountServiceId, ItemPrice, CreatedDate, CreatedBy, Comments, ServiceName,
        PaymentMethodId, QBProductId)
    VALUES (InvoiceId, AccountServiceId, ItemPrice, CreatedDate, CreatedBy, Comments, ServiceName, PaymentMethodId, QBProductId);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertAccount(CompanyName VARCHAR(200), CompanyAddressId INT, MailingAddressId INT, GatewayGroupId INT,
    GatewayCustomerId INT, QBAccountId VARCHAR(50), CompanyContactId INT, CreatedBy CHAR(36), CreatedDate DATETIME,
    UserName VARCHAR(100), Password VARCHAR(100))
BEGIN
    INSERT INTO Account (CompanyName, CompanyAddressId, MailingAddressId, GatewayGroupId, GatewayCustomerId, QBAccountId,
        CompanyContactId, CreatedBy, CreatedDate, UserName, Password)
    VALUES (CompanyName, CompanyAddressId, MailingAddressId, GatewayGroupId, GatewayCustomerId, QBAccountId,
        CompanyContactId, CreatedBy, CreatedDate, UserName, Password);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertAccountService(AccountId INT, StatusId INT, ServiceId INT, PaymentMethodId INT, Discount DECIMAL(12,2),
    DiscountDesription VARCHAR(200), BSCId INT, Notes VARCHAR(2000), InitialBillDate DATETIME, CreatedDate DATETIME,
    CreatedBy CHAR(36), DiscountExpireDate DATETIME, CompanyId INT)
BEGIN
    INSERT INTO AccountService (AccountId, StatusId, ServiceId, PaymentMethodId, Discount, DiscountDesription, BSCId, Notes,
        InitialBillDate, CreatedDate, CreatedBy, DiscountExpireDate, CompanyId)
    VALUES (AccountId, StatusId, ServiceId, PaymentMethodId, Discount, DiscountDesription, BSCId, Notes,
        InitialBillDate, CreatedDate, CreatedBy, DiscountExpireDate, CompanyId);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertAccountPaymentMethod(AccountId INT, GatewayPayerId INT, isEnabled BOOLEAN, CCLastFour VARCHAR(4),
    AccountType VARCHAR(30), ExpireDate DATETIME, RoutingNumber VARCHAR(20), BillingContactId INT, BillingAddressId INT,
    PaymentMethodType INT, CreatedDate DATETIME, CreatedBy CHAR(36))
BEGIN
    INSERT INTO AccountPaymentMethod (AccountId, GatewayPayerId, isEnabled, PMLastFour, AccountType, ExpireDate, RoutingNumber,
        BillingContactId, BillingAddressId, PaymentMethodType, CreatedDate, CreatedBy)
    VALUES (AccountId, GatewayPayerId, isEnabled, CCLastFour, AccountType, ExpireDate, RoutingNumber,
        BillingContactId, BillingAddressId, PaymentMethodType, CreatedDate, CreatedBy);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertAddress(Line1 VARCHAR(200), Line2 VARCHAR(200), City VARCHAR(100), State VARCHAR(50), Zip VARCHAR(20),
    Latitude VARCHAR(30), Longitude VARCHAR(30), CreatedDate DATETIME, CreatedBy CHAR(36), Country VARCHAR(100))
BEGIN
    INSERT INTO Address (Line1, Line2, City, State, Zip, Latitude, Longitude, CreatedDate, CreatedBy, Country)
    VALUES (Line1, Line2, City, State, Zip, Latitude, Longitude, CreatedDate, CreatedBy, Country);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertContact(FirstName VARCHAR(100), MiddleName VARCHAR(100), LastName VARCHAR(100), PrimaryPhone VARCHAR(30),
    SecondaryPhone VARCHAR(30), Fax VARCHAR(30), EmailAddress VARCHAR(200), WebSite VARCHAR(200), MobilePhone VARCHAR(30),
    CreatedDate DATETIME, CreatedBy CHAR(36))
BEGIN
    INSERT INTO Contact (FirstName, MiddleName, LastName, PrimaryPhone, SecondaryPhone, Fax, EmailAddress, WebSite,
        MobilePhone, CreatedDate, CreatedBy)
    VALUES (FirstName, MiddleName, LastName, PrimaryPhone, SecondaryPhone, Fax, EmailAddress, WebSite,
        MobilePhone, CreatedDate, CreatedBy);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertService(SKU VARCHAR(50), Name VARCHAR(200), DisplayText VARCHAR(200), ServiceDescription VARCHAR(2000),
    QBProductId VARCHAR(50), CycleId INT, ServiceType INT, NonRecurring BOOLEAN, Expiring BOOLEAN, IsDisabled BOOLEAN)
BEGIN
    INSERT INTO Service (SKU, Name, DisplayText, Description, QBProductId, BillingCycleId, ServiceType, NonRecurring,
        Expiring, IsDisabled)
    VALUES (SKU, Name, DisplayText, ServiceDescription, QBProductId, CycleId, ServiceType, NonRecurring, Expiring, IsDisabled);
    SELECT LAST_INSERT_ID() AS Id;
END //

CREATE PROCEDURE InsertServicePricing(ServiceId INT, Price DECIMAL(12,2), Description VARCHAR(200),
    BSCDescription VARCHAR(200), `Count` INT, Operator VARCHAR(10))
BEGIN
    INSERT INTO ServicePricing (ServiceId, Price, Description, BSCDescription, `Count`, Operator)
    VALUES (ServiceId, Price, Description, BSCDescription, `Count`, Operator);
    SELECT LAST_INSERT_ID() AS Id;
END //

-- A contact manages an account once; UpdateAccount hands every manager to this again.
CREATE PROCEDURE InsertAccountManager(AccountId INT, ContactId INT)
BEGIN
    INSERT IGNORE INTO AccountManager (AccountId, ContactId) VALUES (AccountId, ContactId);
END //

CREATE PROCEDURE InsertAdminUser(ContactId INT, Login VARCHAR(100), Password VARCHAR(100), isAccountManager BOOLEAN)
BEGIN
    INSERT INTO AdminUser (UserId, ContactId, Login, Password, isAccountManager)
    VALUES (UUID(), ContactId, Login, Password, isAccountManager);
END //

-- Retrieval

CREATE PROCEDURE GetInvoice(InvoiceId INT)
BEGIN
    SELECT i.InvoiceId, i.InvoiceDate, i.InvoiceStatus, i.QBInvoiceNumber, i.InvoiceAmount, i.QBPaymentRecord,
        i.UpdatedBy, i.UpdatedDate, i.Comments, i.AccountId
    FROM Invoice i WHERE i.InvoiceId = InvoiceId;
END //

-- The open invoices (InvoiceStatus.Open = 1) dated on or before the billing date.
CREATE PROCEDURE GetOpenInvoices(BillingDate DATETIME)
BEGIN
    SELECT i.InvoiceId, i.InvoiceDate, i.InvoiceAmount, i.QBInvoiceNumber, i.UpdatedBy, i.UpdatedDate, i.QBPaymentRecord,
        i.Comments, i.AccountId
    FROM Invoice i WHERE i.InvoiceStatus = 1 AND i.InvoiceDate <= BillingDate
    ORDER BY i.InvoiceId;
END //

-- A line item's own payment method, or else its account service's.
CREATE PROCEDURE GetLineItems(InvoiceId INT)
BEGIN
    SELECT li.LineItemId, li.ItemPrice, li.AccountServiceId, IFNULL(li.PaymentMethodId, s.PaymentMethodId) AS PaymentMethodId,
        li.ServiceName, li.QBProductId, li.Comments
    FROM LineItem li LEFT JOIN AccountService s ON s.AccountServiceId = li.AccountServiceId
    WHERE li.InvoiceId = InvoiceId
    ORDER BY li.LineItemId;
END //

CREATE PROCEDURE GetTransactions(InvoiceId INT)
BEGIN
    SELECT t.TransactionId, t.Description, t.GatewayTransactionId, t.TransactionAmount, t.TransactionDate AS `Date`,
        t.TransactionTypeId, t.IsSuccessful
    FROM PaymentTransaction t WHERE t.InvoiceId = InvoiceId
    ORDER BY t.TransactionId;
END //

CREATE PROCEDURE GetAccount(AccountId INT)
BEGIN
    SELECT a.CompanyName, a.CompanyAddressId, a.MailingAddressId, a.GatewayGroupId, a.GatewayCustomerId, a.QBAccountId,
        a.CompanyContactId, a.UserName, a.Password
    FROM Account a WHERE a.AccountId = AccountId;
END //

CREATE PROCEDURE GetAllServices()
BEGIN
    SELECT s.ServiceId FROM Service s ORDER BY s.ServiceId;
END //

CREATE PROCEDURE GetPaymentMethodsByAccount(AccountId INT)
BEGIN
    SELECT p.AccountPaymentMethodId, p.GatewayPayerId, p.isEnabled, p.PaymentMethodType, p.PMLastFour, p.RoutingNumber,
        p.AccountType, p.ExpireDate, p.BillingContactId, p.BillingAddressId
    FROM AccountPaymentMethod p WHERE p.AccountId = AccountId
    ORDER BY p.AccountPaymentMethodId;
END //

-- Each manager's contact, with the UserId of that contact's admin user (the empty GUID where it has none).
CREATE PROCEDURE GetAccountManagers(AccountId INT)
BEGIN
    SELECT m.ContactId, IFNULL(u.UserId, '00000000-0000-0000-0000-000000000000') AS UserId
    FROM AccountManager m LEFT JOIN AdminUser u ON u.ContactId = m.ContactId
    WHERE m.AccountId = AccountId
    ORDER BY m.ContactId;
END //

-- The account services whose ids are in the comma-separated IDList.
CREATE PROCEDURE GetAccountServicesForBilling(IDList VARCHAR(8000))
BEGIN
    SELECT s.AccountServiceId, s.StatusId, s.ServiceId, s.PaymentMethodId, s.Discount, s.DiscountDesription, s.BSCId, s.Notes,
        s.InitialBillDate, s.CompanyId, s.AccountId, s.DiscountExpireDate
    FROM AccountService s WHERE FIND_IN_SET(s.AccountServiceId, IDList)
    ORDER BY s.AccountServiceId;
END //

CREATE PROCEDURE GetAccountService(AccountServiceId INT)
BEGIN
    SELECT s.AccountId, s.StatusId, s.ServiceId, s.PaymentMethodId, s.Discount, s.DiscountDesription, s.BSCId, s.Notes,
        s.InitialBillDate, s.CompanyId, s.DiscountExpireDate
    FROM AccountService s WHERE s.AccountServiceId = AccountServiceId;
END //

CREATE PROCEDURE GetAccountServices(AccountId INT)
BEGIN
    SELECT s.AccountServiceId, s.StatusId, s.ServiceId, s.PaymentMethodId, s.Discount, s.DiscountDesription, s.BSCId, s.Notes,
        s.InitialBillDate, s.CompanyId, s.DiscountExpireDate
    FROM AccountService s WHERE s.AccountId = AccountId
    ORDER BY s.AccountServiceId;
END //

-- The service, then its pricing as a second result set.
CREATE PROCEDURE GetService(ServiceId INT)
BEGIN
    SELECT s.SKU, s.Name, s.DisplayText, s.Description, s.QBProductId, s.BillingCycleId, s.ServiceType, s.IsDisabled
    FROM Service s WHERE s.ServiceId = ServiceId;
    SELECT p.ServicePricingId, p.Price, p.Description, p.BSCDescription, p.`Count`, p.Operator
    FROM ServicePricing p WHERE p.ServiceId = ServiceId
    ORDER BY p.ServicePricingId;
END //

CREATE PROCEDURE GetAccountPaymentMethod(AccountPaymentMethodId INT)
BEGIN
    SELECT p.AccountId, p.GatewayPayerId, p.isEnabled, p.PaymentMethodType, p.PMLastFour, p.RoutingNumber, p.AccountType,
        p.ExpireDate, p.BillingContactId, p.BillingAddressId
    FROM AccountPaymentMethod p WHERE p.AccountPaymentMethodId = AccountPaymentMethodId;
END //

CREATE PROCEDURE GetContact(ContactId INT)
BEGIN
    SELECT c.FirstName, c.MiddleName, c.LastName, c.PrimaryPhone, c.SecondaryPhone, c.Fax, c.EmailAddress, c.WebSite, c.MobilePhone
    FROM Contact c WHERE c.ContactId = ContactId;
END //

CREATE PROCEDURE GetAddress(AddressId INT)
BEGIN
    SELECT a.Line1, a.Line2, a.City, a.State, a.Zip, a.Latitude, a.Longitude, a.Country
    FROM Address a WHERE a.AddressId = AddressId;
END //

-- Updates: each ends with its UPDATE, so that the rows it matched come back as the call's row count.

CREATE PROCEDURE UpdateAccount(AccountId INT, CompanyName VARCHAR(200), CompanyAddressId INT, MailingAddressId INT,
    GatewayGroupId INT, GatewayCustomerId INT, QBAccountId VARCHAR(50), CompanyContactId INT, UserName VARCHAR(100),
    Password VARCHAR(100))
BEGIN
    UPDATE Account a SET a.CompanyName = CompanyName, a.CompanyAddressId = CompanyAddressId, a.MailingAddressId = MailingAddressId,
        a.GatewayGroupId = GatewayGroupId, a.GatewayCustomerId = GatewayCustomerId, a.QBAccountId = QBAccountId,
        a.CompanyContactId = CompanyContactId, a.UserName = UserName, a.Password = Password
    WHERE a.AccountId = AccountId;
END //

CREATE PROCEDURE UpdateInvoice(InvoiceId INT, AccountId INT, InvoiceDate DATETIME, InvoiceTotal DECIMAL(12,2),
    InvoiceStatus INT, QBInvoiceNumber VARCHAR(50), QBPaymentRecord BOOLEAN, UpdatedDate DATETIME, UpdatedBy CHAR(36),
    Comments VARCHAR(2000))
BEGIN
    UPDATE Invoice i SET i.AccountId = AccountId, i.InvoiceDate = InvoiceDate, i.InvoiceAmount = InvoiceTotal,
        i.InvoiceStatus = InvoiceStatus, i.QBInvoiceNumber = QBInvoiceNumber, i.QBPaymentRecord = QBPaymentRecord,
        i.UpdatedDate = UpdatedDate, i.UpdatedBy = UpdatedBy, i.Comments = Comments
    WHERE i.InvoiceId = InvoiceId;
END //

CREATE PROCEDURE UpdateLineItem(LineItemId INT, ItemPrice DECIMAL(12,2), Comments VARCHAR(2000), ServiceName VARCHAR(200),
    PaymentMethodId INT, QBProductId VARCHAR(50), AccountServiceId INT)
BEGIN
    UPDATE LineItem li SET li.ItemPrice = ItemPrice, li.Comments = Comments, li.ServiceName = ServiceName,
        li.PaymentMethodId = PaymentMethodId, li.QBProductId = QBProductId, li.AccountServiceId = AccountServiceId
    WHERE li.LineItemId = LineItemId;
END //

CREATE PROCEDURE UpdateService(ServiceId INT, SKU VARCHAR(50), Name VARCHAR(200), DisplayText VARCHAR(200),
    ServiceDescription VARCHAR(2000), QBProductId VARCHAR(50), CycleId INT, ServiceType INT, NonRecurring BOOLEAN,
    Expiring BOOLEAN, IsDisabled BOOLEAN)
BEGIN
    UPDATE Service s SET s.SKU = SKU, s.Name = Name, s.DisplayText = DisplayText, s.Description = ServiceDescription,
        s.QBProductId = QBProductId, s.BillingCycleId = CycleId, s.ServiceType = ServiceType, s.NonRecurring = NonRecurring,
        s.Expiring = Expiring, s.IsDisabled = IsDisabled
    WHERE s.ServiceId = ServiceId;
END //

CREATE PROCEDURE UpdateServicePricing(ServicePricingId INT, ServiceId INT, Price DECIMAL(12,2), Description VARCHAR(200),
    BSCDescription VARCHAR(200), `Count` INT, Operator VARCHAR(10))
BEGIN
    UPDATE ServicePricing p SET p.ServiceId = ServiceId, p.Price = Price, p.Description = Description,
        p.BSCDescription = BSCDescription, p.`Count` = `Count`, p.Operator = Operator
    WHERE p.ServicePricingId = ServicePricingId;
END //

CREATE PROCEDURE UpdateAccountService(AccountServiceId INT, AccountId INT, StatusId INT, ServiceId INT, PaymentMethodId INT,
    Discount DECIMAL(12,2), DiscountDesription VARCHAR(200), BSCId INT, Notes VARCHAR(2000), InitialBillDate DATETIME,
    DiscountExpireDate DATETIME, CompanyId INT)
BEGIN
    UPDATE AccountService s SET s.AccountId = AccountId, s.StatusId = StatusId, s.ServiceId = ServiceId,
        s.PaymentMethodId = PaymentMethodId, s.Discount = Discount, s.DiscountDesription = DiscountDesription, s.BSCId = BSCId,
        s.Notes = Notes, s.InitialBillDate = InitialBillDate, s.DiscountExpireDate = DiscountExpireDate, s.CompanyId = CompanyId
    WHERE s.AccountServiceId = AccountServiceId;
END //

CREATE PROCEDURE UpdatePaymentMethod(AccountPaymentMethodId INT, AccountId INT, GatewayPayerId INT, isEnabled BOOLEAN,
    BillingContactId INT, BillingAddressId INT, PaymentMethodType INT, UpdatedDate DATETIME, UpdatedBy CHAR(36),
    CCLastFour VARCHAR(4), AccountType VARCHAR(30), ExpireDate DATETIME, RoutingNumber VARCHAR(20))
BEGIN
    UPDATE AccountPaymentMethod p SET p.AccountId = AccountId, p.GatewayPayerId = GatewayPayerId, p.isEnabled = isEnabled,
        p.BillingContactId = BillingContactId, p.BillingAddressId = BillingAddressId, p.PaymentMethodType = PaymentMethodType,
        p.UpdatedDate = UpdatedDate, p.UpdatedBy = UpdatedBy, p.PMLastFour = CCLastFour, p.AccountType = AccountType,
        p.ExpireDate = ExpireDate, p.RoutingNumber = RoutingNumber
    WHERE p.AccountPaymentMethodId = AccountPaymentMethodId;
END //

CREATE PROCEDURE UpdateAddress(AddressId INT, Line1 VARCHAR(200), Line2 VARCHAR(200), City VARCHAR(100), State VARCHAR(50),
    Zip VARCHAR(20), Latitude VARCHAR(30), Longitude VARCHAR(30), Country VARCHAR(100))
BEGIN
    UPDATE Address a SET a.Line1 = Line1, a.Line2 = Line2, a.City = City, a.State = State, a.Zip = Zip,
        a.Latitude = Latitude, a.Longitude = Longitude, a.Country = Country
    WHERE a.AddressId = AddressId;
END //

CREATE PROCEDURE UpdateContact(ContactId INT, FirstName VARCHAR(100), MiddleName VARCHAR(100), LastName VARCHAR(100),
    PrimaryPhone VARCHAR(30), SecondaryPhone VARCHAR(30), Fax VARCHAR(30), EmailAddress VARCHAR(200), WebSite VARCHAR(200),
    MobilePhone VARCHAR(30))
BEGIN
    UPDATE Contact c SET c.FirstName = FirstName, c.MiddleName = MiddleName, c.LastName = LastName,
        c.PrimaryPhone = PrimaryPhone, c.SecondaryPhone = SecondaryPhone, c.Fax = Fax, c.EmailAddress = EmailAddress,
        c.WebSite = WebSite, c.MobilePhone = MobilePhone
    WHERE c.ContactId = ContactId;
END //

DELIMITER ;
