Imports System
Imports System.Xml

''' <summary>
''' Defines a custom property
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class CustomProperty
  Implements ICloneable

  ''' <summary>
  ''' Xml type property
  ''' </summary>
  ''' <remarks></remarks>
  Public Const XML_TYPE_PROPERTY As String = "Property"
  ''' <summary>
  ''' Xml version attribute
  ''' </summary>
  ''' <remarks></remarks>
  Public Const XML_VERSION As String = "Version"
  ''' <summary>
  ''' Xml name attribute
  ''' </summary>
  ''' <remarks></remarks>
  Public Const XML_NAME As String = "Name"
  ''' <summary>
  ''' Xml category attribute
  ''' </summary>
  ''' <remarks></remarks>
  Public Const XML_CATEGORY As String = "Category"
  ''' <summary>
  ''' Xml value attribute
  ''' </summary>
  ''' <remarks></remarks>
  Public Const XML_VALUE As String = "Value"
  ''' <summary>
  ''' Xml readonly attribute
  ''' </summary>
  ''' <remarks></remarks>
  Public Const XML_READONLY As String = "Readonly"

  ''' <summary>
  ''' Written into each saved element's Version attribute; the XML constructor does not read it
  ''' back.
  ''' </summary>
  Private Const _FILE_VERSION As String = "1"

  Private _category As String
  Private _name As String
  ''' <summary>
  ''' Untyped; after loading from XML it always holds a String, whatever type was saved.
  ''' </summary>
  Private _value As Object
  Private _readonly As Boolean
  ''' <summary>
  ''' Create a new custom property
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Create a new custom property
  ''' </summary>
  ''' <param name="name">The name of the property</param>
  ''' <param name="value">The value of the property</param>
  ''' <param name="isReadOnly">True if only readonly</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal name As String, ByVal value As Object, ByVal isReadOnly As Boolean)
    _name = name
    ' Both value constructors turn a Nothing value into "" so Value starts non-Nothing; a Nothing
    ' name is kept as given.
    If (value Is Nothing) Then
      _value = ""
    Else
      _value = value
    End If
    _readonly = isReadOnly
    ' This overload takes no category, so it starts as "" rather than Nothing.
    _category = ""
  End Sub
  ''' <summary>
  ''' Create a new custom property
  ''' </summary>
  ''' <param name="name">Property name</param>
  ''' <param name="value">Property value</param>
  ''' <param name="isReadOnly">Readonly property</param>
  ''' <param name="category">Category</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal name As String, ByVal value As Object, ByVal isReadOnly As Boolean, ByVal category As String)
    _name = name
    If (value Is Nothing) Then
      _value = ""
    Else
      _value = value
    End If
    _readonly = isReadOnly
    If (category Is Nothing) Then
      _category = ""
    Else
      _category = category
    End If
  End Sub
  ''' <summary>
  ''' Load a custom property from Xml
  ''' </summary>
  ''' <param name="xmlnode"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal xmlnode As XmlElement)
    ' GetAttribute returns "" for a missing attribute, so absent name, value or category load as
    ' empty strings.
    _name = xmlnode.GetAttribute(XML_NAME)
    ' Value comes back as text: a number saved as 3.5 is loaded as the string "3.5".
    _value = xmlnode.GetAttribute(XML_VALUE)
    _category = xmlnode.GetAttribute(XML_CATEGORY)
    ' Boolean.Parse throws on "" or other text, so the Readonly attribute must be present and hold
    ' True or False (case-insensitive); SaveXML always writes it.
    _readonly = Boolean.Parse(xmlnode.GetAttribute(XML_READONLY))
  End Sub

  ''' <summary>
  ''' Get or set category
  ''' </summary>
  ''' <value></value>
  ''' <remarks></remarks>
  Public Property Category() As String
    Get
      Return _category
    End Get
    Set(ByVal Value As String)
      ' The setters do no normalising, so Category, Name or Value can be set to Nothing after
      ' construction.
      _category = Value
    End Set
  End Property
  ''' <summary>
  ''' Get or set name
  ''' </summary>
  ''' <value></value>
  ''' <remarks></remarks>
  Public Property Name() As String
    Get
      Return _name
    End Get
    Set(ByVal Value As String)
      _name = Value
    End Set
  End Property

  ''' <summary>
  ''' Get or set value
  ''' </summary>
  ''' <value></value>
  ''' <remarks></remarks>
  Public Property Value() As Object
    Get
      Return _value
    End Get
    Set(ByVal Value As Object)
      _value = Value
    End Set
  End Property
  ''' <summary>
  ''' Get or set read only status
  ''' </summary>
  ''' <value></value>
  ''' <remarks></remarks>
  Public Property IsReadOnly() As Boolean
    Get
      Return _readonly
    End Get
    Set(ByVal Value As Boolean)
      _readonly = Value
    End Set
  End Property
  ''' <summary>
  ''' Save to xml
  ''' </summary>
  ''' <param name="parentNode"></param>
  ''' <remarks></remarks>
  Public Sub SaveXML(ByVal parentNode As XmlNode)
    Try
      ' The element is created through the parent's OwnerDocument, so parentNode must be a node
      ' inside a document, not the XmlDocument itself, whose OwnerDocument is Nothing.
      Dim myNode As XmlElement = parentNode.OwnerDocument.CreateElement(XML_TYPE_PROPERTY)
      myNode.SetAttribute(XML_VERSION, _FILE_VERSION)
      ' The node is appended before its attributes are set; it is the same object, so the later
      ' attributes still end up in the document.
      parentNode.AppendChild(myNode)
      myNode.SetAttribute(XML_NAME, _name)
      ' The Object value is converted to its string form here, which is why loading gives back
      ' text rather than the original type.
      myNode.SetAttribute(XML_VALUE, _value)
      myNode.SetAttribute(XML_CATEGORY, _category)
      ' Boolean.ToString writes True or False, the form the XML constructor parses back.
      myNode.SetAttribute(XML_READONLY, _readonly.ToString)

    Catch ex As Exception
      Throw
    End Try
  End Sub
  ''' <summary>
  ''' Clone
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
#Region "ICloneable Members"

  ''' <summary>
  ''' Building the copy through the four-argument constructor means a Nothing value or category in
  ''' the source becomes "" in the clone, and a reference-type Value is shared with the original.
  ''' </summary>
  Public Function Clone() As Object Implements System.ICloneable.Clone
    'Shallow copy
    Dim newProperty As New CustomProperty(_name, _value, _readonly, _category)
    Clone = newProperty
  End Function

#End Region
End Class
