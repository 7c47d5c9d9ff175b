''' <summary>
''' A person's first, middle and last name with primary and secondary phone, mobile, fax, email and
''' website, all strings; accounts and payment methods refer to it.
''' </summary>
Public Class Contact
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    Public Property FirstName As String
    Public Property MiddleName As String
    Public Property LastName As String
    Public Property PrimaryPhone As String
    Public Property SecondaryPhone As String
    Public Property FaxNumber As String
    Public Property EmailAddress As String
    Public Property Website As String
    Public Property MobileNumber As String
End Class
