Imports System
Imports System.Collections
Imports System.ComponentModel

''' <summary>
''' A typed list of CustomProperty that answers TypeDescriptor queries itself, so a property grid
''' bound to it can list the stored properties instead of only the class's real members.
''' </summary>
Public Class CustomPropertiesCollection
    Inherits System.Collections.CollectionBase
    Implements System.ComponentModel.ICustomTypeDescriptor

    Default Public Property Item(ByVal index As Integer) As CustomProperty
        Get
            ' The cast assumes every stored item is a CustomProperty.
            Return CType(List.Item(index), CustomProperty)
        End Get
        Set(ByVal Value As CustomProperty)
            List.Item(index) = Value
        End Set
    End Property

    Public Overloads Sub Add(ByVal value As CustomProperty)
        List.Add(value)
    End Sub

    ''' <summary>
    ''' Removes only the first item whose Name matches with case-sensitive Equals; later items with
    ''' the same name stay, and an unknown name changes nothing.
    ''' </summary>
    Public Overloads Sub Remove(ByVal name As String)
        Dim prop As CustomProperty = Nothing
        Dim found As CustomProperty = Nothing
        For Each prop In List
            If prop.Name.Equals(name) Then
                found = prop
                Exit For
            End If
        Next
        If Not (found Is Nothing) Then
            List.Remove(found)
        End If
    End Sub


    Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        ' Passing True as noCustomTypeDesc makes TypeDescriptor read the class's own metadata
        ' instead of calling back into this descriptor, which would recurse; the other
        ' pass-through members below rely on the same flag.
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function 'GetAttributes 

    Public Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function


    Public Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter

        Return TypeDescriptor.GetConverter(Me, True)

    End Function

    Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function


    Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function


    Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties

        ' This overload returns the collection's real members; only the overload taking attributes
        ' yields one descriptor per stored CustomProperty.
        Return TypeDescriptor.GetProperties(Me, True)

    End Function

    Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        ' The array has Count slots; for an empty collection Count - 1 is -1, giving a zero-length
        ' array and an empty descriptor collection.
        Dim properties(Count - 1) As PropertyDescriptor
        Dim i As Integer
        For i = 0 To Count - 1
            Dim prop As CustomProperty = Me(i)
            ' Every item gets a descriptor whatever attributes are passed; the attributes are
            ' handed to the descriptor instead of being used here to filter items.
            properties(i) = New CustomPropertyDescriptor(prop, attributes)
        Next
        Return New PropertyDescriptorCollection(properties)
    End Function

    Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        ' The collection itself is reported as the owner of every descriptor, whichever descriptor
        ' is asked about.
        Return Me
    End Function

End Class
