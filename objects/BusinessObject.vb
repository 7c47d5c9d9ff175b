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
    ''' A new object is never dirty; a stored one is dirty when a simple-typed property differs
    ''' from its value at the last MarkClean, or when it was never marked clean.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            If IsNew Then Return False
            If _cleanValues Is Nothing Then Return True

            Dim currentValues = GetSimpleValues()
            Return currentValues.Keys.Any(Function(name) Not Object.Equals(currentValues(name), _cleanValues(name)))
        End Get
    End Property

    Public Sub MarkClean()
        _cleanValues = GetSimpleValues()
    End Sub

    Private Function GetSimpleValues() As Dictionary(Of String, Object)
        Dim values As New Dictionary(Of String, Object)

        For Each simpleProperty As PropertyInfo In Me.GetType().GetProperties()
            If simpleProperty.CanWrite AndAlso simpleProperty.GetIndexParameters().Length = 0 AndAlso
                (simpleProperty.PropertyType.IsValueType OrElse simpleProperty.PropertyType Is GetType(String)) Then
                values(simpleProperty.Name) = simpleProperty.GetValue(Me)
            End If
        Next

        Return values
    End Function
End Class
