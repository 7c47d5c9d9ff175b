''' <summary>
''' Status and kind values used across the objects; every enum starts at 1, so a default 0 matches
''' no named member.
''' </summary>
Public Enum InvoiceStatus
    Open = 1
    Paid = 2
End Enum

Public Enum PaymentMethodType
    CreditCard = 1
    ACH = 2
End Enum

Public Enum ServiceStatus
    Active = 1
    Cancelled = 2
End Enum

Public Enum BillingCycle
    Monthly = 1
    Yearly = 2
End Enum

Public Enum ServiceType
    Recurring = 1
    OneTime = 2
End Enum

Public Enum TransactionType
    Charge = 1
    Refund = 2
End Enum
