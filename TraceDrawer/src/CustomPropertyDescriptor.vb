Imports System.ComponentModel

''' <summary>
''' Describes one CustomProperty to a property grid: the name, category and read-only flag come
''' from the property, and the value is read and written straight on it. A property without a
''' value shows as a string.
''' </summary>
Public Class CustomPropertyDescriptor
    Inherits PropertyDescriptor

    Private _property As CustomProperty

    Public Sub New(ByVal prop As CustomProperty, ByVal attributes() As Attribute)
        MyBase.New(prop.Name, attributes)
        _property = prop
    End Sub

    Public Overrides ReadOnly Property Category() As String
        Get
            Return _property.Category
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Type
        Get
            Return GetType(CustomPropertiesCollection)
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly() As Boolean
        Get
            Return _property.IsReadOnly
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType() As Type
        Get
            If _property.Value Is Nothing Then Return GetType(String)
            Return _property.Value.GetType()
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return False
    End Function

    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return _property.Value
    End Function

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        _property.Value = value
    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False
    End Function

End Class
