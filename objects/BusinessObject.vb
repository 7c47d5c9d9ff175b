Imports System.Reflection

''' <summary>
''' What every stored object has: its id, the audit fields, and the tracking the data layer asks of it.
''' </summary>
Public MustInherit Class BusinessObject
    Private _cleanValues As Dictionary(Of String, Object)

    Public Property Id As Integer
    Public Property CreatedBy As Guid
    Public Property CreationDate As Date = Date.Now
    Public Property UpdatedBy As Guid
    Public Property UpdatedDate As Date

    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Integer)
        Me.Id = id
    End Sub

    Public ReadOnly Property IsNew As Boolean
        Get
            Return Id = 0
        End Get
    End Property

    ''' <summary>
    ''' A new object is never dirty; a stored one is dirty when a simple-typed property, the Id of a
    ''' referenced stored object, or a value inside its CreditCard or VirtualCheck differs from its
    ''' value at the last MarkClean, or when it was never marked clean. Lists are not compared.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            If IsNew Then Return False
            If _cleanValues Is Nothing Then Return True

            Dim currentValues = GetTrackedValues()
            Return currentValues.Keys.Any(Function(name) Not Object.Equals(currentValues(name), _cleanValues(name)))
        End Get
    End Property

    Public Sub MarkClean()
        _cleanValues = GetTrackedValues()
    End Sub

    Private Function GetTrackedValues() As Dictionary(Of String, Object)
        Dim values As New Dictionary(Of String, Object)

        For Each trackedProperty As PropertyInfo In Me.GetType().GetProperties()
            If Not trackedProperty.CanWrite OrElse trackedProperty.GetIndexParameters().Length > 0 Then Continue For
            Dim value = trackedProperty.GetValue(Me)

            If trackedProperty.PropertyType.IsValueType OrElse trackedProperty.PropertyType Is GetType(String) Then
                values(trackedProperty.Name) = value
            ElseIf GetType(BusinessObject).IsAssignableFrom(trackedProperty.PropertyType) Then
                values(trackedProperty.Name) = TryCast(value, BusinessObject)?.Id
            ElseIf trackedProperty.PropertyType Is GetType(CreditCard) OrElse trackedProperty.PropertyType Is GetType(VirtualCheck) Then
                For Each detailProperty As PropertyInfo In trackedProperty.PropertyType.GetProperties()
                    values(trackedProperty.Name & "." & detailProperty.Name) = If(value Is Nothing, Nothing, detailProperty.GetValue(value))
                Next
            End If
        Next

        Return values
    End Function
End Class
