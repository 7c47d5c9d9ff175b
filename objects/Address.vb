''' <summary>
''' A postal address with two street lines, city, state, zip code and country, plus latitude and
''' longitude kept as strings rather than numbers.
''' </summary>
Public Class Address
    Inherits BusinessObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        MyBase.New(id)
    End Sub

    Public Property Line1 As String
    Public Property Line2 As String
    Public Property City As String
    Public Property State As String
    Public Property ZipCode As String
    Public Property Country As String
    Public Property Latitude As String
    Public Property Longitude As String
End Class
