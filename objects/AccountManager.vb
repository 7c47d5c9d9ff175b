''' <summary>
''' A contact with a user Guid, built only from an existing contact whose writable properties,
''' inherited audit fields included, it copies by reflection.
''' </summary>
Public Class AccountManager
    Inherits Contact

    ''' <summary>Takes the contact's id and fields.</summary>
    Public Sub New(ByVal contact As Contact)
        MyBase.New(contact.Id)

        For Each contactProperty In GetType(Contact).GetProperties()
            If contactProperty.CanWrite Then
                contactProperty.SetValue(Me, contactProperty.GetValue(contact))
            End If
        Next
    End Sub

    Public Property UserId As Guid
End Class
