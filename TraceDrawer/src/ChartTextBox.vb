Imports System.Xml
Imports System.Drawing
Imports ZedGraph
''' <summary>
''' Holds one chart annotation (text, position, font and whether and how it sits on an axis) and
''' turns it into a ZedGraph TextObj that is built on first request and cached. Only the Text, X, Y,
''' FontInfo, OnAxis, XAxis and Alignment setters and xAxisScale throw that cache away, so the next
''' read of ZedGraphTextBox rebuilds it. The XML constructor and SaveXML read and write the same
''' layout, and Clone goes through both, so a copy is rebuilt from its saved form. The dirty flag is
''' set by edits and moves, and cleared by construction and by SaveXML; Clone keeps it as it was.
''' </summary>
<Serializable()> Public Class ChartTextBox
    Implements ICloneable

    ' Chart Annotations are represented using this format:
    '
    '  <ChartTextBox Version="2" x="1.09145297903854E-10" y="0.5" OnAxis="True" XAxis="True" Alignment="Inside">
    '       <text>Enzyme Lag=238 s</text>
    '       (Font info node)
    '  </ChartTextBox>


    ' String to store this control as part of the XML info for the chart
    Public Const XML_CHART_TEXTBOX As String = "ChartTextBox"

    ' String constant to indicate the current file format version
    Private Const _FILE_VERSION As String = "2"

    ' String constants for parsing the XML
    Private Const _XML_TEXT As String = "text"
    ''' <summary>
    ''' Attribute names shared by SaveXML and the XML constructor, so any rename must keep both
    ''' sides in step or older saved charts stop loading.
    ''' </summary>
    Private Const _XML_X_POSITION As String = "x"
    Private Const _XML_Y_POSITION As String = "y"
    Private Const _XML_ON_AXIS As String = "OnAxis"
    Private Const _XML_X_AXIS As String = "XAxis"
    Private Const _XML_ALIGNMENT As String = "Alignment"


    ' Data members to store the information for the textbox
    Private _xPos As Double
    Private _yPos As Double
    Private _text As String
    ''' <summary>
    ''' Supplies the font both for the TextObj (ZedGraphFontSpec) and for the saved XML (its own
    ''' SaveXML).
    ''' </summary>
    Private _fontInfo As FontInfo
    Private _onAxis As Boolean
    Private _xAxis As Boolean
    Private _alignment As OnAxisAlignment

    ' An associated GraphObj for this text
    <NonSerialized()> Private _zedgraphText As TextObj

    ' Whether this textbox has been modified since last save
    Private _isdirty As Boolean

    '------------ChartTextBox-----------
    Public Sub New(ByVal fontInfo As FontInfo)
        ' Simple constructor that just takes the font information...the rest will remain unspecified

        _text = "" ' Initally set blank text
        _xPos = 0 ' Initially locate at the top-left corner of the graph
        _yPos = 0
        _fontInfo = fontInfo
        ' New annotations start in the plot area; XAxis and Alignment only take effect once OnAxis
        ' is set to True.
        _onAxis = False
        _xAxis = True
        _alignment = OnAxisAlignment.Inside

        ' Reset the dirty flag
        _isdirty = False
    End Sub

    '------------ChartTextBox-----------
    Public Sub New(ByVal textBoxInfoNode As XmlElement)
        ' Constructor that reads the information from XmlElement
        '
        '  <ChartTextBox Version="2" x="1.09145297903854E-10" y="0.5" OnAxis="True" XAxis="True" Alignment="OnAxis">
        '       <text>Enzyme Lag=238 s</text>
        '       (Font info node)
        '  </ChartTextBox>
        '
        ' in which the font info node is:
        '
        ' <Font name="Arial" size="12" bold="false" italic="false" underline="false" color="255,0,0,0" />

        textBoxInfoNode = textBoxInfoNode

        ' Get the file format that was used to save this object
        Dim version As String = textBoxInfoNode.GetAttribute("Version")

        ' Get position
        _xPos = Double.Parse( _
            textBoxInfoNode.GetAttribute(_XML_X_POSITION), _
            Globalization.NumberStyles.Float, _
            Globalization.NumberFormatInfo.InvariantInfo)
        ' Both coordinates are parsed with the invariant culture to match SaveXML's invariant
        ' output, so "0.5" reads the same on any machine; a missing attribute comes back as an
        ' empty string and Double.Parse throws FormatException.
        _yPos = Double.Parse( _
                   textBoxInfoNode.GetAttribute(_XML_Y_POSITION), _
                   Globalization.NumberStyles.Float, _
                   Globalization.NumberFormatInfo.InvariantInfo)
        ' Get text
        _text = textBoxInfoNode.FirstChild.InnerText

        ' Get the font info
        _fontInfo = New FontInfo(textBoxInfoNode.ChildNodes(1))


        ' Reset the dirty flag
        _isdirty = False

        ' Only a node whose Version is exactly "2" supplies the axis settings; for any other
        ' value, including a missing attribute, the fields keep their defaults: OnAxis False,
        ' XAxis False and Alignment OnAxis (the first enum member), so the text is placed in the
        ' plot area.
        If version = _FILE_VERSION Then
            ' On Axis options (only available with version 2 and later)
            _onAxis = Boolean.Parse(textBoxInfoNode.GetAttribute(_XML_ON_AXIS))
            ' Boolean.Parse accepts the "True"/"False" that SaveXML writes, ignoring case, and
            ' throws if the attribute is missing.
            _xAxis = Boolean.Parse(textBoxInfoNode.GetAttribute(_XML_X_AXIS))

            Dim alignString As String = textBoxInfoNode.GetAttribute(_XML_ALIGNMENT)
            ' Enum.Parse needs a member name such as "Inside", as written by SaveXML; an unknown
            ' or empty name throws ArgumentException.
            _alignment = CType([Enum].Parse(GetType(OnAxisAlignment), alignString), OnAxisAlignment)
        End If

    End Sub

    ''' <summary>
    ''' Chooses the anchor point used by ZedGraphTextBox: OnAxis centres the text on its point,
    ''' Inside anchors it at its bottom-left, Outside at its top-right.
    ''' </summary>
    Public Enum OnAxisAlignment
        OnAxis
        Inside
        Outside
    End Enum

    ''' <summary>
    ''' The copy is rebuilt from this object's XML, so it gets its own TextObj on demand; this
    ''' object's dirty flag is kept as it was.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim wasDirty As Boolean = _isdirty
        Dim copy As New ChartTextBox(SaveXML())
        _isdirty = wasDirty
        Return copy
    End Function

    '------------OnAxis-----------
    Public Property OnAxis() As Boolean
        ' Whether to put this text description on the chart axis (or in the plot domain)
        Get
            Return _onAxis
        End Get
        Set(ByVal Value As Boolean)
            ' Changing this discards an already built TextObj and marks the annotation modified.
            _onAxis = Value
            _zedgraphText = Nothing
            _isdirty = True
        End Set
    End Property

    '------------XAxis-----------
    Public Property XAxis() As Boolean
        ' Whether to put it on the X-axis (or on the Y)
        Get
            Return _xAxis
        End Get
        Set(ByVal Value As Boolean)
            _xAxis = Value
            _zedgraphText = Nothing
            _isdirty = True
        End Set
    End Property

    '------------Alignment-----------
    Public Property Alignment() As OnAxisAlignment
        ' How to align this object on the axis (ignored if _onAxis is False)
        Get
            Return _alignment
        End Get
        Set(ByVal Value As OnAxisAlignment)
            _alignment = Value
            _zedgraphText = Nothing
            _isdirty = True
        End Set
    End Property


    '------------IsDirty-----------
    Public Property IsDirty() As Boolean
        ' Whether this object has changed since its last save
        Get
            Return _isdirty
        End Get
        Set(ByVal Value As Boolean)
            ' Lets callers mark the annotation saved or changed without going through SaveXML.
            _isdirty = Value
        End Set
    End Property

    '------------ZedGraphTextBox-----------
    Public ReadOnly Property ZedGraphTextBox() As TextObj
        ' Returns the GraphObj that encapsulates the properties of this annotation
        Get
            ' On the x-axis, X is in scale units and Y is fixed at chart fraction 1, the bottom
            ' edge of the chart rectangle, so _yPos is unused; on the y-axis, X is fixed at chart
            ' fraction 0, the left edge, and _xPos is unused.
            If _zedgraphText Is Nothing Then
                ' Create an associated GraphObj
                If _onAxis Then
                    ' Put the annotation on the axis...
                    If _xAxis Then
                        ' ...the x-axis
                        _zedgraphText = New TextObj(_text, _xPos, 1, CoordType.XScaleYChartFraction)
                    Else
                        ' ...the y-axis
                        _zedgraphText = New TextObj(_text, 0, _yPos, CoordType.XChartFractionYScale)
                    End If

                    ' For example, Outside on the x-axis anchors the text's top-right corner at
                    ' (_xPos, bottom edge), so the text sits left of the point and below the axis
                    ' line.
                    Select Case _alignment
                        Case OnAxisAlignment.OnAxis
                            _zedgraphText.Location.AlignH = AlignH.Center
                            _zedgraphText.Location.AlignV = AlignV.Center
                        Case OnAxisAlignment.Inside
                            _zedgraphText.Location.AlignH = AlignH.Left
                            _zedgraphText.Location.AlignV = AlignV.Bottom
                        Case OnAxisAlignment.Outside
                            _zedgraphText.Location.AlignH = AlignH.Right
                            _zedgraphText.Location.AlignV = AlignV.Top
                    End Select

                    ' We are putting the text on the axis, so don't clip it to the chart rect
                    _zedgraphText.IsClippedToChartRect = False
                Else
                    ' The standard use...on the domain
                    _zedgraphText = New TextObj(_text, _xPos, _yPos)
                    ' In the plot area both coordinates are scale values and the point marks the
                    ' text's bottom-left corner.
                    _zedgraphText.Location.AlignH = AlignH.Left
                    _zedgraphText.Location.AlignV = AlignV.Bottom

                    ' Keep the text within the visible plot area
                    _zedgraphText.IsClippedToChartRect = True
                End If

                ' Set various properties
                _zedgraphText.FontSpec = _fontInfo.ZedGraphFontSpec

                ' Set the Tag to be an instance of this object, so that we can
                ' recover a reference to this object from a hit point in ZedGraphHelper
                _zedgraphText.Tag = Me

            End If
            ' The same cached instance is returned on every read until a setter clears it; a
            ' TextObj handed out earlier is not updated when that happens.
            Return _zedgraphText
        End Get
    End Property

    '------------Text-----------
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value

            ' Since the text has changed, reset to force recreate
            _zedgraphText = Nothing

            ' Flag as modified
            _isdirty = True
        End Set
    End Property

    '------------X-----------
    Public Property X() As Double
        Get
            Return _xPos
        End Get
        Set(ByVal Value As Double)
            ' Discarding the cache means callers must fetch ZedGraphTextBox again to see the new
            ' position.
            _xPos = Value

            ' Since the location has changed, reset to force recreate
            _zedgraphText = Nothing

            ' Flag as modified
            _isdirty = True
        End Set
    End Property

    '------------Y-----------
    Public Property Y() As Double
        Get
            Return _yPos
        End Get
        Set(ByVal Value As Double)
            _yPos = Value

            ' Since the location has changed, reset to force recreate
            _zedgraphText = Nothing

            ' Flag as modified
            _isdirty = True
        End Set
    End Property

    '------------FontInfo-----------
    Public Property FontInfo() As FontInfo
        Get
            Return _fontInfo
        End Get
        Set(ByVal Value As FontInfo)
            _fontInfo = Value

            ' Since the font has changed, reset to force recreate of GraphObj
            _zedgraphText = Nothing

            ' Flag as modified
            _isdirty = True
        End Set
    End Property

    '------------xAxisScale-----------
    Public Sub xAxisScale(ByVal scale As Double)
        ' This function is called when the xAxis is scaled.  It alters the position
        ' of this text so that it remains in the same relative position on the chart
        If Not _onAxis OrElse _xAxis Then
            ' Skipped only for text on the y-axis, whose X is a fixed chart fraction; for example,
            ' with _xPos 2.0 and scale 0.5 the new X is 1.0.
            _xPos *= scale

            ' Since the location has changed, reset to force recreate
            _zedgraphText = Nothing

            ' Flag as modified
            _isdirty = True
        End If
    End Sub

    '------------UpdatePosition-----------
    Public Sub UpdatePosition(ByVal location As ZedGraph.Location)
        ' This function is called when the user moves the text
        ' with the mouse on the graph's display

        _xPos = location.X
        ' The location's coordinates are copied as they are, so for on-axis text one of them is a
        ' chart fraction that ZedGraphTextBox ignores on rebuild; the cached TextObj is kept
        ' because it already sits at this location.
        _yPos = location.Y

        ' Flag as modified
        _isdirty = True
    End Sub

    '------------SaveXML-----------
    Public Function SaveXML() As XmlElement
        ' This function saves the information for this annotation to XML
        ' It ends up returning a node that looks something like:
        '
        '  <ChartTextBox Version="2" x="1.09" y="0.5" OnAxis="False" XAxis="True" Alignment="Inside">
        '       <text>Enzyme Lag=238 s</text>
        '       (Font info node goes here)
        '  </ChartTextBox>

        ' Create the base XML document that will be used to create nodes
        Dim document As New XmlDocument

        ' Create the major ChartTextBox node
        Dim textBoxInfoNode As XmlElement = document.CreateElement(XML_CHART_TEXTBOX)

        ' Place the version needed to read the file in the node
        textBoxInfoNode.SetAttribute("Version", _FILE_VERSION)

        ' Append the positions to the node
        textBoxInfoNode.SetAttribute(_XML_X_POSITION, _xPos.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        ' Invariant culture keeps "." as the decimal separator so that the XML constructor can
        ' parse the value back.
        textBoxInfoNode.SetAttribute(_XML_Y_POSITION, _yPos.ToString(Globalization.NumberFormatInfo.InvariantInfo))

        ' Create the text node and append it to the main node
        Dim textNode As XmlElement = document.CreateElement(_XML_TEXT)
        ' InnerText escapes characters such as "<" and "&", so any annotation text survives the
        ' round trip.
        textNode.InnerText = _text

        ' The text element must be appended before the font node, because the XML constructor
        ' reads the text from FirstChild and the font from ChildNodes(1).
        textBoxInfoNode.AppendChild(textNode)
        ' Append the font info node created by Font info object that knows how to write itself
        textBoxInfoNode.AppendChild(document.ImportNode(_fontInfo.SaveXML, True))

        ' Booleans are written as "True"/"False" and the alignment as its member name, the forms
        ' Boolean.Parse and Enum.Parse expect.
        textBoxInfoNode.SetAttribute(_XML_ON_AXIS, _onAxis.ToString)
        textBoxInfoNode.SetAttribute(_XML_X_AXIS, _xAxis.ToString)
        textBoxInfoNode.SetAttribute(_XML_ALIGNMENT, _alignment.ToString)

        ' Reset the dirty flag since we just saved it
        _isdirty = False

        ' And return that as the ChartTextBox node
        Return textBoxInfoNode
    End Function

End Class
