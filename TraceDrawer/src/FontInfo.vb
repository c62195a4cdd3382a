Imports System
Imports System.ComponentModel
Imports System.Xml
Imports System.Runtime.Serialization.Formatters.Soap

''' <summary>
''' Describes one chart text style: font, colour, rotation, border, fill and alignment. It is saved
''' as an XML element, and ZedGraphFontSpec converts it into a ZedGraph FontSpec for drawing.
''' </summary>
<Serializable()> _
Public Class FontInfo
    Implements System.ICloneable


    Public Enum TextAlignment
        Left
        Center
        Right
    End Enum

    Private Const _FILE_VERSION As String = "1"
    Friend Const _XML_FONT_INFO As String = "FontInfo"
    Private Const _XML_ANGLE As String = "angle"
    Private Const _XML_BORDER As String = "border"
    Private Const _XML_FILL As String = "fill"
    Private Const _XML_FILL_COLOR As String = "fillColor"

    Private _font As Font
    Private _color As Color
    Private _angle As Integer
    Private _border As Boolean
    Private _fill As Boolean
    Private _fillColor As Color
    Private _alignment As TextAlignment

    ''' <summary>
    ''' Defaults: Arial 10, black text, no rotation, no border, no fill, white fill colour, left
    ''' aligned.
    ''' </summary>
    Public Sub New()
        _font = New Font("Arial", 10)
        _color = Color.Black
        _angle = 0
        _border = False
        _fill = False
        _fillColor = Color.White
        _alignment = TextAlignment.Left
    End Sub

    Public Sub New(ByVal font As Font, ByVal color As Color, ByVal angle As Integer)
        ' Runs the default constructor first, so any field not given here keeps its default value.
        Me.New()
        _font = font
        _color = color
        _angle = angle
    End Sub

    Public Sub New(ByVal font As Font, ByVal color As Color, ByVal angle As Integer, _
                    ByVal border As Boolean, ByVal fill As Boolean, ByVal fillColor As Color)
        Me.New()
        _font = font
        _color = color
        _angle = angle
        _border = border
        _fill = fill
        _fillColor = fillColor
    End Sub

    ''' <summary>
    ''' Reads colour, angle, border and fill from attributes and the font from the element's inner
    ''' text, exactly as SaveXML writes them. A missing or malformed attribute makes the matching
    ''' Parse call throw.
    ''' </summary>
    Public Sub New(ByVal fontInfoNode As XmlNode)
        Dim defaultFont As FontInfo = New FontInfo
        Dim converter As TypeConverter = New TypeConverter
        Dim node As XmlElement = fontInfoNode
        Dim version As String = node.GetAttribute("Version")

        ' Colours are stored as the signed 32-bit ARGB integer, for example -16777216 for opaque
        ' black.
        _color = Color.FromArgb(Int32.Parse(node.GetAttribute("Color")))
        _angle = Int32.Parse(node.GetAttribute(_XML_ANGLE))
        _border = Boolean.Parse(node.GetAttribute(_XML_BORDER))
        _fill = Boolean.Parse(node.GetAttribute(_XML_FILL))
        _fillColor = Color.FromArgb(Int32.Parse(node.GetAttribute(_XML_FILL_COLOR)))

        ' The Font type converter parses the invariant text written by SaveXML, such as "Arial,
        ' 10pt".
        converter = TypeDescriptor.GetConverter(GetType(Font))
        _font = converter.ConvertFromInvariantString(node.InnerText)

    End Sub

    ''' <summary>
    ''' Deep copy through SaveXML and the XML constructor; the alignment, which SaveXML does not
    ''' write, is copied directly.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim newObj As FontInfo = New FontInfo(SaveXML())
        newObj._alignment = _alignment
        Return newObj
    End Function

    Public Property Alignment() As TextAlignment
        Get
            Return _alignment
        End Get
        Set(ByVal value As TextAlignment)
            _alignment = value
        End Set
    End Property

    Public Property Font() As Font
        Get
            Return _font
        End Get
        Set(ByVal value As Font)
            _font = value
        End Set
    End Property

    Public Property Color() As Color
        Get
            Return _color
        End Get
        Set(ByVal value As Color)
            _color = value
        End Set
    End Property

    Public Property Angle() As Integer
        Get
            Return _angle
        End Get
        Set(ByVal value As Integer)
            _angle = value
        End Set
    End Property

    Public Property Border() As Boolean
        Get
            Return _border
        End Get
        Set(ByVal value As Boolean)
            _border = value
        End Set
    End Property

    Public Property Fill() As Boolean
        Get
            Return _fill
        End Get
        Set(ByVal value As Boolean)
            _fill = value
        End Set
    End Property

    Public Property FillColor() As Color
        Get
            Return _fillColor
        End Get
        Set(ByVal value As Color)
            _fillColor = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new FontSpec on every read, so changes made to the returned FontSpec never flow
    ''' back into this object.
    ''' </summary>
    Public ReadOnly Property ZedGraphFontSpec() As ZedGraph.FontSpec
        Get
            Dim fontSpec As ZedGraph.FontSpec
            ' Only the family name, the size and the bold, italic and underline flags are taken
            ' from the Font.
            fontSpec = New ZedGraph.FontSpec(_font.FontFamily.Name, _font.Size, _
                 _color, _font.Bold, _font.Italic, _font.Underline)

            fontSpec.Angle = _angle
            fontSpec.Border.IsVisible = _border

            fontSpec.Fill.IsVisible = _fill
            fontSpec.Fill.Color = _fillColor

            ' Maps alignment to GDI+ StringAlignment: Left becomes Near and Right becomes Far,
            ' which in left-to-right text are the left and right edges.
            Select Case _alignment
                Case TextAlignment.Left
                    fontSpec.StringAlignment = Drawing.StringAlignment.Near
                Case TextAlignment.Center
                    fontSpec.StringAlignment = Drawing.StringAlignment.Center
                Case TextAlignment.Right
                    fontSpec.StringAlignment = Drawing.StringAlignment.Far
            End Select

            Return fontSpec

        End Get
    End Property

    ''' <summary>
    ''' Compares every property one by one. Colors are compared by their ARGB values only, and
    ''' the fonts are compared with Font.Equals.
    ''' </summary>
    Public Shared Overloads Operator =(ByVal fontInfo1 As FontInfo, ByVal fontInfo2 As FontInfo) As Boolean
        Dim returnValue As Boolean = True
        ' True is default value

        returnValue = returnValue AndAlso fontInfo1.Alignment = fontInfo2.Alignment
        returnValue = returnValue AndAlso fontInfo1.Angle = fontInfo2.Angle
        returnValue = returnValue AndAlso fontInfo1.Border = fontInfo2.Border
        returnValue = returnValue AndAlso fontInfo1.Color.ToArgb = fontInfo2.Color.ToArgb
        returnValue = returnValue AndAlso fontInfo1.Fill = fontInfo2.Fill
        returnValue = returnValue AndAlso fontInfo1.FillColor.ToArgb = fontInfo2.FillColor.ToArgb
        returnValue = returnValue AndAlso fontInfo1.Font.Equals(fontInfo2.Font)
        Return returnValue

    End Operator

    Public Shared Overloads Operator <>(ByVal fontInfo1 As FontInfo, ByVal fontInfo2 As FontInfo) As Boolean
        ' Defined as the negation of = so the two operators always agree.
        Return Not (fontInfo1 = fontInfo2)
    End Operator

    ''' <summary>
    ''' Returns an element owned by its own new XmlDocument, so callers must import it into their
    ''' document.
    ''' </summary>
    Public Function SaveXML() As XmlElement
        Dim doc As XmlDocument = New XmlDocument
        Dim converter As TypeConverter = New TypeConverter
        Dim node As XmlElement = doc.CreateElement(_XML_FONT_INFO)
        node.SetAttribute("Version", _FILE_VERSION)
        ' ToArgb keeps the alpha channel, so partly transparent colours round-trip.
        node.SetAttribute("Color", _color.ToArgb.ToString)
        node.SetAttribute(_XML_ANGLE, _angle.ToString)
        ' Boolean.ToString writes "True" or "False", which Boolean.Parse reads back.
        node.SetAttribute(_XML_BORDER, _border.ToString)
        node.SetAttribute(_XML_FILL, _fill.ToString)
        node.SetAttribute(_XML_FILL_COLOR, _fillColor.ToArgb.ToString)

        converter = TypeDescriptor.GetConverter(GetType(Font))
        ' Invariant conversion keeps the text independent of the current culture's separators.
        node.InnerText = converter.ConvertToInvariantString(_font)

        Return node
    End Function

End Class
