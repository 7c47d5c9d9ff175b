''' <summary>
''' Holds a customer company: its name, company and mailing addresses, contact, login name and
''' password, gateway and QuickBooks ids, and its lists of services and managers, which start empty
''' rather than null.
''' </summary>
Public Class Account
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    Public Property CompanyName As String
    Public Property CompanyAddress As Address
    Public Property MailingAddress As Address
    Public Property CompanyContact As Contact
    Public Property GatewayGroupId As Integer
    Public Property GatewayCustomerId As Integer
    Public Property QuickBooksAccountId As String
    Public Property UserName As String
    Public Property Password As String
    Public Property AccountServices As New List(Of AccountService)
    Public Property AccountManagers As New List(Of AccountManager)
End Class
